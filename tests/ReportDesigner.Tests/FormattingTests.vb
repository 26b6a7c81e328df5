Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports dramevel.bi.et.common.appl

''' <summary>Jobs 57-65: formatting cells, rows, columns, blocks and selections.</summary>
<TestFixture>
Public Class FormattingTests

#Region "Helpers"

    ''' <summary>Starts the designer offline on a fresh copy of the sample data and runs iBody in its window.</summary>
    Private Shared Sub Offline(ByVal iBody As Action(Of RDfMain))
        ' Every job runs offline on a new copy of the sample store.
        NewStore()
        RunDesigner(Sub(d) d.Run(True), iBody)
    End Sub

    ''' <summary>A control or bar item of a window or control, by its field name.</summary>
    Private Shared Function Part(ByVal iOwner As Object, ByVal iName As String) As Object
        ' Unlike Friendly in the data provider tests, only properties are searched; a missing name
        ' makes GetProperty return Nothing and the GetValue call throw.
        Return iOwner.GetType.GetProperty(iName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(iOwner, Nothing)
    End Function

    Private Shared Function Item(ByVal f As RDfMain, ByVal iName As String) As BarItem
        ' The cast throws if the member is not a bar item.
        Return CType(Part(f, iName), BarItem)
    End Function

    Private Shared Function Ctl(ByVal f As RDfMain) As RDControl
        Return CType(Part(f, "RDControl"), RDControl)
    End Function

    Private Shared Function FindGrid(ByVal iParent As Control) As RDGrid
        ' The search is depth-first in control order and returns the first RDGrid found, or
        ' Nothing if there is none.
        For Each lChild As Control In iParent.Controls
            If TypeOf lChild Is RDGrid Then Return CType(lChild, RDGrid)
            Dim lFound As RDGrid = FindGrid(lChild)
            If lFound IsNot Nothing Then Return lFound
        Next
        Return Nothing
    End Function

    Private Shared Function Find(Of T As Control)(ByVal iParent As Control, ByVal iName As String) As T
        ' The (0) index throws when no control of that name exists at any depth.
        Return CType(iParent.Controls.Find(iName, True)(0), T)
    End Function

    ''' <summary>A point inside grid cell (r, c), in the grid's client coordinates.</summary>
    Private Shared Function PointOf(ByVal iGrid As GridControl, ByVal r As Integer, ByVal c As Integer) As Point
        Dim lRow, lCol As Integer
        ' The client area is sampled from (1,1) in steps of 4 px across and 2 px down, asking
        ' PointToRowCol which cell each sample falls in.
        For y As Integer = 1 To iGrid.Height Step 2
            For x As Integer = 1 To iGrid.Width Step 4
                ' The first sample inside the wanted cell is moved by (2,1) toward the middle of
                ' the step; e.g. a hit at (41,9) returns (43,10).
                If iGrid.PointToRowCol(New Point(x, y), lRow, lCol) AndAlso lRow = r AndAlso lCol = c Then Return New Point(x + 2, y + 1)
            Next
        Next
        ' A cell scrolled out of the client area is never hit, so the loops end here.
        Throw New Exception("cell not shown: " & r & "," & c)
    End Function

    ''' <summary>Presses and releases a mouse button over a grid cell as the user does.</summary>
    Private Shared Sub MouseClick(ByVal iGrid As GridControl, ByVal r As Integer, ByVal c As Integer, Optional ByVal iButton As MouseButtons = MouseButtons.Left)
        Dim lPoint As Point = PointOf(iGrid, r, c)
        Dim lArgs As New MouseEventArgs(iButton, 1, lPoint.X, lPoint.Y, 0)
        For Each lName As String In New String() {"OnMouseDown", "OnMouseUp"}
            ' OnMouseDown and OnMouseUp are protected members of Control, so they are invoked
            ' through reflection on the grid with the same arguments, skipping window messages.
            GetType(Control).GetMethod(lName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(iGrid, New Object() {lArgs})
        Next
        Settle()
    End Sub

    ''' <summary>Selects grid cells (0 = row or column header); iAdd keeps the earlier ranges, as Ctrl does.</summary>
    Private Shared Function SelectRange(ByVal f As RDfMain, ByVal t As Integer, ByVal l As Integer, ByVal b As Integer, ByVal r As Integer, Optional ByVal iAdd As Boolean = False) As RDSelection
        Dim lGrid As GridControl = FindGrid(f).GridControl1
        ' Without iAdd the earlier ranges are dropped; row or column 0 selects whole rows or
        ' columns, e.g. (0,3,3,3) is column 3 and (2,0,2,5) is row 2.
        If Not iAdd Then lGrid.Selections.Clear()
        ' The current cell is moved to the top-left corner without starting an editor before the
        ' range is selected.
        lGrid.CurrentCell.SetCurrentCellNoActivate(t, l)
        lGrid.Selections.SelectRange(GridRangeInfo.Cells(t, l, b, r), True)
        ' Settle lets the selection events reach the main document, so CurrentSelection describes
        ' the new range.
        Settle()
        Return Ctl(f).MainDocument.CurrentSelection
    End Function

    Private Shared Function Cell(ByVal f As RDfMain, ByVal r As Integer, ByVal c As Integer) As RDCell
        ' The grid row is mapped to its RDRow, and cell c is taken from that row's cells.
        Return RDReportCommon.cRDCell(RDReportCommon.cRDRow(FindGrid(f).Rows(r)).getCells.Item(c))
    End Function

    Private Shared Function CellStyle(ByVal f As RDfMain, ByVal r As Integer, ByVal c As Integer) As RDCellStyle
        ' VisibleFormat is the format shown on screen, which MergedVisibleAndToolbarFormats shows
        ' is not the merged one.
        Return Cell(f, r, c).VisibleFormat.CellStyle
    End Function

    ''' <summary>The text style shown in a cell: that of its first field, else the cell's own.</summary>
    Private Shared Function TextStyle(ByVal f As RDfMain, ByVal r As Integer, ByVal c As Integer) As RDTextStyle
        ' A cell without components answers with its own style; otherwise the field's style is
        ' returned even when the cell's own style differs.
        If Cell(f, r, c).Components.Count = 0 Then Return Cell(f, r, c).VisibleFormat.TextStyle
        Return CType(Cell(f, r, c).Components(1), RDCellComponent).VisibleFormat.TextStyle
    End Function

    ''' <summary>The background of a cell as the grid shows it (a corner of the cell's picture).</summary>
    Private Shared Function ShownColor(ByVal f As RDfMain, ByVal r As Integer, ByVal c As Integer) As Color
        ' Each grid cell hosts a control whose first child is a PictureBox holding the cell's
        ' picture.
        Dim lPicture As Bitmap = CType(CType(FindGrid(f).GridControl1.Item(r, c).Control.Controls(0), PictureBox).Image, Bitmap)
        ' The pixel is read 3 px from the right edge and 2 px from the top.
        Return lPicture.GetPixel(lPicture.Width - 3, 2)
    End Function

    Private Shared Function GridMenu(ByVal f As RDfMain) As PopupMenu
        ' GetXPContextMenu builds the grid's menu for the current selection, so a range is
        ' selected before it is read.
        Return Ctl(f).GetXPContextMenu(FindGrid(f).GridControl1)
    End Function

    ''' <summary>The item of a context menu reached through its submenus, e.g. "Cell Format", "Background".</summary>
    Private Shared Function MenuItem(ByVal iMenu As PopupMenu, ByVal ParamArray iPath() As String) As BarItem
        Dim lItems As BarItems = iMenu.ParentBarItem.Items
        Dim lFound As BarItem = Nothing
        ' Each path step matches by prefix and takes the first match, e.g. "Cell Format", "Outer
        ' Borders", "Left".
        For Each lText As String In iPath
            lFound = Nothing
            For Each lItem As BarItem In lItems
                If lItem.Text.StartsWith(lText) Then lFound = lItem : Exit For
            Next
            If lFound Is Nothing Then Throw New Exception("no menu item " & lText)
            ' A parent item switches the search to its submenu; a plain item leaves the list
            ' unchanged, so it is meant to be the last step.
            If TypeOf lFound Is ParentBarItem Then lItems = CType(lFound, ParentBarItem).Items
        Next
        Return lFound
    End Function

    ''' <summary>Picks a colour in the next colour dialog (empty cancels it) and clicks the item.</summary>
    Private Shared Sub PickColor(ByVal iItem As BarItem, ByVal iColor As String)
        ' The colour dialog opened by the click reads its answer from InputString.
        Log.Trace.Unit.InputString = iColor
        iItem.PerformClick()
        ' The input is cleared afterward so that a later colour dialog gets an empty answer and is
        ' cancelled instead of reusing this colour.
        Log.Trace.Unit.InputString = ""
        Settle()
    End Sub

    ''' <summary>Runs iBody on the next dialog of type T that shows (modal dialogs block the caller).</summary>
    Private Shared Sub WhenShown(Of T As Form)(ByVal iBody As Action(Of T))
        Dim lTimer As New System.Windows.Forms.Timer With {.Interval = 100}
        ' The timer must be started before the click that opens the dialog; its ticks run on the
        ' message loop while that click waits.
        AddHandler lTimer.Tick, Sub()
                                    For Each lForm As Form In System.Windows.Forms.Application.OpenForms
                                        If TypeOf lForm Is T AndAlso lForm.Visible Then
                                            ' Disposing the timer on the first match makes the
                                            ' helper one-shot.
                                            lTimer.Dispose()
                                            Try
                                                iBody(CType(lForm, T))
                                            Finally
                                                ' A dialog still open after the body, for example
                                                ' after a rejected value, is closed here so that the
                                                ' blocked click returns.
                                                If lForm.Visible Then lForm.Close()
                                            End Try
                                            Exit For
                                        End If
                                    Next
                                End Sub
        lTimer.Start()
    End Sub

    Private Shared Function Catalogue(ByVal f As RDfMain) As GridControl
        ' sgrdFormat is the format catalogue grid of the control.
        Return CType(Part(Ctl(f), "sgrdFormat"), GridControl)
    End Function

    ''' <summary>
    ''' The catalogue rows showing a format, in order. In unit-test mode the catalogue lists are
    ''' rebuilt while events are suppressed, so its grid is redrawn here as the formats thread does.
    ''' </summary>
    Private Shared Function CatalogueFormats(ByVal f As RDfMain) As List(Of RDFormat)
        ' UpdateFormats runs first so that the rows read below match the current formats.
        Ctl(f).UpdateFormats()
        Dim lResult As New List(Of RDFormat)
        For r As Integer = 1 To Catalogue(f).RowCount
            ' Only rows whose column 4 Tag is an RDFormat count, so group header rows are skipped
            ' and a collapsed group adds nothing.
            If TypeOf Catalogue(f).Item(r, 4).Tag Is RDFormat Then lResult.Add(CType(Catalogue(f).Item(r, 4).Tag, RDFormat))
        Next
        Return lResult
    End Function

#End Region

#Region "Jobs"

    <Test>
    Public Sub FontFamilyAndSizeFromTheToolbarCombos()
        Offline(Sub(f)
            Dim lFont As ComboBoxBarItem = CType(Item(f, "cmdFont"), ComboBoxBarItem)
            Dim lSize As ComboBoxBarItem = CType(Item(f, "cmdFontSize"), ComboBoxBarItem)
            ' Row 2, columns 1 and 2 get Courier New at size 12; column 3 is outside the
            ' selection.
            SelectRange(f, 2, 1, 2, 2)
            lFont.TextBoxValue = "Courier New"
            Click(lFont)
            lSize.TextBoxValue = "12"
            Click(lSize)
            ' Column 4 with its header row gets Verdana; "abc" is not a number, so the size stays
            ' 10.
            SelectRange(f, 0, 4, 3, 4)
            lFont.TextBoxValue = "Verdana"
            Click(lFont)
            lSize.TextBoxValue = "abc"
            Click(lSize)
            Assert.AreEqual("Courier New", TextStyle(f, 2, 1).FontFamily)
            Assert.AreEqual(12, TextStyle(f, 2, 2).FontSize)
            Assert.AreEqual("Arial", TextStyle(f, 2, 3).FontFamily)
            Assert.AreEqual("Verdana", TextStyle(f, 1, 4).FontFamily)
            Assert.AreEqual("Verdana", TextStyle(f, 3, 4).FontFamily)
            Assert.AreEqual(10, TextStyle(f, 3, 4).FontSize, "a size that is no number is ignored")
            ' A font typed into the combo box is added to its choice list.
            Assert.IsTrue(lFont.ChoiceList.Contains("Verdana"), "a typed font joins the list")
        End Sub)
    End Sub

    <Test>
    Public Sub BoldAndItalicToggleOnRowsAndCells()
        Offline(Sub(f)
            ' Column 0 selects the whole of row 2, so all five cells become bold and italic.
            SelectRange(f, 2, 0, 2, 5)
            Click(Item(f, "cmdBold"))
            Click(Item(f, "cmdItalic"))
            ' The footer cell is already bold, so the toolbar button shows as checked, and
            ' clicking it makes this one cell normal while (3,3) stays bold.
            SelectRange(f, 3, 1, 3, 1)
            Assert.IsTrue(Item(f, "cmdBold").Checked, "the footer is bold")
            Click(Item(f, "cmdBold"))
            For c As Integer = 1 To 5
                Assert.AreEqual(RDTextStyle.eFontWeight.Bold, TextStyle(f, 2, c).FontWeight)
                Assert.AreEqual(RDTextStyle.eFontStyle.Italic, TextStyle(f, 2, c).FontStyle)
            Next
            Assert.AreEqual(RDTextStyle.eFontWeight.Normal, TextStyle(f, 3, 1).FontWeight)
            Assert.AreEqual(RDTextStyle.eFontWeight.Bold, TextStyle(f, 3, 3).FontWeight)
        End Sub)
    End Sub

    <Test>
    Public Sub AlignmentOnAColumnAndANonContiguousSelection()
        Offline(Sub(f)
            ' Column 3 from the header down, so rows 1 to 3 of that column take right and bottom
            ' alignment.
            SelectRange(f, 0, 3, 3, 3)
            Click(Item(f, "cmdAlignRight"))
            Click(Item(f, "cmdAlignBottom"))
            SelectRange(f, 1, 1, 1, 1)
            ' Adding a second range with iAdd makes the selection non-contiguous; its merged
            ' format has a cell style, so alignment applies to both cells.
            Dim lSelection As RDSelection = SelectRange(f, 3, 5, 3, 5, True)
            Assert.AreEqual(RDSelection.myType.NonContiguous, lSelection.Type)
            Assert.IsTrue(lSelection.Format.HasCellStyle, "the ranges' formats merged")
            Click(Item(f, "cmdAlignCenter"))
            Click(Item(f, "cmdAlignTop"))
            ' a field has no cell format: alignment is not offered for it
            RDGridGlobals.RaiseEventComponentClicked(Cell(f, 2, 2).Components(1))
            Settle()
            Click(Item(f, "cmdAlignLeft"))
            For r As Integer = 1 To 3
                Assert.AreEqual(RDCellStyle.eHAlignVal.Right, CellStyle(f, r, 3).HorizontalAlign)
                Assert.AreEqual(RDCellStyle.eVAlignVal.Bottom, CellStyle(f, r, 3).VerticalAlign)
            Next
            Assert.AreEqual(RDCellStyle.eHAlignVal.Center, CellStyle(f, 1, 1).HorizontalAlign)
            Assert.AreEqual(RDCellStyle.eVAlignVal.Top, CellStyle(f, 3, 5).VerticalAlign)
            ' Cell (2,5) lies outside every selection and keeps Middle.
            Assert.AreEqual(RDCellStyle.eVAlignVal.Middle, CellStyle(f, 2, 5).VerticalAlign)
            Assert.AreEqual(RDCellStyle.eHAlignVal.BeginOfLine, CellStyle(f, 2, 2).HorizontalAlign)
        End Sub)
    End Sub

    <Test>
    Public Sub ColoursFromTheDialogsRepaintTheToolbarSwatch()
        Offline(Sub(f)
            SelectRange(f, 2, 2, 2, 2)
            ' Cell (2,2) is filled red; the next selection, rows 1 and 2 by columns 1 to 3, gets
            ' blue text.
            PickColor(Item(f, "cmdFillColor"), "#FF0000")
            SelectRange(f, 1, 1, 2, 3)
            PickColor(Item(f, "cmdFontColor"), "#0000FF")
            ' The newest entry at index 0 of the undo list names the text colour operation.
            Assert.AreEqual("Text Color", CType(RDUndoFrameWork.UndoList(0), RDCommandObject).Operation)
            ' An empty input cancels the fill dialog, so (2,1) keeps its colour.
            PickColor(Item(f, "cmdFillColor"), "")
            SelectRange(f, 3, 0, 3, 5)
            ' Row 3 gets a green text background through the context menu, which reads as Lime in
            ' the assertion.
            PickColor(MenuItem(GridMenu(f), "Text Format", "Text Background"), "#00FF00")
            ' a field has no cell background: the command is not offered
            RDGridGlobals.RaiseEventComponentClicked(Cell(f, 2, 3).Components(1))
            Settle()
            PickColor(Item(f, "cmdFillColor"), "#FFFF00")
            ' Reselecting (2,2) makes the toolbar swatch show that cell's fill; its bottom-centre
            ' pixel is compared with red.
            SelectRange(f, 2, 2, 2, 2)
            Dim lSwatch As New Bitmap(RDCommon.GlobalImageList.Images(Item(f, "cmdFillColor").ImageIndex))
            Assert.AreEqual(Color.Red.ToArgb, lSwatch.GetPixel(lSwatch.Width \ 2, lSwatch.Height - 1).ToArgb)
            Assert.AreEqual(Color.Red.ToArgb, CellStyle(f, 2, 2).BackgroundColor.ToArgb)
            Assert.AreNotEqual(Color.Red.ToArgb, CellStyle(f, 2, 1).BackgroundColor.ToArgb, "a cancelled dialog changes nothing")
            Assert.AreNotEqual(Color.Yellow.ToArgb, CellStyle(f, 2, 3).BackgroundColor.ToArgb)
            Assert.AreEqual(Color.Blue.ToArgb, TextStyle(f, 2, 3).TextColor.ToArgb)
            Assert.AreEqual(Color.Blue.ToArgb, TextStyle(f, 1, 1).TextColor.ToArgb)
            Assert.AreEqual(Color.Lime.ToArgb, TextStyle(f, 3, 4).BackgroundColor.ToArgb)
        End Sub)
    End Sub

    <Test>
    Public Sub BordersFromTheMenuTheDropDownAndTheContextMenu()
        Offline(Sub(f)
            ' The selection is rows 1 and 2 by columns 2 and 3; All draws only the outer edge, so
            ' (1,2) keeps no right border.
            SelectRange(f, 1, 2, 2, 3)
            Click(Item(f, "cmdBorderAll"))
            Assert.AreEqual(RDCellStyle.eBorderStyle.Solid, CellStyle(f, 1, 2).BorderStyleTop)
            Assert.AreEqual(RDCellStyle.eBorderStyle.Solid, CellStyle(f, 2, 3).BorderStyleTrail)
            Assert.AreEqual(RDCellStyle.eBorderStyle.None, CellStyle(f, 1, 2).BorderStyleTrail, "inner sides stay free")
            Click(Item(f, "cmdBorderNone"))
            Assert.AreEqual(RDCellStyle.eBorderStyle.None, CellStyle(f, 1, 2).BorderStyleTop)
            ' the toolbar drop-down on the block
            SelectRange(f, 0, 0, 3, 5)
            ' The drop-down's private Selected handler is invoked through reflection with the bar
            ' item as sender, as the toolbar event would pass it.
            GetType(RDfMain).GetMethod("DropDownBorder_Selected", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, New Object() {Item(f, "cmdBorders"), EventArgs.Empty})
            ' BorderBottom on the whole block puts a line under row 3 only, and row 2 stays
            ' without one.
            Find(Of Button)(CType(Item(f, "cmdBorders"), DropDownBarItem).PopupControlContainer, "BorderBottom").PerformClick()
            Settle()
            ' the context menu of a column
            SelectRange(f, 0, 5, 3, 5)
            ' Outer Borders Left on column 5 gives every row of that column a leading border.
            MenuItem(GridMenu(f), "Cell Format", "Outer Borders", "Left").PerformClick()
            Settle()
            For c As Integer = 1 To 5
                Assert.AreEqual(RDCellStyle.eBorderStyle.Solid, CellStyle(f, 3, c).BorderStyleBottom)
                Assert.AreEqual(RDCellStyle.eBorderStyle.None, CellStyle(f, 2, c).BorderStyleBottom)
            Next
            For r As Integer = 1 To 3
                Assert.AreEqual(RDCellStyle.eBorderStyle.Solid, CellStyle(f, r, 5).BorderStyleLead)
            Next
        End Sub)
    End Sub

    <Test>
    Public Sub EditFormatDialogAppliesEveryTabToTheSelection()
        Offline(Sub(f)
            ' Rows 2 and 3 by columns 1 and 2 receive every tab's settings, and cell (2,3) next to
            ' them must stay unchanged.
            SelectRange(f, 2, 1, 3, 2)
            WhenShown(Of RDbFormatDialogForm)(
                Sub(dlg)
                    Dim lTabs As TabControl = Find(Of TabControl)(dlg, "tabPage")
                    ' Index 2 sets Center, and the colour button reads Lime from InputString.
                    Find(Of ComboBox)(dlg, "cmbHorizontalAlignment").SelectedIndex = 2
                    Log.Trace.Unit.InputString = "#00FF00"
                    Find(Of Button)(dlg, "btnCellBackgroundColorSelect").PerformClick()
                    lTabs.SelectedTab = Find(Of TabPage)(dlg, "tabText")
                    Log.Trace.Unit.InputString = "#0000FF"
                    Find(Of Button)(dlg, "btnFontForegroundColorSelect").PerformClick()
                    Log.Trace.Unit.InputString = ""
                    ' Index 3 of the text style list gives bold italic, as the loop asserts.
                    Find(Of ListBox)(dlg, "lstTextStyle").SelectedIndex = 3
                    Find(Of ListBox)(dlg, "lstTextSize").SelectedItem = "14"
                    lTabs.SelectedTab = Find(Of TabPage)(dlg, "tabBorderSelect")
                    ' Top plus the horizontal inner line puts a line under (2,2), the upper cell,
                    ' but none under the bottom row (3,2).
                    Find(Of CheckBox)(dlg, "btnBorderVisibilityTop").Checked = True
                    Find(Of CheckBox)(dlg, "btnBorderVisibilityHorizontal").Checked = True
                    ' A lead padding of 2 is set inside; cell (2,3) outside keeps 6.
                    Find(Of ComboBox)(dlg, "cmbPaddingSelectLeft").Text = "2"
                    Find(Of Button)(dlg, "btnOK").PerformClick()
                End Sub)
            Click(Item(f, "cmdEditFormat"))
            ' a row: Apply, then a padding out of range keeps the dialog open, Cancel leaves
            SelectRange(f, 1, 0, 1, 5)
            ' These values are written inside the dialog callback and asserted only after the
            ' dialog has closed.
            Dim lSaid As String = "", lOpen As Boolean
            WhenShown(Of RDbFormatDialogForm)(
                Sub(dlg)
                    Find(Of ComboBox)(dlg, "cmbVerticalAlignment").SelectedIndex = 2
                    Find(Of ComboBox)(dlg, "cmbBorderStyleAll").SelectedIndex = 2
                    Find(Of ComboBox)(dlg, "cmbBorderWidthAll").Text = "2"
                    ' Apply commits bottom alignment and a dashed border of width 2 without
                    ' closing the dialog.
                    Find(Of Button)(dlg, "btnApply").PerformClick()
                    Find(Of ComboBox)(dlg, "cmbVerticalAlignment").SelectedIndex = 1
                    ' A top padding of -3 is refused with "Value must be an integer", the dialog
                    ' stays open, and Cancel then closes it keeping what Apply wrote.
                    Find(Of ComboBox)(dlg, "cmbPaddingSelectTop").Text = "-3"
                    Find(Of Button)(dlg, "btnOK").PerformClick()
                    lSaid = Log.Trace.Unit.SomethingToSay
                    lOpen = dlg.Visible
                    Find(Of Button)(dlg, "btnCancel").PerformClick()
                End Sub)
            Click(Item(f, "cmdEditFormat"))
            For Each lCell As Integer() In New Integer()() {New Integer() {2, 1}, New Integer() {3, 2}}
                Assert.AreEqual(RDCellStyle.eHAlignVal.Center, CellStyle(f, lCell(0), lCell(1)).HorizontalAlign)
                Assert.AreEqual(Color.Lime.ToArgb, CellStyle(f, lCell(0), lCell(1)).BackgroundColor.ToArgb)
                Assert.AreEqual(Color.Blue.ToArgb, TextStyle(f, lCell(0), lCell(1)).TextColor.ToArgb)
                Assert.AreEqual(RDTextStyle.eFontWeight.Bold, TextStyle(f, lCell(0), lCell(1)).FontWeight)
                Assert.AreEqual(RDTextStyle.eFontStyle.Italic, TextStyle(f, lCell(0), lCell(1)).FontStyle)
                Assert.AreEqual(14, TextStyle(f, lCell(0), lCell(1)).FontSize)
                Assert.AreEqual(2, CellStyle(f, lCell(0), lCell(1)).PaddingLead)
            Next
            Assert.AreEqual(RDCellStyle.eBorderStyle.Solid, CellStyle(f, 2, 2).BorderStyleTop)
            Assert.AreEqual(RDCellStyle.eBorderStyle.Solid, CellStyle(f, 2, 2).BorderStyleBottom, "internal line")
            Assert.AreEqual(RDCellStyle.eBorderStyle.None, CellStyle(f, 3, 2).BorderStyleBottom)
            Assert.AreEqual(RDCellStyle.eBorderStyle.None, CellStyle(f, 2, 3).BorderStyleBottom, "outside the selection")
            Assert.AreEqual(6, CellStyle(f, 2, 3).PaddingLead)
            StringAssert.Contains("Value must be an integer", lSaid)
            Assert.IsTrue(lOpen, "a padding out of range keeps the dialog open")
            Assert.AreEqual(RDCellStyle.eVAlignVal.Bottom, CellStyle(f, 1, 4).VerticalAlign, "applied, then cancelled")
            ' The top padding stays 3 instead of taking -3.
            Assert.AreEqual(3, CellStyle(f, 1, 4).PaddingTop)
            Assert.AreEqual(RDCellStyle.eBorderStyle.Dashed, CellStyle(f, 1, 4).BorderStyleBottom)
            Assert.AreEqual(2, CellStyle(f, 1, 4).BorderWidthTop)
            ' On a row, All draws the lead of the first cell (1,1) but not of (1,4) inside the
            ' row.
            Assert.AreEqual(RDCellStyle.eBorderStyle.Dashed, CellStyle(f, 1, 1).BorderStyleLead)
            Assert.AreEqual(RDCellStyle.eBorderStyle.None, CellStyle(f, 1, 4).BorderStyleLead, "a row's inner sides keep their lines")
        End Sub)
    End Sub

    <Test>
    Public Sub CellAndTextFormatSubmenusOfTheContextMenus()
        Offline(Sub(f)
            ' a field: its menu offers its cell's format and its own text format
            Dim lField As RDCellComponent = CType(Cell(f, 2, 3).Components(1), RDCellComponent)
            PickColor(MenuItem(lField.getContextMenu, "Cell Format", "Background"), "#FF0000")
            ' Size 14 reaches only this field; its neighbour (2,4) keeps 10.
            MenuItem(lField.getContextMenu, "Text Format", "Size", "14").PerformClick()
            ' a cell, a row and the block
            SelectRange(f, 1, 2, 1, 2)
            MenuItem(GridMenu(f), "Cell Format", "Horizontal", "End Of Line").PerformClick()
            SelectRange(f, 3, 0, 3, 5)
            MenuItem(GridMenu(f), "Cell Format", "Vertical", "Bottom").PerformClick()
            ' The footer row is selected, so after Word Wrapping its cells do not wrap.
            MenuItem(GridMenu(f), "Text Format", "Word Wrapping").PerformClick()
            SelectRange(f, 0, 0, 3, 5)
            ' Italic on the whole block reaches both the header and the detail cells.
            MenuItem(GridMenu(f), "Text Format", "Italic").PerformClick()
            Settle()
            Assert.AreEqual(Color.Red.ToArgb, CellStyle(f, 2, 3).BackgroundColor.ToArgb)
            Assert.AreEqual(14, TextStyle(f, 2, 3).FontSize)
            Assert.AreEqual(10, TextStyle(f, 2, 4).FontSize)
            Assert.AreEqual(RDCellStyle.eHAlignVal.EndOfLine, CellStyle(f, 1, 2).HorizontalAlign)
            Assert.AreEqual(RDCellStyle.eVAlignVal.Bottom, CellStyle(f, 3, 5).VerticalAlign)
            Assert.IsFalse(TextStyle(f, 3, 5).Wrapping)
            Assert.AreEqual(RDTextStyle.eFontStyle.Italic, TextStyle(f, 1, 1).FontStyle)
            Assert.AreEqual(RDTextStyle.eFontStyle.Italic, TextStyle(f, 2, 5).FontStyle)
        End Sub)
    End Sub

    <Test>
    Public Sub FormatCatalogueListsDragsAndEditsFormats()
        Offline(Sub(f)
            SelectRange(f, 2, 3, 2, 4)
            Click(Item(f, "cmdBold"))
            ' The private catalogue list is read through reflection; one bold command brings it to
            ' four entries.
            Dim lListed As SortedList = CType(GetType(RDControl).GetField("mHashtableForMergedFormats", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Ctl(f)), SortedList)
            Assert.AreEqual(4, lListed.Count, "a toolbar command refreshes the catalogue")
            Dim lFormats As List(Of RDFormat) = CatalogueFormats(f)
            Assert.AreEqual(4, lFormats.Count, "three defaults and the new specific format")
            ' Index 3 is the bold format that follows the three defaults.
            Dim lSpecific As RDFormat = lFormats(3)
            Assert.AreEqual(RDTextStyle.eFontWeight.Bold, lSpecific.FontWeight)
            ' collapse and expand "Specific" (row 5) and "Defaults" (row 1)
            MouseClick(Catalogue(f), 5, 2)
            Assert.AreEqual(3, CatalogueFormats(f).Count)
            MouseClick(Catalogue(f), 1, 2)
            Assert.AreEqual(0, CatalogueFormats(f).Count)
            MouseClick(Catalogue(f), 1, 2)
            ' With Defaults collapsed the Specific header moves to row 2, so it is expanded there.
            MouseClick(Catalogue(f), 2, 2)
            ' The format is read again after the groups are expanded.
            lSpecific = CatalogueFormats(f)(3)
            ' drag the bold format onto a cell, a row header, a column header and the corner
            Dim lGrid As RDGrid = FindGrid(f)
            For Each lTarget As Integer() In New Integer()() {New Integer() {1, 1}, New Integer() {3, 0}, New Integer() {0, 5}}
                ' DragEventArgs carries screen coordinates, so the cell point is converted with
                ' PointToScreen before the protected OnDragDrop is invoked.
                Dim lPoint As Point = lGrid.GridControl1.PointToScreen(PointOf(lGrid.GridControl1, lTarget(0), lTarget(1)))
                ' The targets are cell (1,1), the header of row 3 and the header of column 5, so
                ' the whole row and column take the format.
                Dim lArgs As New DragEventArgs(New DataObject(lSpecific), 1, lPoint.X, lPoint.Y, DragDropEffects.Copy, DragDropEffects.Copy)
                GetType(Control).GetMethod("OnDragDrop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lGrid.GridControl1, New Object() {lArgs})
                Settle()
            Next
            Assert.AreEqual(RDTextStyle.eFontWeight.Bold, TextStyle(f, 1, 1).FontWeight)
            ' The dropped format also brings the background of its source cell (2,3).
            Assert.AreEqual(CellStyle(f, 2, 3).BackgroundColor, CellStyle(f, 1, 1).BackgroundColor)
            Assert.AreEqual(RDTextStyle.eFontWeight.Bold, TextStyle(f, 2, 5).FontWeight)
            Assert.AreEqual(CellStyle(f, 2, 3).BackgroundColor, CellStyle(f, 3, 2).BackgroundColor)
            Assert.AreEqual(RDTextStyle.eFontWeight.Normal, TextStyle(f, 2, 1).FontWeight)
            ' edit the catalogue format through its menu: every cell using it changes
            CatalogueFormats(f)
            Dim lEntry As RDFormatCatalogCell = CType(Catalogue(f).Item(6, 4).Control, RDFormatCatalogCell)
            ' Changing the catalogue entry recolours every cell that uses the format, including
            ' (3,4) from the dropped row.
            PickColor(MenuItem(Ctl(f).GetXPContextMenu(lEntry), "Cell Format", "Background"), "#FF0000")
            For Each lCell As Integer() In New Integer()() {New Integer() {2, 3}, New Integer() {1, 1}, New Integer() {3, 4}}
                Assert.AreEqual(Color.Red.ToArgb, CellStyle(f, lCell(0), lCell(1)).BackgroundColor.ToArgb)
            Next
            Assert.AreNotEqual(Color.Red.ToArgb, CellStyle(f, 2, 1).BackgroundColor.ToArgb)
            Assert.AreEqual(Color.Red.ToArgb, CatalogueFormats(f)(3).BackgroundColor.ToArgb)
        End Sub)
    End Sub

    <Test>
    Public Sub SwitchThemeOfflineFromTheThemesFile()
        Offline(Sub(f)
            Dim lThemes As ComboBoxBarItem = CType(Item(f, "cmdThemes"), ComboBoxBarItem)
            ' Offline, the theme list comes from the store's themes file.
            CollectionAssert.AreEqual(New String() {"Standard", "Ocean"}, lThemes.ChoiceList)
            SelectRange(f, 2, 2, 2, 2)
            PickColor(Item(f, "cmdFillColor"), "#FF0000")
            ' Switching to Ocean replaces the default header, detail and footer colours, but the
            ' red that the user set on (2,2) stays.
            lThemes.TextBoxValue = "Ocean"
            Click(lThemes)
            Assert.AreEqual(ColorTranslator.FromHtml("#006B8F").ToArgb, CellStyle(f, 1, 1).BackgroundColor.ToArgb)
            ' ShownColor reads the grid's picture of the cell, so this checks that the grid was
            ' redrawn.
            Assert.AreEqual(ColorTranslator.FromHtml("#006B8F").ToArgb, ShownColor(f, 1, 1).ToArgb, "the grid is redrawn")
            Assert.AreEqual(Color.White.ToArgb, TextStyle(f, 1, 1).TextColor.ToArgb)
            Assert.AreEqual(ColorTranslator.FromHtml("#E0F4F9").ToArgb, CellStyle(f, 2, 1).BackgroundColor.ToArgb)
            Assert.AreEqual("Verdana", TextStyle(f, 2, 1).FontFamily)
            Assert.AreEqual(ColorTranslator.FromHtml("#CCE8F0").ToArgb, CellStyle(f, 3, 1).BackgroundColor.ToArgb)
            Assert.AreEqual(Color.Red.ToArgb, CellStyle(f, 2, 2).BackgroundColor.ToArgb, "a colour of the user stays")
            ' The catalogue's default formats take the new theme's header colour.
            Assert.IsTrue(CatalogueFormats(f).Exists(Function(x) x.BackgroundColor.ToArgb = ColorTranslator.FromHtml("#006B8F").ToArgb), "the catalogue shows the new defaults")
        End Sub)
    End Sub

    <Test>
    Public Sub SwitchThemeOnlineFromTheBackend()
        Dim lStore As String = NewStore(True)
        Dim lFile As String = Path.Combine(lStore, "BExThemes.xml")
        ' The store's themes file is edited so that Ocean becomes Sand with another colour, and
        ' the online list must reflect the edit.
        File.WriteAllText(lFile, File.ReadAllText(lFile).Replace("""Ocean""", """Sand""").Replace("#006B8F", "#C2B280"))
        RunDesigner(Sub(d) d.Run("RD_SALES_HIER", "RDSALES"), Sub(f)
            Dim lThemes As ComboBoxBarItem = CType(Item(f, "cmdThemes"), ComboBoxBarItem)
            CollectionAssert.Contains(lThemes.ChoiceList, "Sand")
            lThemes.TextBoxValue = "Sand"
            Click(lThemes)
            ' The chosen theme is kept in userSelectedTheme.
            Assert.AreEqual("Sand", RDReportCommon.userSelectedTheme.Name)
            Assert.AreEqual(ColorTranslator.FromHtml("#C2B280").ToArgb, CellStyle(f, 1, 1).BackgroundColor.ToArgb)
        End Sub)
    End Sub

#End Region

#Region "Rules"

    <Test>
    Public Sub MergedVisibleAndToolbarFormats()
        Offline(Sub(f)
            SelectRange(f, 2, 3, 2, 3)
            ' Only cell (2,3) gets a format of its own, a red fill.
            PickColor(Item(f, "cmdFillColor"), "#FF0000")
            Dim lRow As RDRow = RDReportCommon.cRDRow(FindGrid(f).Rows(2))
            ' a row has no format of its own: it shows its section's, the toolbar its first cell's
            Assert.IsNull(lRow.OwnFormat)
            ' The row shows the same background as its first cell.
            Assert.AreEqual(CellStyle(f, 2, 1).BackgroundColor, lRow.VisibleFormat.BackgroundColor)
            SelectRange(f, 2, 3, 2, 5)
            ' ToolbarFormat(False) of the range (2,3) to (2,5) reports the red of its first cell.
            Assert.AreEqual(Color.Red.ToArgb, Ctl(f).MainDocument.CurrentSelection.ToolbarFormat(False).BackgroundColor.ToArgb, "a range shows its first cell")
            ' a field shows its cell's cell style with its own text style
            Dim lField As RDCellComponent = CType(Cell(f, 2, 3).Components(1), RDCellComponent)
            Assert.AreEqual(Color.Red.ToArgb, lField.VisibleFormat.BackgroundColor.ToArgb)
            ' merging keeps only what the user set on the cell; the rest comes from its parents
            Dim lSection As IRD_Element = lRow.Parent.Parent
            lSection.OwnFormat.BackgroundColor = Color.Green
            lSection.OwnFormat.TextColor = Color.Green
            ' The merged format keeps the cell's red fill and takes the green text from the
            ' section.
            Assert.AreEqual(Color.Red.ToArgb, Cell(f, 2, 3).MergedFormat.BackgroundColor.ToArgb)
            Assert.AreEqual(Color.Green.ToArgb, Cell(f, 2, 3).MergedFormat.TextColor.ToArgb)
            ' The visible format keeps red, while its text colour does not turn green.
            Assert.AreEqual(Color.Red.ToArgb, Cell(f, 2, 3).VisibleFormat.BackgroundColor.ToArgb)
            Assert.AreNotEqual(Color.Green.ToArgb, Cell(f, 2, 3).VisibleFormat.TextColor.ToArgb, "formats are not merged on screen")
            ' a cell never formatted has no format of its own and shows its parents'
            Assert.AreEqual(Color.Green.ToArgb, Cell(f, 2, 2).VisibleFormat.BackgroundColor.ToArgb)
        End Sub)
    End Sub

    <Test>
    Public Sub BorderOrientationOfOuterAndInternalBorders()
        Offline(Sub(f)
            ' The range is rows 1 to 3 by columns 2 to 4.
            Dim lRange As RDRange = CType(SelectRange(f, 1, 2, 3, 4).RDElement, RDRange)
            ' Right maps to the trailing side of column 4, with width 2 and padding 1.
            lRange.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Right, RDCellStyle.eBorderStyle.Dotted, 2, Color.Blue, 1)
            ' The internal Top lines go only on rows 2 and 3 inside the range, dashed in red with
            ' width 3.
            lRange.ApplyInternalBorders(RDReportCommon.eBorderOrientation.Top, RDCellStyle.eBorderStyle.Dashed, 3, Color.Red, 4)
            ' Internal Left draws the leading side of column 3, while column 2, the outer edge,
            ' and column 5, outside, stay without.
            lRange.ApplyInternalBorders(RDReportCommon.eBorderOrientation.Left, RDCellStyle.eBorderStyle.Solid, 1, Color.Black, 0)
            For r As Integer = 1 To 3
                Assert.AreEqual(RDCellStyle.eBorderStyle.Dotted, CellStyle(f, r, 4).BorderStyleTrail)
                Assert.AreEqual(2, CellStyle(f, r, 4).BorderWidthTrail)
                Assert.AreEqual(1, CellStyle(f, r, 4).PaddingTrail)
                Assert.AreEqual(RDCellStyle.eBorderStyle.None, CellStyle(f, r, 3).BorderStyleTrail)
                Assert.AreEqual(RDCellStyle.eBorderStyle.None, CellStyle(f, r, 2).BorderStyleLead)
                Assert.AreEqual(RDCellStyle.eBorderStyle.Solid, CellStyle(f, r, 3).BorderStyleLead)
                Assert.AreEqual(RDCellStyle.eBorderStyle.None, CellStyle(f, r, 5).BorderStyleLead)
            Next
            Assert.AreEqual(RDCellStyle.eBorderStyle.None, CellStyle(f, 1, 3).BorderStyleTop)
            Assert.AreEqual(RDCellStyle.eBorderStyle.Dashed, CellStyle(f, 2, 3).BorderStyleTop)
            ' Color values are compared by their value.
            Assert.AreEqual(Color.Red, CellStyle(f, 3, 4).BorderColorTop)
            Assert.AreEqual(RDCellStyle.eBorderStyle.None, CellStyle(f, 2, 1).BorderStyleTop)
            Assert.AreEqual(RDCellStyle.eBorderStyle.None, CellStyle(f, 2, 5).BorderStyleTop)
            ' None on a cell style clears all four sides, All sets them
            Dim lStyle As RDCellStyle = CellStyle(f, 2, 3)
            ' SetBorder with None clears all four sides.
            lStyle.SetBorder(RDReportCommon.eBorderOrientation.None)
            Assert.AreEqual("None None None None", String.Join(" ", lStyle.BorderStyleTop, lStyle.BorderStyleBottom, lStyle.BorderStyleLead, lStyle.BorderStyleTrail))
            ' The flags write only the style: All makes all four sides dotted, while the width
            ' stays 3 from the internal Top border.
            lStyle.DefineBorder(RDReportCommon.eBorderOrientation.All, RDCellStyle.eBorderStyle.Dotted, 2, Color.Black, 0, True, False, False, False)
            Assert.AreEqual("Dotted Dotted Dotted Dotted", String.Join(" ", lStyle.BorderStyleTop, lStyle.BorderStyleBottom, lStyle.BorderStyleLead, lStyle.BorderStyleTrail))
            Assert.AreEqual(3, lStyle.BorderWidthTop, "only the flagged parts are written")
        End Sub)
    End Sub

    <Test>
    Public Sub FormatsSerializeIntoTheReportXmlAndLoadBack()
        Dim lStore As String = NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
            SelectRange(f, 2, 3, 2, 3)
            PickColor(Item(f, "cmdFillColor"), "#FF0000")
            Click(Item(f, "cmdBold"))
            Click(Item(f, "cmdBorderAll"))
            ' The report is serialized, and the cell is found by its Guid through XPath.
            Dim lDoc As XmlDocument = RDReportCommon.Controller.SerializeReport
            Dim lCell As XmlNode = lDoc.SelectSingleNode("//Cell[Guid='" & Cell(f, 2, 3).Guid & "']")
            Dim lStyle As XmlElement = CType(lCell.SelectSingleNode("CellStyle"), XmlElement)
            ' The cell's Format element refers to the Guid of its CellStyle.
            Assert.AreEqual(lStyle.SelectSingleNode("Guid").InnerText, lCell.SelectSingleNode("Format").InnerText)
            ' The style attributes use short names, bgc and bst, and DefSt points to the default
            ' detail cell style.
            Assert.AreEqual("Red", lStyle.GetAttribute("bgc"))
            Assert.AreEqual("Solid", lStyle.GetAttribute("bst"))
            Assert.AreEqual(RDReportCommon.DefaultDetailCellStyle.Guid, lStyle.SelectSingleNode("DefSt").InnerText)
            ' Alignment equal to the default style is left out, so no va attribute is written.
            Assert.IsFalse(lStyle.HasAttribute("va"), "values equal to the default style are left out")
            ' The field's text style carries the bold weight in its fw attribute.
            Assert.AreEqual("Bold", CType(lCell.SelectSingleNode("Component/TextStyle"), XmlElement).GetAttribute("fw"))
            Dim lFile As String = Path.Combine(lStore, "formats.xml")
            ' The document is saved into the store and loaded back into the designer, and Settle
            ' lets the grid rebuild.
            lDoc.Save(lFile)
            Ctl(f).loadReportFromFile(lFile)
            Settle()
            Assert.AreEqual(Color.Red.ToArgb, CellStyle(f, 2, 3).BackgroundColor.ToArgb)
            Assert.AreEqual(RDCellStyle.eBorderStyle.Solid, CellStyle(f, 2, 3).BorderStyleLead)
            Assert.AreEqual(RDTextStyle.eFontWeight.Bold, TextStyle(f, 2, 3).FontWeight)
            ' The neighbouring cell (2,2) is loaded back without the bold weight.
            Assert.AreEqual(RDTextStyle.eFontWeight.Normal, TextStyle(f, 2, 2).FontWeight)
            ' a format element carries both styles
            Dim lFormat As New RDFormat
            ' The cell's visible format is serialized and read into a new RDFormat, and their
            ' ToString forms must match.
            lFormat.Deserialize(Cell(f, 2, 3).VisibleFormat.Serialize)
            Assert.AreEqual(Cell(f, 2, 3).VisibleFormat.ToString, lFormat.ToString)
        End Sub)
    End Sub

#End Region

End Class
