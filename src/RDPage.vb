' Lays out a report's blocks as stacked grid controls on a drawn page, and keeps those grids in
' step with edits and selections. SetupPage sizes two panels, the page and its offset shade, and
' stores the print-margin rectangle. Every vertical and horizontal grid position is derived from
' that rectangle, so blocks are placed against whatever SetupPage last stored. UpdateView with no
' element rebuilds all grids top to bottom: header, body blocks, then a footer pinned to the page
' bottom. With an element, it refreshes only the affected grid and clears selection elsewhere;
' both paths end in AdjustPage, which sets horizontal placement, indent and selection, then
' resizes the control for scrolling.
Option Strict On
Option Explicit On

Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.reportdesigner.common
Imports dramevel.bi.et.reportdesigner.reportcommon.controller

Partial Public Class RDPage

    ''' <summary>
    ''' Raised with the element a grid reports as selected, relayed from both dynamic and static
    ''' grids.
    ''' </summary>
    Public Event RDbElementSelected(ByRef iElement As RDSelection)
    ''' <summary>
    ''' Raised from the context menu's data-provider item; the page does nothing else with the
    ''' request.
    ''' </summary>
    Public Event AddDataprovider()
    Public Event InsertStaticSection()

    ''' <summary>
    ''' Gap in pixels between this control's edge and the page panel; SetRealSize adds it twice to
    ''' the height and once to the width, and AdjustPage uses it as the page's minimum left.
    ''' </summary>
    Private Const cOffset As Integer = 25

    'shade of the page
    Private Const cShadeOffset As Integer = 4

    'Const for the Handlebar
    Private Const cHandleRowHeight As Integer = 21

    ''' <summary>
    ''' Only read by AdjustPage, which hands it to the grid whose block matches; setting it does not
    ''' update any grid by itself.
    ''' </summary>
    Private pCurSelection As RDSelection
    ''' <summary>
    ''' Printable area in page-panel coordinates, stored by SetupPage; it is drawn in Panel2_Paint
    ''' and is the reference for every grid's top and left.
    ''' </summary>
    Private pPrintMargin As Rectangle

    ''' <summary>
    ''' When True, AdjustPage indents dynamic-query grids by GroupLevelIndent and may push the page
    ''' right to make room for the indent.
    ''' </summary>
    Private pGroupLevelVis As Boolean = True

    ''' <summary>
    ''' Set the page attributes like width, height, margins
    ''' </summary>
    ''' <param name="iPageSetup">Page attributes to set</param>
    Public Sub SetupPage(ByVal iPageSetup As RDReportCommon.RDPageSetup)

        Dim lMarginLeft As Integer
        Dim lMarginRight As Integer
        Dim lMarginTop As Integer
        Dim lMarginBottom As Integer

        ' The shade panel sits cShadeOffset (4) pixels right and down from the page panel at
        ' cOffset (25), which gives the 29; AdjustPage keeps the same horizontal offset later.
        Panel1.Top = 29
        Panel1.Left = Panel1.Top
        Panel2.Top = cOffset
        Panel2.Left = Panel2.Top
        Panel1.Width = iPageSetup.WidthPixel
        Panel1.Height = iPageSetup.HeightPixel
        Panel2.Width = iPageSetup.WidthPixel
        Panel2.Height = iPageSetup.HeightPixel

        'calculate the print area
        lMarginLeft = iPageSetup.MarginLeft
        lMarginRight = iPageSetup.MarginRight
        lMarginTop = iPageSetup.MarginTop
        lMarginBottom = iPageSetup.MarginBottom

        ' Margins are subtracted from both sides: an 800 x 1100 page with left/right margins 50/50
        ' and top/bottom 40/60 gives a rectangle at (50,40) of size 700 x 1000.
        pPrintMargin = New Rectangle(lMarginLeft, lMarginTop, iPageSetup.WidthPixel - lMarginLeft - lMarginRight, iPageSetup.HeightPixel - lMarginTop - lMarginBottom)

    End Sub

    Private Sub Panel2_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel2.Paint
        ' An exception while drawing the margins is logged here instead of escaping the paint
        ' handler.
        Try
            'draw margins
            DrawPrintMargins(pPrintMargin)

        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' create contextmenu of report page
    ''' </summary>
    Public Sub CreateContextMenu()
        Dim lMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
        Dim lMenuItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem

        ' The popup needs a ParentBarItem to hold its items; each of the two items only raises one
        ' of the page's public events when clicked, leaving the work to subscribers.
        lMenu = New Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu()
        lMenu.ParentBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem("")

        lMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        lMenuItem.Text = RDCommon.GetTextFromBW("211", "Insert Dataprovider", "", "", "", "")
        lMenuItem.ImageList = RDCommon.GlobalImageList
        lMenuItem.ImageIndex = 238
        AddHandler lMenuItem.Click, AddressOf ContextInsertDataProvider
        lMenu.ParentBarItem.Items.Add(lMenuItem)

        lMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        lMenuItem.Text = RDCommon.GetTextFromBW("088", "Insert Report Section", "", "", "", "")
        lMenuItem.ImageList = RDCommon.GlobalImageList
        lMenuItem.ImageIndex = 236
        AddHandler lMenuItem.Click, AddressOf ContextInsertStaticSection
        lMenu.ParentBarItem.Items.Add(lMenuItem)

        ' The finished menu is registered with the trace recorder before RDControl attaches it to
        ' this page.
        RDCommon.Trace.Recorder.AddTraceListener(lMenu, "PAGE", "1", "X", "X")

        RDReportCommon.Controller.RDControl.SetXPContextMenu(Me, lMenu)
    End Sub

    Private Sub ContextInsertDataProvider(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent AddDataprovider()
    End Sub

    Private Sub ContextInsertStaticSection(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent InsertStaticSection()
    End Sub

    ''' <summary>
    ''' Handler for dynamic grids' ElementSelected, wired in CreateBlocks; the element travels
    ''' ByRef, so a subscriber that replaces it passes the replacement back to the grid.
    ''' </summary>
    Private Sub pGrid_RDbElementSelected(ByRef iElement As RDSelection)
        RaiseEvent RDbElementSelected(iElement)
    End Sub

    ''' <summary>
    ''' Handler for static grids' ElementSelected, wired in CreateStaticBlock; it takes the element
    ''' by value, so a subscriber's replacement does not flow back.
    ''' </summary>
    Private Sub ElementedSelectedHandler(ByVal iElement As RDSelection)
        RaiseEvent RDbElementSelected(iElement)
    End Sub

    ''' <summary>
    ''' Wired to grid focus events in CreateBlocks: cut/copy/paste is enabled when a grid gains
    ''' focus and disabled again by pGrid_LostFocus.
    ''' </summary>
    Private Sub pGrid_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        RDReportCommon.Controller.RDControl.RaiseEventActivateCutCopyPaste()
    End Sub

    Private Sub pGrid_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        RDReportCommon.Controller.RDControl.RaiseEventDeactivateCutCopyPaste()
    End Sub

    ''' <summary>
    ''' Clicks on the empty control area and on both page panels show the report's own properties,
    ''' since these areas belong to no block.
    ''' </summary>
    Private Sub RDPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        DisplayReportProperties()
    End Sub

    Private Sub Panel1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Panel1.Click
        DisplayReportProperties()
    End Sub

    Private Sub Panel2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Panel2.Click
        DisplayReportProperties()
    End Sub

    Public Property CurrentSelection() As RDSelection
        Get
            Return pCurSelection
        End Get
        Set(ByVal Value As RDSelection)
            pCurSelection = Value
        End Set
    End Property

    ''' <summary>
    ''' Changing this does not relayout; the new value takes effect at the next AdjustPage.
    ''' </summary>
    Public Property ShowGroupLevel() As Boolean
        Get
            Return Me.pGroupLevelVis
        End Get
        Set(ByVal Value As Boolean)
            pGroupLevelVis = Value
        End Set
    End Property

    ''' <summary>
    ''' go through all grid controls and if one does not correspond on the adressed iObject the current selection is cleared
    ''' </summary>
    Public Sub ClearOtherGrids(ByVal iReport As RDReport, ByVal iObject As IRD_Element, ByVal iRemove As Boolean)
        ' Clears the selection in grids unrelated to iObject, without refreshing any grid. A grid
        ' is left alone in three cases: iObject is its block, iObject is a selection whose
        ' RDElement is its block, or iObject's GetCorrespondingBlock is its block.
        Dim lControl As Control
        Dim lGrid As RDGridDyn
        Dim lStaticGrid As RDGridStatic

        ' Layout is suspended for the whole walk; the Nothing branch resumes before leaving, so
        ' suspend and resume stay paired.
        SuspendLayout()
        If iObject Is Nothing Then
            ResumeLayout()
            Exit Sub
        Else
            'the selection was in a block on the page
            For Each lControl In Controls
                ' For a dynamic grid, an RDBlock that is not its own block leaves the grid
                ' unchanged. A static grid in the same case goes on to the GetCorrespondingBlock
                ' test and is cleared when that does not match.
                If TypeOf lControl Is RDGridDyn Then

                    lGrid = CType(lControl, RDGridDyn)
                    'clear all other selections, but this ones
                    If Not iObject Is Nothing Then
                        If TypeOf iObject Is RDBlock Then
                            If lGrid.Block Is iObject Then
                            End If
                        ElseIf TypeOf iObject Is RDSelection _
                        AndAlso (cRDSelection(iObject).RDElement Is lGrid.Block) _
                        AndAlso (lGrid.Block Is cRDSelection(iObject).RDElement) Then
                        Else
                            If lGrid.Block Is iObject.GetCorrespondingBlock() Then
                                'only update the grid!!
                            Else
                                lGrid.ClearSelection()
                            End If
                        End If
                    End If
                ElseIf TypeOf lControl Is RDGridStatic Then

                    lStaticGrid = CType(lControl, RDGridStatic)
                    'clear all other selections, but this ones
                    If Not iObject Is Nothing Then
                        If TypeOf iObject Is RDBlock AndAlso (lStaticGrid.Block Is iObject) Then
                        ElseIf TypeOf iObject Is RDSelection _
                        AndAlso (cRDSelection(iObject).RDElement Is lStaticGrid.Block) _
                        AndAlso (lStaticGrid.Block Is cRDSelection(iObject).RDElement) Then
                        Else
                            If lStaticGrid.Block Is iObject.GetCorrespondingBlock() Then
                                'only update the grid!!
                            Else
                                lStaticGrid.ClearSelection()
                            End If
                        End If
                    End If
                ElseIf TypeOf lControl Is System.Windows.Forms.Panel Then
                    'ignore
                Else
                    Log.Debug.Fail("unknown control", "")
                End If
            Next
            ResumeLayout()
        End If
    End Sub

    ''' <summary>
    ''' update View: aufgerufen nach: Absatz/Wiederholung vor/hinter verschieben, promote/demote Item aus der Query Panel
    ''' </summary>
    ''' <param name="iIsBackground">if TRUE then all the control outside the corresponding block have NOT to be deselected, because this would reset the Hierachy Expander (see SAP-910)</param>
    ''' <remarks>
    ''' hide & Refresh of Grids is switched off, because after Move the selection the (shaded)cell seemed to be (Focused) move the cursor
    ''' </remarks>
    Public Function UpdateView(ByVal iReport As RDReport, ByVal iObject As IRD_Element, ByVal iIsBackground As Boolean) As Boolean
        ' Returns whether the changed element could be shown in place. With no element, every grid
        ' is rebuilt and False is returned. Otherwise, hierarchy expanders are set, the grid
        ' owning the element is refreshed, and other grids lose their selection unless
        ' iIsBackground is set.
        Dim lControl As Control
        Dim lGrid As RDGridDyn
        Dim lStaticGrid As RDGridStatic

        ' Starts True and stays True unless a grid that only contains the element reports False
        ' from UpdateGridElement; a later whole-block match sets it back to True.
        Dim lCorrespondActualizedBlockInPage As Boolean

        SuspendLayout()
        'bis jetzt noch kein Blocke auf der Page, einmalig aufgrufen
        lCorrespondActualizedBlockInPage = True
        If iObject Is Nothing Then
            ' A Nothing element means the grids must be built from scratch; CreateBlocks recreates
            ' them all, and False signals that no grid was updated in place.
            CreateBlocks(iReport)
            lCorrespondActualizedBlockInPage = False
        Else
            ' iObject is passed ByRef, so SetHierarchyExpander may swap it for the row pattern of
            ' a cell or component, or for the block of a cell selection. The grid loop below then
            ' matches against that replacement rather than the original element.
            SetHierarchyExpander(iObject)

            'the selection was in a block on the page
            For Each lControl In Controls
                If TypeOf lControl Is RDGridDyn Then

                    lGrid = CType(lControl, RDGridDyn)
                    'clear all other selections, but this ones
                    If Not iObject Is Nothing Then
                        ' Three cases per grid. The block itself, or a selection of exactly that
                        ' block, refreshes the whole grid. An element inside the block updates
                        ' just that element. Anything else clears the grid's selection.
                        If TypeOf iObject Is RDBlock Then
                            If lGrid.Block Is iObject Then
                                lGrid.UpdateView(False)
                                lCorrespondActualizedBlockInPage = True
                            End If
                        ElseIf TypeOf iObject Is RDSelection _
                        AndAlso (cRDSelection(iObject).RDElement Is lGrid.Block) _
                        AndAlso (lGrid.Block Is cRDSelection(iObject).RDElement) Then
                            lGrid.UpdateView(False)
                            lCorrespondActualizedBlockInPage = True
                        Else
                            ' Worked case: a cell in block B passes neither the RDBlock nor the
                            ' RDSelection test, so the grid whose Block is B calls
                            ' UpdateGridElement; if that returns False, the function's result
                            ' becomes False.
                            If lGrid.Block Is iObject.GetCorrespondingBlock() Then
                                'only update the grid!!
                                Dim lIsIncl As Boolean = lGrid.UpdateGridElement(iObject)
                                lCorrespondActualizedBlockInPage = lCorrespondActualizedBlockInPage And lIsIncl
                            Else
                                If Not iIsBackground Then
                                    lGrid.ClearSelection()
                                End If
                            End If
                        End If
                    End If
                ElseIf TypeOf lControl Is RDGridStatic Then

                    lStaticGrid = CType(lControl, RDGridStatic)
                    'clear all other selections, but this ones
                    If Not iObject Is Nothing Then
                        ' Static grids test the block case in one condition, so an unrelated
                        ' RDBlock falls through to the corresponding-block comparison below.
                        If TypeOf iObject Is RDBlock AndAlso (lStaticGrid.Block Is iObject) Then
                            lStaticGrid.UpdateView(False)
                            lCorrespondActualizedBlockInPage = True
                        ElseIf TypeOf iObject Is RDSelection _
                        AndAlso (cRDSelection(iObject).RDElement Is lStaticGrid.Block) _
                        AndAlso (lStaticGrid.Block Is cRDSelection(iObject).RDElement) Then
                            lStaticGrid.UpdateView(False)
                            lCorrespondActualizedBlockInPage = True
                        Else
                            If lStaticGrid.Block Is iObject.GetCorrespondingBlock() Then
                                'only update the grid!!
                                Dim lIsIncl As Boolean = lStaticGrid.UpdateGridElement(iObject)
                                lCorrespondActualizedBlockInPage = lCorrespondActualizedBlockInPage And lIsIncl
                            Else
                                If Not iIsBackground Then
                                    lStaticGrid.ClearSelection()
                                End If
                            End If
                        End If
                    End If
                ElseIf TypeOf lControl Is System.Windows.Forms.Panel Then
                    'ignore
                Else
                    Log.Debug.Fail("unknown control", "")
                End If
            Next
        End If
        ' AdjustPage runs on both the rebuild and the in-place path, so widths, left positions and
        ' selection follow any change in column widths.
        AdjustPage()
        ResumeLayout()

        Return lCorrespondActualizedBlockInPage
    End Function

    ''' <summary>
    ''' sets the expander of the element
    ''' 1. find the RDBlock of iElement
    ''' 2. if GetHierDimPosition of lRDBlock positive, get all rows with level >= GetHierDimPosition 
    ''' </summary>
    ''' <param name="iElement">element</param>
    ''' <remarks>assumption: do we need this??? like in UpdateViewOnlyRowHeightChanged</remarks>
    Private Sub SetHierarchyExpander(ByRef iElement As IRD_Element)
        ' Sets row-pattern hierarchy expanders for the rows touched by iElement, but only when its
        ' block's hierarchy position is 1 or more. Which rows are touched depends on the element's
        ' type. Any exception is logged and swallowed, so a failure stops the remaining rows
        ' without reaching UpdateView.
        Dim lCell As RDCell
        Dim lComponent As RDCellComponent
        Dim lRange As RDRange
        Dim lSelection As RDSelection
        Dim lRow As RDRow
        Dim lColumn As RDColumn


        Try
            Dim lRdBlock As RDBlock = iElement.GetCorrespondingBlock

            ' Whatever the assertion does, a Nothing block makes the next call throw, and the
            ' Catch logs it.
            Log.Debug.Assert(Not lRdBlock Is Nothing, "report section not found for element: " & iElement.DisplayString, "")

            Dim lPos As Integer = lRdBlock.GetHierDimPosition
            ' Example: with a position of 2, the block-wide branches give expanders to rows of
            ' level 2 and higher; a position of 0 or less returns without touching any row.
            If lPos < 1 Then
                Return
            End If

            ' Checks run in this order, so an element that passes several TypeOf tests takes the
            ' first matching branch.
            If TypeOf iElement Is RDRange Then
                lRange = CType(iElement, RDRange)
                For Each lKVP As DictionaryEntry In lRange.GetChildCollection()
                    lCell = cRDCell(lKVP.Value)
                    ' For ranges and columns, each cell sets an expander only through its first
                    ' component that has a hierarchy node.
                    SetExpanderinCell(lCell)
                Next
            ElseIf TypeOf iElement Is RDSelection Then
                lSelection = cRDSelection(iElement)
                ' A selection of cells sets the expander on each cell's row pattern. lCell ends as
                ' the last cell enumerated, and its block replaces iElement for the caller. An
                ' empty collection leaves lCell Nothing and iElement unchanged.
                If TypeOf lSelection.GetChildCollection Is RDCells Then

                    For Each lKVP As DictionaryEntry In lSelection.GetChildCollection()
                        lCell = cRDCell(lKVP.Value)
                        lCell.GetRowPattern.SetHierarchyExpander()
                    Next

                    If Not lCell Is Nothing Then
                        iElement = lCell.GetCorrespondingBlock
                    End If

                ElseIf Not lSelection.GetCorrespondingBlock() Is Nothing Then

                    'in case of some rows selected
                    For Each lRow In lSelection.GetCorrespondingBlock.GetRows.Values
                        If lRow.Level >= lPos Then
                            lRow.GetRowPattern.SetHierarchyExpander()
                        End If
                    Next
                Else
                    Log.Debug.Fail("N.I.Y", "")
                End If
            ElseIf TypeOf iElement Is RDRow Then
                lRow = cRDRow(iElement)
                lRow.GetRowPattern.SetHierarchyExpander()
            ElseIf TypeOf iElement Is RDColumn Then
                lColumn = cRDColumn(iElement)
                For Each lCell In lColumn.getCells.Values
                    SetExpanderinCell(lCell)
                Next
            ElseIf TypeOf iElement Is RDCell Then
                lCell = cRDCell(iElement)
                lCell.GetRowPattern.SetHierarchyExpander()
                ' The caller's grid matching then works with the cell's row pattern instead of the
                ' cell itself; the component branch below does the same.
                iElement = lCell.GetRowPattern()
            ElseIf TypeOf iElement Is RDCellComponent Then
                lComponent = cRDCellComponent(iElement)

                SetComponentExpander(lComponent)
                iElement = lComponent.GetRowPattern()

            ElseIf TypeOf iElement Is RDBlock Then

                ' A whole block walks all its rows and sets expanders on those at level lPos or
                ' higher.
                For Each lRow In lRdBlock.GetRows.Values
                    If lRow.Level >= lPos Then
                        lRow.GetRowPattern.SetHierarchyExpander()
                    End If
                Next
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Stops at the first component that reports a hierarchy node, so each cell sets its row
    ''' pattern's expander at most once; a Nothing cell does nothing.
    ''' </summary>
    Private Sub SetExpanderinCell(ByVal iCell As RDCell)
        Dim lComponent As RDCellComponent

        If Not iCell Is Nothing Then
            For Each lComponent In iCell.Components.Values
                If SetComponentExpander(lComponent) Then

                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the component has a cell context with a HierNode, after setting its
    ''' row pattern's expander; a Nothing component, or one without that context, yields False.
    ''' </summary>
    Private Function SetComponentExpander(ByVal iComponent As RDCellComponent) As Boolean
        Dim lResult As Boolean

        If Not iComponent Is Nothing Then
            If Not iComponent.CellContext() Is Nothing _
            AndAlso Not iComponent.CellContext().HierNode() Is Nothing Then
                iComponent.GetRowPattern.SetHierarchyExpander()
                lResult = True
            Else
                lResult = False
            End If
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' update View: aufgerufen nach: Absatz/Wiederholung vor/hinter verschieben, promote/demote Item aus der Query Panel
    ''' </summary>
    ''' <remarks>
    ''' hide & Refresh of Grids is switched off, because after Move the selection the (shaded)cell seemed to be (Focused) move the cursor
    ''' </remarks>
    Public Function UpdateViewOnlyRowHeightChanged(ByVal iReport As RDReport, ByVal iObject As IRD_Element, ByVal iRemove As Boolean) As Boolean
        ' Relays out the grids vertically after one block's height changed, without rebuilding
        ' them. The named block's grid is refreshed, each grid after it moves to follow the
        ' previous one, and the footer is pinned to the page bottom. Only an RDBlock is accepted;
        ' other input logs a failure and returns False, while any RDBlock returns True.
        Dim lControl As Control
        Dim lGrid As RDGridDyn
        Dim lStaticGrid As RDGridStatic
        Dim lCorrespondActualizedBlockInPage As Boolean = True

        SuspendLayout()
        If iObject Is Nothing Then
            Log.Debug.Fail("not supported", "")
            lCorrespondActualizedBlockInPage = False
        ElseIf Not TypeOf iObject Is RDBlock Then

            Log.Debug.Fail("not supported", "")
            lCorrespondActualizedBlockInPage = False
        Else
            'To correct the linking
            Dim lCorrespondActualizedBlockFound As Boolean = False
            ' Same start as CreateBlocks: with a page top of 25, a top margin of 40 and the
            ' 21-pixel handle row, the first grid starts at 45.
            Dim lTop As Integer = Panel2.Top + pPrintMargin.Top - cHandleRowHeight + 1
            Dim lFooterProcessed As Boolean = False
            ' Index order is the order CreateBlocks added the grids (header, body, footer),
            ' because sending the panels to back left them at the end of the collection.
            For lIdx As Integer = 0 To Me.Controls.Count - 1
                lControl = Me.Controls(lIdx)
                ' Only the trailing panels may follow the footer; any grid found there is reported
                ' and the walk stops.
                If lFooterProcessed AndAlso Not TypeOf lControl Is Panel Then
                    Log.Debug.Fail("footer was proceeded!", "")
                    Exit For
                End If
                If TypeOf lControl Is RDGridDyn Then
                    lGrid = CType(lControl, RDGridDyn)
                    ' The target grid keeps its own Top, and only grids after it are moved;
                    ' Continue For skips ClearSelection, so the target keeps its selection.
                    If lGrid.Block Is iObject Then
                        lGrid.UpdateView(False)
                        lCorrespondActualizedBlockFound = True
                        lCorrespondActualizedBlockInPage = True
                        lTop += lControl.Height
                        Continue For
                    Else
                        ' Grids before the target are not moved, but their heights still advance
                        ' lTop, so later grids line up from the real stacked height.
                        If lCorrespondActualizedBlockFound Then
                            lControl.Top = lTop
                        End If
                        lTop += lControl.Height
                    End If
                    lGrid.ClearSelection()
                ElseIf TypeOf lControl Is RDGridStatic Then

                    lStaticGrid = CType(lControl, RDGridStatic)
                    'clear all other selections, but this ones
                    If lStaticGrid.Block Is iObject Then
                        lStaticGrid.UpdateView(False)
                        lCorrespondActualizedBlockFound = True
                        lCorrespondActualizedBlockInPage = True
                        ' Footer example: page top 25, height 1100, top margin 40 and footer
                        ' height 60 give 25 + 1100 - 40 - 60 + 1 = 1026. A running lTop of 900
                        ' moves the footer down to 1026, while 1100 leaves it directly below the
                        ' last grid.
                        If lStaticGrid.Block.StaticBlockSection().Type = "PageFooter" Then
                            'Footer immer on bottom aligment: wenn die gesamte Page nicht gef?llt ist
                            Dim lBottomAlign As Integer = Panel2.Top + Panel2.Height - pPrintMargin.Top - lStaticGrid.Height + 1
                            If lBottomAlign > lTop Then
                                lTop = lBottomAlign
                            End If
                            lControl.Top = lTop
                            ' lTop is not advanced past the footer; the flag makes the check at
                            ' the top of the loop reject any later grid.
                            lFooterProcessed = True
                        Else
                            lControl.Top = lTop
                            lTop += lControl.Height
                        End If
                    Else
                        If lCorrespondActualizedBlockFound Then
                            If lStaticGrid.Block.StaticBlockSection().Type = "PageFooter" Then
                                Dim lBottomAlign As Integer = Panel2.Top + Panel2.Height - pPrintMargin.Top - lStaticGrid.Height + 1
                                If lBottomAlign > lTop Then
                                    lTop = lBottomAlign
                                End If
                                lControl.Top = lTop
                                lFooterProcessed = True
                            Else
                                lControl.Top = lTop
                                lTop += lControl.Height
                            End If
                        Else
                            ' A footer seen before the target block is only logged, and its height
                            ' is not added to lTop.
                            If lStaticGrid.Block.StaticBlockSection().Type = "PageFooter" Then
                                Log.Debug.Fail("not possible -> this control has to be somhere before footer or self", "")
                            Else
                                lTop += lControl.Height
                            End If
                        End If
                        ' Every static grid other than the target loses its selection, whether or
                        ' not it was moved.
                        lStaticGrid.ClearSelection()
                    End If
                ElseIf TypeOf lControl Is System.Windows.Forms.Panel Then
                    'ignore
                Else
                    Log.Debug.Fail("unknown control", "")
                End If
            Next
            ' Only the supported path calls AdjustPage, so horizontal layout and control size
            ' follow the new heights.
            AdjustPage()
        End If
        ResumeLayout()
        Return lCorrespondActualizedBlockInPage
    End Function

    Public Function SelectElement(ByVal iObject As IRD_Element) As Boolean
        ' Selects iObject in the grid of its block after clearing every grid's selection, so at
        ' most one grid ends up with a selection. Returns False for Nothing, or when no grid of
        ' that block accepts the element.
        Dim lControl As Control
        Dim lGrid As RDGridDyn
        Dim lStatGrid As RDGridStatic
        Dim lSuccess As Boolean = False

        SuspendLayout()

        If iObject Is Nothing Then
            Log.Debug.Fail("not allowed", "")
        Else
            For Each lControl In Controls
                If TypeOf lControl Is RDGridDyn Then
                    lGrid = CType(lControl, RDGridDyn)
                    lGrid.ClearSelection()
                ElseIf TypeOf lControl Is RDGridStatic Then
                    lStatGrid = CType(lControl, RDGridStatic)
                    lStatGrid.ClearSelection()
                End If
            Next

            'found the common block of the element
            For Each lControl In Controls
                If TypeOf lControl Is RDGridDyn Then
                    'clear all other selections, but this ones
                    lGrid = CType(lControl, RDGridDyn)
                    If lGrid.Block Is iObject.GetCorrespondingBlock Then
                        lSuccess = lGrid.SelectElement(iObject)
                    End If

                ElseIf TypeOf lControl Is RDGridStatic Then
                    'clear all other selections, but this ones
                    lStatGrid = CType(lControl, RDGridStatic)
                    If lStatGrid.Block Is iObject.GetCorrespondingBlock Then
                        lSuccess = lStatGrid.SelectElement(iObject)
                    End If
                ElseIf TypeOf lControl Is System.Windows.Forms.Panel Then
                    'ignore
                Else
                    Log.Debug.Fail("unknown control", "")
                End If

                If lSuccess Then
                    Exit For
                End If
            Next
        End If
        ResumeLayout()

        Return lSuccess
    End Function

    Private Sub DrawPrintMargins(ByVal iMargin As Rectangle)
        ' Draws the margin rectangle in light blue on a Graphics created from the page panel
        ' rather than the paint event's, and disposes both pen and Graphics after each call.
        Dim lGraphic As Graphics
        Dim lPen As Pen

        lPen = New Pen(System.Drawing.Color.LightBlue)
        lGraphic = Panel2.CreateGraphics
        lGraphic.DrawRectangle(lPen, iMargin)
        lPen.Dispose()
        lGraphic.Dispose()
    End Sub

    ''' <summary>
    ''' create the RD blocks 
    ''' </summary>
    ''' <remarks>
    ''' hide & Refresh of Grids is switched off, because after Move the selection the (shaded)cell seemed to be (Focused) move the cursor
    ''' </remarks>
    Private Sub CreateBlocks(ByVal iReport As RDReport)
        ' Rebuilds the page's grids from scratch. Old grids are removed first, then the page
        ' header, the body blocks in iReport.Blocks order and the page footer are stacked top to
        ' bottom. Each grid is subscribed to the page's ClearSelection event and to the focus
        ' handlers.
        Dim lBlock As RDBlock
        Dim lGrid As RDGridDyn
        Dim lStaticGrid As RDGridStatic
        Dim lTop As Integer = 0

        ClearBlocks()
        ' The start is the page top plus the top margin, minus the handle-row height, plus one, so
        ' each grid's first 21 pixels lie above the margin line.
        lTop = Panel2.Top + pPrintMargin.Top - cHandleRowHeight + 1

        'if an element of a proposed query is deleted the blocks has to be recreated
        If Not PageHeader Is Nothing Then
            lStaticGrid = CreateStaticBlock(PageHeader.GetCorrespondingBlock)
            lStaticGrid.Name = "PageHeader"
            ' Header and footer grids hook GotFocus/LostFocus, while body grids hook Enter/Leave.
            AddHandler lStaticGrid.RDGrid1.LostFocus, AddressOf pGrid_LostFocus
            AddHandler lStaticGrid.RDGrid1.GotFocus, AddressOf pGrid_GotFocus
            AddHandler ClearSelection, AddressOf lStaticGrid.ClearSelection
            lTop = RenderBlock(lStaticGrid, lTop)
        End If

        ' Only dynamic blocks and static blocks with an empty SectionType go into the body; any
        ' other block is skipped here.
        For Each lBlock In iReport.Blocks.Values
            If lBlock.BlockType = "dynamic" Then
                lGrid = New RDGridDyn()
                lGrid.Name = lBlock.Name & "_" & CType(lBlock.PositionInCollection, String)
                lGrid.UpdateView(lBlock, True)
                AddHandler ClearSelection, AddressOf lGrid.ClearSelection
                ' Dynamic grids report selections through pGrid_RDbElementSelected; static grids
                ' get their selection handler in CreateStaticBlock instead.
                AddHandler lGrid.ElementSelected, AddressOf pGrid_RDbElementSelected
                AddHandler lGrid.RdGrid1.Leave, AddressOf pGrid_LostFocus
                AddHandler lGrid.RdGrid1.Enter, AddressOf pGrid_GotFocus
                lTop = RenderBlock(lGrid, lTop)

            ElseIf lBlock.BlockType = "static" And lBlock.StaticBlockSection.SectionType = "" Then

                lStaticGrid = CreateStaticBlock(lBlock)
                lStaticGrid.Name = lBlock.Name & "_" & CType(lBlock.PositionInCollection, String)
                AddHandler lStaticGrid.RDGrid1.Leave, AddressOf pGrid_LostFocus
                AddHandler lStaticGrid.RDGrid1.Enter, AddressOf pGrid_GotFocus
                AddHandler ClearSelection, AddressOf lStaticGrid.ClearSelection
                lTop = RenderBlock(lStaticGrid, lTop)
            End If
        Next

        If Not PageFooter Is Nothing Then
            lStaticGrid = CreateStaticBlock(PageFooter.GetCorrespondingBlock)
            lStaticGrid.Name = "PageFooter"
            AddHandler lStaticGrid.RDGrid1.LostFocus, AddressOf pGrid_LostFocus
            AddHandler lStaticGrid.RDGrid1.GotFocus, AddressOf pGrid_GotFocus
            AddHandler ClearSelection, AddressOf lStaticGrid.ClearSelection
            ' Same bottom alignment as in UpdateViewOnlyRowHeightChanged: the footer drops to the
            ' page bottom unless the stacked blocks already reach past that point.
            Dim lBottomAlign As Integer = Panel2.Top + Panel2.Height - pPrintMargin.Top - lStaticGrid.Height + 1
            If lBottomAlign > lTop Then
                lTop = lBottomAlign
            End If
            lTop = RenderBlock(lStaticGrid, lTop)
        End If
        ' Sending the panels to back keeps them behind the grids and moves them to the end of
        ' Controls, which the index-ordered relayout relies on.
        Panel2.SendToBack()
        Panel1.SendToBack()

    End Sub

    Private Function CreateStaticBlock(ByVal iBlock As RDBlock) As RDGridStatic
        ' Builds and fills a static grid for iBlock and wires its selection to
        ' ElementedSelectedHandler; callers add the name, focus handlers and ClearSelection
        ' subscription.
        Dim lStaticGrid As RDGridStatic

        lStaticGrid = New RDGridStatic()
        lStaticGrid.UpdateView(iBlock, True)
        AddHandler lStaticGrid.ElementSelected, AddressOf ElementedSelectedHandler
        Return lStaticGrid
    End Function

    Private Function RenderBlock(ByVal iBlockControl As Control, ByVal iTop As Integer) As Integer
        ' Shows and adds the control, sets its top, and returns its bottom edge as the next
        ' block's top: a top of 45 and a height of 120 give 165.
        iBlockControl.Visible = True
        Controls.Add(iBlockControl)
        iBlockControl.Top = iTop
        Return iBlockControl.Top + iBlockControl.Height
    End Function

    Private Sub ClearBlocks()
        ' Removes and disposes every grid, unhooking the page's handlers before disposal; the page
        ' panels are kept.
        Dim lControl As Control
        Dim lGrid As RDGridDyn
        Dim lStaticGrid As RDGridStatic
        Dim lBlockCount As Integer

        Log.Push(Log.Level.InOut, "Clear Blocks", Nothing)
        lBlockCount = Controls.Count
        ' Walks from the last index down, so removing an entry does not shift the ones still to be
        ' visited.
        Do While lBlockCount >= 1
            lControl = Controls(lBlockCount - 1)
            If TypeOf (lControl) Is RDGridDyn Then
                lGrid = CType(lControl, RDGridDyn)
                lGrid.RdGrid1.RemoveAllControlsOnGrid()
                RemoveHandler ClearSelection, AddressOf lGrid.ClearSelection
                RemoveHandler lGrid.ElementSelected, AddressOf pGrid_RDbElementSelected
                RemoveHandler lGrid.RdGrid1.Leave, AddressOf pGrid_LostFocus
                RemoveHandler lGrid.RdGrid1.Enter, AddressOf pGrid_GotFocus
                lControl.Hide()
                Controls.Remove(lControl)
                lControl.Dispose()
                lControl = Nothing
            ElseIf TypeOf (lControl) Is RDGridStatic Then
                lStaticGrid = CType(lControl, RDGridStatic)
                lStaticGrid.RDGrid1.RemoveAllControlsOnGrid()
                RemoveHandler ClearSelection, AddressOf lStaticGrid.ClearSelection
                RemoveHandler lStaticGrid.RDGrid1.Leave, AddressOf pGrid_LostFocus
                RemoveHandler lStaticGrid.RDGrid1.Enter, AddressOf pGrid_GotFocus
                lControl.Hide()
                Controls.Remove(lControl)
                lControl.Dispose()
                lControl = Nothing
            End If
            lBlockCount = lBlockCount - 1
        Loop
    End Sub

    ''' <summary>
    ''' adjust all block one the page to the actual coloum width of the grids.
    ''' Bug 1943, if the column header also so wide as the grid, then it is possible to scroll right,
    ''' if this ist true then the column header would not overlap the query panel
    ''' </summary>
    Public Sub AdjustPage()
        ' Horizontal pass over the page. It sets the page and shade position for the group-level
        ' indent, hands the current selection to the matching grid, and sizes each grid to its
        ' content width. It then places each grid relative to the left margin and resizes the
        ' control. Nothing happens while the control has no parent.
        Dim lControl As Control
        Dim lDynGrid As RDGridDyn
        Dim lStaticGrid As RDGridStatic
        Dim lElement As String = ""

        Dim lIndent As Integer
        Dim lColWidth As Integer

        If Not Parent Is Nothing Then

            If Me.pGroupLevelVis Then
                lIndent = GroupLevelIndent
                ' Example: an indent of 60 with a left margin of 40 gives 60 - 40 + 15 = 35 > 0,
                ' so the page moves to 25 + 35 = 60; an indent of 20 gives -5, and the page stays
                ' at cOffset.
                If lIndent - Report.PageSetup.MarginLeft + 15 > 0 Then
                    Panel2.Left = cOffset + (lIndent - Report.PageSetup.MarginLeft) + 15
                Else
                    Panel2.Left = cOffset
                End If
            Else
                lIndent = 0
                Panel2.Left = cOffset + lIndent
            End If

            Panel1.Left = Panel2.Left + cShadeOffset

            ' The selection is matched to grids by block Guid; a grid whose block differs gets
            ' Nothing.
            If Not Me.pCurSelection Is Nothing Then
                lElement = pCurSelection.GetCorrespondingBlock.Guid
            End If

            For Each lControl In Controls
                If TypeOf lControl Is RDGridDyn Then
                    lDynGrid = CType(lControl, RDGridDyn)

                    ' Only grids of dynamic queries take the group-level indent; all others are
                    ' set to 0.
                    If lDynGrid.Block.Query.QueryType = RDQuery.eQueryType.Dynamic Then
                        lDynGrid.SetIndent(lIndent)
                    Else
                        lDynGrid.SetIndent(0)
                    End If

                    If lDynGrid.Block.Guid() = lElement Then
                        lDynGrid.RdGrid1.CurrentSelection = pCurSelection
                    Else
                        lDynGrid.RdGrid1.CurrentSelection = Nothing
                    End If

                    lDynGrid.Width = lDynGrid.GridWidth + 2
                    lDynGrid.BackColor = System.Drawing.Color.White

                    'This to be done with a better way- need to replace panel2 with scroller or something
                    'Also needs comparison between GetColumnWidth to avoid overlap of querypanel with the
                    'grid
                    lColWidth = lDynGrid.RdGrid1.GridControl1.ColWidthEntries(0).Width
                    ' Left is pulled back by the group-level control's width and column 0's width,
                    ' so both hang into the left margin. Example: page left 25, margin 40, group
                    ' control 30 and column 0 of 20 give 25 + 40 - 30 - 20 + 2 = 17.
                    lDynGrid.Left = Panel2.Left + pPrintMargin.Left - CType(lDynGrid.sgrdGrpLvlVis, System.Windows.Forms.Control).Width - lColWidth + 2
                ElseIf TypeOf lControl Is RDGridStatic Then
                    lStaticGrid = CType(lControl, RDGridStatic)
                    If lStaticGrid.Block.Guid() = lElement Then
                        lStaticGrid.RDGrid1.CurrentSelection = pCurSelection
                    Else
                        lStaticGrid.RDGrid1.CurrentSelection = Nothing
                    End If

                    lStaticGrid.Width = lStaticGrid.GridWidth + 2
                    lStaticGrid.BackColor = System.Drawing.Color.White

                    lColWidth = lStaticGrid.RDGrid1.GridControl1.ColWidthEntries(0).Width
                    ' Static grids have no group-level control, so only column 0's width is
                    ' subtracted.
                    lStaticGrid.Left = Panel2.Left + pPrintMargin.Left - lColWidth + 2
                End If

            Next

            ' This must come last, because it reads the left positions and widths set above.
            SetRealSize()

        End If

    End Sub

    ''' <summary>
    ''' determine the real size of the page and page elements
    ''' </summary>
    ''' <remarks>used for scrollbar</remarks>
    Private Sub SetRealSize()
        ' The minimum size is the page plus its offsets, e.g. a page height of 1100 gives 1100 +
        ' 50 + 4 = 1154. Any control reaching further right or lower extends it, and 10 pixels are
        ' added on each axis.
        Dim lMaxY As Integer = Panel2.Height + cOffset * 2 + cShadeOffset
        Dim lMaxX As Integer = Panel2.Left + Panel2.Width + cOffset + cShadeOffset
        Dim lControl As Control

        For lIdx As Integer = 0 To Me.Controls.Count - 1
            lControl = Me.Controls(lIdx)
            If (lControl.Width + lControl.Left) > lMaxX Then
                lMaxX = lControl.Width + lControl.Left
            End If
            If (lControl.Top + lControl.Height) > lMaxY Then
                lMaxY = lControl.Top + lControl.Height
            End If
        Next

        Width = lMaxX + 10
        Height = lMaxY + 10
    End Sub


    Public Sub SaveEdits(ByVal iCell As RDCell)
        Dim lControl As Control

        ' A Nothing cell returns at once, before its block is looked up.
        If iCell Is Nothing Then Exit Sub

        Dim lBlock As RDBlock = iCell.GetCorrespondingBlock

        For Each lControl In Controls
            If TypeOf lControl Is RDGridDyn Then
                If CType(lControl, RDGridDyn).Block.Guid = lBlock.Guid Then
                End If
            ElseIf TypeOf lControl Is RDGridStatic Then
                If CType(lControl, RDGridStatic).Block.Guid = lBlock.Guid Then
                End If
            End If
        Next

    End Sub
End Class
