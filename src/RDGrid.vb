' Shows one RDBlock of a report in a Syncfusion GridControl and keeps the grid and the model in
' step in both directions. UpdateView rebuilds the whole grid from the block: it hosts one
' RDHierCellLabel per cell, caches each label by cell Guid in mControlListHash, and records each
' cell's grid position in mCellLinkHash, so that UpdateGridElement and FindCellAndReRender can
' later redraw single elements. Grid selection changes become RDSelection objects that are raised
' through ElementSelected and passed to RDReportCommon.OnElementChanged; SelectElement goes the
' other way, highlighting a model element in the grid. Drag handlers decide the allowed drop
' effect and then move or copy cell components or apply formats, and the resize and hide handlers
' write sizes back to the model. Around each programmatic grid change, RDCommon.SuppressEvents is
' saved, set to True and restored, and pUpdating makes the size handlers return early while the
' grid itself is being rewritten.
Imports dramevel.bi.et.common.appl

Partial Public Class RDGrid

    '=============================================================
    ' Declare event for client to catch
    '=============================================================
    ' this is not used for drag&drop since there is global controller
    Public Event ElementSelected(ByRef iElement As RDSelection)
    Public Event GroupLevelRowSelected(ByVal iRowTop As Integer, ByVal iRowBottom As Integer)
    Private WithEvents pCellButtonBar As RDCellButtonBar
    '=============================================================
    ' MEMBER VARIABLES
    '=============================================================
    Private pRepository As New RDGridRepository
    Private pReport As RDReport
    ''' <summary>
    ''' True while UpdateView, SelectElement, UpdateGridElement or the hide handlers change the grid
    ''' from code. ColWidthsChanged, ResizingColumns, RowHeightsChanged, ResizingRows, ColsHidden
    ''' and RowsHidden return at once while it is set, so sizes set from the model are not written
    ''' back into the model.
    ''' </summary>
    Private pUpdating As Boolean
    ''' <summary>
    ''' The selection this grid reports to clients. It is Nothing when the grid has no selection.
    ''' CreateSelection rebuilds it on each new grid selection, a format drop replaces it with the
    ''' drop target, and the CurrentSelection setter lets callers set it directly.
    ''' </summary>
    Private pCurSelection As RDSelection
    ''' <summary>
    ''' Block whose rows are on display. The Rows property reads through it, so every cell lookup by
    ''' row number depends on it being set by UpdateView or the Block property.
    ''' </summary>
    Private pBlock As RDBlock

    Private mCurRow As Integer
    Private mCurCol As Integer
    ''' <summary>
    ''' Grid range handled by the last SelectionChanged event, in grid coordinates where row 0 and
    ''' column 0 are the headers. It is used to spot a repeated event for the same range, to find
    ''' the cell to deactivate, by CreateSelection to find the cell to activate, and by
    ''' GetSelectedCellOrNothing and ClearSelection. The resize and hide handlers set it to Nothing,
    ''' so the next selection event can never match it as a repeat.
    ''' </summary>
    Private mLastRangeForSelectionChanged As Syncfusion.Windows.Forms.Grid.GridRangeInfo = Nothing
    ''' <summary>
    ''' Ranges selected in the grid when the drag entered. They are added one by one into a separate
    ''' GridModelSelections rather than kept as a reference to GridControl1.Selections, and
    ''' DerivedDragOver selects them again while Alt is held.
    ''' </summary>
    Private pLastSelection As Syncfusion.Windows.Forms.Grid.GridModelSelections = Nothing
    ''' <summary>
    ''' One-cell range under the pointer at the last DragOver that got that far. While the pointer
    ''' stays inside the same cell, DerivedDragOver returns mLastEffectForDrop instead of
    ''' re-selecting and re-evaluating; DragEnter sets it to Nothing.
    ''' </summary>
    Private mLastRangeForDrop As Syncfusion.Windows.Forms.Grid.GridRangeInfo
    ''' <summary>Effect set by that DragOver; Mono starts each DragOver without the last effect.</summary>
    Private mLastEffectForDrop As DragDropEffects
    ''' <summary>
    ''' Maps each cell Guid to an Integer array {row, column} of its grid position. UpdateView
    ''' creates it anew and fills it, and FindCellWithElementInGrid reads it to locate cells for
    ''' re-rendering.
    ''' </summary>
    Private mCellLinkHash As Hashtable
    ''' <summary>
    ''' Maps each cell Guid to the RDHierCellLabel that shows it. UpdateView creates it only when
    ''' called with iInitial True, so later rebuilds reuse the labels through RenderCellInGrid. It
    ''' must exist before any cell is rendered, and RemoveAllControlsOnGrid unhooks the labels and
    ''' empties it.
    ''' </summary>
    Private mControlListHash As Hashtable

    ''' <summary>
    ''' InitializeComponent creates GridControl1, so it has to run before the header numbering is
    ''' set and before CreateContextMenu attaches the popup menu to this control.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' With Excel-like numbering, the grid's own numbered row and column headers are switched
        ' on.
        If RDReportCommon.UseExcelLikeNumbering Then
            GridControl1.NumberedColHeaders = True
            GridControl1.NumberedRowHeaders = True
        End If
        CreateContextMenu()        ' Add any initialization after the InitializeComponent() call.
    End Sub

    '=============================================================
    ' PUBLIC PROPERTIES
    '=============================================================

    Public Property CurrentSelection() As RDSelection
        Get
            Return pCurSelection
        End Get
        Set(ByVal Value As RDSelection)
            pCurSelection = Value
            ' Besides storing the selection, the setter records its coordinates as the last
            ' handled range, so a following SelectionChanged for exactly that range only
            ' re-announces the selection instead of rebuilding it. For example, a selection at Top
            ' 2, Left 3, Bottom 2, Right 3 is stored as GridRangeInfo.Cells(2, 3, 2, 3). The grid
            ' highlight itself is not changed here.
            If pCurSelection IsNot Nothing Then
                Dim lRangeInfo As RDCommon.GridCordinates
                mLastRangeForSelectionChanged = New Syncfusion.Windows.Forms.Grid.GridRangeInfo
                lRangeInfo = pCurSelection.GetCoordinates
                mLastRangeForSelectionChanged = Syncfusion.Windows.Forms.Grid.GridRangeInfo.Cells(lRangeInfo.Top, lRangeInfo.Left, lRangeInfo.Bottom, lRangeInfo.Right)
            Else
                mLastRangeForSelectionChanged = Nothing
            End If
        End Set
    End Property


    Public Property Block() As RDBlock
        Get
            Return pBlock
        End Get
        Set(ByVal Value As RDBlock)
            pBlock = Value
        End Set
    End Property


    ''' <summary>
    ''' Rows of the shown block, indexed by grid row number throughout this class: UpdateView places
    ''' Rows.Item(1) in grid row 1, and row 0 is the column-header row, which has no RDRow.
    ''' </summary>
    Public ReadOnly Property Rows() As RDRows
        Get
            Log.Trace.Assert(pBlock IsNot Nothing, "No information provided")
            Return pBlock.GetRows

        End Get
    End Property

    Public ReadOnly Property CurRow() As Integer
        Get
            Return mCurRow
        End Get
    End Property

    Public ReadOnly Property CurCol() As Integer
        Get
            Return mCurCol
        End Get
    End Property
    Public ReadOnly Property GridHeight() As Integer
        Get
            ' Sum of the row heights from the header row 0 through the last row.
            ' GridControl1_Resize uses it to size the grid control to its content.
            Return GridControl1.RowHeights.GetTotal(0, GridControl1.RowCount)
        End Get
    End Property

    Public ReadOnly Property GridWidth() As Integer
        Get
            ' Sum of the column widths from the header column 0 through the last column, plus one
            ' pixel.
            Return (GridControl1.ColWidths.GetTotal(0, GridControl1.ColCount)) + 1
        End Get
    End Property

    '=============================================================
    ' EVENTLISTENERS
    '=============================================================
    Private Sub GridControl1_SelectionChanged(ByVal sender As Object, _
                                              ByVal e As Syncfusion.Windows.Forms.Grid.GridSelectionChangedEventArgs) _
                                       Handles GridControl1.SelectionChanged
        ' Handling order: return while events are suppressed; if the new range equals the last
        ' handled range, only refresh the context menu and re-announce; otherwise deactivate the
        ' cell activated for the last range, record the new range, build the selection and notify.
        ' For example, a second event for cell (2,3) after a first one for (2,3) takes the short
        ' path and does not rebuild pCurSelection.
        Try

            ' ignore selctions while internal indicator is on
            If RDCommon.SuppressEvents Then Return

            ' workaround for old RD if SelectionChanged event is fired too often
            If mLastRangeForSelectionChanged IsNot Nothing AndAlso e.Range IsNot Nothing Then

                ' A repeat is recognised only when a selection exists and all four edges match the
                ' last handled range.
                If pCurSelection IsNot Nothing AndAlso _
                        mLastRangeForSelectionChanged.Top = e.Range.Top AndAlso _
                        mLastRangeForSelectionChanged.Bottom = e.Range.Bottom AndAlso _
                        mLastRangeForSelectionChanged.Left = e.Range.Left AndAlso _
                        mLastRangeForSelectionChanged.Right = e.Range.Right Then
                    ' On a repeat the existing selection is re-announced unchanged: its context
                    ' menu, the ElementSelected event and a SelectElement redraw.
                    RDReportCommon.Controller.RDControl.SetXPContextMenu(GridControl1, pCurSelection.getContextMenu)
                    Me.OnCurrentSelectionChanged()
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.SelectElement, pCurSelection, Nothing)
                    Exit Sub
                End If

                ' Requiring Top > 0 and Left > 0 leaves out ranges that start in the header row or
                ' header column, which have no RDCell behind them.
                If Not mLastRangeForSelectionChanged.IsEmpty AndAlso _
                            (mLastRangeForSelectionChanged.Top > 0 And mLastRangeForSelectionChanged.Left > 0) Then
                    Dim lCell As RDCell = Nothing
                    Try

                        lCell = RDReportCommon.cRDCell(RDReportCommon.cRDRow(Rows(mLastRangeForSelectionChanged.Top)). _
                                        getCells.Item(mLastRangeForSelectionChanged.Left))

                        ' And binds tighter than OrElse, so the test is "the cell is merged, or
                        ' the last range was exactly one cell". These are the cases in which
                        ' CreateSelection activated the cell, so only such a cell is deactivated.
                        If lCell.isMerged OrElse _
                            mLastRangeForSelectionChanged.Top = mLastRangeForSelectionChanged.Bottom And _
                                mLastRangeForSelectionChanged.Left = mLastRangeForSelectionChanged.Right Then
                            Log.Debug.Assert(Not lCell.isMergedFollow, "event on this cell!?", "")
                            Try
                                RDReportCommon.cRDCell(RDReportCommon.cRDRow(Rows(mLastRangeForSelectionChanged.Top)). _
                                    getCells.Item(mLastRangeForSelectionChanged.Left)).RaiseEventDeActivate()
                            Catch ex As Exception
                                Log.Debug.Exception(ex, "element not selected. investigate why?")
                            End Try
                        End If
                    Catch ex As Exception
                        ' The lookup fails when the last range no longer fits the current rows,
                        ' for example after the block was rebuilt with fewer rows; the failure is
                        ' logged and the new selection is still processed.
                        Log.Debug.Exception(ex, "Cell not found -> inconsistency in Last Selection (Model is probably OK)")
                    End Try
                End If
            End If

            mLastRangeForSelectionChanged = New Syncfusion.Windows.Forms.Grid.GridRangeInfo

            ' This must be set before CreateSelection runs, because CreateSelection looks up the
            ' cell to activate from this field rather than from its range argument.
            mLastRangeForSelectionChanged = Syncfusion.Windows.Forms.Grid.GridRangeInfo.Cells(e.Range.Top, e.Range.Left, e.Range.Bottom, e.Range.Right)

            CreateSelection(e.Range)

            Me.OnCurrentSelectionChanged()

            ' Listeners get the SelectElement redraw after ElementSelected has already been raised
            ' by OnCurrentSelectionChanged.
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.SelectElement, pCurSelection, Nothing)

        Catch ex As Exception
            ' Any failure in the handler is logged and swallowed, so the grid's own selection
            ' stays as the user made it even if the model was not updated.
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds pCurSelection from the grid's current selections. No ranges gives Nothing; one
    ''' range gives a contiguous RDSelection; several ranges give a selection over all of them. A
    ''' single data cell, or a range that exactly covers a merged master cell, is reduced to that
    ''' one cell and activated. For example, a master merged over rows 2 to 3 and columns 4 to 6
    ''' selected as (2,4,3,6) becomes the coordinates (2,4,2,4).
    ''' </summary>
    Private Sub CreateSelection(ByVal iRange As Syncfusion.Windows.Forms.Grid.GridRangeInfo)
        If iRange.IsEmpty Then
            pCurSelection = Nothing
            Exit Sub
        End If
        Dim lRangeInfoReturn As New RDCommon.GridCordinates()
        Log.Push(Log.Level.DebugInfo, "SelectionChanged: " & iRange.ToString, Nothing)
        If GridControl1.Selections.Count = 0 Then
            pCurSelection = Nothing
        ElseIf GridControl1.Selections.Count = 1 Then
            ' The coordinates come from the grid's first stored range, not from the event range
            ' passed in.
            Dim muhrange As Syncfusion.Windows.Forms.Grid.GridRangeInfo = GridControl1.Selections.Ranges(0)
            lRangeInfoReturn.Top = muhrange.Top
            lRangeInfoReturn.Bottom = muhrange.Bottom
            lRangeInfoReturn.Left = muhrange.Left
            lRangeInfoReturn.Right = muhrange.Right
            ' Only plain cell ranges clear of the header row and header column go through
            ' activation; row, column and table ranges are kept as they are.
            If iRange.RangeType = Syncfusion.Windows.Forms.Grid.GridRangeInfoType.Cells AndAlso (iRange.Top > 0 And iRange.Left > 0) Then
                Dim lSingleSelection As Boolean = False

                ' This reads the cell at the top-left corner of the last handled range, which the
                ' SelectionChanged handler has just set to the event range.
                Dim lCell As RDCell = RDReportCommon.cRDCell(RDReportCommon.cRDRow(Rows(mLastRangeForSelectionChanged.Top)). _
                                            getCells.Item(mLastRangeForSelectionChanged.Left))

                If iRange.Top = iRange.Bottom And iRange.Left = iRange.Right Then
                    lSingleSelection = True
                End If

                ' The range is treated as one cell only when it is a merged master and its merge
                ' area matches the selected range edge for edge; a merged cell selected together
                ' with neighbours stays a range.
                If Not lSingleSelection AndAlso lCell.isMerged And _
                        lCell.MergeType = RDCell.eMergeType.Master AndAlso _
                        lCell.MergeCoordinates.Top = iRange.Top AndAlso _
                        lCell.MergeCoordinates.Bottom = iRange.Bottom AndAlso _
                        lCell.MergeCoordinates.Left = iRange.Left AndAlso _
                        lCell.MergeCoordinates.Right = iRange.Right Then
                    ' Bottom and right are pulled back onto the top-left corner, so the master
                    ' cell alone is selected.
                    lRangeInfoReturn.Right = muhrange.Left
                    lRangeInfoReturn.Bottom = muhrange.Top
                    lSingleSelection = True
                End If
                If lSingleSelection Then
                    Try
                        ' A failed activation is logged, and the selection below is still created.
                        lCell.RaiseEventActivate()
                    Catch ex As Exception
                        Log.Debug.Exception(ex, "element not selected. investigate why?")
                    End Try
                End If
            End If

            pCurSelection = New RDSelection(lRangeInfoReturn, Rows)
        Else
            ' With several ranges, for example after Ctrl-clicking separate cells, all grid ranges
            ' go into one selection.
            pCurSelection = New RDSelection(GridControl1.Selections.Ranges, Rows)
        End If
    End Sub
    ''' <summary>
    ''' ElementSelected is raised even when pCurSelection is Nothing, so clients also learn about a
    ''' cleared selection; the context menu changes only when there is a selection.
    ''' </summary>
    Private Sub OnCurrentSelectionChanged()
        If Not pCurSelection Is Nothing Then
            Log.Push(Log.Level.DebugInfo, "OnCurrentSelectionChanged: " & pCurSelection.ToString, Nothing)
            RDReportCommon.Controller.RDControl.SetXPContextMenu(GridControl1, pCurSelection.getContextMenu)
        End If
        RaiseEvent ElementSelected(pCurSelection)
    End Sub

    ''' <summary>
    ''' Handler for a label's CellSelected event. The cell becomes the single grid selection unless
    ''' the current selection is non-contiguous, so a multi-range selection is not collapsed onto
    ''' one of its cells; the control repaints in every case.
    ''' </summary>
    Private Sub ProcessCellSelectedEvent(ByVal iCell As RDCell)
        If pCurSelection Is Nothing Then
            SelectSingleCell(iCell)
        ElseIf pCurSelection IsNot Nothing AndAlso Not pCurSelection.isNonContiguousRange Then
            SelectSingleCell(iCell)
        End If
        Me.Refresh()
    End Sub

    Private Sub ProcessCellDeselectedEvent(ByVal iCell As RDCell)
        DeselectSingleCell(iCell)
    End Sub

    ''' <summary>
    ''' Handler for a label's CellRerender event; the cell is found through mCellLinkHash and drawn
    ''' again.
    ''' </summary>
    Private Sub ProcessCellRerenderEvent(ByVal iCell As RDCell)
        FindCellAndReRender(iCell)
    End Sub

    ''' <summary>
    ''' Moves the grid selection and the current cell to one cell. SuppressEvents is held True so
    ''' the selection events fired by SelectRange and Activate are ignored by the SelectionChanged
    ''' handler. Because errors are caught inside, the previous flag value is always restored.
    ''' </summary>
    Private Sub SelectSingleCell(ByVal iCell As RDCell)
        Dim lLastSE As Boolean = RDCommon.SuppressEvents

        RDCommon.SuppressEvents = True

        Try
            Dim ri As Syncfusion.Windows.Forms.Grid.GridRangeInfo
            ri = Syncfusion.Windows.Forms.Grid.GridRangeInfo.Cells( _
                    iCell.GetCoordinates.Top, _
                    iCell.GetCoordinates.Left, _
                    iCell.GetCoordinates.Top, _
                    iCell.GetCoordinates.Left)
            GridControl1.Selections.Clear()
            GridControl1.Selections.SelectRange(ri, True)
            ' The grid's record of its selection follows, so keys reach this cell.
            mLastRangeForSelectionChanged = ri


            ' The current cell is first moved without activation and then activated at the same
            ' position, so keyboard input goes to this cell.
            GridControl1.CurrentCell.SetCurrentCellNoActivate( _
                            iCell.GetCoordinates.Top, _
                            iCell.GetCoordinates.Left)
            GridControl1.CurrentCell.Activate( _
                            iCell.GetCoordinates.Top, _
                            iCell.GetCoordinates.Left)
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
        RDCommon.SuppressEvents = lLastSE
    End Sub

    ''' <summary>
    ''' Deactivates the grid's current cell while events are suppressed, bracketed by BeginUpdate
    ''' and EndUpdate on the given cell. Neither the grid selection nor
    ''' mLastRangeForSelectionChanged is changed here.
    ''' </summary>
    Private Sub DeselectSingleCell(ByVal iCell As RDCell)
        Dim lLastSE As Boolean = RDCommon.SuppressEvents

        RDCommon.SuppressEvents = True

        GridControl1.Item( _
            iCell.GetCoordinates.Top, _
            iCell.GetCoordinates.Left) _
                .BeginUpdate()
        Try
            GridControl1.CurrentCell.ResetCurrentCellWithoutDeactivate()
            GridControl1.CurrentCell.Deactivate(True)
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
        GridControl1.Item( _
            iCell.GetCoordinates.Top, _
            iCell.GetCoordinates.Left) _
                .EndUpdate()


        RDCommon.SuppressEvents = lLastSE
    End Sub

    ''' <summary>
    ''' Adds the range to the grid selection without clearing it first, so several calls build up a
    ''' multi-range selection, as SelectElement does for non-contiguous selections. It always
    ''' returns True, which SelectElement uses as its "in grid" result.
    ''' </summary>
    Private Function SelectElementInGrid( _
                                ByVal iTop As Integer, _
                                ByVal iLeft As Integer, _
                                ByVal iBottom As Integer, _
                                ByVal iRight As Integer) As Boolean

        Dim lRangeInfo As New Syncfusion.Windows.Forms.Grid.GridRangeInfo

        lRangeInfo = Syncfusion.Windows.Forms.Grid.GridRangeInfo.Cells(iTop, iLeft, iBottom, iRight)
        GridControl1.Selections.SelectRange(lRangeInfo, True)

        Return True
    End Function
    ''' <summary>
    ''' If the last handled range was exactly one data cell, that cell is rendered again from the
    ''' model first; then the grid selection and the current cell are cleared. pCurSelection and
    ''' mLastRangeForSelectionChanged are kept as they were.
    ''' </summary>
    Public Sub ClearSelection()
        Try
            If Not mLastRangeForSelectionChanged Is Nothing AndAlso _
                        Not mLastRangeForSelectionChanged.IsEmpty AndAlso _
                        (mLastRangeForSelectionChanged.Top > 0 And mLastRangeForSelectionChanged.Left > 0) Then
                If mLastRangeForSelectionChanged.Top = mLastRangeForSelectionChanged.Bottom And mLastRangeForSelectionChanged.Left = mLastRangeForSelectionChanged.Right Then
                    Try
                        RenderCellInGrid(RDReportCommon.cRDCell(RDReportCommon.cRDRow(Rows(mLastRangeForSelectionChanged.Top)). _
                                            getCells.Item(mLastRangeForSelectionChanged.Left)), mLastRangeForSelectionChanged.Top, mLastRangeForSelectionChanged.Left)
                    Catch ex As Exception
                        Log.Debug.Exception(ex, "element not selected. investigate why?")
                    End Try
                End If
            End If

            GridControl1.Selections.Clear()

            ' The current cell is reset without deactivation and then deactivated explicitly, the
            ' same order DeselectSingleCell uses.
            GridControl1.CurrentCell.ResetCurrentCellWithoutDeactivate()
            GridControl1.CurrentCell.Deactivate(True)
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes the context menu for the current selection on every mouse press. A right click is
    ''' cancelled when the selection is non-contiguous or is the whole block, so the grid's mouse
    ''' handling cannot replace that selection before the menu opens.
    ''' </summary>
    Private Sub GridControl1_GridControlMouseDown(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.CancelMouseEventArgs) Handles GridControl1.GridControlMouseDown
        If pCurSelection IsNot Nothing Then

            RDReportCommon.Controller.RDControl.SetXPContextMenu(GridControl1, pCurSelection.getContextMenu)
            If e.MouseEventArgs.Button = MouseButtons.Right Then
                If pCurSelection.isNonContiguousRange Then ' NonContiguousSelection!
                    e.Cancel = True
                    Exit Sub
                ElseIf TypeOf (pCurSelection.RDElement) Is RDBlock Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Forwards a double click to the RDCell at the clicked row and column of the model.
    ''' </summary>
    Private Sub GridControl1_CellDoubleClick(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridCellClickEventArgs) Handles GridControl1.CellDoubleClick
        Log.Push(Log.Level.DebugInfo, "Grid Cell Double Click Click on " & e.ColIndex & " x " & e.RowIndex, Nothing)
        RDReportCommon.cRDCell(RDReportCommon.cRDRow(Rows(e.RowIndex)).getCells.Item(e.ColIndex)).RaiseEventDoubleClick()
    End Sub

    ' if someone press ctrl-c, ctrl-x, ctrl-v -> do nothing and handle it myself
    Private Sub RDGrid_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' needed for usercontrol key press events!
        RDGridGlobals.DragModeCopy = e.Control

        ' ModifierKeys reads the live keyboard state rather than the event data. Ctrl with C, V, X
        ' or Insert is marked handled so the user control does not act on it; DragModeCopy above
        ' records whether Ctrl was down for the global drag controller.
        If (ModifierKeys And Keys.Control) = Keys.Control Then
            If e.KeyCode = Keys.C OrElse e.KeyCode = Keys.V OrElse e.KeyCode = Keys.X OrElse e.KeyCode = Keys.Insert Then
                ' forget about the control-key press
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keys are taken in three steps: Ctrl+C, Ctrl+X and Ctrl+V are swallowed before any cell sees
    ''' them; then the key goes to the selected single cell, if there is one; finally Shift+Delete
    ''' is swallowed if the cell left it unhandled. Unlike the user control's handler, Ctrl+Insert
    ''' is not stopped here.
    ''' </summary>
    Private Sub GridControl1_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles GridControl1.KeyDown
        Try

            If (ModifierKeys And Keys.Control) = Keys.Control Then
                If e.KeyCode = Keys.C OrElse e.KeyCode = Keys.X OrElse e.KeyCode = Keys.V Then
                    ' forget about the control-key press
                    e.Handled = True
                    Exit Sub
                End If
            End If

            ' Nothing is returned for multi-cell, header or empty selections, so only a single
            ' selected data cell receives keys.
            Dim lCell As RDCell = GetSelectedCellOrNothing()

            If Not lCell Is Nothing Then
                lCell.RaiseEventKeyDown(sender, e)
            End If


            ' forget about shift-DEL
            If Not e.Handled AndAlso (ModifierKeys And Keys.Shift) = Keys.Shift Then
                If e.KeyCode = Keys.Delete Then
                    e.Handled = True
                    Exit Sub
                End If
            End If

        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the RDCell for the last handled range when it is exactly one data cell, with Top
    ''' equal to Bottom, Left equal to Right and both above 0. Empty, header, multi-cell ranges and
    ''' failed lookups give Nothing. A merged cell selected over its full area, such as (2,4,3,6),
    ''' counts as several cells here.
    ''' </summary>
    Private Function GetSelectedCellOrNothing() As RDCell

        ' no selection or more than one cell selected
        If Not mLastRangeForSelectionChanged Is Nothing AndAlso _
                        Not mLastRangeForSelectionChanged.IsEmpty AndAlso _
                        (mLastRangeForSelectionChanged.Top > 0 And mLastRangeForSelectionChanged.Left > 0) Then
            If mLastRangeForSelectionChanged.Top = mLastRangeForSelectionChanged.Bottom And mLastRangeForSelectionChanged.Left = mLastRangeForSelectionChanged.Right Then
                Try
                    Return RDReportCommon.cRDCell(RDReportCommon.cRDRow(Rows(mLastRangeForSelectionChanged.Top)). _
                                        getCells.Item(mLastRangeForSelectionChanged.Left))
                Catch ex As Exception
                    Log.Debug.Exception(ex, "element not selected. investigate why?")
                End Try
            End If
        End If

        Return Nothing
    End Function

    Private Sub GridControl1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles GridControl1.DragEnter
        Dim lSuppressEvent As Boolean = RDCommon.SuppressEvents

        RDCommon.SuppressEvents = True

        ' A snapshot is taken only when at least one range is selected; otherwise the one from an
        ' earlier drag stays in pLastSelection.
        If Not GridControl1.Selections Is Nothing AndAlso Not GridControl1.Selections.Ranges.Count = 0 Then
            pLastSelection = New Syncfusion.Windows.Forms.Grid.GridModelSelections(New Syncfusion.Windows.Forms.Grid.GridModel)
            For Each lRange As Syncfusion.Windows.Forms.Grid.GridRangeInfo In GridControl1.Selections.Ranges
                pLastSelection.Add(lRange)
            Next
        End If

        RDCommon.SuppressEvents = lSuppressEvent
        ' A new drag works out its effect afresh, also over the cell where the last one ended.
        mLastRangeForDrop = Nothing
        Log.Push(Log.Level.DebugInfo, "DragEnter", Nothing)
    End Sub

    ''' <summary>
    ''' Sets SuppressEvents to False outright rather than to a saved value.
    ''' </summary>
    Private Sub GridControl1_DragLeave(ByVal sender As Object, ByVal e As EventArgs) Handles GridControl1.DragLeave
        ' workaround for the event that someone drops outside of the grid
        RDCommon.SuppressEvents = False
    End Sub

    ''' <summary>
    ''' Runs in two stages. First the grid selection follows the pointer, or with Alt held the
    ''' selection from before the drag is shown again. Then the effect is chosen from the type of
    ''' the dragged object and, for cell components, from the target cell. The effect is stored in
    ''' mLastEffectForDrop for the same-cell shortcut.
    ''' </summary>
    Private Sub GridControl1_DerivedDragOver(ByRef DrgEvent As System.Windows.Forms.DragEventArgs) Handles GridControl1.DerivedDragOver


        Dim lPoint As System.Drawing.Point
        ' The screen position of the drag is converted to client coordinates before the grid maps
        ' it to a row and column.
        lPoint = Me.PointToClient(New System.Drawing.Point(DrgEvent.X, DrgEvent.Y))
        Dim lRow As Integer, lColumn As Integer
        Try
            ' When the point is not over any cell, Effect is left as it was.
            If GridControl1.PointToRowCol(lPoint, lRow, lColumn, 1) Then
                If (ModifierKeys And Keys.Alt) <> Keys.Alt Then
                    ' Select the current cell if the user is dragging over it
                    Dim nextRange As Syncfusion.Windows.Forms.Grid.GridRangeInfo = Syncfusion.Windows.Forms.Grid.GridRangeInfo.Cells(lRow, lColumn, lRow, lColumn)

                    ' Repeated DragOver calls inside the same cell reuse the stored effect instead
                    ' of clearing and reselecting. For example, small moves inside cell (3,2) keep
                    ' the effect chosen on entering that cell.
                    If mLastRangeForDrop IsNot Nothing AndAlso nextRange.Info = mLastRangeForDrop.Info Then
                        DrgEvent.Effect = mLastEffectForDrop
                        Exit Sub
                    End If


                    GridControl1.Selections.Clear()

                    ' All is only provisional; the checks on the dragged object below overwrite
                    ' it.
                    DrgEvent.Effect = DragDropEffects.All

                    Dim lLastSE As Boolean = RDCommon.SuppressEvents
                    RDCommon.SuppressEvents = True
                    GridControl1.Selections.SelectRange(nextRange, True)
                    ' Recorded after the cell is selected, so the next call over the same cell
                    ' takes the shortcut above.
                    mLastRangeForDrop = nextRange
                    RDCommon.SuppressEvents = lLastSE
                Else
                    ' if alt-key is pressed the selected cells are content of the browse for multientry dialog, not a drop source,
                    ' so the drop might be allowed from everywhere
                    If pLastSelection IsNot Nothing Then
                        If Not pLastSelection.Ranges.Count = 0 Then
                            GridControl1.Selections.Clear()

                            DrgEvent.Effect = DragDropEffects.All

                            Dim lLastSE As Boolean = RDCommon.SuppressEvents

                            RDCommon.SuppressEvents = True

                            For Each lRange As Syncfusion.Windows.Forms.Grid.GridRangeInfo In pLastSelection.Ranges
                                GridControl1.Selections.SelectRange(lRange, True)
                            Next

                            RDCommon.SuppressEvents = lLastSE
                        Else
                            Log.Debug.Fail("count = 0", "")
                        End If
                    End If
                End If

                Dim lDragableObject As IRD_DragableObject
                ' Only the first data format of the drag is examined, fetched without conversion;
                ' data that does not implement IRD_DragableObject is refused, and this exit does
                ' not update mLastEffectForDrop.
                If DrgEvent.Data.GetData(DrgEvent.Data.GetFormats.GetValue(0), False) _
                    IsNot Nothing AndAlso TypeOf (DrgEvent.Data.GetData(DrgEvent.Data.GetFormats.GetValue(0), False)) Is IRD_DragableObject Then
                    lDragableObject = CType(DrgEvent.Data.GetData(DrgEvent.Data.GetFormats.GetValue(0), False), IRD_DragableObject)
                Else
                    DrgEvent.Effect = DragDropEffects.None
                    Exit Sub
                End If

                ' A dragged RDbFormat is accepted anywhere over the grid.
                If TypeOf (lDragableObject) Is RDbFormat Then
                    DrgEvent.Effect = DragDropEffects.All
                ElseIf TypeOf (lDragableObject) Is RDCellComponent Then
                    ' Cell components are refused over the row header column, the column header
                    ' row and the corner; over a data cell, the model row and cell must exist and
                    ' the cell must accept the component.
                    If lRow > 0 And lColumn = 0 Then
                        'I am in the hierarchu
                        DrgEvent.Effect = DragDropEffects.None
                    ElseIf lRow = 0 And lColumn > 0 Then
                        'I am in the columnheader
                        DrgEvent.Effect = DragDropEffects.None
                    ElseIf lRow = 0 And lColumn = 0 Then
                        'I am in the corner
                        DrgEvent.Effect = DragDropEffects.None
                    ElseIf lRow > 0 And lColumn > 0 Then
                        ' I am the grid itself
                        Dim lRow_ As RDRow
                        Dim lCell As RDCell
                        Dim lComponent As RDCellComponent

                        lRow_ = RDReportCommon.cRDRow(Rows(lRow))
                        If lRow_ Is Nothing Then
                            DrgEvent.Effect = DragDropEffects.None
                        Else
                            lCell = RDReportCommon.cRDCell(lRow_.getCells.Item(lColumn))
                            If lCell Is Nothing Then
                                DrgEvent.Effect = DragDropEffects.None
                            Else
                                lComponent = RDReportCommon.cRDCellComponent(lDragableObject)
                                If Not (lCell.isAllowed(lComponent)) Then
                                    DrgEvent.Effect = DragDropEffects.None
                                Else

                                    ' The effect now depends on the drag source and the modifier
                                    ' keys.
                                    SetDDEffect(DrgEvent)

                                End If
                            End If
                        End If
                    End If
                ElseIf TypeOf (lDragableObject) Is RDCell Then
                    ' Cells, rows, row patterns, sections, groups, blocks, columns and grids
                    ' cannot be dropped onto the grid.
                    DrgEvent.Effect = DragDropEffects.None
                ElseIf TypeOf (lDragableObject) Is RDRow Then
                    DrgEvent.Effect = DragDropEffects.None
                ElseIf TypeOf (lDragableObject) Is RDRowpattern Then
                    DrgEvent.Effect = DragDropEffects.None
                ElseIf TypeOf (lDragableObject) Is RDSection Then
                    DrgEvent.Effect = DragDropEffects.None
                ElseIf TypeOf (lDragableObject) Is RDGroup Then
                    DrgEvent.Effect = DragDropEffects.None
                ElseIf TypeOf (lDragableObject) Is RDBlock Then
                    DrgEvent.Effect = DragDropEffects.None
                ElseIf TypeOf (lDragableObject) Is RDColumn Then
                    DrgEvent.Effect = DragDropEffects.None
                ElseIf TypeOf (lDragableObject) Is RDGrid Then
                    DrgEvent.Effect = DragDropEffects.None
                Else
                    Log.Debug.Fail("not supported object", "")
                    DrgEvent.Effect = DragDropEffects.None
                End If
                ' Kept for the same-cell shortcut of the next DragOver; the early exits above skip
                ' this line.
                mLastEffectForDrop = DrgEvent.Effect

            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' KeyState is the mouse-button and modifier bit mask: 1 is the left button, plus 4 for Shift
    ''' and plus 8 for Ctrl. Other combinations, for example 13 for Ctrl+Shift, leave Effect as it
    ''' was before this call. Mono leaves the button and the modifiers out of KeyState, so they
    ''' are added here from the keyboard.
    ''' </summary>
    Private Sub SetDDEffect(ByRef DrgEvent As System.Windows.Forms.DragEventArgs)
        ' Only drags that started in the grid get a key-dependent effect. Worked values: Windows
        ' reports 9 for left button plus Ctrl, and 9 Or 1 Or 8 is still 9, giving Copy; Mono
        ' reports 0, and 0 Or 1 Or 8 with Ctrl held is also 9. Other KeyState bits, such as 2 for
        ' the right button or 32 for Alt, give values outside 1, 5 and 9.
        If RDReportCommon.DragSource = RDReportCommon.eDragSource.Grid Then
            ' for internal dragging respect effect
            Select Case DrgEvent.KeyState Or 1 Or If((ModifierKeys And Keys.Shift) = Keys.Shift, 4, 0) Or If((ModifierKeys And Keys.Control) = Keys.Control, 8, 0)
                Case 1
                    'Key Pressed : none
                    DrgEvent.Effect = DragDropEffects.Move
                Case 5
                    'Key Pressed : Shift
                    DrgEvent.Effect = DragDropEffects.Link
                Case 9
                    'Key Pressed : Ctrl
                    DrgEvent.Effect = DragDropEffects.Copy
            End Select
        Else
            ' for dragging from other dragsources don't restrict
            DrgEvent.Effect = DragDropEffects.All
        End If
    End Sub

    ''' <summary>
    ''' Works out the drop target from the drop point: the row header gives that row, the column
    ''' header gives that column, the corner gives the block of the first row, and a data cell gives
    ''' the cell used for updates. With Alt held, the current grid selection is the target. Cell
    ''' components are then moved or copied into the target cell, or a format is applied to the
    ''' target.
    ''' </summary>
    Private Sub GridControl1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles GridControl1.DragDrop
        Try

            Dim lPoint As System.Drawing.Point
            lPoint = Me.PointToClient(New System.Drawing.Point(e.X, e.Y))
            Dim lRow As Integer, lColumn As Integer
            Dim lDragableObject As IRD_DragableObject
            Dim lTarget As IRD_Element = Nothing
            Dim lCells As New RDCells
            Dim lCell As RDCell = Nothing
            Dim lComponent As RDCellComponent
            If GridControl1.PointToRowCol(lPoint, lRow, lColumn, 1) Then
                If (ModifierKeys And Keys.Alt) <> Keys.Alt Then
                    If lRow > 0 And lColumn = 0 Then
                        'I am in the hierarchu
                        lTarget = New RDSelection(RDReportCommon.cRDRow(Rows(lRow)).GetCoordinates, Rows)
                    ElseIf lRow = 0 And lColumn > 0 Then
                        'I am in the columnheader
                        lTarget = New RDSelection(New RDColumn(Rows, lColumn).GetCoordinates, Rows)
                    ElseIf lRow = 0 And lColumn = 0 Then
                        'I am in the corner
                        If Rows.Count > 0 Then
                            ' The corner target is the block of row 1; with no rows the drop ends
                            ' without action.
                            lTarget = New RDSelection(RDReportCommon.cRDRow(Rows(1)).GetCorrespondingBlock.GetCoordinates, Rows)
                        Else
                            lTarget = Nothing
                            Exit Sub
                        End If
                    ElseIf lRow > 0 And lColumn > 0 Then
                        ' I am the grid itself
                        lCell = RDReportCommon.cRDCell(RDReportCommon.cRDRow(Rows(lRow)).getCells.Item(lColumn))
                        If lCell Is Nothing Then
                            Exit Sub
                        Else
                            ' The selection is built on the cell's RealCellForUpdate coordinates;
                            ' lCell is cleared so that further down it is taken only from the
                            ' selection's element.
                            lTarget = New RDSelection(lCell.RealCellForUpdate.GetCoordinates, Rows)
                            lCell = Nothing
                        End If
                    End If
                Else
                    ' if alt-key is pressed the target cells are content of the selected browse for multientry dialog, not a drop source,
                    ' so the drop might be allowed from everywhere
                    lTarget = New RDSelection(GridControl1.Selections.Ranges, Rows)
                End If
            Else
                ' A drop outside any cell turns SuppressEvents off outright, as DragLeave does.
                RDCommon.SuppressEvents = False
                Exit Sub
            End If

            ' The dragged object is read the same way as in DerivedDragOver: the first data format
            ' only, without conversion.
            If e.Data.GetData(e.Data.GetFormats.GetValue(0), False) _
                IsNot Nothing AndAlso TypeOf (e.Data.GetData(e.Data.GetFormats.GetValue(0), False)) Is IRD_DragableObject Then
                lDragableObject = CType(e.Data.GetData(e.Data.GetFormats.GetValue(0), False), IRD_DragableObject)
            Else
                lDragableObject = Nothing
                Exit Sub
            End If

            ' Component drops need a cell as the target element; a nested selection or a range
            ' target ends the drop.
            If TypeOf (lDragableObject) Is RDCellComponent Then
                lComponent = RDReportCommon.cRDCellComponent(lDragableObject)
                If TypeOf CType(lTarget, RDSelection).RDElement Is RDSelection Then
                    Log.Debug.Fail("should not happend", "")
                    Exit Sub
                ElseIf TypeOf CType(lTarget, RDSelection).RDElement Is RDCell Then
                    lCell = RDReportCommon.cRDCell(CType(lTarget, RDSelection).RDElement)
                ElseIf TypeOf CType(lTarget, RDSelection).RDElement Is RDRange Then
                    Exit Sub
                End If

                ' A catalog field is never moved: a clone with IsCatalogField cleared is inserted,
                ' events are turned back on so CellSelected reaches its handlers, and the FillData
                ' redraw carries the command built by CreateComponentCommand.
                If lComponent.IsCatalogField Then
                    lComponent = RDReportCommon.cRDCellComponent(lComponent.Clone(False))
                    lComponent.IsCatalogField = False
                    lCell.InsertComponent(lComponent, True)
                    RDCommon.SuppressEvents = False
                    lCell.RaiseEventCellSelected()
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.FillData, lCell, lCell.CreateComponentCommand(lComponent, lComponent.DisplayString))
                Else
                    ' An existing component is handled only when it has a parent cell other than
                    ' the target; dropping it back onto its own cell does nothing.
                    If lComponent.Parent IsNot Nothing AndAlso lCell.Guid <> lComponent.Parent.Guid Then
                        Dim lOldCell As RDCell = RDReportCommon.cRDCell(lComponent.Parent)

                        ' The effect here is the one chosen during DragOver. Move removes the
                        ' component from its old cell; Copy, Link or All insert a clone, so the
                        ' original stays where it was.
                        If e.Effect = DragDropEffects.Move Then
                            lOldCell.RemoveComponentFromCollection(lComponent)
                        Else
                            ' otherwise clone components and insert
                            lComponent = RDReportCommon.cRDCellComponent(lComponent.Clone(False))
                        End If

                        lCell.InsertComponent(lComponent, True)
                        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Formats, Nothing, Nothing)


                        ' UGLY CODE! Two RedrawModes SelectElement..., overwrite with LastModifiedElement? -> probably not OK
                        lOldCell.RaiseEventCellDeselected()
                        ' Both cells are redrawn: the old cell is deselected and its formatting
                        ' redrawn, then the target cell is selected and redrawn completely.
                        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.AllFormatingBack Or RDCommon.RedrawMode.SelectElement, lOldCell, Nothing)
                        lCell.RaiseEventCellSelected()
                        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.All, lCell, Nothing)
                    End If
                End If

            ElseIf TypeOf (lDragableObject) Is RDFormat Then
                Dim lFormat As RDFormat = RDReportCommon.cRDFormat(lDragableObject)
                ' A format dropped on a single cell can be undone.
                Dim lCommand As RDCommandObject = Nothing
                If TypeOf lTarget Is RDSelection AndAlso TypeOf CType(lTarget, RDSelection).RDElement Is RDCell Then
                    Dim lFormatCell As RDCell = RDReportCommon.cRDCell(CType(lTarget, RDSelection).RDElement)
                    ' The command is built before the format is assigned below, so it captures the
                    ' cell's current format together with the new one.
                    lCommand = New RDCommandObject(lFormatCell, RDCommon.GetTextFromBW("413", "Format"), "set_Format", "set_Format", New RDCommand.SetFormat(lFormatCell.Format, lFormat).GetParams)
                End If
                ' For a multi-cell target the format is applied to the whole selection, and
                ' lCommand stays Nothing.
                lTarget.Format = lFormat

                RDCommon.SuppressEvents = False

                If TypeOf lTarget Is RDSelection Then
                    ' The drop target becomes the current selection and is announced before the
                    ' Style redraw.
                    pCurSelection = RDReportCommon.cRDSelection(lTarget)
                Else
                    pCurSelection = New RDSelection(CType(lTarget, IRD_Element))
                End If
                Me.OnCurrentSelectionChanged()

                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Style, pCurSelection, lCommand)
            Else
                Log.Debug.Fail("Other Object to drop?", "")
            End If

            ' DragSource goes back to Grid after each completed drop; the early Exit Sub paths
            ' above skip this reset.
            RDReportCommon.DragSource = RDReportCommon.eDragSource.Grid
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' The new width of the first changed column, at least 1 pixel, is applied to every model
    ''' column from e.From to e.To. For each column whose width differs, an undo command is passed
    ''' on before the width is set, and one full redraw follows if anything changed. For example,
    ''' dragging column 3 from 60 to 80 pixels sends one command for column 3 and then a redraw with
    ''' ResizeColHeader. Changes to column 0, the row header, are ignored.
    ''' </summary>
    Private Sub GridControl1_ColWidthsChanged(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridRowColSizeChangedEventArgs) Handles GridControl1.ColWidthsChanged
        Try
            If pUpdating Then Exit Sub
            If e.From = 0 Then Exit Sub

            Log.Push(Log.Level.DebugInfo, "Col-Range: " & e.From & ", " & e.To, Nothing)
            Dim lColumn As RDColumn
            Dim l_width As Integer
            l_width = Me.GridControl1.ColWidths.Item(e.From)
            If l_width < 1 Then
                l_width = 1
            End If
            Dim lLastSE As Boolean = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True
            Dim lChange As Boolean = False
            For i As Integer = e.From To e.To
                lColumn = New RDColumn(Rows, i)
                If lColumn.Width <> l_width Then
                    ' Events are suppressed here, so this only hands on the undo command.
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, lColumn, lColumn.SetWidthCommand(l_width))
                    lColumn.Width = l_width
                    lChange = True
                End If
            Next
            RDCommon.SuppressEvents = lLastSE
            ' Column positions may have shifted, so the last handled range is dropped.
            mLastRangeForSelectionChanged = Nothing
            If lChange Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.All Or RDCommon.RedrawMode.ResizeColHeader, Block, Nothing)
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Only mouse moves are handled. Resizing the whole table sets every data column to the dragged
    ''' width, at least 1 pixel, while the mouse is still moving, with no undo commands. Resizing
    ''' the row header column, with left index 0, is cancelled.
    ''' </summary>
    Private Sub GridControl1_ResizingColumns(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridResizingColumnsEventArgs) Handles GridControl1.ResizingColumns
        Try
            If pUpdating Then Exit Sub
            If e.Reason = Syncfusion.Windows.Forms.Grid.GridResizeCellsReason.MouseMove Then
                If e.Columns.IsTable Then
                    Log.Push(Log.Level.DebugInfo, "Width: " & e.Width & ", Range: " & e.Columns.Left & ", " & e.Columns.Width, Nothing)
                    Try
                        Dim lLastSE As Boolean = RDCommon.SuppressEvents
                        RDCommon.SuppressEvents = True
                        Dim l_width As Integer
                        l_width = e.Width
                        If l_width < 1 Then
                            l_width = 1
                        End If
                        For i As Integer = 1 To GridControl1.ColCount
                            With New RDColumn(Rows, i)
                                .Width = l_width
                            End With
                        Next
                        RDCommon.SuppressEvents = lLastSE
                        mLastRangeForSelectionChanged = Nothing
                        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.All Or RDCommon.RedrawMode.ResizeColHeader, Block, Nothing)
                    Catch ex As Exception
                        Log.Trace.Exception(ex, Nothing)
                    End Try
                ElseIf e.Columns.Left = 0 Then
                    e.Cancel = True
                End If
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors ColWidthsChanged for rows: the height of the first changed row, at least 1 pixel, is
    ''' applied to every row from e.From to e.To, each change passes on an undo command, and one
    ''' full redraw follows if anything changed. Changes to row 0, the column header, are ignored.
    ''' </summary>
    Private Sub GridControl1_RowHeightsChanged(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridRowColSizeChangedEventArgs) Handles GridControl1.RowHeightsChanged
        Try
            If pUpdating Then Exit Sub
            If e.From = 0 Then Exit Sub

            Log.Push(Log.Level.DebugInfo, "Row-Range: " & e.From & ", " & e.To, Nothing)

            Dim lRow As RDRow
            Dim l_height As Integer
            l_height = Me.GridControl1.RowHeights.Item(e.From)
            If l_height < 1 Then
                l_height = 1
            End If
            Dim lLastSE As Boolean = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True
            Dim lChange As Boolean = False
            For i As Integer = e.From To e.To
                ' Rows is indexed by grid row number, so grid row i is model row i.
                lRow = CType(Rows(i), RDRow)
                If lRow.Height <> l_height Then
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, lRow, lRow.SetHeightCommand(l_height))
                    lRow.Height = l_height
                    lChange = True
                End If
            Next
            RDCommon.SuppressEvents = lLastSE
            Me.mLastRangeForSelectionChanged = Nothing
            If lChange Then

                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.All Or RDCommon.RedrawMode.ResizeRowHeader, Block, Nothing)
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors ResizingColumns: a whole-table drag sets every row to the dragged height, at least 1
    ''' pixel, and resizing the column header row, with top index 0, is cancelled.
    ''' </summary>
    Private Sub GridControl1_ResizingRows(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridResizingRowsEventArgs) Handles GridControl1.ResizingRows
        Try
            If pUpdating Then Exit Sub
            If e.Reason = Syncfusion.Windows.Forms.Grid.GridResizeCellsReason.MouseMove Then

                If e.Rows.IsTable Then

                    Log.Push(Log.Level.DebugInfo, "Height: " & e.Height & ", Range: " & e.Rows.Top & ", " & e.Rows.Height, Nothing)
                    Try
                        Dim lLastSE As Boolean = RDCommon.SuppressEvents
                        RDCommon.SuppressEvents = True
                        Dim l_height As Integer
                        l_height = e.Height
                        If l_height < 1 Then
                            l_height = 1
                        End If

                        For i As Integer = 1 To GridControl1.RowCount
                            CType(Rows(i), RDRow).Height = l_height
                        Next
                        RDCommon.SuppressEvents = lLastSE
                        Me.mLastRangeForSelectionChanged = Nothing
                        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.All Or RDCommon.RedrawMode.ResizeRowHeader, Block, Nothing)
                    Catch ex As Exception
                        Log.Trace.Exception(ex, Nothing)
                    End Try
                ElseIf e.Rows.Top = 0 Then
                    e.Cancel = True
                End If
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub GridControl1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridControl1.Resize
        Log.Push(Log.Level.DebugInfo, "RDGrid_Resize: RemoveAllControlsOnGrid", Nothing)

        If Not RDCommon.SuppressEvents Then
            ' Outside suppressed phases, the control is sized to its content plus fixed margins,
            ' using GridHeight and GridWidth.
            GridControl1.Height = GridHeight + 150
            GridControl1.Width = GridWidth + 200
        End If
    End Sub

    ''' <summary>
    ''' Cancelling every change of the left column keeps column 1 at the left edge of the grid.
    ''' </summary>
    Private Sub GridControl1_LeftColChanging(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridRowColIndexChangingEventArgs) Handles GridControl1.LeftColChanging
        Log.Push(Log.Level.DebugInfo, "RdGrid: LeftColChanging", Nothing)
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Cancelling every change of the top row keeps row 1 at the top of the grid.
    ''' </summary>
    Private Sub GridControl1_TopRowChanging(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridRowColIndexChangingEventArgs) Handles GridControl1.TopRowChanging
        Log.Push(Log.Level.DebugInfo, "RdGrid: TopRowChanging", Nothing)
        e.Cancel = True
    End Sub


    Private Sub GridControl1_ColsHiding(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridRowColHidingEventArgs) Handles GridControl1.ColsHiding

    End Sub

    ''' <summary>
    ''' Hiding is turned into 1-pixel columns: the columns are shown again in the grid and set to
    ''' width 1 while pUpdating is set, so ColWidthsChanged ignores these changes. Then the model
    ''' widths are set to 1 with events suppressed, and one full redraw follows. The pUpdating check
    ''' at the start also stops this handler from re-entering itself.
    ''' </summary>
    Private Sub GridControl1_ColsHidden(ByVal sender As System.Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridRowColHiddenEventArgs) Handles GridControl1.ColsHidden
        If pUpdating Then Exit Sub
        pUpdating = True
        Dim lGrid As Syncfusion.Windows.Forms.Grid.GridControlBase = CType(sender, Syncfusion.Windows.Forms.Grid.GridControlBase)
        For i As Integer = e.From To e.To
            lGrid.Model.Cols.Hidden(i) = False
            lGrid.Model.ColWidths(i) = 1
        Next
        pUpdating = False

        Dim lLastSE As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True
        ' set width to 1 pixel, otherwise the hidden columns will be more or less visible
        For i As Integer = e.From To e.To
            With New RDColumn(Rows, i)
                .Width = 1
            End With
        Next
        RDCommon.SuppressEvents = lLastSE
        Me.mLastRangeForSelectionChanged = Nothing
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.All Or RDCommon.RedrawMode.ResizeColHeader, Nothing, Nothing)

    End Sub

    Private Sub GridControl1_RowsHiding(ByVal sender As System.Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridRowColHidingEventArgs) Handles GridControl1.RowsHiding

    End Sub

    ''' <summary>
    ''' Mirrors ColsHidden for rows: hidden rows are shown again at height 1 in the grid and in the
    ''' model, followed by a full redraw.
    ''' </summary>
    Private Sub GridControl1_RowsHidden(ByVal sender As System.Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridRowColHiddenEventArgs) Handles GridControl1.RowsHidden
        If pUpdating Then Exit Sub
        pUpdating = True
        Dim lGrid As Syncfusion.Windows.Forms.Grid.GridControlBase = CType(sender, Syncfusion.Windows.Forms.Grid.GridControlBase)
        For i As Integer = e.From To e.To
            lGrid.Model.Rows.Hidden(i) = False
            lGrid.Model.RowHeights(i) = 1
        Next
        pUpdating = False

        Dim lLastSE As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True
        ' set height to 1 pixel, otherwise the hidden rows will be more or less visible
        For i As Integer = e.From To e.To
            CType(Rows(i), RDRow).Height = 1
        Next
        RDCommon.SuppressEvents = lLastSE

        Me.mLastRangeForSelectionChanged = Nothing
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.All Or RDCommon.RedrawMode.ResizeRowHeader, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Every cached label has its child controls removed and its three event handlers detached, so
    ''' it can no longer call back into this grid. Grid text box entries are left as they are, and
    ''' the cache is emptied afterwards. mControlListHash must exist, that is, UpdateView must have
    ''' run with iInitial True.
    ''' </summary>
    Public Sub RemoveAllControlsOnGrid()
        For Each lControl As System.Windows.Forms.Control In mControlListHash.Values
            If Not lControl Is Nothing Then 'OK, Control is not More Nothing!

                If TypeOf (lControl) Is RDHierCellLabel Then
                    CType(lControl, RDHierCellLabel).KillControls()
                    RemoveHandler CType(lControl, RDHierCellLabel).CellSelected, AddressOf ProcessCellSelectedEvent
                    RemoveHandler CType(lControl, RDHierCellLabel).CellDeselected, AddressOf ProcessCellDeselectedEvent
                    RemoveHandler CType(lControl, RDHierCellLabel).CellRerender, AddressOf ProcessCellRerenderEvent

                ElseIf TypeOf (lControl) Is Syncfusion.Windows.Forms.Grid.GridTextBoxControl Then
                    'do nothing
                Else
                    Log.Trace.Fail("no more supported", "")
                End If
            Else
                Log.Debug.Fail("Control is Nothing?", "")
            End If

            lControl = Nothing
        Next
        mControlListHash.Clear()

    End Sub

