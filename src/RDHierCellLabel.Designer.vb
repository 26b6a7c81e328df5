Partial Public Class RDHierCellLabel
    Inherits System.Windows.Forms.UserControl

    'Die Dispose-Methode ersetzt Bereinigungscode in der vom Designer erstellten Auflistung.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Friend WithEvents pctContent As System.Windows.Forms.PictureBox
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(RDHierCellLabel))
        Me.pctContent = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'pctContent
        '
        Me.pctContent.Location = New System.Drawing.Point(0, 0)
        Me.pctContent.Name = "pctContent"
        Me.pctContent.Size = New System.Drawing.Size(160, 16)
        Me.pctContent.TabIndex = 0
        Me.pctContent.TabStop = False
        '
        'RDHierCellLabel
        '
        Me.Controls.Add(Me.pctContent)
        Me.Name = "RDHierCellLabel"
        Me.Size = New System.Drawing.Size(160, 16)
        Me.ResumeLayout(False)

    End Sub

End Class
