' Status bar panel that shows text. The write-only Content property passes its value to the inner
' label, so the text cannot be read back through this class.
Partial Public Class RDStatusBarTextPanel
    Inherits Syncfusion.Windows.Forms.Tools.StatusBarAdvPanel

    Public Sub New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        Me.InitializeComponent()

    End Sub

#Region " Startup Methods "

#End Region

#Region " Properties "

    Public WriteOnly Property Content() As String
        Set(ByVal value As String)

            Me.lblText.Text = value

        End Set
    End Property

#End Region

#Region " Event Handlers "

#End Region

End Class
