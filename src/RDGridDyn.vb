' Shows one report block in a main report grid, beside a narrow side grid that labels each row
' with its group level and section kind and shades it by depth. UpdateView stores the block,
' rebuilds the main grid, sizes the control to the summed row heights and then rebuilds the side
' grid from the main grid's rows. Clicking a side-grid cell maps it to a group or row pattern,
' selects that element's range in the main grid, attaches its context menu and raises
' ElementSelected. The main grid's own selections are relayed through the same event.
Option Strict On
Option Explicit On 
Imports Syncfusion.Drawing
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms.Tools
Imports System.ComponentModel
Imports System.Drawing
Imports dramevel.bi.et.common.appl

Partial Public Class RDGridDyn

    ''' <summary>
    ''' Block currently shown; it is Nothing until UpdateView runs, and GetNoOfGrpLevels and the
    ''' click handler both read it.
    ''' </summary>
    Dim pBlock As RDBlock

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' Neither grid can scroll vertically; UpdateView instead makes the control tall enough for
        ' every row.
        sgrdGrpLvlVis.FloatCellsMode = Syncfusion.Windows.Forms.Grid.GridFloatCellsMode.OnDemandCalculation
        RdGrid1.GridControl1.VScrollBar.Enabled = False
        sgrdGrpLvlVis.VScrollBar.Enabled = False
    End Sub

#Region "Events"
    Public Event ElementSelected(ByRef iElement As RDSelection)
