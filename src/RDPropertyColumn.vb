' Edits a report column's width in a property panel. Initialize fills the labels, the position
' range and the width, which it takes from the column's cell at index 1. InitializingJustNow is
' set during this, so the ValueChanged handler ignores these assignments. Afterwards each user
' change of the width sets the column's Width and reports a column-width redraw for the column's
' block, passing the command object from SetWidthCommand.
Imports Syncfusion.Windows.Forms.Tools

Partial Public Class RDPropertyColumn
    Inherits RDPropertyRDbElement

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

#End Region

#Region "Own Initialize"

    Public Overrides Sub Initialize(ByVal iRDbElement As IRD_Element)
        InitializingJustNow = True
        InitializeBase(iRDbElement)
        lblWidth.Text = RDCommon.GetTextFromBW("405", "Width", "", "", "", "")
        grpColumn.Text = RDCommon.GetTextFromBW("016", "Column", "", "", "", "")

        Dim lColumn As RDColumn = CType(iRDbElement, RDColumn)
        Dim lCell As RDCell = RDReportCommon.cRDCell(CType(lColumn.GetChildCollection, RDCells)(1))

        numPosition.Maximum = lColumn.GetCorrespondingBlock.GetCols

        numWidth.Value = lCell.Width
        numWidth.Increment = 1
        ' Minimum is set after Value while InitializingJustNow is still True, so any change of
        ' Value this causes does not reach the handler.
        numWidth.Minimum = 1
        InitializingJustNow = False
    End Sub

#End Region

#Region "Change Events"


    Private Sub numWidth_ValueChanged1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numWidth.ValueChanged
        If InitializingJustNow Then Exit Sub
        Dim lCommand As RDCommandObject = CType(pRDbElement, RDColumn).SetWidthCommand(CInt(Me.numWidth.Value))
        CType(pRDbElement, RDColumn).Width = CInt(Me.numWidth.Value)
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.rdmColumnWidthChange, Me.pRDbElement.GetCorrespondingBlock, lCommand)
    End Sub

#End Region

End Class
