Imports System.Reflection
Imports dramevel.bi.et.common.appl
Imports Syncfusion.Windows.Forms.Tools
Imports Syncfusion.Windows.Forms.Tools.XPMenus

''' <summary>Clipboard, undo, views, selection, property panels, status bar, ruler, keys.</summary>
<TestFixture>
Public Class ViewAndEditTests

#Region "Helpers"
    ''' <summary>A Friend member (control, bar item, field) of the program's classes.</summary>
    Private Shared Function Friendly(ByVal iObject As Object, ByVal iName As String) As Object
        ' Instance members of any visibility, so Friend controls and private fields are both
        ' reachable.
        Dim lFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        ' A property is tried first and a field second. If neither exists, GetField returns
        ' Nothing and the GetValue call throws.
        Dim lProperty As PropertyInfo = iObject.GetType.GetProperty(iName, lFlags)
        If lProperty IsNot Nothing Then Return lProperty.GetValue(iObject, Nothing)
        Return iObject.GetType.GetField(iName, lFlags).GetValue(iObject)
    End Function

    ''' <summary>Calls a non-public method (an event handler or On... method) as its event does.</summary>
    Private Shared Sub Raise(ByVal iObject As Object, ByVal iMethod As String, ByVal ParamArray iArgs() As Object)
        Dim lType As Type = iObject.GetType
        ' Walks up from the runtime type until a type declares the method itself, so private
        ' handlers declared on a base class are found too. If no type declares it, lType ends as
        ' Nothing and the next call throws.
        While lType.GetMethod(iMethod, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly) Is Nothing
            lType = lType.BaseType
        End While
        ' MethodInfo.Invoke dispatches virtually, so an On... method found on a framework base
        ' still reaches the program's override.
        lType.GetMethod(iMethod, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly).Invoke(iObject, iArgs)
        ' Lets the work the handler queued run before the caller asserts.
        Settle(200)
    End Sub

    Private Shared Function Item(ByVal iForm As RDfMain, ByVal iName As String) As BarItem
        ' Bar items of the main window are Friend fields, reached by name through Friendly.
        Return CType(Friendly(iForm, iName), BarItem)
    End Function

    Private Shared ReadOnly Property Control() As RDControl
        Get
            ' Read on each use, so it follows the controller of whichever designer is currently
            ' running.
            Return RDReportCommon.Controller.RDControl
        End Get
    End Property

    ''' <summary>Cell iCol of row iRow of the first section (rows: 1 header, 2 detail, 3 result).</summary>
    Private Shared Function Cell(ByVal iRow As Integer, ByVal iCol As Integer) As RDCell
        ' GetByIndex(0) is the first section; GetRows and getCells take the row and column numbers
        ' as passed.
        Dim lBlock As RDBlock = CType(RDReportCommon.Report.Blocks.GetByIndex(0), RDBlock)
        Return RDReportCommon.cRDCell(RDReportCommon.cRDRow(lBlock.GetRows(iRow)).getCells(iCol))
    End Function

    ''' <summary>Selects an element as a click on its node in the report structure tree does.</summary>
    Private Shared Sub Pick(ByVal iElement As IRD_Element)
        ' Rebuilds the structure tree first so the element's node exists and is current before it
        ' is selected.
        Control.UpdateReportModelTree()
        ' Setting SelectedNode triggers the same selection handling a user's click on the node
        ' does.
        CType(Friendly(Control, "trvwReport"), RDTreeEnhanced).SelectedNode = iElement.GetTreenode
        Settle(200)
    End Sub

    ''' <summary>Clicks the entry of an element's context menu whose text starts with iText.</summary>
    Private Shared Sub ContextClick(ByVal iElement As IRD_Element, ByVal iText As String)
        ' The search covers all submenus. A prefix such as "Paste" takes the first entry in menu
        ' order whose text starts with it.
        Dim lFound As BarItem = FindItem(iElement.getContextMenu.ParentBarItem, iText)
        ' The missing text is the failure message, so a renamed entry is reported by name.
        Assert.IsNotNull(lFound, iText)
        lFound.PerformClick()
        Settle(200)
    End Sub

    Private Shared Function FindItem(ByVal iParent As ParentBarItem, ByVal iText As String) As BarItem
        For Each lItem As BarItem In iParent.Items
            ' Depth-first: an item is checked before its own submenu, and the first hit at any
            ' depth ends the search.
            If lItem.Text.StartsWith(iText) Then Return lItem
            If TypeOf lItem Is ParentBarItem Then
                Dim lFound As BarItem = FindItem(CType(lItem, ParentBarItem), iText)
                If lFound IsNot Nothing Then Return lFound
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function Texts(ByVal iCell As RDCell) As String
        Dim lTexts As New List(Of String)
        ' The components are joined in the SortedList's key order, so the result reflects their
        ' order in the cell.
        For Each lComponent As RDCellComponent In CType(iCell.GetChildCollection, SortedList).Values
            lTexts.Add(lComponent.DisplayString)
        Next
        ' An empty cell gives "", which the tests use to check that a cell was emptied.
        Return String.Join(",", lTexts)
    End Function