#End Region
#Region "Properties"
    Public ReadOnly Property GridWidth() As Integer
        Get
            Return GroupLevelGridWidth + RdGrid1.GridWidth
        End Get

    End Property
    Public ReadOnly Property GridHeight() As Integer
        Get
            Return RdGrid1.GridHeight
        End Get
    End Property
    Public ReadOnly Property Block() As RDBlock
        Get
            Return pBlock           
        End Get
    End Property
    Public ReadOnly Property GroupLevelGridWidth() As Integer
        Get
            Return sgrdGrpLvlVis.Width
        End Get
    End Property
    ''' <summary>
    ''' Returns the main grid's height because the side grid copies the main grid's row heights.
    ''' </summary>
    Public ReadOnly Property GroupLevelGridHeight() As Integer
        Get
            Return RdGrid1.GridHeight
        End Get
    End Property
#End Region
#Region "Private helpers"
    ''' <summary>
    ''' Rebuilds the side grid from scratch, with one column per group level and one row per
    ''' main-grid row, copying each row height so the rows line up.
    ''' </summary>
    Public Sub sgrdGrpLvlVis_UpdateView()
        Dim lRow As RDRow
        Dim vRows As RDRows
        Dim i As Integer
        Dim j As Integer
        Dim vBackColour As Integer
        ' The previous suppression state is saved and restored at the end rather than forced back
        ' to False.
        Dim lIsEdited As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True
        Dim vText As String = ""
        sgrdGrpLvlVis.BeginInit()
        sgrdGrpLvlVis.ReadOnly = False
        sgrdGrpLvlVis.Clear(True)
        sgrdGrpLvlVis.Data.Clear()
        vRows = RdGrid1.Rows
        sgrdGrpLvlVis.Data.ColCount = GetNoOfGrpLevels()
        sgrdGrpLvlVis.Data.RowCount = vRows.Count
        ' Grid rows start at 1, so the counter follows the rows in the order vRows.Values yields
        ' them.
        Dim iRowCounter As Integer = 1
        For Each lRow In vRows.Values
            If Not (lRow Is Nothing) Then
                sgrdGrpLvlVis.RowHeights(iRowCounter) = RdGrid1.GridControl1.RowHeights(iRowCounter)
                Dim vMatches As Integer = lRow.Level
                For j = 1 To vMatches
                    ' The shade per level is j*30+90, giving 120, 150, 180, 210 and 240 for levels
                    ' 1 to 5; from level 6 on (6 gives 270) it is capped at 255.
                    vBackColour = j * 30 + 90
                    If vBackColour > 255 Then vBackColour = 255
                    sgrdGrpLvlVis.Item(iRowCounter, j).BackColor = Color.FromArgb(vBackColour, vBackColour, vBackColour)
                Next
                ' The row's grandparent must be an RDSection, and its Type picks the label; for
                ' example, a level-2 header gets the first character of text 416, then "2", a
                ' space and text 417.
                Select Case CType(lRow.Parent.Parent, RDSection).Type
                    Case "header"
                        vText = Strings.Left(RDCommon.GetTextFromBW("416", "Group", "", "", "", ""), 1) + CStr(lRow.Level) + " " + RDCommon.GetTextFromBW("417", "Head", "", "", "", "")
                    Case "detail"
                        vText = RDCommon.GetTextFromBW("419", "Detail", "", "", "", "")
                    Case "footer"
                        vText = Strings.Left(RDCommon.GetTextFromBW("416", "Group", "", "", "", ""), 1) + CStr(lRow.Level) + " " + RDCommon.GetTextFromBW("418", "Foot", "", "", "", "")
                    Case Else
                        Log.Debug.Fail("Case Else", "")
                End Select
                ' The label goes in the column just after the row's level, and that column and
                ' every one after it get the lighter level+1 shade.
                sgrdGrpLvlVis.Item(iRowCounter, lRow.Level + 1).Text = vText
                For j = lRow.Level + 1 To sgrdGrpLvlVis.ColCount
                    vBackColour = (lRow.Level + 1) * 30 + 90
                    If vBackColour > 255 Then vBackColour = 255
                    sgrdGrpLvlVis.Item(iRowCounter, j).BackColor = Color.FromArgb(vBackColour, vBackColour, vBackColour)
                Next
            Else
                Log.Debug.Fail("Row is, but nothing?", "")
            End If
            iRowCounter += 1
        Next
        sgrdGrpLvlVis.ReadOnly = True
        ' Every column is reset to 30 pixels, so the total below is 30 times the column count; for
        ' example, 3 levels give 90.
        For j = 1 To sgrdGrpLvlVis.ColCount
            sgrdGrpLvlVis.ColWidths(j) = 30
        Next
        Dim vTotalGridWidth As Integer
        For i = 1 To sgrdGrpLvlVis.ColCount
            vTotalGridWidth += sgrdGrpLvlVis.ColWidths(i)
        Next
        sgrdGrpLvlVis.Width = vTotalGridWidth
        ' This method only ever increases GroupLevelIndent, and SetIndent divides that value among
        ' the columns.
        If vTotalGridWidth > RDReportCommon.GroupLevelIndent() Then
            RDReportCommon.GroupLevelIndent = vTotalGridWidth
        End If
        sgrdGrpLvlVis.EndInit()
        RDCommon.SuppressEvents = lIsEdited
    End Sub
    ''' <summary>
    ''' Counts nesting by taking the block's first child, then each group's first detail, while it
    ''' is a group; for example, block, group, group, rows gives 2. A block with no group still
    ''' returns 1, so the side grid keeps a label column.
    ''' </summary>
    Private Function GetNoOfGrpLevels() As Integer
        Dim lNoOfLevels As Integer
        If TypeOf pBlock.GetChildCollection.Item(1) Is RDGroup Then
            Dim lGroup As RDGroup = CType(pBlock.GetChildCollection.Item(1), RDGroup)
            lNoOfLevels = 1
            While TypeOf lGroup.GetDetails.Item(1) Is RDGroup
                lNoOfLevels += 1
                lGroup = CType(lGroup.GetDetails.Item(1), RDGroup)
            End While
        Else
            lNoOfLevels = 1
        End If
        Return lNoOfLevels
    End Function
    Private Sub sgrdGrpLvlVis_RowHeightsChanged(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridRowColSizeChangedEventArgs)
        ' Copies the side grid's height for row e.From into the same row of the main grid.
        RdGrid1.GridControl1.RowHeights.Item(e.From) = sgrdGrpLvlVis.RowHeights(e.From)
    End Sub
    Private Sub sgrdGrpLvlVis_CellMouseDown(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridCellMouseEventArgs) Handles sgrdGrpLvlVis.CellMouseDown
        Dim lEdited As Boolean = RDCommon.SuppressEvents
        Try
            ' Clicks on the header row or header column are ignored, and this exit happens before
            ' SuppressEvents is changed.
            If e.RowIndex = 0 Or e.ColIndex = 0 Then Exit Sub
            Dim iElement As IRD_Element

            Dim geometric As RDCommon.GridCordinates

            Dim vRdElementColection As Hashtable
            Dim lSelection As IRD_Element = Nothing
            Dim gridSelection As Grid.GridRangeInfo
            RDCommon.SuppressEvents = True
            ' Collects the elements of the clicked row from column 1 to the cell count of the
            ' block's first row.
            vRdElementColection = RDGridRepository.GetRDbElement(e.RowIndex, 1, e.RowIndex, RDReportCommon.cRDRow(pBlock.GetRows.Item(1)).getCells.Count)
            For Each iElement In vRdElementColection.Values
                If TypeOf iElement Is RDRow Then
                    ' Only RDRow elements drive selection, and any earlier main-grid selection is
                    ' cleared before the mapped element's range is selected.
                    RdGrid1.GridControl1.Selections.Clear()

                    lSelection = GetSectionFromGrpLvlVis(RDReportCommon.cRDRow(iElement), e.RowIndex, e.ColIndex)

                    geometric = RDGridRepository.ReadCoordinates(lSelection)
                    gridSelection = Grid.GridRangeInfo.Cells(geometric.Top, geometric.Left, geometric.Bottom, geometric.Right)
                    RdGrid1.GridControl1.Selections.SelectRange(gridSelection, True)
                    RDReportCommon.Controller.RDControl.SetXPContextMenu(sgrdGrpLvlVis, lSelection.getContextMenu)
                End If
            Next 'iElement
            ' Suppression is restored before ElementSelected is raised, and the event carries the
            ' element mapped from the last row found.
            RDCommon.SuppressEvents = lEdited
            If Not lSelection Is Nothing Then RaiseEvent ElementSelected(New RDSelection(lSelection))
        Catch exc As System.Exception
            RDCommon.SuppressEvents = lEdited
            Log.Debug.Exception(exc, Nothing)
        End Try
    End Sub

    Private Function GetSectionFromGrpLvlVis(ByVal iRow As RDRow, ByVal iRowNo As Integer, ByVal iColNo As Integer) As IRD_Element


        Dim vReturn As IRD_Element
        ' Column n stands for group level n-1. On a level-3 row, column 2 gives level 1, so the
        ' block's group with Level 1 is returned, while column 4 gives the row's parent pattern.
        ' If no group has that level, the result is Nothing.
        Dim vGroupLevel As Integer = iColNo - 1
        If vGroupLevel < iRow.Level Then   ' Group Part
            For Each lGroup As RDGroup In pBlock.Groups.Values
                If lGroup.Level = vGroupLevel Then
                    vReturn = lGroup  'Return the Group
                    Exit For
                End If
            Next
        Else
            vReturn = RDReportCommon.cRDRowPattern(iRow.Parent)   'Detail Part
        End If

        Return vReturn

    End Function
    ''' <summary>
    ''' Sets the side grid's width to iWidth but spreads the shared GroupLevelIndent across the
    ''' columns; CInt rounds, so an indent of 100 over 3 columns gives 33 each.
    ''' </summary>
    Public Sub SetIndent(ByVal iWidth As Integer)
        sgrdGrpLvlVis.Width = iWidth
        Dim i As Integer
        For i = 1 To sgrdGrpLvlVis.ColCount
            sgrdGrpLvlVis.ColWidths(i) = CInt(RDReportCommon.GroupLevelIndent / sgrdGrpLvlVis.ColCount)
        Next
    End Sub