#Region "Synchronize Grid"
    ''' <summary>
    ''' Highlights a model element in the grid and returns whether it was shown. A component is
    ''' shown through its parent cell. Rows, row patterns, groups and sections extend one column
    ''' left to include the row header; columns extend one row up to include the column header; a
    ''' block spans to the last row and column. For example, a row at Top 4, Left 1, Bottom 4, Right
    ''' 5 selects (4,0,4,5). An element of another block leaves the function at its default result,
    ''' False.
    ''' </summary>
    Public Function SelectElement(ByVal iElement As IRD_Element, Optional ByVal iAddToSelection As Boolean = False) As Boolean
        Dim lElementCoordinates As RDCommon.GridCordinates

        ' Any previous selection is cleared first, except for the children of a non-contiguous
        ' selection, so each top-level call replaces the grid selection.
        If Not iAddToSelection Then ClearSelection()

        Log.Trace.Assert(Block IsNot Nothing, "No information provided")

        If iElement.GetCorrespondingBlock Is Block Then
            Dim lIsBlockInGrid As Boolean = True

            If TypeOf (iElement) Is RDCellComponent Then
                iElement = iElement.Parent
            End If

            If TypeOf iElement Is RDSelection Then

                Dim lSel As RDSelection = RDReportCommon.cRDSelection(iElement)

                ' Single and range selections are unwrapped and selected again with
                ' iAddToSelection False, so the selection is cleared a second time.
                If lSel.Type = RDSelection.myType.Singleonly Then
                    SelectElement = Me.SelectElement(lSel.RDElement)

                ElseIf lSel.Type = RDSelection.myType.Range Then
                    SelectElement = Me.SelectElement(lSel.RDElement)

                ElseIf lSel.Type = RDSelection.myType.NonContiguous Then

                    ' Each child is added with iAddToSelection True so the ranges build up. And,
                    ' not AndAlso, is used, so every child is still selected after one reports
                    ' False.
                    For Each lElementKeyValuePair As DictionaryEntry In lSel.GetChildCollection
                        Dim lRDElement As IRD_Element = CType(lElementKeyValuePair.Value, IRD_Element)
                        lIsBlockInGrid = lIsBlockInGrid And SelectElement(lRDElement, True)
                    Next
                    SelectElement = lIsBlockInGrid
                Else
                    Log.Debug.Fail("try to optimize!", "")
                    SelectElement = False
                End If

            ElseIf TypeOf iElement Is RDRange Then

                Dim lRange As RDRange = RDReportCommon.cRDRange(iElement)
                lIsBlockInGrid = SelectElementInGrid(lRange.GetCoordinates.Top, lRange.GetCoordinates.Left, lRange.GetCoordinates.Bottom, lRange.GetCoordinates.Right)
                SelectElement = lIsBlockInGrid

            Else

                Log.Trace.Assert(iElement IsNot Nothing, "No information provided")

                Dim lLastSE As Boolean = RDCommon.SuppressEvents

                ' In unit-test mode events stay on, so the selection events still reach the
                ' handlers.
                If Not Log.Trace.UnitTestsMode Then RDCommon.SuppressEvents = True


                ' pUpdating keeps the size handlers out, and BeginUpdate with SuspendLayout
                ' batches the painting; they are undone in reverse order after the selection.
                pUpdating = True
                GridControl1.SuspendLayout()
                GridControl1.BeginUpdate()

                lElementCoordinates = iElement.GetCoordinates

                If TypeOf iElement Is RDCell Then
                    lIsBlockInGrid = SelectElementInGrid(lElementCoordinates.Top, lElementCoordinates.Left, lElementCoordinates.Bottom, lElementCoordinates.Right)

                ElseIf TypeOf iElement Is RDCellComponent Then
                    'nothing to select
                ElseIf TypeOf iElement Is RDRow Then
                    lIsBlockInGrid = SelectElementInGrid(lElementCoordinates.Top, lElementCoordinates.Left - 1, lElementCoordinates.Bottom, lElementCoordinates.Right)

                ElseIf TypeOf iElement Is RDRowpattern Then
                    lIsBlockInGrid = SelectElementInGrid(lElementCoordinates.Top, lElementCoordinates.Left - 1, lElementCoordinates.Bottom, lElementCoordinates.Right)

                ElseIf TypeOf iElement Is RDColumn Then
                    lIsBlockInGrid = SelectElementInGrid(lElementCoordinates.Top - 1, lElementCoordinates.Left, lElementCoordinates.Bottom, lElementCoordinates.Right)

                ElseIf TypeOf iElement Is RDGroup Then
                    lIsBlockInGrid = SelectElementInGrid(lElementCoordinates.Top, lElementCoordinates.Left - 1, lElementCoordinates.Bottom, lElementCoordinates.Right)

                ElseIf TypeOf iElement Is RDSection Then
                    lIsBlockInGrid = SelectElementInGrid(lElementCoordinates.Top, lElementCoordinates.Left - 1, lElementCoordinates.Bottom, lElementCoordinates.Right)

                ElseIf TypeOf iElement Is RDBlock Then
                    ' A block is selected from its own top-left corner to the grid's last row and
                    ' column.
                    lIsBlockInGrid = SelectElementInGrid(lElementCoordinates.Top, lElementCoordinates.Left, Me.GridControl1.RowCount, Me.GridControl1.ColCount)
                Else
                    Log.Debug.Fail("not supported element", "")
                    lIsBlockInGrid = False
                End If
                GridControl1.EndUpdate()
                GridControl1.ResumeLayout()
                GridControl1.Refresh()
                pUpdating = False
                RDCommon.SuppressEvents = lLastSE

                SelectElement = lIsBlockInGrid

            End If
        End If
    End Function

    ''' <summary>
    ''' Redraws the grid cells of a model element. The outermost call, with iCallNumber 0, turns
    ''' events off and suspends the grid once; nested calls pass iCallNumber + 1, so FreeGrid undoes
    ''' this only at depth 0. Groups and sections recurse per row; rows, row patterns and columns
    ''' redraw their cells directly. If any cell cannot be located, the whole view is rebuilt, and
    ''' an element of another block returns the default False.
    ''' </summary>
    Public Function UpdateGridElement(ByVal iElement As IRD_Element, Optional ByVal iCallNumber As Integer = 0) As Boolean

        Log.Trace.Assert(Block IsNot Nothing, "No information provided")

        ' parent in grid?
        If iElement.GetCorrespondingBlock Is Block Then
            Dim lLastSE As Boolean = RDCommon.SuppressEvents

            If iCallNumber = 0 Then

                RDCommon.SuppressEvents = True
                pUpdating = True
                GridControl1.SuspendLayout()
                GridControl1.BeginUpdate()
            End If

            Dim lIsElementInGrid As Boolean = True

            If TypeOf (iElement) Is RDCellComponent Then
                iElement = iElement.Parent
            End If

            If TypeOf iElement Is RDSelection Then

                Dim lSel As RDSelection = RDReportCommon.cRDSelection(iElement)

                If lSel.Type = RDSelection.myType.Singleonly Then
                    ' Single and range selections are unwrapped one level deeper, so the inner
                    ' call leaves the grid suspended.
                    UpdateGridElement = Me.UpdateGridElement(lSel.RDElement, iCallNumber + 1)
                    FreeGrid(iCallNumber, lLastSE)

                ElseIf lSel.Type = RDSelection.myType.Range Then
                    UpdateGridElement = Me.UpdateGridElement(lSel.RDElement, iCallNumber + 1)
                    FreeGrid(iCallNumber, lLastSE)

                ElseIf lSel.Type = RDSelection.myType.NonContiguous Then

                    For Each lElementKeyValuePair As DictionaryEntry In lSel.GetChildCollection
                        Dim lRDElement As IRD_Element = CType(lElementKeyValuePair.Value, IRD_Element)
                        lIsElementInGrid = lIsElementInGrid And UpdateGridElement(lRDElement, iCallNumber + 1)
                    Next
                    FreeGrid(iCallNumber, lLastSE)
                    UpdateGridElement = lIsElementInGrid
                Else
                    Log.Debug.Fail("try to optimize!", "")
                    ' For an unknown selection type the whole block is rebuilt.
                    UpdateView(Block, True)
                    FreeGrid(iCallNumber, lLastSE)
                    UpdateGridElement = False
                End If

            ElseIf TypeOf iElement Is RDRange Then

                Dim lRange As RDRange = RDReportCommon.cRDRange(iElement)
                ' Each child element of a range is redrawn at the next depth.
                For Each lElementKeyValuePair As DictionaryEntry In lRange.GetChildCollection
                    Dim lRDElement As IRD_Element = CType(lElementKeyValuePair.Value, IRD_Element)
                    lIsElementInGrid = lIsElementInGrid And UpdateGridElement(lRDElement, iCallNumber + 1)
                Next
                FreeGrid(iCallNumber, lLastSE)
                UpdateGridElement = lIsElementInGrid

            Else
                Log.Trace.Assert(iElement IsNot Nothing, "No information provided")
                ' here, it is not a RDSelection or RDRange

                If TypeOf iElement Is RDCell Then
                    lIsElementInGrid = FindCellAndReRender(iElement)
                ElseIf TypeOf iElement Is RDCellComponent Then
                    'nothing to render
                ElseIf TypeOf iElement Is RDRow Then
                    Dim lRow As RDRow = RDReportCommon.cRDRow(iElement)
                    For Each lCell As RDCell In lRow.getCells.Values
                        lIsElementInGrid = lIsElementInGrid And FindCellAndReRender(lCell)
                    Next

                ElseIf TypeOf iElement Is RDRowpattern Then
                    For Each lRow As RDRow In RDReportCommon.cRDRowPattern(iElement).GetRows.Values
                        For Each lCell As RDCell In lRow.getCells.Values
                            lIsElementInGrid = lIsElementInGrid And FindCellAndReRender(lCell)
                        Next
                    Next

                ElseIf TypeOf iElement Is RDColumn Then
                    Dim lColumn As RDColumn = RDReportCommon.cRDColumn(iElement)
                    For Each lCell As RDCell In lColumn.getCells.Values
                        lIsElementInGrid = lIsElementInGrid And FindCellAndReRender(lCell)
                    Next

                ElseIf TypeOf iElement Is RDGroup Then
                    For Each lRow As RDRow In RDReportCommon.cRDGroup(iElement).GetRows.Values
                        ' Each row of a group is redrawn through a nested call, which handles its
                        ' cells.
                        lIsElementInGrid = lIsElementInGrid And UpdateGridElement(lRow, iCallNumber + 1)
                    Next

                ElseIf TypeOf iElement Is RDSection Then
                    For Each lRow As RDRow In RDReportCommon.cRDSection(iElement).GetRows.Values
                        lIsElementInGrid = lIsElementInGrid And UpdateGridElement(lRow, iCallNumber + 1)
                    Next
                Else
                    Log.Debug.Fail("not supported element", "")
                    lIsElementInGrid = False
                End If
                If Not lIsElementInGrid Then
                    Log.Debug.Fail("not a case!", "")
                    ' Rebuilding with iInitial True also replaces the label cache with a new,
                    ' empty one.
                    UpdateView(Block, True)
                End If
                FreeGrid(iCallNumber, lLastSE)
                UpdateGridElement = lIsElementInGrid
            End If
        End If
    End Function

    ''' <summary>
    ''' Counterpart of the setup at depth 0 in UpdateGridElement: ends the update, resumes layout,
    ''' repaints, clears pUpdating and restores the saved SuppressEvents value. Nested calls do
    ''' nothing here.
    ''' </summary>
    Private Sub FreeGrid(ByVal iCallNumber As Integer, ByVal lLastSuppressEvents As Boolean)
        If iCallNumber = 0 Then
            ' work only when called from UpdateGridElement (not recursive called)

            GridControl1.EndUpdate()
            GridControl1.ResumeLayout()
            GridControl1.Refresh()
            pUpdating = False


            RDCommon.SuppressEvents = lLastSuppressEvents
        End If
    End Sub

    ''' <summary>
    ''' Accepts only RDCell elements; it finds the cell's grid position and renders it there, and
    ''' returns False when the position cannot be found.
    ''' </summary>
    Private Function FindCellAndReRender( _
                                ByVal iElement As IRD_Element) As Boolean
        Dim lRowPos As Integer = -1
        Dim lColPos As Integer = -1


        'find row and column
        If TypeOf iElement Is RDCell Then
            If FindCellWithElementInGrid(iElement, lRowPos, lColPos) Then
                RenderCellInGrid(RDReportCommon.cRDCell(iElement), lRowPos, lColPos)
                FindCellAndReRender = True
            Else
                FindCellAndReRender = False
            End If
        Else
            Log.Debug.Fail("not supported", "")
            FindCellAndReRender = False
        End If

    End Function

    ''' <summary>
    ''' Returns the cell's position through the ByRef arguments. The Guid map filled by UpdateView
    ''' is checked first; otherwise every grid cell's Tag is compared to the element by reference.
    ''' When nothing matches, the loop counters are left past the last row and column, so callers
    ''' use them only after True.
    ''' </summary>
    Private Function FindCellWithElementInGrid(ByVal iElement As IRD_Element, ByRef lRow As Integer, ByRef lColumn As Integer) As Boolean
        Log.Trace.Assert(TypeOf iElement Is RDCell, "No information provided")

        If mCellLinkHash.Contains(iElement.Guid) Then
            Dim lInt As Integer() = CType(mCellLinkHash.Item(iElement.Guid), Integer())
            lRow = lInt(0)
            lColumn = lInt(1)
            Return True
        End If
        ' fall through code ONLY for unit tests, just do not know the reason why this hashing does not work
        Log.Trace.Fail("unknown cell?", "")

        For lRow = 1 To GridControl1.RowCount
            For lColumn = 1 To GridControl1.ColCount
                Dim lCell As Object = GridControl1.Item(lRow, lColumn).Tag
                If Not lCell Is Nothing Then
                    If TypeOf lCell Is RDCell Then
                        If Not RDReportCommon.cRDCell(lCell) Is iElement Then
                            Continue For
                        End If
                        Return True
                    Else
                        Log.Debug.Fail("wrong type", "")
                    End If
                End If
            Next
        Next

        Return False

    End Function

    ''' <summary>
    ''' Rebuilds the grid from the block. Covered ranges, selections and data are cleared, and
    ''' selection is disabled while cells are filled. The row count comes from the block, the column
    ''' count from the first row, the widths from the cells of row 1 and the heights from each row.
    ''' Every cell is then rendered and its position recorded. For example, 3 rows of 4 cells give
    ''' RowCount 3, ColCount 4 and 12 map entries, with the second cell of the third row at {3,2}.
    ''' </summary>
    Public Sub UpdateView(ByVal iBlock As RDBlock, ByVal iInitial As Boolean)
        Log.Push(Log.Level.DebugInfo, "RDGrid.UpdateView", Nothing)
        Me.Block = iBlock

        If Not pBlock Is Nothing Then
            Dim lRows As RDRows = pBlock.GetRows

            ' Rows reads pBlock.GetRows again, so it refers to the same rows as lRows.
            If Not Rows Is Nothing Then
                Dim lRow As RDRow
                Dim i As Integer, j As Integer
                pUpdating = True

                Dim lLastSE As Boolean = RDCommon.SuppressEvents
                RDCommon.SuppressEvents = True
                GridControl1.SuspendLayout()
                GridControl1.BeginUpdate()

                GridControl1.CoveredRanges.Clear()
                GridControl1.Selections.Clear()

                GridControl1.Data.Clear()

                GridControl1.AllowSelection = Syncfusion.Windows.Forms.Grid.GridSelectionFlags.None
                GridControl1.Properties.ColHeaders = True

                GridControl1.Data.RowCount = lRows.Count
                If lRows.Count > 0 Then
                    ' The column count is taken from the first row only; every row is expected to
                    ' have that many cells.
                    GridControl1.Data.ColCount = RDReportCommon.cRDRow(Rows.GetByIndex(0)).getCells.Count
                End If

                GridControl1.TableStyle.ImageList = Me.imgGridIcons

                For j = 1 To GridControl1.ColCount
                    ' Column widths come from the cells of row 1; the other rows only set their
                    ' own heights.
                    GridControl1.ColWidths(j) = RDReportCommon.cRDCell(RDReportCommon.cRDRow(lRows.Item(1)).getCells.Item(j)).Width
                Next j

                pRepository = New RDGridRepository

                If iInitial = True Then
                    mControlListHash = New Hashtable
                End If

                ' A fresh position map is made on each rebuild, so old positions cannot survive a
                ' change in layout.
                mCellLinkHash = New Hashtable

                i = 1
                j = 1

                ' render the elements
                For Each lRow In lRows.Values
                    If Not lRow Is Nothing Then
                        GridControl1.RowHeights(i) = lRow.Height
                        For Each lCell As RDCell In lRow.getCells.Values

                            RenderCellInGrid(lCell, i, j)
                            ' Hashtable.Add throws on a repeated key, so each cell Guid has to be
                            ' unique within the block.
                            mCellLinkHash.Add(lCell.Guid, New Integer() {i, j})
                            j += 1
                        Next
                        j = 1
                    Else
                        Log.Debug.Fail("Row is, but nothing?", "")
                    End If
                    i = i + 1
                Next

                ' allow selections
                GridControl1.AllowSelection = Syncfusion.Windows.Forms.Grid.GridSelectionFlags.Any
                RDCommon.SuppressEvents = lLastSE

                ' The grid does not scroll the current cell into view by itself.
                GridControl1.AllowScrollCurrentCellInView = Syncfusion.Windows.Forms.Grid.GridScrollCurrentCellReason.None
                GridControl1.EndUpdate()
                GridControl1.ResumeLayout()
                GridControl1.Refresh()
                pUpdating = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds a model cell to a grid cell. The RDCell goes into the grid cell's Tag, and the label
    ''' shown is reused from the grid cell, reused from the Guid cache, or created with its event
    ''' handlers. Cells that follow in a merge are not rendered; the master cell of a merge also
    ''' adds its covered range, so the grid draws the merged area as one cell.
    ''' </summary>
    Private Sub RenderCellInGrid(ByVal iCell As RDCell, ByVal lCurRow As Integer, ByVal lCurCol As Integer)
        Try
            Dim lTextCell As RDHierCellLabel

            Log.Push(Log.Level.DebugInfo, "Render Cell ROW=" & lCurRow & ", COL=" & lCurCol & ", COMP.COUNT=" & iCell.Components.Count, Nothing)

            ' Width and height matter only when a new label is created for the cell.
            Dim w As Integer = GridControl1.ColWidths.Item(lCurCol)
            Dim h As Integer = GridControl1.RowHeights.Item(lCurRow)

            ' A failure to set the Tag is logged, and rendering goes on.
            Try
                GridControl1.Item(lCurRow, lCurCol).Tag = iCell
            Catch ex As Exception
                Log.Trace.Exception(ex, "RenderCellInGrid: Row: " & lCurRow & ", Col: " & lCurCol)
            End Try

            Log.Push(Log.Level.DebugInfo, "Render Start", Nothing)

            If GridControl1.Item(lCurRow, lCurCol).Control Is Nothing Then

                If Not mControlListHash.Item(iCell.Guid) Is Nothing Then
                    lTextCell = CType(mControlListHash.Item(iCell.Guid), RDHierCellLabel)
                Else
                    ' A new label starts out at the grid cell's current size and reports
                    ' selection, deselection and re-render requests back to this grid.
                    lTextCell = New RDHierCellLabel(iCell, w, h, True)

                    AddHandler lTextCell.CellSelected, AddressOf ProcessCellSelectedEvent
                    AddHandler lTextCell.CellDeselected, AddressOf ProcessCellDeselectedEvent
                    AddHandler lTextCell.CellRerender, AddressOf ProcessCellRerenderEvent
                    mControlListHash.Add(iCell.Guid, lTextCell)
                End If

                GridControl1.Item(lCurRow, lCurCol).Text = ""
                ' The cell type is set to Static before the control is assigned and to Control
                ' after it.
                GridControl1.Item(lCurRow, lCurCol).CellType = "Static"
                GridControl1.Item(lCurRow, lCurCol).Control = lTextCell
                GridControl1.Item(lCurRow, lCurCol).CellType = "Control"
            Else
                lTextCell = CType(GridControl1.Item(lCurRow, lCurCol).Control, RDHierCellLabel)
            End If


            ' If the hosted label shows a different cell, it is pointed at this one before
            ' rendering.
            If Not lTextCell.Cell Is iCell Then
                Log.Debug.Fail("is it possible?", "")
                lTextCell.Cell = iCell
            End If

            If Not lTextCell.Cell.isMergedFollow Then

                lTextCell.RenderMe()

                Dim lLastSE As Boolean = RDCommon.SuppressEvents

                ' The label is assigned to the grid cell again with events suppressed, after it
                ' has rendered.
                RDCommon.SuppressEvents = True

                GridControl1.Item(lCurRow, lCurCol).Text = ""
                GridControl1.Item(lCurRow, lCurCol).CellType = "Static"
                GridControl1.Item(lCurRow, lCurCol).Control = lTextCell
                GridControl1.Item(lCurRow, lCurCol).CellType = "Control"

                ' Only the master of a merge adds the covered range, so each merged area is added
                ' once per render of its master.
                If lTextCell.Cell.isMerged And lTextCell.Cell.MergeType = RDCell.eMergeType.Master Then
                    GridControl1.CoveredRanges.Add(lTextCell.Cell.MergedGridRangeInfo)
                End If

                RDCommon.SuppressEvents = lLastSE
                Log.Push(Log.Level.DebugInfo, "Render End", Nothing)
            End If

        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Plain-text rendering without a hosted control. The cell shows its DisplayString on the cell
    ''' style's background colour; if the cell has components, the first one, at index 1, supplies a
    ''' text background that replaces the cell colour when not empty, together with the left-text
    ''' font and the text colour.
    ''' </summary>
    Private Sub RenderCellWithSyncfusion(ByVal iCell As RDCell, ByVal iRow As Integer, ByVal iCol As Integer)
        GridControl1.Item(iRow, iCol).Tag = iCell
        GridControl1.Item(iRow, iCol).CellType = "Static"
        Dim lCellStyle As RDCellStyle = iCell.VisibleFormat.CellStyle
        GridControl1.Item(iRow, iCol).BackColor = lCellStyle.BackgroundColor
        GridControl1.Item(iRow, iCol).Text = iCell.DisplayString

        Dim lTextStyle As RDTextStyle
        If iCell.Components.Count > 0 Then
            lTextStyle = RDReportCommon.cRDCellComponent(iCell.Components(1)).VisibleFormat.TextStyle
        End If
        If Not lTextStyle Is Nothing Then
            If Not lTextStyle.BackgroundColor.IsEmpty Then
                GridControl1.Item(iRow, iCol).BackColor = lTextStyle.BackgroundColor
            End If
            Dim lFont As System.Drawing.Font = lTextStyle.Item(RDTextStyle.RDTextStyleType.LeftText)
            GridControl1.Item(iRow, iCol).Font.FontStyle = lFont.Style
            GridControl1.Item(iRow, iCol).Font.Facename = lFont.Name
            GridControl1.Item(iRow, iCol).Font.Size = lFont.Size
            GridControl1.Item(iRow, iCol).TextColor = lTextStyle.TextColor
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Builds the block-level popup with three entries and a separator and attaches it to the user
    ''' control itself; SetXPContextMenu calls elsewhere in this class give GridControl1 the menu of
    ''' the current selection. Labels come from RDCommon.GetTextFromBW with a key and a text, and
    ''' icons from RDCommon.GlobalImageList.
    ''' </summary>
    Private Sub CreateContextMenu()
        Dim MyPopup As New Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu()
        MyPopup.ParentBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem("")
        Dim MyBarItem As New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        MyBarItem.Text = RDCommon.GetTextFromBW("211", "Add Data Provider", "", "", "", "") & "..."
        MyBarItem.ImageList = RDCommon.GlobalImageList
        MyBarItem.ImageIndex = 238

        AddHandler MyBarItem.Click, AddressOf ContextInsertDataProvider
        MyPopup.ParentBarItem.Items.Add(MyBarItem)

        MyBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        MyBarItem.Text = RDCommon.GetTextFromBW("088", "Insert Report Section", "", "", "", "")
        MyBarItem.ImageList = RDCommon.GlobalImageList
        MyBarItem.ImageIndex = 236
        AddHandler MyBarItem.Click, AddressOf ContextInsertStaticSection
        MyPopup.ParentBarItem.Items.Add(MyBarItem)

        MyPopup.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))


        MyBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        MyBarItem.Text = RDCommon.GetTextFromBW("075", "Delete Section...", "", "", "", "")
        MyBarItem.ImageList = RDCommon.GlobalImageList
        MyBarItem.ImageIndex = 10
        AddHandler MyBarItem.Click, AddressOf ContextDeleteBlock
        MyPopup.ParentBarItem.Items.Add(MyBarItem)

        ' The popup is registered with the trace recorder under "GRID".
        RDCommon.Trace.Recorder.AddTraceListener(MyPopup, "GRID", "1", "X", "X")

        RDReportCommon.Controller.RDControl.SetXPContextMenu(Me, MyPopup)

    End Sub

    ''' <summary>
    ''' The section is deleted through the controller only when the user answers Yes.
    ''' </summary>
    Private Sub ContextDeleteBlock(ByVal sender As Object, ByVal e As System.EventArgs)
        If Message.QuestionYesNo(RDCommon.GetTextFromBW("090", "Delete Section", "", "", "", ""), _
                            RDCommon.GetTextFromBW("605", "Do you really want to delete this section?", "", "", "", "")) = MsgBoxResult.Yes Then
            RDReportCommon.Controller.DeleteBlock(True)
        End If
    End Sub

    Private Sub ContextInsertDataProvider(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Passes Nothing to the controller's InsertSectionWithDataProvider.
        RDReportCommon.Controller.InsertSectionWithDataProvider(Nothing)
    End Sub

    Private Sub ContextInsertStaticSection(ByVal sender As Object, ByVal e As System.EventArgs)
        RDReportCommon.Controller.InsertStaticSection()
    End Sub


End Class
