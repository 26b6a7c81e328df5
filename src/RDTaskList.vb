' User control whose only code is an empty click handler.
Partial Public Class RDTaskList
    Inherits System.Windows.Forms.UserControl

    Private Sub GridListControl1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
