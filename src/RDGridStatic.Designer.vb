Partial Public Class RDGridStatic
    Inherits System.Windows.Forms.UserControl

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents RDGrid1 As dramevel.bi.et.ReportDesigner.RDGrid
    Friend WithEvents PnlSpacerLeft As System.Windows.Forms.Panel

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.RDGrid1 = New dramevel.bi.et.ReportDesigner.RDGrid
        Me.PnlSpacerLeft = New System.Windows.Forms.Panel
        Me.SuspendLayout()
        '
        'RDGrid1
        '
        Me.RDGrid1.AllowDrop = True
        Me.RDGrid1.CurrentSelection = Nothing
        Me.RDGrid1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RDGrid1.Location = New System.Drawing.Point(90, 0)
        Me.RDGrid1.Name = "RDGrid1"
        Me.RDGrid1.Size = New System.Drawing.Size(574, 150)
        Me.RDGrid1.TabIndex = 3
        '
        'PnlSpacerLeft
        '
        Me.PnlSpacerLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.PnlSpacerLeft.Location = New System.Drawing.Point(0, 0)
        Me.PnlSpacerLeft.Name = "PnlSpacerLeft"
        Me.PnlSpacerLeft.Size = New System.Drawing.Size(90, 150)
        Me.PnlSpacerLeft.TabIndex = 4
        '
        'RDGridStatic
        '
        Me.Controls.Add(Me.RDGrid1)
        Me.Controls.Add(Me.PnlSpacerLeft)
        Me.Name = "RDGridStatic"
        Me.Size = New System.Drawing.Size(664, 150)
        Me.ResumeLayout(False)

    End Sub

End Class
