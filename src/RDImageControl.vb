''' <summary>
''' Shows the image of one cell component.
''' </summary>
Partial Public Class RDImageControl

    'Erzeugung
    Public Sub New(ByVal irdcellComponent As RDCellComponent)

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()
        ' Replaces the designer image. The picture box stretches it over the whole control.
        PictureBox1.Image = irdcellComponent.Image

    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click

    End Sub

End Class
