' Stand-in for the maker's shared dialog controls (BExControls): the OK/Cancel button bar of
' dialogs and the about box.
Imports System.Diagnostics
Imports dramevel.bi.et.common.appl

Namespace BExControls

    Public Enum BExApps
        reportDesigner = 0
    End Enum

    ''' <summary>The OK/Cancel bar at the bottom of a dialog.</summary>
    Public Class BExBCDlgButtonBar
        Inherits UserControl

        Public Event ClickedOK()
        Public Event ClickedCancel()

        Public Sub New()
            Dim lCancel As New Button With {.Text = "Cancel", .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .Size = New Size(80, 24)}
            Dim lOK As New Button With {.Text = "OK", .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .Size = New Size(80, 24)}
            Size = New Size(400, 32)
            lCancel.Location = New Point(Width - 88, 4)
            lOK.Location = New Point(Width - 176, 4)
            AddHandler lOK.Click, Sub() RaiseEvent ClickedOK()
            AddHandler lCancel.Click, Sub() RaiseEvent ClickedCancel()
            Controls.AddRange(New Control() {lOK, lCancel})
        End Sub
    End Class

    Public NotInheritable Class BExSplashScreen
        Private Shared ReadOnly cNames As String() = {"Report Designer"}

        ''' <summary>Shows the about dialog of the application: its name, the file version
        ''' information, iText and the backend's release and logon. The last three arguments are not used.</summary>
        Public Shared Sub ShowAboutBox(ByVal iApp As BExApps, ByVal iInfo As FileVersionInfo, ByVal iText As String,
                                       ByVal iOwner As Object, ByVal iImage As Object, ByVal iExtra As Object)
            Dim lText As String = cNames(iApp)
            If iInfo IsNot Nothing Then
                lText &= vbCrLf & vbCrLf & iInfo.ProductName & vbCrLf & iInfo.FileDescription &
                         vbCrLf & "Version " & iInfo.FileVersion & " (" & iInfo.ProductVersion & ")" &
                         vbCrLf & iInfo.CompanyName & " " & iInfo.LegalCopyright
            End If
            If iText <> "" Then lText &= vbCrLf & vbCrLf & iText
            Dim lServer As Global.dramevel.bi.et.Communication.BExSAPConnection = Global.dramevel.bi.et.Communication.CommunicationFactory.SAPConnection
            lText &= vbCrLf & vbCrLf & If(lServer Is Nothing, "Backend: not connected",
                                           "Backend release " & lServer.ServerVersion & ", user " & lServer.User & ", language " & lServer.BWLanguage)
            If Log.Trace.UnitTestsMode Then
                Log.Trace.Unit.SomethingToSay = "ABOUT: " & lText
                Exit Sub
            End If
            Using lForm As New Form With {.Text = "About " & cNames(iApp), .FormBorderStyle = FormBorderStyle.FixedDialog,
                                          .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False,
                                          .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(380, 220)}
                Dim lOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom, .Height = 28}
                lForm.Controls.Add(New Label With {.Text = lText, .Dock = DockStyle.Fill, .Padding = New Padding(12)})
                lForm.Controls.Add(lOK)
                lForm.AcceptButton = lOK
                lForm.ShowDialog()
            End Using
        End Sub
    End Class

End Namespace
