' Stands in for the maker's MIME repository browser (dramevel.bi.et.BexMime): the images of the
' backend's MIME repository, here the files under Backend\Mime in the store. The MIME path of
' Backend\Mime\Customer\Images\logo.gif is "/Customer/Images/logo.gif", its link
' "bwmimerep:///Customer/Images/logo.gif".
Imports System.IO
Imports dramevel.bi.et.Communication

Namespace dramevel.bi.et.BexMime

    Public NotInheritable Class Services

        Public Class BExMimeFile
            Public Property Url As String
            Public Property FullPath As String
            Public Property Type As String
            Public Property CurrentWidth As Integer
            Public Property CurrentHeight As Integer
            Public Property Image As Image
            Friend Property Data As Byte()

            Public ReadOnly Property FullMimePath As String
                Get
                    Return FullPath
                End Get
            End Property

            ''' <summary>Writes the image (the repository's bytes when loaded from it) to a file.</summary>
            Public Sub DumpImageToFile(ByVal iPath As String)
                Dim lPath As String = NormPath(iPath)
                Directory.CreateDirectory(System.IO.Path.GetDirectoryName(lPath))
                If Data IsNot Nothing Then
                    File.WriteAllBytes(lPath, Data)
                ElseIf Image IsNot Nothing Then
                    Image.Save(lPath, If(Type = "image/jpeg", Imaging.ImageFormat.Jpeg, If(Type = "image/png", Imaging.ImageFormat.Png, Imaging.ImageFormat.Gif)))
                End If
            End Sub
        End Class

        ''' <summary>Loads an image by link ("bwmimerep://" + MIME path) or MIME path; Nothing (and
        ''' eError) when it is not in the repository.</summary>
        Public Shared Function GetBExMimeFile(ByVal iPath As String, ByRef eError As Exception) As BExMimeFile
            Try
                Dim lMimePath As String = "/" & If(iPath, "").Replace("bwmimerep://", "").TrimStart("/"c)
                Dim lRoot As String = System.IO.Path.GetFullPath(BackendFile("Mime"))
                Dim lFile As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(lRoot, lMimePath.Substring(1).Replace("/"c, System.IO.Path.DirectorySeparatorChar)))
                If Not lFile.StartsWith(lRoot & System.IO.Path.DirectorySeparatorChar) OrElse Not File.Exists(lFile) Then Throw New FileNotFoundException("MIME object not found: " & lMimePath)
                Dim lResult As New BExMimeFile With {.FullPath = lMimePath, .Type = MimeType(lFile), .Data = File.ReadAllBytes(lFile)}
                Using lStream As New MemoryStream(lResult.Data), lImage As Image = Image.FromStream(lStream)
                    lResult.Image = New Bitmap(lImage)
                End Using
                lResult.CurrentWidth = lResult.Image.Width
                lResult.CurrentHeight = lResult.Image.Height
                Dim lServer As String = Setting("BACKEND_WEB_SERVER")
                lResult.Url = If(String.IsNullOrEmpty(lServer), "http://localhost:8000", lServer).TrimEnd("/"c) & "/bw/mime" & lMimePath
                Return lResult
            Catch ex As Exception
                eError = ex
                Return Nothing
            End Try
        End Function

        Friend Shared Function MimeType(ByVal iFile As String) As String
            Select Case System.IO.Path.GetExtension(iFile).ToLowerInvariant
                Case ".gif" : Return "image/gif"
                Case ".jpg", ".jpeg" : Return "image/jpeg"
                Case ".png" : Return "image/png"
                Case ".bmp" : Return "image/bmp"
                Case Else : Return "application/octet-stream"
            End Select
        End Function
    End Class

    ''' <summary>Lists the repository's images of the filtered types with a preview; the pick comes back
    ''' in SelectedImage. Named controls: lvItems (tag: MIME path), pbPreview.</summary>
    Public Class Browser
        ''' <summary>Link or MIME path of the current image (preselected).</summary>
        Public Property Path As String
        ''' <summary>MIME types shown (keys); Nothing shows all.</summary>
        Public Property Filters As Hashtable
        Public Property SelectedImage As Services.BExMimeFile

        Public Function ShowDialog() As DialogResult
            Dim lRoot As String = System.IO.Path.GetFullPath(BackendFile("Mime"))
            Using lForm As New StandInForm("MIME Repository", "MIME Path", "Type")
                Dim lPreview As New PictureBox With {.Name = "pbPreview", .Dock = DockStyle.Right, .Width = 160, .SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle}
                lForm.List.Columns(0).Width = 280
                lForm.Controls.Add(lPreview)
                lPreview.SendToBack()
                If Directory.Exists(lRoot) Then
                    For Each lFile As String In Directory.GetFiles(lRoot, "*", SearchOption.AllDirectories)
                        Dim lType As String = Services.MimeType(lFile)
                        If Filters IsNot Nothing AndAlso Not Filters.ContainsKey(lType) Then Continue For
                        Dim lMimePath As String = lFile.Substring(lRoot.Length).Replace(System.IO.Path.DirectorySeparatorChar, "/"c)
                        lForm.AddRow(lMimePath, lMimePath, lType).Selected = (If(Path, "").Replace("bwmimerep://", "") = lMimePath)
                    Next
                End If
                AddHandler lForm.List.SelectedIndexChanged,
                    Sub(s, e)
                        Dim lError As Exception = Nothing
                        Dim lMime As Services.BExMimeFile = If(lForm.SelectedTag Is Nothing, Nothing, Services.GetBExMimeFile(CStr(lForm.SelectedTag), lError))
                        lPreview.Image = If(lMime Is Nothing, Nothing, lMime.Image)
                    End Sub
                If lForm.ShowModal(Nothing) <> DialogResult.OK OrElse lForm.SelectedTag Is Nothing Then Return DialogResult.Cancel
                Dim lLoadError As Exception = Nothing
                SelectedImage = Services.GetBExMimeFile(CStr(lForm.SelectedTag), lLoadError)
                Return If(SelectedImage Is Nothing, DialogResult.Cancel, DialogResult.OK)
            End Using
        End Function
    End Class

End Namespace