#End Region

#Region "Public helpers"
    Public Sub ClearSelections()
        RdGrid1.GridControl1.Selections.Clear()
    End Sub
    Public Function UpdateGridElement(ByVal iElement As IRD_Element) As Boolean
        Return RdGrid1.UpdateGridElement(iElement, 0)
    End Function
    Public Function SelectElement(ByVal iElement As IRD_Element) As Boolean
        Return RdGrid1.SelectElement(iElement)
    End Function
    ''' <summary>
    ''' Remove any selection
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearSelection()
        RdGrid1.ClearSelection()
    End Sub
    ''' <summary>
    ''' Update the dynamic grid
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateView(ByVal iInitial As Boolean)
        ' Reuses the stored block, so an earlier call to the two-argument overload must have set
        ' it.
        UpdateView(Block, iInitial)
    End Sub
    ''' <summary>
    ''' Update the dynamic grid
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateView(ByVal iBlock As RDBlock, ByVal iInitial As Boolean)

        pBlock = iBlock
        ' The grid name embeds the block's position in its collection.
        RdGrid1.Name = "Dynamic_" & pBlock.PositionInCollection
        RdGrid1.UpdateView(iBlock, iInitial)
        Dim height As Integer
        ' Sums the heights of rows 0 through RowCount so the control shows every row without a
        ' vertical scroll bar.
        For i As Integer = 0 To RdGrid1.GridControl1.RowCount
            height += RdGrid1.GridControl1.RowHeights(i)
        Next
        RdGrid1.Height = height
        Me.Height = height + 3  'Just to give a bit of room
        ' The side grid is rebuilt last because it reads the main grid's rows and row heights.
        sgrdGrpLvlVis_UpdateView()
    End Sub

#End Region
    ''' <summary>
    ''' Passes main-grid selections on to this control's own listeners.
    ''' </summary>
    Private Sub RdGrid1_ElementSelected(ByRef iElement As RDSelection) Handles RdGrid1.ElementSelected
        RaiseEvent ElementSelected(iElement)
    End Sub
End Class