#End Region

#Region "Clipboard"
    <Test>
    Public Sub CopyAndPasteACellThroughTheEditMenu()
        ' Every test starts on a fresh copy of the sample data, so cell contents such as
        ' "Material.Key" are known.
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' Selected through the tree, so the Edit commands act
                                            ' on this cell.
                                            Pick(Cell(2, 1))
                                            Click(Item(f, "cmdCopy"))
                                            Pick(Cell(2, 2))
                                            Assert.IsTrue(Item(f, "cmdPaste").Enabled)
                                            Click(Item(f, "cmdPaste"))
                                            ' The source cell keeps its field after a copy.
                                            Assert.AreEqual("Material.Key", Texts(Cell(2, 1)))
                                            ' The pasted field is added after the target's own
                                            ' "Material.Text", not in its place.
                                            Assert.AreEqual("Material.Text,Material.Key", Texts(Cell(2, 2)))
                                            ' the paste redraws the grid, which empties the clipboard
                                            Assert.IsTrue(RDClipBoard.isEmpty)
                                            ' With the clipboard emptied, Paste is disabled again.
                                            Assert.IsFalse(Item(f, "cmdPaste").Enabled)
                                        End Sub)
    End Sub

    <Test>
    Public Sub CutFromTheContextMenuMovesWhereCopyKeeps()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' Cut through the cell's context menu marks the
                                            ' clipboard as holding a cut.
                                            ContextClick(Cell(2, 3), "Cut")
                                            Assert.IsTrue(RDClipBoard.IsCutMode)
                                            ContextClick(Cell(2, 5), "Paste Contents")
                                            ' The cut's source is emptied by the paste, so both
                                            ' its fields moved to (2,5) in their order.
                                            Assert.AreEqual("", Texts(Cell(2, 3)))
                                            Assert.AreEqual("Costs,Revenue", Texts(Cell(2, 5)))
                                            ContextClick(Cell(2, 4), "Copy")
                                            ' A copy replaces the cut and clears cut mode, so the
                                            ' next paste leaves its source untouched.
                                            Assert.IsFalse(RDClipBoard.IsCutMode)
                                            ContextClick(Cell(2, 3), "Paste")
                                            ' The copy's source keeps "Quantity" after the paste.
                                            Assert.AreEqual("Quantity", Texts(Cell(2, 4)))
                                            Assert.AreEqual("Quantity", Texts(Cell(2, 3)))
                                        End Sub)
    End Sub

    <Test>
    Public Sub PastingAFieldWhereTheCellRefusesItChangesNothing()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Pick(Cell(2, 1))
                                            Click(Item(f, "cmdCopy"))
                                            ' Row 1 is the header row, whose cell refuses the
                                            ' copied field.
                                            Pick(Cell(1, 2))
                                            Click(Item(f, "cmdPaste"))
                                            ' The refusal is only said on the channel. The cell
                                            ' stays empty, as the next assertion checks.
                                            StringAssert.Contains("Could not paste all fields", Log.Trace.Unit.SomethingToSay)
                                            Assert.AreEqual("", Texts(Cell(1, 2)))
                                        End Sub)
    End Sub

    <Test>
    Public Sub ACellClickKeepsTheClipboardAndAGridRedrawEmptiesIt()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Pick(Cell(2, 1))
                                            Click(Item(f, "cmdCopy"))
                                            ' what a click on the cell's picture does
                                            Cell(2, 2).RaiseEventCellSelected()
                                            Settle(200)
                                            Assert.IsFalse(RDClipBoard.isEmpty)
                                            ' A grid-mode element change is the redraw that
                                            ' empties the clipboard.
                                            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Grid, Nothing)
                                            Assert.IsTrue(RDClipBoard.isEmpty)
                                        End Sub)
    End Sub
#End Region

