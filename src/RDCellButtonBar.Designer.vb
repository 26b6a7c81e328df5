Option Strict On
Option Explicit On

Partial Class RDCellButtonBar

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        If pTextbox.Visible Then
            Dim lsave As Boolean
            lsave = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True
            SaveTextEdit()
            RDCommon.SuppressEvents = lsave
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents pTextbox As System.Windows.Forms.TextBox

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.pTextbox = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'pTextbox
        '
        Me.pTextbox.AcceptsReturn = True
        Me.pTextbox.Location = New System.Drawing.Point(56, 0)
        Me.pTextbox.Multiline = True
        Me.pTextbox.Name = "pTextbox"
        Me.pTextbox.TabIndex = 1
        Me.pTextbox.Text = "TextBox1"
        Me.pTextbox.Visible = False
        '
        'RDCellButtonBar
        '
        Me.Controls.Add(Me.pTextbox)
        Me.Name = "RDCellButtonBar"
        Me.Size = New System.Drawing.Size(272, 24)
        Me.ResumeLayout(False)
    End Sub

End Class
