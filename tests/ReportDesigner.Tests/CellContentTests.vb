Imports System.Linq
Imports System.Reflection
Imports System.Xml
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.Communication

''' <summary>The content of cells (texts, images, charts, fields, drag and drop).</summary>
<TestFixture>
Public Class CellContentTests

#Region "Helpers"
    ''' <summary>The cell of the first block at grid row and column.</summary>
    Private Shared Function CellAt(ByVal iRow As Integer, ByVal iCol As Integer) As RDCell
        Dim lBlock As RDBlock = Nothing
        ' Only the first block that Values enumerates is used, because the loop exits at once and
        ' leaves it in lBlock. With no blocks at all, lBlock stays Nothing and the next line
        ' throws a NullReferenceException.
        For Each lBlock In RDReportCommon.Report.Blocks.Values
            Exit For
        Next
        Return CType(CType(lBlock.GetRows(iRow), RDRow).getCells(iCol), RDCell)
    End Function

    Private Shared Function Comp(ByVal iCell As RDCell, Optional ByVal iPos As Integer = 1) As RDCellComponent
        ' Positions count from 1 here. Comp(cell) is the first component, Comp(cell, 2) the
        ' second, and NewText passes Components.Count to reach the component it has just added.
        Return CType(iCell.Components(iPos), RDCellComponent)
    End Function

    Private Shared Function Find(Of T As Control)(ByVal iParent As Control, ByVal iMatch As Func(Of T, Boolean)) As T
        ' The search is depth first: each child is tested and then searched inside before its next
        ' sibling is tried. A match nested in an earlier sibling therefore wins over a later
        ' sibling, and Nothing comes back when no control matches.
        For Each lChild As Control In iParent.Controls
            Dim lHit As T = TryCast(lChild, T)
            If lHit IsNot Nothing AndAlso iMatch(lHit) Then Return lHit
            lHit = Find(Of T)(lChild, iMatch)
            If lHit IsNot Nothing Then Return lHit
        Next
        Return Nothing
    End Function

    Private Shared Function GridOf(ByVal f As RDfMain, ByVal iCell As RDCell) As RDGrid
        ' The grid is matched by reference: its Block must be the very block the cell belongs to,
        ' so in a report with several blocks each cell finds its own grid.
        Return Find(Of RDGrid)(f, Function(g) g.Block Is iCell.GetCorrespondingBlock)
    End Function

    ''' <summary>The editing bar the cell's label shows once the cell is activated.</summary>
    Private Shared Function BarOf(ByVal f As RDfMain, ByVal iCell As RDCell) As RDCellButtonBar
        ' Matching is by the bar's Tag being this exact cell. While the cell has no bar, Nothing
        ' comes back and the caller's next member access throws.
        Return Find(Of RDCellButtonBar)(f, Function(b) b.Tag Is iCell)
    End Function

    ''' <summary>Raises a protected On... event method of a control, as Windows Forms does.</summary>
    Private Shared Sub Raise(ByVal iControl As Control, ByVal iMethod As String, ByVal iArgs As EventArgs)
        ' GetMethod looks only at methods that Control declares, such as OnKeyDown or OnDragDrop.
        ' Invoke still dispatches to the control's override, so the control's own handling runs. A
        ' name that Control lacks gives Nothing and then a NullReferenceException.
        GetType(Control).GetMethod(iMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(iControl, New Object() {iArgs})
    End Sub

    ''' <summary>A point of the grid (client coordinates) inside the cell.</summary>
    Private Shared Function CellPoint(ByVal iGrid As RDGrid, ByVal iCell As RDCell) As Point
        Dim r, c As Integer
        ' The scan goes row by row, 4 pixels across and 2 down, and stops at the first point that
        ' PointToRowCol maps to the cell's top-left row and column. That point is shifted 4 right
        ' and 2 down to lie inside the cell; for example, a first hit at (40, 18) gives (44, 20).
        For y As Integer = 0 To iGrid.GridControl1.Height Step 2
            For x As Integer = 0 To iGrid.GridControl1.Width Step 4
                If iGrid.GridControl1.PointToRowCol(New Point(x, y), r, c) AndAlso r = iCell.GetCoordinates.Top AndAlso c = iCell.GetCoordinates.Left Then Return New Point(x + 4, y + 2)
            Next
        Next
        ' Reached when no scanned point falls in the cell, for instance when the cell lies outside
        ' the grid control's client area.
        Throw New Exception("cell not in the grid")
    End Function

    ''' <summary>Selects the cell as a click on it does.</summary>
    Private Shared Sub SelectCell(ByVal f As RDfMain, ByVal iCell As RDCell)
        ' The cell is selected through the page's selection, not through a mouse event, so no grid
        ' mouse handler runs.
        f.RDControl.MainDocument.MainPage.SelectElement(iCell)
        Settle(200)
    End Sub

    ''' <summary>A key pressed on the grid with the cell selected.</summary>
    Private Shared Sub KeyOnGrid(ByVal f As RDfMain, ByVal iCell As RDCell, ByVal iKey As Keys)
        ' The key goes straight to the grid's OnKeyDown, with no key message and no change of
        ' focus. iCell only picks the grid, so the cell must already be selected, as each caller
        ' does with SelectCell.
        Raise(GridOf(f, iCell).GridControl1, "OnKeyDown", New KeyEventArgs(iKey))
        Settle(200)
    End Sub

    ''' <summary>Types a text into the cell's open text box and presses Enter.</summary>
    Private Shared Sub TypeInCell(ByVal f As RDfMain, ByVal iCell As RDCell, ByVal iText As String)
        Dim lBar As RDCellButtonBar = BarOf(f, iCell)
        ' Checked before typing, so a text box that did not open fails here with a clear message
        ' rather than at the caller's later assertion on the cell's text.
        Assert.IsTrue(lBar.pTextbox.Visible, "the cell's text box is open")
        lBar.pTextbox.Text = iText
        Raise(lBar.pTextbox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
        Settle(200)
    End Sub

    ''' <summary>Clicks a field of a cell: its property panel shows.</summary>
    Private Shared Function ClickField(Of T As Control)(ByVal f As RDfMain, ByVal iComponent As RDCellComponent) As T
        ' Raises the same global component-clicked event that a click on the field raises, then
        ' takes the first control of the property container as the panel. A panel of a type other
        ' than T fails the CType with an InvalidCastException.
        RDGridGlobals.RaiseEventComponentClicked(iComponent)
        Settle(200)
        Return CType(f.RDControl.RdPropertyContainer.Controls(0), T)
    End Function

    ''' <summary>A key pressed while the control has the focus (a key-down message for it).</summary>
    Private Shared Sub KeyOn(ByVal iControl As Control, ByVal iKey As Keys)
        ' &H100 is the Windows key-down message, carrying the key code in wParam. Reading Handle
        ' creates the control's window if it has none yet.
        Dim lMessage As System.Windows.Forms.Message = System.Windows.Forms.Message.Create(iControl.Handle, &H100, New IntPtr(CInt(iKey)), IntPtr.Zero)
        ' Unlike Raise with OnKeyDown, this goes through the control's key-message processing, so
        ' code that handles the key at message level, and not only in OnKeyDown, runs too.
        GetType(Control).GetMethod("ProcessKeyMessage", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(iControl, New Object() {lMessage})
        Settle(200)
    End Sub

    Private Shared Sub PressEnter(ByVal iBox As Control)
        Raise(iBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
        Settle(200)
    End Sub
    ''' <summary>
    ''' Answers the next stand-in dialogs: picks the list row whose first column is iPick and
    ''' presses OK. In unit-test mode the designer skips the MIME browser, so the mode is off
    ''' while iAction runs.
    ''' </summary>
    Private Shared Sub WithStandInDialog(ByVal iPick As String, ByVal iAction As Action)
        ' The handler answers every dialog of this kind shown while iAction runs. It selects
        ' exactly the rows whose text equals iPick, deselects all others, and presses OK.
        ' Find(...)(0) throws if the dialog has no lvItems or btnOK control.
        Dim lHandler As EventHandler = Sub(s, e)
                                           Dim lForm As Form = CType(s, Form)
                                           Dim lList As ListView = CType(lForm.Controls.Find("lvItems", True)(0), ListView)
                                           For Each lItem As ListViewItem In lList.Items
                                               lItem.Selected = (lItem.Text = iPick)
                                           Next
                                           CType(lForm.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                       End Sub
        ' The handler and the mode are set before iAction and both are undone in Finally, so a
        ' failing action leaves neither a live handler nor the mode switched off. The mode is set
        ' back to True, not to its earlier value, so this helper only fits while unit-test mode is
        ' on.
        AddHandler StandInDialogs.DialogShown, lHandler
        Log.Trace.UnitTestsMode = False
        Try
            iAction()
        Finally
            Log.Trace.UnitTestsMode = True
            RemoveHandler StandInDialogs.DialogShown, lHandler
        End Try
        Settle(200)
    End Sub
    ''' <summary>The catalogue field (a node's tag) with this text and level.</summary>
    Private Shared Function CatalogField(ByVal f As RDfMain, ByVal iText As String, ByVal iLevel As Integer) As RDCellComponent
        Dim lFound As RDCellComponent = Nothing
        ' lWalk is declared as Nothing first so that the lambda can call itself through it for
        ' child nodes.
        Dim lWalk As Action(Of Syncfusion.Windows.Forms.Tools.TreeNodeAdv) = Nothing
        lWalk = Sub(n)
                    Dim lField As RDCellComponent = TryCast(n.Tag, RDCellComponent)
                    ' The first match in pre-order is kept; the walk still visits every node, but
                    ' it ignores later matches. A match needs both the node's text and the field's
                    ' Level, for example Material.Key at level 1. Nothing comes back when no node
                    ' fits.
                    If lFound Is Nothing AndAlso lField IsNot Nothing AndAlso n.Text = iText AndAlso lField.Level = iLevel Then lFound = lField
                    For Each lChild As Syncfusion.Windows.Forms.Tools.TreeNodeAdv In n.Nodes
                        lWalk(lChild)
                    Next
                End Sub
        For Each lNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv In f.RDControl.trvwFieldCatalog.Nodes
            lWalk(lNode)
        Next
        Return lFound
    End Function

    ''' <summary>
    ''' Drags iData over the target cell and drops it there, as Windows Forms raises the grid's
    ''' events during DoDragDrop (the drop carries the effect of the last DragOver). KeyState as
    ''' Mono gives it: 0, 4 with Shift, 8 with Ctrl. Returns the effect shown.
    ''' </summary>
    Private Shared Function DragTo(ByVal f As RDfMain, ByVal iData As Object, ByVal iTarget As RDCell, Optional ByVal iKeyState As Integer = 0) As DragDropEffects
        Dim lGrid As RDGrid = GridOf(f, iTarget)
        Dim lAt As Point = lGrid.GridControl1.PointToScreen(CellPoint(lGrid, iTarget))
        ' The allowed effects are Copy, Move and Link, and the effect starts at None. The same
        ' args object goes through all three events, so DragDrop sees the Effect that DragOver
        ' left in it.
        Dim lArgs As New DragEventArgs(New DataObject(iData), iKeyState, lAt.X, lAt.Y, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link, DragDropEffects.None)
        Raise(lGrid.GridControl1, "OnDragEnter", lArgs)
        Raise(lGrid.GridControl1, "OnDragOver", lArgs)
        ' An effect of None means the grid refused the drop, so DragDrop is not raised. Callers
        ' assert None for refused fields and then check that the target kept its components.
        If lArgs.Effect <> DragDropEffects.None Then Raise(lGrid.GridControl1, "OnDragDrop", lArgs)
        Settle(200)
        Return lArgs.Effect
    End Function

    ''' <summary>A drag from the field catalogue, as its ItemDrag handler starts it.</summary>
    Private Shared Function DragFromCatalog(ByVal f As RDfMain, ByVal iField As RDCellComponent, ByVal iTarget As RDCell) As DragDropEffects
        ' The shared drag state is set before any grid event, so the grid's handlers meet it as
        ' they would after a real ItemDrag. The catalogue field itself is also the drag data.
        RDReportCommon.DragObject = iField
        RDReportCommon.DragSource = RDReportCommon.eDragSource.FieldTree
        Return DragTo(f, iField, iTarget)
    End Function

    ''' <summary>A drag of a field in a cell, as its button's MouseMove starts it.</summary>
    Private Shared Function DragField(ByVal f As RDfMain, ByVal iField As RDCellComponent, ByVal iTarget As RDCell, Optional ByVal iKeyState As Integer = 0) As DragDropEffects
        ' DragSource marks the drag as coming from the grid. The field itself travels as the drag
        ' data, and iKeyState chooses between Move, Copy and Link, as the move, copy and link test
        ' shows.
        RDReportCommon.DragSource = RDReportCommon.eDragSource.Grid
        Return DragTo(f, iField, iTarget, iKeyState)
    End Function
#End Region

    <Test>
    Public Sub InsertAndEditTextsInCells()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' Insert > Text opens the new text in the cell
                                            Dim lHeader As RDCell = CellAt(1, 2)
                                            SelectCell(f, lHeader)
                                            ' Insert > Text acts on the selected cell, which is
                                            ' why the cell is selected first. TypeInCell then
                                            ' checks that the insert opened the cell's text box.
                                            Click(f.cmdInsertText)
                                            TypeInCell(f, lHeader, "Sales 2026")
                                            Assert.AreEqual("Sales 2026", lHeader.DisplayString)
                                            ' a double click on an empty cell does the same
                                            Dim lResult As RDCell = CellAt(3, 2)
                                            SelectCell(f, lResult)
                                            Dim lGrid As RDGrid = GridOf(f, lResult)
                                            Dim lAt As Point = CellPoint(lGrid, lResult)
                                            ' The args carry two clicks at a point from CellPoint,
                                            ' in the grid control's client coordinates, as the
                                            ' grid's own mouse events use.
                                            Raise(lGrid.GridControl1, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, lAt.X, lAt.Y, 0))
                                            TypeInCell(f, lResult, "Total")
                                            Assert.AreEqual("Total", lResult.DisplayString)
                                            ' F2 opens the cell, Insert edits its text again
                                            SelectCell(f, lHeader)
                                            KeyOnGrid(f, lHeader, Keys.F2)
                                            KeyOnGrid(f, lHeader, Keys.Insert)
                                            TypeInCell(f, lHeader, "Sales 2027")
                                            ' A single component after the second typing shows
                                            ' that the header's text was rewritten rather than
                                            ' joined by another one.
                                            Assert.AreEqual(1, lHeader.Components.Count)
                                            Assert.AreEqual("Sales 2027", Comp(lHeader).DisplayString)
                                            ' the text property panel
                                            Dim lPanel As RDPropertyCellCompText = ClickField(Of RDPropertyCellCompText)(f, Comp(lResult))
                                            Assert.AreEqual("Total", lPanel.txtTextInput.Text)
                                            lPanel.txtTextInput.Text = "Grand Total"
                                            PressEnter(lPanel.txtTextInput)
                                            Assert.AreEqual("Grand Total", lResult.DisplayString)
                                        End Sub)
    End Sub

    <Test>
    Public Sub InsertImagesFromTheMimeRepository()
        NewStore(True)
        RunDesigner(Sub(d) d.Run("KM_ENTERPRISEREPORTING", "RDSALES"), Sub(f)
                                                                  Dim lLogo As RDCell = CellAt(1, 2)
                                                                  SelectCell(f, lLogo)
                                                                  WithStandInDialog("/Customer/Images/logo_blue.gif", Sub() Click(f.cmdInsertGrafic))
                                                                  ' The new image is the cell's first component. Its
                                                                  ' DisplayString is the file name without folder or
                                                                  ' extension, and its size is that of the loaded
                                                                  ' picture.
                                                                  Dim lImage As RDCellComponent = Comp(lLogo)
                                                                  Assert.AreEqual("bwmimerep:///Customer/Images/logo_blue.gif", lImage.Link)
                                                                  Assert.AreEqual("logo_blue", lImage.DisplayString)
                                                                  Assert.AreEqual(New Size(24, 16), lImage.Image.Size)
                                                                  Assert.AreEqual(RDCellComponent.eImageType.gif, lImage.ImageType)
                                                                  ' a second image, then changed through the property panel's "..."
                                                                  Dim lBanner As RDCell = CellAt(3, 2)
                                                                  SelectCell(f, lBanner)
                                                                  WithStandInDialog("/Customer/Images/banner_red.gif", Sub() Click(f.cmdInsertGrafic))
                                                                  Assert.AreEqual(48, Comp(lBanner).ImageWidth)
                                                                  ' The panel belongs to the first image, so
                                                                  ' re-picking through its "..." button changes
                                                                  ' lImage, not lBanner. Afterwards the panel's text
                                                                  ' holds the banner's link and lImage's height is 12.
                                                                  Dim lPanel As RDPropertyCellComp = ClickField(Of RDPropertyCellComp)(f, lImage)
                                                                  WithStandInDialog("/Customer/Images/banner_red.gif", Sub() lPanel.btnMimeSelect.PerformClick())
                                                                  Assert.AreEqual("bwmimerep:///Customer/Images/banner_red.gif", lPanel.txtText.Text)
                                                                  Assert.AreEqual(12, lImage.ImageHeight)
                                                              End Sub)
    End Sub

    ''' <summary>
    ''' Runs iAction with the chart dialog shown as to a user (not in unit-test mode); iUser acts
    ''' on the dialog once it shows.
    ''' </summary>
    Private Shared Sub WithChartDialog(ByVal iUser As Action(Of RDfChartDialog), ByVal iAction As Action)
        ' If the dialog is modal, iAction only returns once the dialog closes. A Windows Forms
        ' timer still ticks on the UI thread inside that dialog's message loop, so polling every
        ' 100 ms reaches the dialog while it is open.
        Dim lTimer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler lTimer.Tick, Sub()
                                    For Each lForm As Form In System.Windows.Forms.Application.OpenForms
                                        If TypeOf lForm Is RDfChartDialog AndAlso lForm.Visible Then
                                            ' The timer stops before iUser runs, so the user's
                                            ' steps happen once even if the dialog is still open
                                            ' at the next tick.
                                            lTimer.Stop()
                                            iUser(CType(lForm, RDfChartDialog))
                                            Exit For
                                        End If
                                    Next
                                End Sub
        lTimer.Start()
        Log.Trace.UnitTestsMode = False
        Try
            iAction()
        Finally
            ' If the dialog never shows, iUser never runs. Disposing the timer here ends the
            ' polling in either case.
            Log.Trace.UnitTestsMode = True
            lTimer.Dispose()
        End Try
        Settle(200)
    End Sub

    <Test>
    Public Sub InsertAndEditCharts()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Dim lCell As RDCell = CellAt(1, 2)
                                            SelectCell(f, lCell)
                                            ' Insert > Chart on the selected cell adds a chart
                                            ' component as the cell's first component.
                                            Click(f.cmdInsertChart)
                                            Dim lChart As RDCellComponent = Comp(lCell)
                                            Assert.AreEqual(RDCellComponent.eComponentType.BWChart, lChart.Type)
                                            ' a double click on the chart's field opens the chart dialog: to wizard page 3 and
                                            ' back to 2, a pie chart, Finish
                                            Dim lPages As New List(Of Boolean)
                                            SelectCell(f, lCell)
                                            ' F2 opens the cell's bar so that its field buttons
                                            ' exist. The chart's button is the one whose Tag is
                                            ' the chart component.
                                            KeyOnGrid(f, lCell, Keys.F2)
                                            Dim lField As Button = Find(Of Button)(BarOf(f, lCell), Function(b) b.Tag Is lChart)
                                            WithChartDialog(Sub(dlg)
                                                                dlg.cmdNext.PerformClick()
                                                                dlg.cmdNext.PerformClick()
                                                                dlg.cmdNext.PerformClick()
                                                                dlg.cmdBack.PerformClick()
                                                                ' Back's state is recorded after going back once,
                                                                ' and lPages gets one value per run of iUser. The
                                                                ' assertion on a single True therefore also proves
                                                                ' that the dialog showed exactly once.
                                                                lPages.Add(dlg.cmdBack.Enabled)
                                                                ' The chart type is chosen by item text in the first
                                                                ' child control of the chart control, which is a
                                                                ' combo box.
                                                                CType(dlg.ocxChartControl.Controls(0), ComboBox).SelectedItem = "Pie"
                                                                dlg.cmdFinish.PerformClick()
                                                            End Sub, Sub() Raise(lField, "OnDoubleClick", EventArgs.Empty))
                                            Assert.AreEqual({True}, lPages.ToArray, "Back is enabled on page 2")
                                            Dim lXml As New XmlDocument
                                            lXml.LoadXml(lChart.ChartXML)
                                            ' After Finish, the pie choice appears as the
                                            ' ChartType attribute of GlobalSettings in the
                                            ' component's ChartXML.
                                            Assert.AreEqual("Pie", lXml.SelectSingleNode("//GlobalSettings/@ChartType").Value)
                                            ' a second chart, sized and edited through its property panel: the customizing goes
                                            ' in and comes back out
                                            Dim lSecond As RDCell = CellAt(3, 2)
                                            SelectCell(f, lSecond)
                                            Click(f.cmdInsertChart)
                                            ' The second chart gets the first chart's XML, so the
                                            ' panel edit below starts from a pie chart.
                                            Comp(lSecond).ChartXML = lChart.ChartXML
                                            Dim lPanel As RDPropertyChartComp = ClickField(Of RDPropertyChartComp)(f, Comp(lSecond))
                                            lPanel.nmcWidth.Value = 150
                                            ' Only the width is set, yet both sides read 150, so
                                            ' the height follows the width.
                                            Assert.AreEqual(New Size(150, 150), New Size(Comp(lSecond).ImageWidth, Comp(lSecond).ImageHeight))
                                            ' btnChart runs outside WithChartDialog, with
                                            ' unit-test mode on. Afterwards the XML must still
                                            ' hold the pie type, and its palette must read
                                            ' Tradeshow.
                                            lPanel.btnChart.PerformClick()
                                            lXml.LoadXml(Comp(lSecond).ChartXML)
                                            Assert.AreEqual("Pie", lXml.SelectSingleNode("//GlobalSettings/@ChartType").Value)
                                            Assert.AreEqual("Tradeshow", lXml.SelectSingleNode("//GlobalSettings/@ColorPalette").Value)
                                        End Sub)
    End Sub

    <Test>
    Public Sub DragFieldsFromTheCatalogue()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Dim lHeader As RDCell = CellAt(1, 2)
                                            Dim lRevenue As RDCellComponent = CatalogField(f, "Revenue", 0)
                                            ' Any effect other than None means the grid took the
                                            ' drop, and the cell's text then comes from the
                                            ' dropped field.
                                            Assert.AreNotEqual(DragDropEffects.None, DragFromCatalog(f, lRevenue, lHeader))
                                            Assert.AreEqual("Revenue", lHeader.DisplayString)
                                            ' The cell gets a new component rather than the tree's
                                            ' own object, and that copy is no longer marked as a
                                            ' catalogue field.
                                            Assert.AreNotSame(lRevenue, Comp(lHeader), "the catalogue keeps its field")
                                            Assert.IsFalse(Comp(lHeader).IsCatalogField)
                                            Dim lResult As RDCell = CellAt(3, 2)
                                            ' The query-description entry, a catalogue field at
                                            ' level 0, arrives in the cell as a text element.
                                            DragFromCatalog(f, CatalogField(f, "< Query Description >", 0), lResult)
                                            Assert.AreEqual(RDCellComponent.eComponentType.TextElement, Comp(lResult).Type)
                                            ' a field of the detail level is refused by a header cell
                                            Assert.AreEqual(DragDropEffects.None, DragFromCatalog(f, CatalogField(f, "Material.Key", 1), lHeader))
                                            Assert.AreEqual(1, lHeader.Components.Count)
                                        End Sub)
    End Sub

    <Test>
    Public Sub MoveCopyAndLinkFieldsBetweenCells()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Dim lRevenue As RDCellComponent = Comp(CellAt(2, 3))
                                            ' With no key state the drag moves the field. The
                                            ' source cell ends up empty, and the same object
                                            ' becomes the target's second component, behind the
                                            ' one the target already had, with its Parent set to
                                            ' the target.
                                            Assert.AreEqual(DragDropEffects.Move, DragField(f, lRevenue, CellAt(2, 2)))
                                            Assert.AreEqual(0, CellAt(2, 3).Components.Count)
                                            Assert.AreSame(lRevenue, Comp(CellAt(2, 2), 2))
                                            Assert.AreSame(CellAt(2, 2), lRevenue.Parent)
                                            ' Ctrl copies, Shift links: both leave the field where it was
                                            Dim lQuantity As RDCellComponent = Comp(CellAt(2, 4))
                                            ' KeyState 8 (Ctrl) copies Quantity, and 4 (Shift)
                                            ' links the field of cell (2, 5); both go into cell
                                            ' (2, 3), which the move emptied. That cell's text
                                            ' then joins the two fields' texts: Quantity Costs.
                                            Assert.AreEqual(DragDropEffects.Copy, DragField(f, lQuantity, CellAt(2, 3), 8))
                                            Assert.AreEqual(DragDropEffects.Link, DragField(f, Comp(CellAt(2, 5)), CellAt(2, 3), 4))
                                            Assert.AreEqual("Quantity Costs", CellAt(2, 3).DisplayString)
                                            ' The copy in the target is a new object, while the
                                            ' original stays in its own cell.
                                            Assert.AreSame(lQuantity, Comp(CellAt(2, 4)))
                                            Assert.AreNotSame(lQuantity, Comp(CellAt(2, 3)))
                                            ' a detail field cannot go into the header
                                            Assert.AreEqual(DragDropEffects.None, DragField(f, lRevenue, CellAt(1, 2)))
                                            Assert.AreSame(CellAt(2, 2), lRevenue.Parent)
                                        End Sub)
    End Sub

    <Test>
    Public Sub DeleteFieldsByMenuContextMenuAndKey()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' Edit > Delete on a selected field
                                            RDGridGlobals.RaiseEventComponentClicked(Comp(CellAt(2, 3)))
                                            Settle(200)
                                            Assert.AreEqual("Delete Field", f.cmdDelete.Text)
                                            Click(f.cmdDelete)
                                            Assert.AreEqual(0, CellAt(2, 3).Components.Count, "Edit > Delete")
                                            ' the field's context menu
                                            Dim lQuantity As RDCellComponent = Comp(CellAt(2, 4))
                                            ' This goes through BarItem.PerformClick, which does
                                            ' nothing on a disabled item and otherwise raises
                                            ' Click and then the manager's ItemClicked. Every item
                                            ' with the text Delete Field is clicked.
                                            For Each lItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem In lQuantity.getContextMenu.ParentBarItem.Items
                                                If lItem.Text = "Delete Field" Then lItem.PerformClick()
                                            Next
                                            Settle(200)
                                            Assert.AreEqual(0, CellAt(2, 4).Components.Count, "Delete Field")
                                            ' A deleted field also leaves the shared Elements
                                            ' table, which is keyed by the field's Guid.
                                            Assert.IsFalse(RDReportCommon.Elements.ContainsKey(lQuantity.Guid))
                                            ' undo brings the field back whole
                                            Click(f.cmdUndo)
                                            Assert.IsNotNull(Comp(CellAt(2, 4)).CellContext)
                                            Assert.IsTrue(RDReportCommon.Elements.ContainsKey(Comp(CellAt(2, 4)).Guid))
                                            ' the Delete key on the field clicked in the cell asks first; No keeps it
                                            Dim lCell As RDCell = CellAt(2, 5)
                                            SelectCell(f, lCell)
                                            KeyOnGrid(f, lCell, Keys.F2)
                                            Dim lField As Button = Find(Of Button)(BarOf(f, lCell), Function(b) b.Tag Is Comp(lCell))
                                            ' A press and a release on the field's button select
                                            ' the field in the bar, which the Delete key then acts
                                            ' on.
                                            Raise(lField, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                                            Raise(lField, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                                            ' InputString supplies the answer to the question that
                                            ' Delete asks. The second Delete, answered YES,
                                            ' removes the field.
                                            Log.Trace.Unit.InputString = "NO"
                                            KeyOn(lField, Keys.Delete)
                                            Assert.AreEqual(1, lCell.Components.Count)
                                            Log.Trace.Unit.InputString = "YES"
                                            KeyOn(lField, Keys.Delete)
                                            Assert.AreEqual(0, lCell.Components.Count, "Delete key")
                                            ' a field selected in one bar: Delete on another cell's open bar asks nothing and deletes nothing
                                            Dim lQuantityCell As RDCell = CellAt(2, 4)
                                            SelectCell(f, lQuantityCell)
                                            KeyOnGrid(f, lQuantityCell, Keys.F2)
                                            ' Only a press, with no release, selects the field in
                                            ' the Quantity cell's bar before another cell is
                                            ' opened.
                                            Raise(Find(Of Button)(BarOf(f, lQuantityCell), Function(b) b.Tag Is Comp(lQuantityCell)), "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                                            Dim lOther As RDCell = CellAt(2, 3)
                                            SelectCell(f, lOther)
                                            KeyOnGrid(f, lOther, Keys.F2)
                                            ' SomethingToSay is emptied so that a question asked
                                            ' during the Delete would leave text in it. It must
                                            ' still be empty afterwards.
                                            Log.Trace.Unit.SomethingToSay = ""
                                            Log.Trace.Unit.InputString = "YES"
                                            ' YES is ready as an answer, so a Delete that did ask
                                            ' would go through. The test checks both the empty
                                            ' SomethingToSay and the single component left in the
                                            ' Quantity cell.
                                            KeyOnGrid(f, lOther, Keys.Delete)
                                            Assert.AreEqual("", Log.Trace.Unit.SomethingToSay)
                                            Assert.AreEqual(1, lQuantityCell.Components.Count)
                                            ' Delete in a text being edited, with the caret at its end, deletes no field
                                            Click(f.cmdInsertText)
                                            TypeInCell(f, lOther, "Note")
                                            KeyOnGrid(f, lOther, Keys.F2)
                                            Dim lNote As Button = Find(Of Button)(BarOf(f, lOther), Function(b) b.Tag Is Comp(lOther))
                                            Raise(lNote, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                                            ' A double click on the note's button opens the bar's
                                            ' text box for editing the note's text.
                                            Raise(lNote, "OnDoubleClick", EventArgs.Empty)
                                            Dim lBox As TextBox = BarOf(f, lOther).pTextbox
                                            ' With the caret after the last character, Delete has
                                            ' nothing to remove in the text, so the key must not
                                            ' fall through to deleting the field.
                                            lBox.SelectionStart = lBox.Text.Length
                                            Log.Trace.Unit.InputString = "YES"
                                            Raise(lBox, "OnKeyDown", New KeyEventArgs(Keys.Delete))
                                            Assert.AreEqual(1, lOther.Components.Count, "Delete at the end of a text")
                                        End Sub)
    End Sub

    <Test>
    Public Sub AClickOnAFieldAfterADropGivesItsOwnCellTheDeleteKey()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' A field of cell (1, 3) is moved into (1, 2) first,
                                            ' so the press below happens after a drop. Delete must
                                            ' then act on the pressed third cell, not on the drop
                                            ' target.
                                            DragField(f, Comp(CellAt(1, 3)), CellAt(1, 2))
                                            ' a press on the field in a third cell: the grid sees it first, then the cell's picture
                                            Dim lCell As RDCell = CellAt(3, 4)
                                            Dim lLabel As RDHierCellLabel = Find(Of RDHierCellLabel)(f, Function(l) l.Cell Is lCell)
                                            ' &H201 is the left-button-down message, addressed to
                                            ' the label's picture box. It is handed to the grid's
                                            ' message filter first, as a message filter sees a
                                            ' message before the control does, and then the
                                            ' picture's OnMouseDown runs at the label's centre.
                                            Dim lPress As System.Windows.Forms.Message = System.Windows.Forms.Message.Create(lLabel.pctContent.Handle, &H201, IntPtr.Zero, IntPtr.Zero)
                                            CType(GridOf(f, lCell).GridControl1, IMessageFilter).PreFilterMessage(lPress)
                                            Raise(lLabel.pctContent, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, lLabel.Width \ 2, lLabel.Height \ 2, 0))
                                            Settle(200)
                                            Log.Trace.Unit.InputString = "YES"
                                            ' With YES as the answer, Delete empties the pressed
                                            ' cell. Undo then brings back its field, whose text is
                                            ' Quantity.
                                            KeyOnGrid(f, lCell, Keys.Delete)
                                            Assert.AreEqual(0, lCell.Components.Count)
                                            Click(f.cmdUndo)
                                            Assert.AreEqual("Quantity", lCell.DisplayString)
                                        End Sub)
    End Sub

    ''' <summary>Inserts a text into the cell (after its fields) and shows its text property panel.</summary>
    Private Shared Function NewText(ByVal f As RDfMain, ByVal iCell As RDCell, ByVal iText As String) As RDPropertyCellCompText
        SelectCell(f, iCell)
        Click(f.cmdInsertText)
        TypeInCell(f, iCell, iText)
        ' Components.Count used as the position picks the last component, the text just typed,
        ' because Comp counts from 1. The panel of that text is returned.
        Return ClickField(Of RDPropertyCellCompText)(f, Comp(iCell, iCell.Components.Count))
    End Function

    <Test>
    Public Sub LanguageDependentTextsInThePropertyPanel()
        NewStore(True)
        RunDesigner(Sub(d) d.Run("KM_ENTERPRISEREPORTING", "RDSALES"), Sub(f)
            ' the panel is built anew for each change of its field
            Dim lPanel As Func(Of RDPropertyCellCompText) = Function() CType(f.RDControl.RdPropertyContainer.Controls(0), RDPropertyCellCompText)
            ' local texts: each gets the next key
            Dim lTitle As RDCell = CellAt(1, 2)
            ' Checking rbtBExText on the returned panel makes the text a ReportText. Every later
            ' read goes through lPanel because each change builds a new panel.
            NewText(f, lTitle, "Sales").rbtBExText.Checked = True
            Assert.AreEqual(RDCellComponent.eCustomTextType.ReportText, Comp(lTitle).CustomTextType)
            Assert.AreEqual("001", lPanel().txtKeyLocal.Text)
            ' The local text is edited under its own key and reaches the cell once Enter is
            ' pressed in its box.
            lPanel().txtTextLocal.Text = "Sales by Material"
            PressEnter(lPanel().txtTextLocal)
            Assert.AreEqual("Sales by Material", lTitle.DisplayString)
            Dim lFooter As RDCell = CellAt(3, 2)
            NewText(f, lFooter, "Total").rbtBExText.Checked = True
            ' The second local text takes the next key, 002, and the local list then offers both
            ' texts.
            Assert.AreEqual("002", Comp(lFooter).LangTextLocal.Key)
            Assert.AreEqual(2, lPanel().cmbTextListLocal.Items.Count)
            ' the central text pool: pick a text, then add one through "Edit Texts..."
            lPanel().sTabLanguageTextType.SelectedIndex = 1
            Assert.AreEqual(RDCellComponent.eCustomTextType.BExText, Comp(lFooter).CustomTextType)
            lPanel().cmbTextListCentral.SelectedItem = "Confidential"
            Assert.AreEqual("CONFIDENTIAL", Comp(lFooter).LangTextCentral.Key)
            Assert.AreEqual("Confidential", lFooter.DisplayString)
            ' The Edit Texts dialog is answered with a new key, a new text and OK, and the new
            ' entry becomes the footer's central text.
            Dim lHandler As EventHandler = Sub(s, e)
                                               Dim lForm As Form = CType(s, Form)
                                               lForm.Controls.Find("txtKey", True)(0).Text = "GRAND_TOTAL"
                                               lForm.Controls.Find("txtText", True)(0).Text = "Grand Total"
                                               CType(lForm.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                           End Sub
            AddHandler StandInDialogs.DialogShown, lHandler
            lPanel().btnEditCentralText.PerformClick()
            ' The handler is removed right after the click, so later dialogs are not answered with
            ' these values.
            RemoveHandler StandInDialogs.DialogShown, lHandler
            Assert.AreEqual("Grand Total", lFooter.DisplayString)
            Assert.AreEqual("GRAND_TOTAL", Comp(lFooter).LangTextCentral.Key)
            ' a program text; an unknown key shows the key
            lPanel().sTabLanguageTextType.SelectedIndex = 2
            lPanel().txtABAPReport.Text = "RSZTEXTS"
            lPanel().txtKeyBW3x.Text = "270"
            lPanel().btnGetBW3xText.PerformClick()
            Assert.AreEqual("Description", lFooter.DisplayString)
            lPanel().txtKeyBW3x.Text = "999"
            lPanel().btnGetBW3xText.PerformClick()
            Assert.AreEqual("[999]", lFooter.DisplayString)
        End Sub)
    End Sub

    ''' <summary>Opens the presentation combo of the BW field panel and picks an entry.</summary>
    Private Shared Sub PickPresentation(ByVal iPanel As RDPropertyCellComponentBWField, ByVal iText As String)
        ' A mouse press opens the combo's drop-down, whose items are then read by reflection from
        ' ComboBoxBase's non-public mDropDown field. If that field is absent, GetField returns
        ' Nothing and the call throws.
        Raise(iPanel.scmbPresentation, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Dim lDropDown As ToolStripDropDown = CType(GetType(Syncfusion.Windows.Forms.Tools.ComboBoxBase).GetField("mDropDown", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(iPanel.scmbPresentation), ToolStripDropDown)
        For Each lItem As ToolStripItem In lDropDown.Items
            ' Every item whose text equals iText is clicked, and the drop-down is closed
            ' afterwards even when nothing matched.
            If lItem.Text = iText Then lItem.PerformClick()
        Next
        lDropDown.Close()
        Settle(200)
    End Sub

    <Test>
    Public Sub ChangeThePresentationOfBWFields()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' a text field offers the text presentations of its characteristic
                                            Dim lText As RDCellComponent = Comp(CellAt(2, 2))
                                            Dim lPanel As RDPropertyCellComponentBWField = ClickField(Of RDPropertyCellComponentBWField)(f, lText)
                                            ' The text field starts at Standard, which maps to
                                            ' TEXT. Picking Long Text gives LONG_TEXT, and a panel
                                            ' fetched again by a fresh click shows the stored
                                            ' choice.
                                            Assert.AreEqual("Standard", lPanel.scmbPresentation.Text)
                                            PickPresentation(lPanel, "Long Text")
                                            Assert.AreEqual(RDPresentation.ePresentation.LONG_TEXT, lText.CellContext.Presentation.Type)
                                            lPanel = ClickField(Of RDPropertyCellComponentBWField)(f, lText)
                                            Assert.AreEqual("Long Text", lPanel.scmbPresentation.Text)
                                            PickPresentation(lPanel, "Standard")
                                            Assert.AreEqual(RDPresentation.ePresentation.TEXT, lText.CellContext.Presentation.Type)
                                            ' a key field only the key ones
                                            lPanel = ClickField(Of RDPropertyCellComponentBWField)(f, Comp(CellAt(2, 1)))
                                            ' The key field's list must hold exactly one entry,
                                            ' Key, compared by the items' strings.
                                            Assert.AreEqual({"Key"}, lPanel.scmbPresentation.ListControl.Items.Cast(Of Object).Select(Function(o) o.ToString).ToArray)
                                        End Sub)
    End Sub

    <Test>
    Public Sub CellContentIsSavedAndRestoredWithTheReport()
        NewStore(True)
        RunDesigner(Sub(d) d.Run("KM_ENTERPRISEREPORTING", "RDSALES"), Sub(f)
            Dim lPanel As Func(Of RDPropertyCellCompText) = Function() CType(f.RDControl.RdPropertyContainer.Controls(0), RDPropertyCellCompText)
            ' The text is three spaces. The saved component records them as a spaces attribute of
            ' 3, and the clone gives back the three spaces.
            NewText(f, CellAt(1, 2), "   ")
            ' Cells (3, 2), (2, 2) and (2, 3) get a central, a program and a local text in turn.
            ' Cells (2, 2) and (2, 3) already hold a component, so their new text is component 2.
            NewText(f, CellAt(3, 2), "Total").rbtBExText.Checked = True
            lPanel().sTabLanguageTextType.SelectedIndex = 1
            lPanel().cmbTextListCentral.SelectedItem = "Confidential"
            NewText(f, CellAt(2, 2), "Note").rbtBExText.Checked = True
            lPanel().sTabLanguageTextType.SelectedIndex = 2
            lPanel().txtABAPReport.Text = "RSZTEXTS"
            lPanel().txtKeyBW3x.Text = "270"
            lPanel().btnGetBW3xText.PerformClick()
            ' The assertions below expect this local text to have key 001, although Total and Note
            ' had the local-text option checked before they were switched to other kinds.
            NewText(f, CellAt(2, 3), "Local").rbtBExText.Checked = True
            SelectCell(f, CellAt(3, 1))
            ' The image and the chart likewise land as component 2 of cells that already hold one.
            WithStandInDialog("/Customer/Images/logo_blue.gif", Sub() Click(f.cmdInsertGrafic))
            SelectCell(f, CellAt(1, 3))
            Click(f.cmdInsertChart)
            Dim lChart As RDCellComponent = Comp(CellAt(1, 3), 2)
            ' The chart editor is launched with unit-test mode on, outside WithChartDialog. The
            ' chart's XML after this call is what both the save and the clone must keep.
            lChart.LaunchChartEditior()
            ' the saved report keeps the kind and key of each text, the image's link, the chart
            RDReportCommon.Controller.SaveReportOffline()
            Dim lSaved As New XmlDocument
            ' The offline save writes the report to Reports\ under TempPath, named by the report's
            ' TechName plus .xml. Each component is found in that file by its Guid child element.
            lSaved.Load(RDCommon.TempPath & "Reports\" & RDReportCommon.Report.TechName & ".xml")
            Dim lSavedComponent As Func(Of RDCellComponent, XmlNode) = Function(c) lSaved.SelectSingleNode("//Component[Guid='" & c.Guid & "']")
            Assert.AreEqual("3", lSavedComponent(Comp(CellAt(1, 2))).SelectSingleNode("DisplayString/@spaces").Value)
            Assert.AreEqual("CONFIDENTIAL", lSavedComponent(Comp(CellAt(3, 2))).SelectSingleNode("CustomTextDetails/@BExKey").Value)
            Assert.AreEqual("270", lSavedComponent(Comp(CellAt(2, 2), 2)).SelectSingleNode("CustomTextDetails/@ProgramKey").Value)
            Assert.AreEqual("001", lSavedComponent(Comp(CellAt(2, 3), 2)).SelectSingleNode("CustomTextDetails/@LocalKey").Value)
            Assert.AreEqual("bwmimerep:///Customer/Images/logo_blue.gif", lSavedComponent(Comp(CellAt(3, 1), 2)).SelectSingleNode("Link").InnerText)
            Assert.AreEqual(lChart.ChartXML, lSavedComponent(lChart).SelectSingleNode("ChartXML").InnerXml)
            ' and reads them back (the cells' copies go through the same XML)
            Dim lCopy As Func(Of RDCell, Integer, RDCellComponent) = Function(c, i) Comp(CType(c.Clone(), RDCell), i)
            Assert.AreEqual("   ", lCopy(CellAt(1, 2), 1).DisplayString)
            Assert.AreEqual("CONFIDENTIAL", lCopy(CellAt(3, 2), 1).LangTextCentral.Key)
            Assert.AreEqual("RSZTEXTS", lCopy(CellAt(2, 2), 2).LangTextABAPReport.ReportName)
            Assert.AreEqual(RDCellComponent.eCustomTextType.ReportText, lCopy(CellAt(2, 3), 2).CustomTextType)
            ' The clone's image again has the logo's 24 × 16 size, the same size the image test
            ' checks right after the insert.
            Assert.AreEqual(New Size(24, 16), lCopy(CellAt(3, 1), 2).Image.Size, "the image is loaded from the repository")
            Assert.AreEqual(lChart.ChartXML, lCopy(CellAt(1, 3), 2).ChartXML)
        End Sub)
    End Sub
End Class
