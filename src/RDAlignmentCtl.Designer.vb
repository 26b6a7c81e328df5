<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RDAlignmentCtl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents BtnTopLeft As System.Windows.Forms.Button
    Friend WithEvents BtnTopCenter As System.Windows.Forms.Button
    Friend WithEvents BtnTopRight As System.Windows.Forms.Button
    Friend WithEvents BtnCenterRight As System.Windows.Forms.Button
    Friend WithEvents BtnCenterCenter As System.Windows.Forms.Button
    Friend WithEvents BtnCenterLeft As System.Windows.Forms.Button
    Friend WithEvents BtnBottomRight As System.Windows.Forms.Button
    Friend WithEvents BtnBottomCenter As System.Windows.Forms.Button
    Friend WithEvents BtnBottomLeft As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BtnTopLeft = New System.Windows.Forms.Button
        Me.BtnTopCenter = New System.Windows.Forms.Button
        Me.BtnTopRight = New System.Windows.Forms.Button
        Me.BtnCenterRight = New System.Windows.Forms.Button
        Me.BtnCenterCenter = New System.Windows.Forms.Button
        Me.BtnCenterLeft = New System.Windows.Forms.Button
        Me.BtnBottomRight = New System.Windows.Forms.Button
        Me.BtnBottomCenter = New System.Windows.Forms.Button
        Me.BtnBottomLeft = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'BtnTopLeft
        '
        Me.BtnTopLeft.Location = New System.Drawing.Point(0, 0)
        Me.BtnTopLeft.Name = "BtnTopLeft"
        Me.BtnTopLeft.Size = New System.Drawing.Size(48, 16)
        Me.BtnTopLeft.TabIndex = 0
        '
        'BtnTopCenter
        '
        Me.BtnTopCenter.Location = New System.Drawing.Point(56, 0)
        Me.BtnTopCenter.Name = "BtnTopCenter"
        Me.BtnTopCenter.Size = New System.Drawing.Size(48, 16)
        Me.BtnTopCenter.TabIndex = 1
        '
        'BtnTopRight
        '
        Me.BtnTopRight.Location = New System.Drawing.Point(112, 0)
        Me.BtnTopRight.Name = "BtnTopRight"
        Me.BtnTopRight.Size = New System.Drawing.Size(48, 16)
        Me.BtnTopRight.TabIndex = 2
        '
        'BtnCenterRight
        '
        Me.BtnCenterRight.Location = New System.Drawing.Point(112, 24)
        Me.BtnCenterRight.Name = "BtnCenterRight"
        Me.BtnCenterRight.Size = New System.Drawing.Size(48, 16)
        Me.BtnCenterRight.TabIndex = 5
        '
        'BtnCenterCenter
        '
        Me.BtnCenterCenter.Location = New System.Drawing.Point(56, 24)
        Me.BtnCenterCenter.Name = "BtnCenterCenter"
        Me.BtnCenterCenter.Size = New System.Drawing.Size(48, 16)
        Me.BtnCenterCenter.TabIndex = 4
        '
        'BtnCenterLeft
        '
        Me.BtnCenterLeft.Location = New System.Drawing.Point(0, 24)
        Me.BtnCenterLeft.Name = "BtnCenterLeft"
        Me.BtnCenterLeft.Size = New System.Drawing.Size(48, 16)
        Me.BtnCenterLeft.TabIndex = 3
        '
        'BtnBottomRight
        '
        Me.BtnBottomRight.Location = New System.Drawing.Point(112, 48)
        Me.BtnBottomRight.Name = "BtnBottomRight"
        Me.BtnBottomRight.Size = New System.Drawing.Size(48, 16)
        Me.BtnBottomRight.TabIndex = 8
        '
        'BtnBottomCenter
        '
        Me.BtnBottomCenter.Location = New System.Drawing.Point(56, 48)
        Me.BtnBottomCenter.Name = "BtnBottomCenter"
        Me.BtnBottomCenter.Size = New System.Drawing.Size(48, 16)
        Me.BtnBottomCenter.TabIndex = 7
        '
        'BtnBottomLeft
        '
        Me.BtnBottomLeft.Location = New System.Drawing.Point(0, 48)
        Me.BtnBottomLeft.Name = "BtnBottomLeft"
        Me.BtnBottomLeft.Size = New System.Drawing.Size(48, 16)
        Me.BtnBottomLeft.TabIndex = 6
        '
        'RDAlignmentCtl
        '
        Me.Controls.Add(Me.BtnBottomRight)
        Me.Controls.Add(Me.BtnBottomCenter)
        Me.Controls.Add(Me.BtnBottomLeft)
        Me.Controls.Add(Me.BtnCenterRight)
        Me.Controls.Add(Me.BtnCenterCenter)
        Me.Controls.Add(Me.BtnCenterLeft)
        Me.Controls.Add(Me.BtnTopRight)
        Me.Controls.Add(Me.BtnTopCenter)
        Me.Controls.Add(Me.BtnTopLeft)
        Me.Name = "RDAlignmentCtl"
        Me.Size = New System.Drawing.Size(160, 64)
        Me.ResumeLayout(False)

    End Sub

End Class