#Region "Undo"
    <Test>
    Public Sub UndoAndRedoAnInsertedText()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' Nothing has been done yet, so Undo starts disabled.
                                            Assert.IsFalse(Item(f, "cmdUndo").Enabled)
                                            ' the custom fields of the field catalogue list the report's texts
                                            Dim lCustomFields As Func(Of Integer) = Function() CType(Friendly(Control, "trvwFieldCatalog"), RDTree).Nodes(0).Nodes.Count
                                            Pick(Cell(1, 2))
                                            Click(Item(f, "cmdInsertText"))
                                            ' Inserting a text adds one component to the cell and
                                            ' one custom field to the catalogue; undo and redo
                                            ' must move both together.
                                            Assert.AreEqual(1, Cell(1, 2).GetChildCollection.Count)
                                            Assert.AreEqual(1, lCustomFields())
                                            Click(Item(f, "cmdUndo"))
                                            Assert.AreEqual(0, Cell(1, 2).GetChildCollection.Count)
                                            Assert.AreEqual(0, lCustomFields())
                                            ' Undo is disabled again after its only step, while
                                            ' Redo now holds it.
                                            Assert.IsFalse(Item(f, "cmdUndo").Enabled)
                                            Assert.IsTrue(Item(f, "cmdRedo").Enabled)
                                            Click(Item(f, "cmdRedo"))
                                            Assert.AreEqual(1, Cell(1, 2).GetChildCollection.Count)
                                            Assert.AreEqual(1, lCustomFields())
                                            ' Selects the new text component as a click on it
                                            ' does, so Delete removes that component and not the
                                            ' cell.
                                            RDGridGlobals.RaiseEventComponentClicked(CType(Cell(1, 2).GetChildCollection.Item(1), RDCellComponent))
                                            Settle(200)
                                            Click(Item(f, "cmdDelete"))
                                            Assert.AreEqual(0, lCustomFields())
                                            Click(Item(f, "cmdUndo"))
                                            ' Undoing the delete brings its custom field back as
                                            ' well.
                                            Assert.AreEqual(1, lCustomFields())
                                        End Sub)
    End Sub

    <Test>
    Public Sub UndoWithAnEmptyStackDoesNothing()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' Called with both lists empty: neither call throws,
                                            ' and both leave the report as it was.
                                            RDUndoFrameWork.UnDo()
                                            RDUndoFrameWork.Redo()
                                            ' The two counts are summed, so one assertion proves
                                            ' that both lists are still empty.
                                            Assert.AreEqual(0, RDUndoFrameWork.UndoList.Count + RDUndoFrameWork.RedoList.Count)
                                            Assert.AreEqual("Material.Key", Texts(Cell(2, 1)))
                                        End Sub)
    End Sub

    <Test>
    Public Sub TheUndoListUndoesTheNewestStepsFirst()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' The detail row, reached through its first cell's
                                            ' parent; its height before any change is kept in
                                            ' lHeight.
                                            Dim lRow As RDRow = RDReportCommon.cRDRow(Cell(2, 1).Parent)
                                            Dim lHeight As Integer = lRow.Height
                                            ' Column 0 of the grid is the row header; the click
                                            ' selects the row, so the panel shows its height box.
                                            GridClick(2, 0)
                                            Dim lBox As NumericUpDown = CType(PanelControl("numHeight"), NumericUpDown)
                                            ' Two separate changes of the box.
                                            lBox.Value = 40
                                            lBox.Value = 50
                                            Log.Trace.Unit.InputString = "2\below"
                                            ContextClick(lRow, "Insert Rows")
                                            Dim lRows As Integer = lRow.GetCorrespondingBlock.GetRows.Count
                                            ' The two height changes and the row insert together
                                            ' leave four entries on the undo list.
                                            Assert.AreEqual(4, RDUndoFrameWork.UndoList.Count)
                                            ' the drop-down of Undo lists the steps; releasing the mouse on the third undoes three
                                            Raise(f, "DropDownUndoRedo_Selected", Item(f, "cmdUndo"), EventArgs.Empty)
                                            Dim lList As ListBox = CType(Friendly(f, "ctlUndoListbox"), ListBox)
                                            Assert.AreEqual(4, lList.Items.Count)
                                            ' Two pixels inside the third entry (index 2), so the
                                            ' mouse-up lands on that entry and undoes the three
                                            ' newest steps.
                                            Dim lPoint As Point = lList.GetItemRectangle(2).Location + New Size(2, 2)
                                            Raise(lList, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, lPoint.X, lPoint.Y, 0))
                                            ' The three undone steps remove the two inserted rows
                                            ' and the change to 50. Only the change to 40 is left.
                                            Assert.AreEqual(lRows - 2, lRow.GetCorrespondingBlock.GetRows.Count)
                                            Assert.AreEqual(40, lRow.Height)
                                            Click(Item(f, "cmdUndo"))
                                            ' The next Undo takes back the remaining step, so the
                                            ' row returns to its starting height, and Redo sets 40
                                            ' again.
                                            Assert.AreEqual(lHeight, lRow.Height)
                                            Click(Item(f, "cmdRedo"))
                                            Assert.AreEqual(40, lRow.Height)
                                        End Sub)
    End Sub

    <Test>
    Public Sub DeletingAFieldFromACellItIsNotInChangesNothing()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' The first field of cell (2,3), which belongs to that
                                            ' cell and not to (2,4).
                                            Dim lField As RDCellComponent = CType(Cell(2, 3).GetChildCollection.Item(1), RDCellComponent)
                                            ' Asked of a cell that does not contain the field.
                                            Cell(2, 4).DeleteChild(lField)
                                            Settle(200)
                                            ' No step is recorded, the field keeps its parent, and
                                            ' it stays registered under its Guid, so nothing
                                            ' changed.
                                            Assert.AreEqual(0, RDUndoFrameWork.UndoList.Count)
                                            Assert.AreSame(Cell(2, 3), lField.Parent)
                                            Assert.IsTrue(RDReportCommon.Elements.ContainsKey(lField.Guid))
                                        End Sub)
    End Sub

    <Test>
    Public Sub ToolbarFormatsAreUndoneAndRedoneStepByStep()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Pick(Cell(2, 2))
                                            ' The alignment before any change, for the check after
                                            ' the first Undo.
                                            Dim lAlign As RDCellStyle.eHAlignVal = Cell(2, 2).VisibleFormat.HorizontalAlign
                                            Click(Item(f, "cmdBold"))
                                            Click(Item(f, "cmdAlignRight"))
                                            ' UndoList(0) is the newest step, so the alignment
                                            ' comes before the bold change.
                                            Assert.AreEqual("Horizontal Alignment", CType(RDUndoFrameWork.UndoList(0), RDCommandObject).Operation)
                                            Assert.AreEqual("not bold", CType(RDUndoFrameWork.UndoList(1), RDCommandObject).Operation)
                                            ' Each Undo reverts one step, newest first: the
                                            ' alignment goes back while the bold stays.
                                            Click(Item(f, "cmdUndo"))
                                            Assert.AreEqual(lAlign, Cell(2, 2).VisibleFormat.HorizontalAlign)
                                            Assert.AreEqual(RDTextStyle.eFontWeight.Bold, Cell(2, 2).VisibleFormat.FontWeight)
                                            Click(Item(f, "cmdUndo"))
                                            Assert.AreEqual(RDTextStyle.eFontWeight.Normal, Cell(2, 2).VisibleFormat.FontWeight)
                                            ' Two Redos reapply both steps in their original
                                            ' order.
                                            Click(Item(f, "cmdRedo"))
                                            Click(Item(f, "cmdRedo"))
                                            Assert.AreEqual(RDCellStyle.eHAlignVal.Right, Cell(2, 2).VisibleFormat.HorizontalAlign)
                                            Assert.AreEqual(RDTextStyle.eFontWeight.Bold, Cell(2, 2).VisibleFormat.FontWeight)
                                        End Sub)
    End Sub

    <Test>
    Public Sub RenamingASectionInItsPanelIsAnUndoStep()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' The new section is added after the first one, at
                                            ' index 1.
                                            Click(Item(f, "cmdInsertSection"))
                                            Dim lBlock As RDBlock = CType(RDReportCommon.Report.Blocks.GetByIndex(1), RDBlock)
                                            Pick(lBlock)
                                            ' moved by its position box, the section can be renamed there
                                            CType(PanelControl("numPosition"), NumericUpDown).Value = 1
                                            ' Taken after the move, so lOld is the name the
                                            ' section has just before the rename.
                                            Dim lOld As String = lBlock.Name
                                            Dim lName As TextBox = CType(PanelControl("txtName"), TextBox)
                                            lName.Text = "Intro"
                                            ' Enter commits the name; until then the model keeps
                                            ' the old one.
                                            Raise(lName, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                                            Assert.AreEqual("Intro", lBlock.Name)
                                            Click(Item(f, "cmdUndo"))
                                            Assert.AreEqual(lOld, lBlock.Name)
                                            ' Undo also refreshes the open panel, not only the
                                            ' model.
                                            Assert.AreEqual(lOld, lName.Text, "the panel shows the name again")
                                            Click(Item(f, "cmdRedo"))
                                            Assert.AreEqual("Intro", lBlock.Name)
                                        End Sub)
    End Sub
