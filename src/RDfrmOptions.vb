' Options dialog form whose OK and Cancel buttons both simply close it, logging any exception
' raised while closing.
#Region " Imports "

Imports dramevel.bi.et.common.appl

#End Region

Partial Public Class RDfrmOptions

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
    End Sub

#Region " Event Handling "

    ''' <summary>
    ''' OK saves nothing before closing, so it behaves exactly like Cancel.
    ''' </summary>
    Private Sub BExBCDlgButtonBar1_ClickedOK() Handles BExBCDlgButtonBar1.ClickedOK
        Try
            Me.Close()
        Catch ex As Exception
            ' The exception is logged rather than rethrown, so it never reaches the button bar.
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub BExBCDlgButtonBar1_ClickedCancel() Handles BExBCDlgButtonBar1.ClickedCancel
        Try
            Me.Close()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' The body is empty, so calling this has no effect.
    ''' </summary>
    Public Sub initDialog()
    End Sub

#End Region

End Class
