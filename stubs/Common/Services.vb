' Stand-in for the maker's front-end helper services in dramevel.bi.et.common: file, directory and
' settings helpers, the 25-character GUID, the entity encoding of the XML sent to the backend, XML
' indenting, menu mnemonics, the application trace switch, the BExXMLDoc document and the HTML
' colour conversion.
Imports System.Configuration
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports dramevel.bi.et.common.appl

Namespace dramevel.bi.et.common

    Public NotInheritable Class BExFileServices
        ''' <summary>Paths come with backslashes; they are turned into the platform's separator.</summary>
        Friend Shared Function NativePath(ByVal iPath As String) As String
            Return iPath.Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        Public Shared Sub CreatePathFN(ByVal iDirectory As String)
            Directory.CreateDirectory(NativePath(iDirectory))
        End Sub

        ''' <summary>The temp folder without a trailing separator.</summary>
        Public Shared Function GetTempPathFN() As String
            Return Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        End Function

        Public Shared Function FileToStringFN(ByVal iPath As String) As String
            Return File.ReadAllText(NativePath(iPath))
        End Function

        Public Shared Sub StringToFileFN(ByVal iPath As String, ByVal iContent As String)
            File.WriteAllText(NativePath(iPath), iContent)
        End Sub

        ''' <summary>Runs a program; returns its exit code, or -1 if it could not be started or did not end in time.</summary>
        Public Shared Function ExecuteBatchFN(ByVal iProgram As String, ByVal iArguments As String, ByVal iWait As Boolean, ByVal iTimeoutMs As Integer) As Integer
            Try
                Using lProcess As Process = Process.Start(New ProcessStartInfo(iProgram, iArguments) With {.UseShellExecute = False, .CreateNoWindow = True})
                    If Not iWait Then Return 0
                    If Not lProcess.WaitForExit(iTimeoutMs) Then Return -1
                    Return lProcess.ExitCode
                End Using
            Catch ex As Exception
                Log.Push(Log.Level.Warning, "ExecuteBatchFN " & iProgram & " " & iArguments & ": " & ex.Message)
                Return -1
            End Try
        End Function
    End Class

    Public NotInheritable Class BExDirectoryServices
        ''' <summary>The paths of the files in iDirectory matching iPattern; at most iMax of them (0: all).
        ''' The paths come with backslashes, as the callers build and take paths apart with them.</summary>
        Public Shared Function GetFiles(ByVal iDirectory As String, ByVal iPattern As String, ByVal iRecursive As Boolean, ByVal iMax As Integer) As ArrayList
            Dim lResult As New ArrayList
            Dim lDir As String = BExFileServices.NativePath(iDirectory)
            If Not Directory.Exists(lDir) Then Return lResult
            For Each lFile As String In Directory.GetFiles(lDir, iPattern, If(iRecursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                lResult.Add(lFile.Replace(Path.DirectorySeparatorChar, "\"c))
            Next
            If iMax > 0 AndAlso lResult.Count > iMax Then lResult.RemoveRange(iMax, lResult.Count - iMax)
            Return lResult
        End Function
    End Class

    Public NotInheritable Class BExGUID
        ''' <summary>A new GUID written in 25 base-36 digits (36^25 > 2^128, so no bit is lost).</summary>
        Public Shared Function GetGuid25() As String
            Dim lBytes As Byte() = Guid.NewGuid().ToByteArray()
            Dim lChars(24) As Char
            For lPos As Integer = 24 To 0 Step -1
                Dim lRest As Integer = 0
                For i As Integer = 0 To lBytes.Length - 1  ' divide the 128-bit number by 36
                    Dim lValue As Integer = lRest * 256 + lBytes(i)
                    lBytes(i) = CByte(lValue \ 36)
                    lRest = lValue Mod 36
                Next
                lChars(lPos) = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"(lRest)
            Next
            Return New String(lChars)
        End Function
    End Class

    ''' <summary>
    ''' The "registry" flags are read from the appSettings of the running program's .config file, key
    ''' "&lt;app&gt;\&lt;key&gt;". A user sets e.g. &lt;add key="RD\TEST_MODE" value="true" /&gt; in
    ''' &lt;appSettings&gt; of the program's .exe.config ("true", "X" or "1" mean on).
    ''' </summary>
    Public NotInheritable Class BExRegistryServices
        Private Shared Function ReadBool(ByVal iKey As String, ByRef eValue As Boolean) As Boolean
            Dim lText As String = Nothing
            Try
                lText = ConfigurationManager.AppSettings(iKey)
            Catch
            End Try
            If String.IsNullOrEmpty(lText) Then Return False
            lText = lText.Trim().ToUpperInvariant()
            eValue = (lText = "TRUE" OrElse lText = "X" OrElse lText = "1" OrElse lText = "YES")
            Return True
        End Function

        Public Shared Function RegistryGetBool(ByVal iApp As String, ByVal iKey As String, ByVal iDefault As Boolean) As Boolean
            Dim lValue As Boolean
            If ReadBool(iApp & "\" & iKey, lValue) Then Return lValue
            Return iDefault
        End Function

        ''' <summary>Like RegistryGetBool, but a plain app setting named iKey (e.g. "TRACE") counts too.</summary>
        Public Shared Function GetRegAppSettingBool(ByVal iApp As String, ByVal iKey As String, ByVal iDefault As Boolean) As Boolean
            Dim lValue As Boolean
            If ReadBool(iApp & "\" & iKey, lValue) OrElse ReadBool(iKey, lValue) Then Return lValue
            Return iDefault
        End Function
    End Class

    ''' <summary>
    ''' Entity encoding of the XML that travels to the backend. Encode writes every non-ASCII
    ''' character as a decimal character reference and protects an "&amp;" that already starts one
    ''' as "&amp;#38;"; Decode turns every decimal character reference back into its character, so
    ''' Decode(Encode(s)) = s for every string.
    ''' </summary>
    Public NotInheritable Class BExCAServices
        Private Shared ReadOnly cEntity As New Regex("&#([0-9]{1,7});")
        Private Shared ReadOnly cEntityHere As New Regex("\G&#([0-9]{1,7});")

        Private Shared Function IsEntityAt(ByVal iText As String, ByVal iPos As Integer) As Boolean
            Dim lMatch As Match = cEntityHere.Match(iText, iPos)
            Return lMatch.Success AndAlso CInt(lMatch.Groups(1).Value) <= &H10FFFF
        End Function

        Private Shared Function ToEntities(ByVal iText As String, ByVal iProtectAmp As Boolean) As String
            If iText Is Nothing Then Return Nothing
            Dim lOut As New StringBuilder(iText.Length)
            Dim i As Integer = 0
            While i < iText.Length
                Dim c As Char = iText(i)
                If AscW(c) > 127 AndAlso i + 1 < iText.Length AndAlso Char.IsSurrogatePair(c, iText(i + 1)) Then
                    lOut.Append("&#").Append(Char.ConvertToUtf32(c, iText(i + 1))).Append(";"c)
                    i += 1
                ElseIf AscW(c) > 127 Then
                    lOut.Append("&#").Append(AscW(c)).Append(";"c)
                ElseIf iProtectAmp AndAlso c = "&"c AndAlso IsEntityAt(iText, i) Then
                    lOut.Append("&#38;")
                Else
                    lOut.Append(c)
                End If
                i += 1
            End While
            Return lOut.ToString()
        End Function

        Public Shared Function StringUCEntityEncodeIfNecessary(ByVal iText As String) As String
            Return ToEntities(iText, True)
        End Function

        Public Shared Function StringUCEntityDecodeIfNecessary(ByVal iText As String) As String
            If iText Is Nothing OrElse iText.IndexOf("&#", StringComparison.Ordinal) < 0 Then Return iText
            Return cEntity.Replace(iText, Function(m As Match)
                                              Dim lCode As Integer = CInt(m.Groups(1).Value)
                                              If lCode > &H10FFFF Then Return m.Value
                                              If lCode <= &HFFFF Then Return ChrW(lCode).ToString()
                                              Return Char.ConvertFromUtf32(lCode)
                                          End Function)
        End Function

        ''' <summary>Every non-ASCII character becomes a decimal character reference (&amp;#n;).</summary>
        Public Shared Function UCChars2UCNumberEntities(ByVal iText As String) As String
            Return ToEntities(iText, False)
        End Function
    End Class

    Public NotInheritable Class BExXMLShared
        ''' <summary>The document as indented XML text (a declaration, if any, names UTF-16). Written
        ''' as the document holds it: a default namespace set as a plain xmlns attribute is kept.</summary>
        Public Shared Function IndentString(ByVal iDocument As XmlDocument) As String
            ' A text writer, as XmlDocument.Save(file) uses: it takes a default namespace set as a plain
            ' "xmlns" attribute, which the checking XmlWriter.Create writer refuses.
            Using lText As New StringWriter()
                Using lWriter As New XmlTextWriter(lText) With {.Formatting = Formatting.Indented}
                    iDocument.Save(lWriter)
                End Using
                Return lText.ToString()
            End Using
        End Function
    End Class

    ''' <summary>Gives the items of a menu keyboard mnemonics ("&amp;" before a letter no sibling uses
    ''' yet). Works on the menu objects by late binding: a bar manager (its main-menu bars) or any
    ''' object with Items whose elements have Text.</summary>
    Public NotInheritable Class BExMenuSupport
        ''' <summary>The (upper-case) letter after a single "&amp;", or ChrW(0).</summary>
        Private Shared Function MnemonicOf(ByVal iText As String) As Char
            Dim i As Integer = 0
            While i < iText.Length - 1
                If iText(i) = "&"c Then
                    If iText(i + 1) <> "&"c Then Return Char.ToUpperInvariant(iText(i + 1))
                    i += 1
                End If
                i += 1
            End While
            Return ChrW(0)
        End Function

        Public Shared Sub CreateMnemonic(ByVal iMenu As Object)
            Try
                If iMenu Is Nothing Then Exit Sub
                If iMenu.GetType().GetProperty("Bars") IsNot Nothing Then
                    For Each lBar As Object In iMenu.Bars
                        If lBar.BarStyle.ToString().Contains("IsMainMenu") Then CreateMnemonic(lBar)
                    Next
                ElseIf iMenu.GetType().GetProperty("Items") IsNot Nothing Then
                    Dim lUsed As New HashSet(Of Char)
                    Dim lOpen As New List(Of Object)
                    For Each lItem As Object In iMenu.Items
                        Dim lText As String = CStr(lItem.Text)
                        If lText = "" OrElse lText = "-" Then Continue For
                        Dim lMnemonic As Char = MnemonicOf(lText)
                        If lMnemonic <> ChrW(0) Then lUsed.Add(lMnemonic) Else lOpen.Add(lItem)
                    Next
                    For Each lItem As Object In lOpen
                        Dim lText As String = CStr(lItem.Text)
                        For i As Integer = 0 To lText.Length - 1
                            If Char.IsLetterOrDigit(lText(i)) AndAlso lUsed.Add(Char.ToUpperInvariant(lText(i))) Then
                                lItem.Text = lText.Insert(i, "&")
                                Exit For
                            End If
                        Next
                    Next
                End If
            Catch ex As Exception
                Log.Debug.Exception(ex, "CreateMnemonic")
            End Try
        End Sub
    End Class

    Public NotInheritable Class BExTrace
        ''' <summary>The application trace switch; its level is set in the program's .config file:
        ''' &lt;system.diagnostics&gt;&lt;switches&gt;&lt;add name="TrcApp" value="4" /&gt;.</summary>
        Public Shared ReadOnly TrcApp As New TraceSwitch("TrcApp", "application trace")
    End Class

End Namespace

Namespace dramevel.bi.et.common.BExXMLServices
    Public Class BExXMLDoc
        Inherits XmlDocument
    End Class
End Namespace

Namespace dramevel.bi.et.common.BExTypeConversions
    Public NotInheritable Class ColorConversion
        ''' <summary>The colour as HTML text: "#RRGGBB" for the web (iHex True); for display a known
        ''' colour keeps its name. A fully transparent colour is "transparent".</summary>
        Public Shared Function ColorToHTMLColor(ByVal iColor As Color, ByVal iHex As Boolean) As String
            If iColor.A = 0 AndAlso Not iColor.IsEmpty Then Return "transparent"
            If Not iHex AndAlso iColor.IsNamedColor Then Return iColor.Name
            Return String.Format("#{0:X2}{1:X2}{2:X2}", iColor.R, iColor.G, iColor.B)
        End Function
    End Class
End Namespace