#End Region

#Region "Views, selection, properties, status bar, ruler"
    ''' <summary>Opens the View menu (its check marks) and clicks an item of it.</summary>
    Private Shared Sub ViewClick(ByVal iForm As RDfMain, ByVal iItem As String)
        ' Opening the menu sets its check marks; the click then toggles the item as a user would
        ' from the open menu.
        Raise(iForm, "mnuView_Popup", Nothing, EventArgs.Empty)
        Click(Item(iForm, iItem))
    End Sub

    <Test>
    Public Sub ViewItemsHideAndShowWindowsGroupLevelAndRuler()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' The catalogue's visibility is read from the docking
                                            ' manager, which hides the window without removing it.
                                            Dim lCatalog As Control = CType(Friendly(Control, "trvwFieldCatalog"), Control)
                                            Dim lDocking As DockingManager = CType(Friendly(Control, "DockingManager1"), DockingManager)
                                            ViewClick(f, "cmdShowFieldCatalog")
                                            Assert.IsFalse(lDocking.GetDockVisibility(lCatalog), "catalog")
                                            ViewClick(f, "cmdShowRuler")
                                            ' Hiding the ruler hides the document's horizontal
                                            ' ruler panel.
                                            Assert.IsFalse(CType(Friendly(Control.MainDocument, "pnlHorizRuler"), Control).Visible, "ruler")
                                            ViewClick(f, "cmdShowGroupLevel")
                                            Assert.IsFalse(Control.MainDocument.MainPage.ShowGroupLevel, "group")
                                            ' Opened again only to refresh the check marks, with
                                            ' no click.
                                            Raise(f, "mnuView_Popup", Nothing, EventArgs.Empty)
                                            Assert.IsFalse(Item(f, "cmdShowFieldCatalog").Checked, "check")
                                            ' A second click on the same item shows the catalogue
                                            ' again.
                                            ViewClick(f, "cmdShowFieldCatalog")
                                            Assert.IsTrue(lDocking.GetDockVisibility(lCatalog))
                                        End Sub)
    End Sub

    <Test>
    Public Sub SelectingInTheTreeAndTheGroupLevelBarMovesGridPanelAndCommands()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Pick(Cell(2, 2))
                                            ' The tree pick moved the grid's selection to the same
                                            ' cell.
                                            Assert.AreSame(Cell(2, 2), Control.MainDocument.CurrentSelection.RDElement)
                                            Assert.IsInstanceOf(Of RDPropertyCell)(PropertyPanel())
                                            ' Cut is enabled for a selected cell.
                                            Assert.IsTrue(Item(f, "cmdCut").Enabled)
                                            ' the group-level bar: the group column of the detail row
                                            GroupBarClick(2, 1)
                                            Assert.IsInstanceOf(Of RDGroup)(Control.MainDocument.CurrentSelection.RDElement)
                                            Assert.IsInstanceOf(Of RDPropertyGroup)(PropertyPanel())
                                            ' Cut is disabled once a group is selected.
                                            Assert.IsFalse(Item(f, "cmdCut").Enabled)
                                        End Sub)
    End Sub

    ''' <summary>Presses the mouse on level column iCol of row iRow of the group-level bar.</summary>
    Private Shared Sub GroupBarClick(ByVal iRow As Integer, ByVal iCol As Integer)
        Dim lBar As Syncfusion.Windows.Forms.Grid.GridControl = Nothing
        ' Takes the bar of the RDGridDyn on the main page. With several, the last one in control
        ' order wins; with none, lBar stays Nothing and the Raise call fails.
        For Each lControl As Control In Control.MainDocument.MainPage.Controls
            If TypeOf lControl Is RDGridDyn Then lBar = CType(Friendly(lControl, "sgrdGrpLvlVis"), Syncfusion.Windows.Forms.Grid.GridControl)
        Next
        ' GetTotal(0, iCol - 1) sums the widths of the columns left of iCol, so x lands 5 pixels
        ' inside its left edge and y 3 pixels below its row's top. With column 0 at 20 pixels,
        ' iCol 1 gives x = 25.
        Raise(lBar, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, lBar.ColWidths.GetTotal(0, iCol - 1) + 5, lBar.RowHeights.GetTotal(0, iRow - 1) + 3, 0))
    End Sub

    Private Shared Function PanelControl(ByVal iName As String) As Control
        ' Searches the panel currently shown, which changes type with the selection.
        Dim lFound() As Control = PropertyPanel().Controls.Find(iName, True)
        ' Exactly one control must have the name. The message names the panel type and the name,
        ' so a wrong selection or a renamed control is easy to tell apart.
        Assert.AreEqual(1, lFound.Length, PropertyPanel().GetType.Name & " " & iName)
        Return lFound(0)
    End Function

    Private Shared Function PropertyPanel() As Control
        ' pPropertyControl is the panel currently placed inside the property container.
        Return CType(Friendly(Friendly(Control, "RdPropertyContainer"), "pPropertyControl"), Control)
    End Function

    ''' <summary>Presses the mouse on cell (iRow, iCol) of the first section's grid (0 = header).</summary>
    Private Shared Sub GridClick(ByVal iRow As Integer, ByVal iCol As Integer)
        Dim lGrid As Syncfusion.Windows.Forms.Grid.GridControl = Nothing
        For Each lControl As Control In Control.MainDocument.MainPage.Controls
            ' The grid of the last RDGridDyn found; the first section's grid in the sample report.
            If TypeOf lControl Is RDGridDyn Then lGrid = CType(Friendly(lControl, "RdGrid1"), RDGrid).GridControl1
        Next
        Dim lHits As New List(Of Point)
        ' Scans the whole grid every 2 pixels and keeps each point that PointToRowCol maps to the
        ' wanted cell.
        For x As Integer = 0 To lGrid.Width Step 2
            For y As Integer = 0 To lGrid.Height Step 2
                Dim r, c As Integer
                If lGrid.PointToRowCol(New Point(x, y), r, c) AndAlso r = iRow AndAlso c = iCol Then lHits.Add(New Point(x, y))
            Next
        Next
        If lHits.Count > 0 Then
            ' the middle of the cell, away from the borders that resize
            Dim lPoint As New Point((lHits.Min(Function(p) p.X) + lHits.Max(Function(p) p.X)) \ 2, (lHits.Min(Function(p) p.Y) + lHits.Max(Function(p) p.Y)) \ 2)
            ' Down and up at the same point make a full click, which selects the cell.
            Raise(lGrid, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, lPoint.X, lPoint.Y, 0))
            Raise(lGrid, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, lPoint.X, lPoint.Y, 0))
            Exit Sub
        End If
        ' Reached only when no scanned point falls in the cell.
        Assert.Fail("no such cell")
    End Sub

    <Test>
    Public Sub PropertyPanelsWriteTheirElements()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            GridClick(2, 0)
                                            ' Setting the box writes the height straight to the
                                            ' row, with no separate confirm.
                                            CType(PanelControl("numHeight"), NumericUpDown).Value = 33
                                            Assert.AreEqual(33, RDReportCommon.cRDRow(Cell(2, 1).Parent).Height)
                                            ' Row 0 is the column header, so the column is
                                            ' selected and its panel shown.
                                            GridClick(0, 2)
                                            Assert.IsInstanceOf(Of RDPropertyColumn)(PropertyPanel())
                                            CType(PanelControl("numWidth"), NumericUpDown).Value = 150
                                            Assert.AreEqual(150, Cell(1, 2).Width)
                                            Click(Item(f, "cmdUndo"))
                                            ' 130 is the column's width in the sample report,
                                            ' restored by the undo.
                                            Assert.AreEqual(130, Cell(1, 2).Width)
                                            ' With nothing selected, UpdateProperties shows the
                                            ' report's own panel, which holds the description.
                                            Control.MainDocument.CurrentSelection = Nothing
                                            Raise(Control, "UpdateProperties")
                                            Dim lPanel As Control = CType(Friendly(Control, "RdPropertyContainer"), Control)
                                            Dim lDescription As TextBox = CType(lPanel.Controls.Find("txtDescription", True)(0), TextBox)
                                            lDescription.Text = "Sales Overview"
                                            ' Enter commits the description, as it does for the
                                            ' section name.
                                            Raise(lDescription, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                                            Assert.AreEqual("Sales Overview", RDReportCommon.Report.Description)
                                            ' a text field, a row pattern and a group
                                            Pick(Cell(1, 2))
                                            Click(Item(f, "cmdInsertText"))
                                            Dim lText As RDCellComponent = RDReportCommon.cRDCellComponent(Cell(1, 2).GetChildCollection.Item(1))
                                            Pick(lText)
                                            Dim lInput As TextBox = CType(PanelControl("txtTextInput"), TextBox)
                                            Dim lOld As String = lText.DisplayString
                                            lInput.Text = "Total"
                                            ' Leaving the text box commits the new text; the Undo
                                            ' that follows restores the old one.
                                            Raise(lInput, "OnLeave", EventArgs.Empty)
                                            Assert.AreEqual("Total", lText.DisplayString)
                                            Click(Item(f, "cmdUndo"))
                                            Assert.AreEqual(lOld, lText.DisplayString)
                                            ' Column 2 of the bar on the detail row selects the
                                            ' row pattern; its page-break box writes
                                            ' PageBreakAfter.
                                            GroupBarClick(2, 2)
                                            CType(PanelControl("chkpagebreakafter"), CheckBox).Checked = True
                                            Assert.IsTrue(Cell(2, 1).GetRowPattern.PageBreakAfter)
                                            ' Column 1 selects the group again, and its panel
                                            ' writes RepeatHeader.
                                            GroupBarClick(2, 1)
                                            CType(PanelControl("chkRepeatHeader"), CheckBox).Checked = True
                                            Assert.IsTrue(RDReportCommon.cRDGroup(Control.MainDocument.CurrentSelection.RDElement).RepeatHeader)
                                        End Sub)
    End Sub
    <Test>
    Public Sub StatusBarShowsSizeAndPositionInTheRulerUnit()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Pick(Cell(1, 2))
                                            Dim lSize As Label = CType(Friendly(Friendly(f, "mStatusBarSize"), "lblText"), Label)
                                            Dim lUnit As Label = CType(Friendly(Friendly(f, "mStatusBarUnit"), "lblText"), Label)
                                            ' The header cell is 130 by 18 pixels, shown in the
                                            ' ruler's unit.
                                            Assert.AreEqual("W: 130   H: 18", lSize.Text)
                                            Assert.AreEqual("pixel", lUnit.Text)
                                            ' the unit menu of the ruler
                                            Dim lRuler As Control = CType(Friendly(Control.MainDocument, "ctlRulerHorizontal"), Control)
                                            For Each lEntry As ToolStripItem In lRuler.ContextMenuStrip.Items
                                                ' Clicks the ruler's Centimeter entry in its context
                                                ' menu, as a user does.
                                                If lEntry.Text = "Centimeter" Then lEntry.PerformClick()
                                            Next
                                            Settle(200)
                                            Assert.AreEqual(RDRulerControl.enumScaleMode.Centimeter, Control.MainDocument.RulerUnit)
                                            ' The unit change also reaches the vertical ruler, not
                                            ' just the one clicked.
                                            Assert.AreEqual(RDRulerControl.enumScaleMode.Centimeter, CType(Friendly(Control.MainDocument, "ctlRulerVertical"), RDRulerControl.RulerControl).ScaleMode)
                                            Assert.AreEqual("cm", lUnit.Text)
                                            ' The same size in centimetres: 130 / 3.44 is about
                                            ' 37.8 pixels per centimetre, and 18 pixels at that
                                            ' rate is 0.48.
                                            Assert.AreEqual("W: 3.44   H: 0.48", lSize.Text)
                                            ' The ruler's hover handler, raised with no arguments,
                                            ' writes the pointer position to the status bar.
                                            Raise(Control.MainDocument, "ctlRuler_HooverValueChanged", Nothing, Nothing)
                                            StringAssert.StartsWith("X: ", CType(Friendly(Friendly(f, "mStatusBarPosition"), "lblText"), Label).Text)
                                            ' the operation panel
                                            Pick(Cell(2, 1).GetChildCollection.Item(1))
                                            ' Deleting the selected first field of (2,1) reports
                                            ' it by its text in the first panel of the main status
                                            ' bar.
                                            Click(Item(f, "cmdDelete"))
                                            Assert.AreEqual("Element 'Material.Key' has been deleted.", CType(Friendly(f, "MainStatusBar"), dramevel.bi.et.common.BExSB.BExStatusBar).Panels(0).Text)
                                        End Sub)
    End Sub

    <Test>
    Public Sub KeysInACellAndShortcutsEditAndUndo()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Pick(Cell(1, 2))
                                            ' F2 opens the field bar of the cell, Insert adds a text and opens it for typing
                                            Cell(1, 2).RaiseEventKeyDown(Nothing, New KeyEventArgs(Keys.F2))
                                            Cell(1, 2).RaiseEventKeyDown(Nothing, New KeyEventArgs(Keys.Insert))
                                            Settle(200)
                                            ' Takes the first button bar under the page, searched
                                            ' depth-first, which is the one F2 opened.
                                            Dim lBar As RDCellButtonBar = FindBar(Control.MainDocument.MainPage)
                                            Dim lText As TextBox = CType(Friendly(lBar, "pTextbox"), TextBox)
                                            Assert.IsTrue(lText.Visible)
                                            lText.Text = "Hi"
                                            ' Enter in the bar's text box commits the typed text
                                            ' into the cell.
                                            lBar.ProcessKeyDown(lText, New KeyEventArgs(Keys.Enter))
                                            Settle(200)
                                            Assert.AreEqual("Hi", Texts(Cell(1, 2)))
                                            ' Ctrl+Z twice: the text, then the insert; Ctrl+Y brings the field back
                                            Raise(f, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.Z))
                                            Assert.AreNotEqual("Hi", Texts(Cell(1, 2)))
                                            ' The second undo takes back the insert, leaving the
                                            ' cell empty.
                                            Raise(f, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.Z))
                                            Assert.AreEqual("", Texts(Cell(1, 2)))
                                            ' Ctrl+Y redoes the insert, so the cell holds one
                                            ' field again.
                                            Raise(f, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.Y))
                                            Assert.AreEqual(1, Cell(1, 2).GetChildCollection.Count)
                                        End Sub)
    End Sub

    <Test>
    Public Sub AClickOnACellGivesTheGridTheKeysAndShortcutsComeFirst()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' a click on the picture of a cell: the grid takes the keys
                                            Dim lLabel As RDHierCellLabel = FindControl(Of RDHierCellLabel)(f, Function(l) l.Cell Is Cell(2, 4))
                                            Dim lGrid As Control = lLabel.Parent
                                            ' A press on the label's picture moves focus into its
                                            ' parent grid.
                                            Raise(lLabel.pctContent, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                                            Assert.IsTrue(lGrid.ContainsFocus)
                                            ' a key on the field's button is a shortcut before the grid handles it
                                            Dim lField As Button = FindControl(Of Button)(lGrid, Function(b) b.Visible)
                                            lField.Focus()
                                            ' Copy is given Delete as its shortcut, so the same
                                            ' key means copy as a shortcut and delete to the grid.
                                            Item(f, "cmdCopy").Shortcut = Shortcut.Del
                                            ' Declines any delete question, so a delete that runs
                                            ' instead of the copy would not empty the cell.
                                            Log.Trace.Unit.InputString = "NO"
                                            ' Builds a key-down window message for Delete
                                            ' addressed to the field's handle.
                                            Dim lMessage As System.Windows.Forms.Message = System.Windows.Forms.Message.Create(lField.Handle, &H100, New IntPtr(CInt(Keys.Delete)), IntPtr.Zero)
                                            Raise(lField, "ProcessKeyMessage", lMessage)
                                            ' A filled clipboard shows that the shortcut handled
                                            ' the key before the grid did.
                                            Assert.IsFalse(RDClipBoard.isEmpty, "copied, not deleted")
                                        End Sub)
    End Sub

    <Test>
    Public Sub TheReportTreeKeepsAnExpandedNodeAndShowsTheSelectionAfterAClick()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Dim lTree As RDTree = CType(Friendly(Control, "trvwReport"), RDTreeEnhanced).InternalTreeView
                                            ' The first child node of the first section's node is
                                            ' a group.
                                            Dim lGroup As TreeNodeAdv = CType(RDReportCommon.Report.Blocks.GetByIndex(0), RDBlock).GetTreenode.Nodes(0)
                                            ' opened with its +/-, then clicked: the click redraws the tree (out of unit-test
                                            ' mode, where the grid would turn the group into a range of rows)
                                            lGroup.Expand()
                                            Dim lAt As Point = lGroup.Bounds.Location + New Size(5, 5)
                                            ' Switched off only for the click; Finally turns it
                                            ' back on so the rest of the test and later tests keep
                                            ' the input channel.
                                            Log.Trace.UnitTestsMode = False
                                            Try
                                                Raise(lTree, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, lAt.X, lAt.Y, 0))
                                                Raise(lTree, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, lAt.X, lAt.Y, 0))
                                            Finally
                                                Log.Trace.UnitTestsMode = True
                                            End Try
                                            Assert.IsInstanceOf(Of RDGroup)(Control.MainDocument.CurrentSelection.RDElement)
                                            ' The redraw kept the node expanded and selected in
                                            ' the tree.
                                            Assert.IsTrue(lGroup.IsExpanded, "still expanded")
                                            Assert.AreSame(lGroup, CType(lTree, TreeView).SelectedNode, "selected in the tree")
                                        End Sub)
    End Sub

    Private Shared Function FindControl(Of T As Control)(ByVal iParent As Control, ByVal iMatch As Func(Of T, Boolean)) As T
        ' Only descendants of iParent are checked, depth-first, and the first match is returned.
        For Each lChild As Control In iParent.Controls
            Dim lHit As T = TryCast(lChild, T)
            If lHit IsNot Nothing AndAlso iMatch(lHit) Then Return lHit
            lHit = FindControl(Of T)(lChild, iMatch)
            If lHit IsNot Nothing Then Return lHit
        Next
        Return Nothing
    End Function

    Private Shared Function FindBar(ByVal iControl As Control) As RDCellButtonBar
        ' The control itself is checked before its children.
        If TypeOf iControl Is RDCellButtonBar Then Return CType(iControl, RDCellButtonBar)
        For Each lChild As Control In iControl.Controls
            Dim lFound As RDCellButtonBar = FindBar(lChild)
            If lFound IsNot Nothing Then Return lFound
        Next
        Return Nothing
    End Function
#End Region

End Class
