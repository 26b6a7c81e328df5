' A grid style built from a report cell: it stores the cell and copies the cell's visible
' background colour into BackColor.
Option Strict Off
Option Explicit On 
Imports Syncfusion.Drawing
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms.Tools
Imports dramevel.bi.et.common.appl
''' <summary>
''' The cell for the report grid
''' </summary>
Public Class RDGridCell
    Inherits Grid.GridStyleInfo
    Private pCell As RDCell
    Protected Overrides Function GetDefaultStyle() As Syncfusion.Styles.StyleInfoBase
        ' This is logged as a debug failure, and callers receive Nothing instead of a default
        ' style.
        Log.Debug.Fail("NIY", "")
        Return Nothing
    End Function
    Public Sub New(ByVal iCell As RDCell)
        MyBase.New()
        pCell = iCell
        Me.BackColor = iCell.VisibleFormat.CellStyle.BackgroundColor
    End Sub

End Class
