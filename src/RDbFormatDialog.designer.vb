Partial Class RDbFormatDialog
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents tabBorderSelect As System.Windows.Forms.TabPage
End Class
