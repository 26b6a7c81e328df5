' Models a rectangular selection of grid cells taken from a block, so that formatting, borders,
' merging and clipboard paste can act on many cells at once. Every constructor except the
' single-cell one gathers cells and hands them to InitializeWithCellCollection, which copies them
' into pCells and derives pCoordinates from the first and last cell. Most other members read that
' shared state. Format getters fold each cell's format into one RDFormat, and border, merge and
' paste code walk pCells in order. That order matters throughout: index 1 is treated as the
' top-left cell, the last index as the bottom-right, and paste pairs source and target cells by
' equal index.
Imports dramevel.bi.et.common.appl

Public Class RDRange
	Inherits RDbElement


#Region "Class data"
	''' <summary>
	''' Cells of the range in the order the constructor added them. InitializeWithCellCollection
	''' reads corners from the first and last entries, GetRows expects cells grouped row by row, and
	''' ProcessInternalPaste pairs cells of two ranges by index.
	''' </summary>
	Private pCells As RDCells = New RDCells()
    ''' <summary>
    ''' Set only through InitializeWithCellCollection. The rows constructor stores summed widths and
    ''' heights, the block constructors store -1, and the parameterless and single-cell constructors
    ''' leave 0. Width and Height return these values unchanged.
    ''' </summary>
    Private mWidth As Integer = 0
    Private mHeight As Integer = 0

#End Region		' Class data

#Region "public Const/Dest"

    ''' <summary>
    ''' Leaves pCells empty and the dimensions at 0; no coordinates are derived.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

	''' <summary>
	''' Takes the given cells, width and height as they are; Clone relies on this to rebuild a range
	''' from cloned cells.
	''' </summary>
	Public Sub New(ByVal iRangeCoords As RDCommon.GridCordinates, ByVal iCells As RDCells, ByVal iWidth As Integer, ByVal iHeight As Integer)
		MyBase.New()
        InitializeWithCellCollection(iRangeCoords, iCells, iWidth, iHeight, True)
	End Sub

    ''' <summary>
    ''' Constructs a range for processing.
    ''' </summary>
    ''' <param name="iRangeCoords">coordinates of the range we want to construct</param>
    ''' <param name="iBlock">block to process</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal iRangeCoords As RDCommon.GridCordinates, ByVal iBlock As RDBlock)
        MyBase.New()
        ' A cell is kept only when its whole extent lies inside iRangeCoords. For example, with
        ' rows 2 to 3 requested, a cell spanning rows 3 to 4 is left out, so a merged cell that
        ' reaches outside the window drops out of the range.
        Dim cells As New RDCells()
        '1. Go throug rows
        For Each lRow As RDRow In iBlock.GetCorrespondingBlock.GetRows.Values
            '1.2 Check if row is in range 
            For Each lCell As RDCell In lRow.getCells.Values
                '1.2.1 If yes, add to list
                If lCell.GetCoordinates.Top >= iRangeCoords.Top AndAlso lCell.GetCoordinates.Bottom <= iRangeCoords.Bottom AndAlso _
                    lCell.GetCoordinates.Left >= iRangeCoords.Left AndAlso lCell.GetCoordinates.Right <= iRangeCoords.Right Then
                    cells.Add(lCell)
                End If
            Next lCell
        Next lRow
        ' Width and height are not measured here, so Width and Height report -1 for ranges built
        ' from a coordinate window.
        InitializeWithCellCollection(iRangeCoords, cells, -1, -1, True)
    End Sub
    ''' <summary>
    ''' Builds a range over every cell of the block's corresponding block, with coordinates set to
    ''' the bounding box of all those cells.
    ''' </summary>
    Public Sub New(ByVal iBlock As RDBlock)
        MyBase.New()
        Dim cells As New RDCells()
        ' -1 marks an edge not yet seen, so the first cell seeds all four edges before any
        ' comparison widens them.
        Dim cellCoord As New RDCommon.GridCordinates With {.Top = -1, .Bottom = -1, .Left = -1, .Right = -1}
        For Each lRow As RDRow In iBlock.GetCorrespondingBlock.GetRows.Values
            For Each lCell As RDCell In lRow.getCells.Values
                If cellCoord.Top = -1 Then
                    cellCoord.Top = lCell.GetCoordinates.Top
                End If
                If cellCoord.Bottom = -1 Then
                    cellCoord.Bottom = lCell.GetCoordinates.Bottom
                End If
                If cellCoord.Left = -1 Then
                    cellCoord.Left = lCell.GetCoordinates.Left
                End If
                If cellCoord.Right = -1 Then
                    cellCoord.Right = lCell.GetCoordinates.Right
                End If
                ' After seeding, edges only grow. For cells (2,2)-(2,2) and (3,1)-(4,1), given as
                ' top,left-bottom,right, the box becomes Top 2, Left 1, Bottom 4, Right 2.
                If lCell.GetCoordinates.Top < cellCoord.Top Then
                    cellCoord.Top = lCell.GetCoordinates.Top
                End If
                If lCell.GetCoordinates.Bottom > cellCoord.Bottom Then
                    cellCoord.Bottom = lCell.GetCoordinates.Bottom
                End If
                If lCell.GetCoordinates.Left < cellCoord.Left Then
                    cellCoord.Left = lCell.GetCoordinates.Left
                End If
                If lCell.GetCoordinates.Right > cellCoord.Right Then
                    cellCoord.Right = lCell.GetCoordinates.Right
                End If
                cells.Add(lCell)
            Next lCell
        Next lRow
        ' A block without cells leaves every edge at -1, and a cell at index 0 leaves an edge at
        ' 0; either case trips these assertions before initialization.
        Log.Trace.Assert(cellCoord.Top > 0, "No information provided")
        Log.Trace.Assert(cellCoord.Bottom > 0, "No information provided")
        Log.Trace.Assert(cellCoord.Left > 0, "No information provided")
        Log.Trace.Assert(cellCoord.Right > 0, "No information provided")
        InitializeWithCellCollection(cellCoord, cells, -1, -1, True)
    End Sub
    ''' <summary>
    ''' Picks cells by row and column number from iRows and also measures the range. Height is the
    ''' sum of every row's Height, and width is the sum of the cell widths in the first row only.
    ''' </summary>
    Public Sub New(ByVal iRangeCoords As RDCommon.GridCordinates, ByVal iRows As RDRows)
        MyBase.New()
        Dim cells As New RDCells()
        Dim lWidth As Integer = 0
        Dim lHeight As Integer = 0
        ' Starting at row 1 lets a selection whose Top is 0 begin at the first real row. For Top
        ' 0, Bottom 2, Left 1, Right 2, the loops visit rows 1 to 2 and columns 1 to 2 and add
        ' four cells.
        For i As Integer = Math.Max(iRangeCoords.Top, 1) To iRangeCoords.Bottom
            ' iRows is indexed by grid row number, and each row's cells by column number; the
            ' assertions below flag a missing row or cell.
            Dim lRow As RDRow = cRDRow(iRows(i))
            Log.Debug.Assert(Not lRow Is Nothing, "No information provided", "")
            lHeight += lRow.Height
            For j As Integer = Math.Max(iRangeCoords.Left, 1) To iRangeCoords.Right
                Dim lCell As RDCell = cRDCell(lRow.getCells(j))
                Log.Debug.Assert(Not lCell Is Nothing, "No information provided", "")
                cells.Add(lCell)
                ' Width is taken from the first visited row only, so cells of later rows do not
                ' add to it again.
                If i = Math.Max(iRangeCoords.Top, 1) Then
                    lWidth += lCell.Width
                End If
            Next
        Next
        InitializeWithCellCollection(iRangeCoords, cells, lWidth, lHeight, True)
    End Sub

	''' <summary>
	''' Every constructor except the parameterless and single-cell ones ends here. It resets
	''' pCoordinates and pCells, copies the given cells and derives the coordinates.
	''' </summary>
	Private Sub InitializeWithCellCollection(ByVal iRangeCoords As RDCommon.GridCordinates, ByVal iCells As RDCells, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal iAllowZeroSelection As Boolean)
        Try
            ' Removes whatever is registered under this element's pGuid. Any exception is logged
            ' and swallowed so construction still goes on.
            RDReportCommon.Elements_Remove(pGuid)
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
        Log.Trace.Assert(iRangeCoords.Top <= iRangeCoords.Bottom, "No information provided")
        Log.Trace.Assert(iRangeCoords.Left <= iRangeCoords.Right, "No information provided")
        pCoordinates = New RDCommon.GridCordinates
        ' A new collection is filled, so later additions to or removals from iCells do not change
        ' this range's list.
        pCells = New RDCells
        For Each lCell As RDCell In iCells.Values
            pCells.Add(lCell)
        Next
        If pCells.Count > 0 Then
            ' Every caller in this class passes True, so the first branch is the one in use.
            If iAllowZeroSelection Then
                'when zero row is provided in selection - return the top coordinate of given range
                If cRDCell(pCells(1)).GetCoordinates.Top = 1 Then
                    pCoordinates.Top = iRangeCoords.Top
                    pCoordinates.Left = cRDCell(pCells(1)).GetCoordinates.Left
                ElseIf cRDCell(pCells(1)).GetCoordinates.Left = 1 Then
                    pCoordinates.Top = cRDCell(pCells(1)).GetCoordinates.Top
                    pCoordinates.Left = iRangeCoords.Left
                Else
                    pCoordinates.Top = cRDCell(pCells(1)).GetCoordinates.Top
                    pCoordinates.Left = cRDCell(pCells(1)).GetCoordinates.Left
                End If
                ' Bottom and Right come from the last cell, so the coordinates are right only when
                ' the bottom-right cell was added last, as the row-major loops of the constructors
                ' do.
                pCoordinates.Bottom = cRDCell(pCells(pCells.Count)).GetCoordinates.Bottom
                pCoordinates.Right = cRDCell(pCells(pCells.Count)).GetCoordinates.Right
            Else
                pCoordinates.Top = cRDCell(pCells(1)).GetCoordinates.Top
                pCoordinates.Left = cRDCell(pCells(1)).GetCoordinates.Left
                pCoordinates.Bottom = cRDCell(pCells(pCells.Count)).GetCoordinates.Bottom
                pCoordinates.Right = cRDCell(pCells(pCells.Count)).GetCoordinates.Right
            End If
        Else
            'if there is no elements in the range - set all coordinates to zero
            pCoordinates.Top = 0
            ' An empty range gets all-zero coordinates.
            pCoordinates.Left = 0
            pCoordinates.Bottom = 0
            pCoordinates.Right = 0
        End If
        'take the greatest ranged of iRangeCoords and selected range - in order to save initial selection
        pCoordinates.Left = Math.Min(iRangeCoords.Left, pCoordinates.Left)
        pCoordinates.Top = Math.Min(iRangeCoords.Top, pCoordinates.Top)
        ' Stores -1 or measured sums as passed, so Width and Height report exactly what the
        ' constructor supplied.
        mWidth = iWidth
        mHeight = iHeight
	End Sub

	''' <summary>
	''' Wraps one cell. Its coordinates collapse to the single point at the top-left of
	''' initRangeCoords, whatever the cell spans. This constructor skips
	''' InitializeWithCellCollection, so Width and Height stay 0 and no element is removed by pGuid.
	''' </summary>
	Public Sub New(ByVal iCell As RDCell, ByVal initRangeCoords As RDCommon.GridCordinates)
		MyBase.New()

		Dim lCoord As New RDCommon.GridCordinates
		lCoord.Top = initRangeCoords.Top
		lCoord.Bottom = initRangeCoords.Top
		lCoord.Left = initRangeCoords.Left
		lCoord.Right = initRangeCoords.Left
		pCells.Add(iCell)
		Log.Trace.Assert(lCoord.Top > 0, "No information provided")
		Log.Trace.Assert(lCoord.Bottom > 0, "No information provided")
		Log.Trace.Assert(lCoord.Left > 0, "No information provided")
		Log.Trace.Assert(lCoord.Right > 0, "No information provided")
		pCoordinates = lCoord
	End Sub

    '''	<summary> format of first cell </summary>
    Public Overrides Property Format() As RDFormat
        Get
            ' Folds every cell's format with AddFormat. The cell and text styles are assigned only
            ' while the result still lacks them, so the earliest cell that supplies a style wins.
            ' An empty range yields a blank RDFormat.
            Dim lResFormat As New RDFormat(Nothing)
            For Each mEnumKey As DictionaryEntry In GetChildCollection
                Dim lCellFormat As RDFormat = cRDCell(mEnumKey.Value).Format
                lResFormat.AddFormat(lCellFormat)
                If Not lResFormat.HasCellStyle Then
                    lResFormat.CellStyle = lCellFormat.CellStyle
                End If
                If Not lResFormat.HasTextStyle Then
                    lResFormat.TextStyle = lCellFormat.TextStyle
                End If
            Next
            Return lResFormat
        End Get
        Set(ByVal Value As RDFormat)
            ' The same RDFormat instance is assigned to every cell of the range.
            For Each mEnumKey As DictionaryEntry In GetChildCollection
                cRDCell(mEnumKey.Value).Format = Value
            Next
        End Set
    End Property

    Public Overrides ReadOnly Property FormatForToolbarCommands() As RDFormat
        Get
            ' Same folding as Format, but over each cell's FormatForToolbarCommands.
            Dim lResFormat As New RDFormat(Nothing)
            For Each mEnumKey As DictionaryEntry In GetChildCollection
                Dim lCellFormat As RDFormat = cRDCell(mEnumKey.Value).FormatForToolbarCommands
                lResFormat.AddFormat(lCellFormat)
                If Not lResFormat.HasCellStyle Then
                    lResFormat.CellStyle = lCellFormat.CellStyle
                End If
                If Not lResFormat.HasTextStyle Then
                    lResFormat.TextStyle = lCellFormat.TextStyle
                End If
            Next
            Return lResFormat
        End Get
    End Property

    Public Overrides ReadOnly Property ToolbarFormat(Optional ByVal iWithEventing As Boolean = True) As RDFormat
        Get
            ' Styles are taken from a cell only when that cell's format marks them as coming from
            ' the cell or component. Otherwise the first style seen anywhere is used, and failing
            ' that a new default is used, so the result always carries both styles.
            Dim lResFormat As New RDFormat
            Dim lCellStyle As RDCellStyle = Nothing
            Dim lTextStyle As RDTextStyle = Nothing
            For Each mEnumKey As DictionaryEntry In GetChildCollection
                ' Cells are asked without eventing, so only the combined result below gets event
                ' handlers, and only when iWithEventing is True.
                Dim lCellFormat As RDFormat = cRDCell(mEnumKey.Value).ToolbarFormat(False)
                lResFormat.AddFormat(lCellFormat)
                If Not lResFormat.HasCellStyle AndAlso lCellFormat.isCellStyleFromCell Then
                    lResFormat.CellStyle = lCellFormat.CellStyle
                End If
                If Not lResFormat.HasTextStyle AndAlso lCellFormat.isTextStyleFromComponent Then
                    lResFormat.TextStyle = lCellFormat.TextStyle
                End If
                If lCellStyle Is Nothing AndAlso lCellFormat.HasCellStyle Then
                    lCellStyle = lCellFormat.CellStyle
                End If
                If lTextStyle Is Nothing AndAlso lCellFormat.HasTextStyle Then
                    lTextStyle = lCellFormat.TextStyle
                End If
            Next
            If Not lResFormat.HasCellStyle Then
                If lCellStyle Is Nothing Then
                    ' Fallback when no cell had a cell style: a custom-context style. The
                    ' text-style fallback below uses the head context.
                    lCellStyle = New RDCellStyle(False, RDbFormat.eStyleContext.Custom, "")
                End If
                lResFormat.CellStyle = lCellStyle
            End If
            If Not lResFormat.HasTextStyle Then
                If lTextStyle Is Nothing Then
                    lTextStyle = New RDTextStyle(False, RDbFormat.eStyleContext.Head, "")
                End If
                lResFormat.TextStyle = lTextStyle
            End If
            Log.Debug.Assert(lResFormat.HasCellStyle, "No information provided", "")
            Log.Debug.Assert(lResFormat.HasTextStyle, "No information provided", "")
            ' The result is owned by the range, not by any single cell.
            lResFormat.OwnerElement = Me
            If iWithEventing Then
                AddEventsToFormat(lResFormat)
            End If
            Return lResFormat
        End Get
    End Property

    ''' <summary> format of first cell </summary>
    Public Overrides ReadOnly Property MasterFormat() As RDFormat
        Get
            ' Folds each cell's MasterFormat. Styles come from the earliest cell that supplies
            ' them, and the result is owned by the range.
            Dim lResFormat As New RDFormat
            For Each mEnumKey As DictionaryEntry In GetChildCollection
                Dim lCellFormat As RDFormat = cRDCell(mEnumKey.Value).MasterFormat
                lResFormat.AddFormat(lCellFormat)
                If Not lResFormat.HasCellStyle Then
                    lResFormat.CellStyle = lCellFormat.CellStyle
                End If
                If Not lResFormat.HasTextStyle Then
                    lResFormat.TextStyle = lCellFormat.TextStyle
                End If
                lResFormat.AddFormat(lCellFormat)
            Next
            lResFormat.OwnerElement = Me
            Return lResFormat
        End Get
    End Property
    ''' <summary> just give a new RDFormat() </summary>
    Public Overrides Property OwnFormat() As RDFormat
        Get
            ' A range keeps no format of its own. Each get returns a fresh empty format and set
            ' only raises a debug failure.
            Return New RDFormat(Nothing)
        End Get
        Set(ByVal Value As RDFormat)
            Log.Debug.Fail("Not supported", "")
        End Set
    End Property

    ''' <summary> format of first cell </summary>
    Public Overrides ReadOnly Property MergedFormat() As RDFormat
        Get
            ' Here each cell's style is copied before AddFormat merges that cell's format, unlike
            ' Format, which merges first.
            Dim lResFormat As New RDFormat
            For Each mEnumKey As DictionaryEntry In GetChildCollection
                Dim lCellFormat As RDFormat = cRDCell(mEnumKey.Value).MergedFormat
                If Not lResFormat.HasCellStyle Then
                    lResFormat.CellStyle = lCellFormat.CellStyle
                End If
                If Not lResFormat.HasTextStyle Then
                    lResFormat.TextStyle = lCellFormat.TextStyle
                End If
                lResFormat.AddFormat(lCellFormat)
            Next
            lResFormat.OwnerElement = Me
            Return lResFormat
        End Get
    End Property

    ''' <summary>
    ''' Outer borders are applied to the edge cells of the range, one side at a time. Left and Right
    ''' touch one cell per row, and Top and Bottom touch every column of the first or last row.
    ''' </summary>
    Public Overrides Sub ApplyOuterBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        Dim lRows As RDRows = GetRows
        Dim bo As RDReportCommon.eBorderOrientation = iBorderType
        Select Case bo
            Case RDReportCommon.eBorderOrientation.Left
                For Each lRow As RDRow In lRows.Values
                    ' Each row's cells are looked up by column number. A range whose Left is 0
                    ' uses column 1 through StartCoord.
                    cRDCell(lRow.getCells(StartCoord(GetCoordinates.Left))).ApplyOuterBorders(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case RDReportCommon.eBorderOrientation.Right
                For Each lRow As RDRow In lRows.Values
                    cRDCell(lRow.getCells(GetCoordinates.Right)).ApplyOuterBorders(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case RDReportCommon.eBorderOrientation.Top
                If lRows.Count > 0 Then
                    Dim lRow As RDRow = cRDRow(lRows(1))
                    ' For Left 0 and Right 3, columns 1 to 3 of the first row receive the top
                    ' border.
                    For i As Integer = StartCoord(GetCoordinates.Left) To GetCoordinates.Right
                        cRDCell(lRow.getCells(i)).ApplyOuterBorders(RDReportCommon.eBorderOrientation.Top, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                    Next
                End If
            Case RDReportCommon.eBorderOrientation.Bottom
                If lRows.Count > 0 Then
                    ' The last row in GetRows order is taken as the bottom row, which holds when
                    ' cells were added top to bottom.
                    Dim lRow As RDRow = cRDRow(lRows(lRows.Count))
                    For i As Integer = StartCoord(GetCoordinates.Left) To GetCoordinates.Right
                        cRDCell(lRow.getCells(i)).ApplyOuterBorders(RDReportCommon.eBorderOrientation.Bottom, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                    Next
                End If
            Case RDReportCommon.eBorderOrientation.All, RDReportCommon.eBorderOrientation.None
                ' Both All and None recurse into the four single sides with the same style, width,
                ' colour and padding.
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Top, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Bottom, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
            Case Else
                Log.Trace.Fail("NI", "")
        End Select
    End Sub
    ''' <summary>
    ''' Internal lines go to the sides of the range's cells that do not lie on the range's edge:
    ''' Top and Bottom give the horizontal lines, Left and Right the vertical ones. Cells outside
    ''' the range keep their borders, and a single row (or column) gets no horizontal (or
    ''' vertical) line.
    ''' </summary>
    Public Overrides Sub ApplyInternalBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        Dim lRange As RDCommon.GridCordinates = GetCoordinates
        For Each mEnumKey As DictionaryEntry In GetChildCollection
            Dim lCell As RDCell = cRDCell(mEnumKey.Value)
            Dim lInside As Boolean
            ' For a range with Top 2 and Bottom 4 and side Top, cells whose Top is 3 or 4 get a
            ' top line and cells in row 2 are skipped. The edge is compared after StartCoord, so
            ' Top 0 counts as row 1.
            Select Case iBorderType
                Case RDReportCommon.eBorderOrientation.Left
                    lInside = lCell.GetCoordinates.Left > StartCoord(lRange.Left)
                Case RDReportCommon.eBorderOrientation.Right
                    lInside = lCell.GetCoordinates.Right < lRange.Right
                Case RDReportCommon.eBorderOrientation.Top
                    lInside = lCell.GetCoordinates.Top > StartCoord(lRange.Top)
                Case RDReportCommon.eBorderOrientation.Bottom
                    lInside = lCell.GetCoordinates.Bottom < lRange.Bottom
                ' Only the four single sides are handled; All, None and other values end the call
                ' after the first cell without changing borders.
                Case Else
                    Log.Trace.Fail("NI", "")
                    Exit Sub
            End Select
            If lInside Then
                ' The cell's own ApplyOuterBorders draws the line on the chosen side of that
                ' interior cell.
                lCell.ApplyOuterBorders(iBorderType, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clamps a coordinate to at least 1, so a selection starting at 0 maps to the first real row
    ''' or column index.
    ''' </summary>
    Private Function StartCoord(ByVal iCoord As Integer) As Integer
        Dim st As Integer = Math.Max(iCoord, 1)
        StartCoord = st
    End Function
	'''	<summary> NIY </summary>
	Public Overrides Overloads Property Name() As String
		Get
			Log.Debug.Fail("NIY", "")
		End Get
		Set(ByVal Value As String)
			Log.Debug.Fail("NIY", "")
		End Set
	End Property

    Public Overrides Property Parent() As IRD_Element
        Get
            ' A range is not placed in the element tree, so it has no parent and rejects a new
            ' one.
            Return Nothing
        End Get
        Set(ByVal Value As IRD_Element)
            Log.Debug.Fail("NIY", "")
        End Set
    End Property

    Public Overrides Overloads Property DisplayString() As String
        Get
            ' The label shown for a range is the fixed text "Range" and cannot be changed.
            Return "Range"
        End Get
        Set(ByVal Value As String)
            Log.Debug.Fail("NIY", "")
        End Set
    End Property

	'''	<summary> NIY </summary>
	Public Overrides ReadOnly Property Maximum() As Integer
		Get
			Log.Debug.Fail("NIY", "")
		End Get
	End Property

	'''	<summary> NIY </summary>
	Public Overrides ReadOnly Property Minimum() As Integer
		Get
			Log.Debug.Fail("NIY", "")
		End Get
	End Property

    Public Overrides Overloads Property Height() As Integer
        Get
            ' Returns the value stored at construction: a row sum, -1 or 0, depending on the
            ' constructor used.
            Return mHeight
        End Get
        Set(ByVal Value As Integer)
            Log.Debug.Fail("not applicable", "")
        End Set
    End Property

    Public Overrides Overloads Property Width() As Integer
        Get
            Return mWidth
        End Get
        Set(ByVal Value As Integer)
            Log.Debug.Fail("not applicable", "")
        End Set
    End Property

	Public Overrides ReadOnly Property GetTreenode() As Syncfusion.Windows.Forms.Tools.TreeNodeAdv
		Get
			Log.Debug.Fail("NIY", "")
		End Get
	End Property
	'''	<summary> returns type </summary>
	Public ReadOnly Property GetTypeofMe() As System.Type
		Get
			Log.Debug.Fail("NIY", "")
		End Get
	End Property

	'''	<summary> returns collection with elements of that component </summary>
	Public Overrides ReadOnly Property GetChildCollection() As IRD_Elements
		Get
			' Returns pCells itself, so callers that add to or remove from this collection change
			' the range directly.
			Return pCells
		End Get
	End Property

   
	'''	<summary> returns corresponding block  </summary>
    Public Overrides ReadOnly Property GetCorrespondingBlock() As RDBlock
        Get
            ' The block is taken from the cell at GetByIndex(0). An empty range returns Nothing,
            ' and ProcessInternalPaste and the redraw calls compare or pass this value.
            If pCells.Count > 0 Then
                Return cRDCell(pCells.GetByIndex(0)).GetCorrespondingBlock
            Else
                Return Nothing
            End If
        End Get
    End Property

	'''	<summary> NIY </summary>
	Public Overrides ReadOnly Property getDetailType() As String
		Get
			Log.Debug.Fail("NIY", "")
		End Get
	End Property

	Public Overrides ReadOnly Property GetRows() As RDRows
		Get
			' Collects each cell's parent row, adding a row only when it differs from the previous
			' cell's row. For cells r1c1, r1c2, r2c1 the result is r1 then r2; cells not grouped
			' by row would list a row more than once.
			Dim lRows As New RDRows
			Dim lRow As RDRow = Nothing
			Dim lRow_prev As RDRow = Nothing
			For j As Integer = 1 To pCells.Count
				lRow = cRDRow(cRDCell(pCells(j)).Parent)
				If Not lRow_prev Is lRow Then
					lRow_prev = lRow
					lRows.Add(lRow)
				End If
			Next j
			Return lRows
		End Get
	End Property
	
    ''' <summary>
    ''' Builds one column per column number from max(Left,1) to Right and fills each with the cells
    ''' whose Left equals that number. A cell spanning several columns joins only its leftmost
    ''' column.
    ''' </summary>
    Public Overrides ReadOnly Property GetColumns() As RDColumns
        Get
            Dim maxcoltransitional As Integer
            Dim maxcellstransitional As Integer
            Dim i, j As Integer
            Dim maxcol As Integer
            Dim maxrow As Integer
            Dim lCol As RDColumn = Nothing
            Dim lColumns As New RDColumns

            maxcol = pCoordinates.Right
            maxrow = pCoordinates.Bottom
            ' For Left 0 and Right 3 this gives 3 columns numbered 1 to 3. Each column scans all
            ' cells, so cost grows with columns times cells.
            maxcoltransitional = maxcol - Math.Max(pCoordinates.Left, 1) + 1
            maxcellstransitional = maxrow - Math.Max(pCoordinates.Top, 1) + 1
            Dim col As Integer = Math.Max(pCoordinates.Left, 1)
            For i = 1 To maxcoltransitional
                lCol = New RDColumn(col)
                For j = 1 To pCells.Count
                    Dim lCell As RDCell = cRDCell(pCells(j))
                    If lCell.GetCoordinates.Left = col Then
                        lCol.AddCell(lCell)
                    End If
                Next
                col += 1
                lColumns.Add(lCol)
            Next
            Log.Trace.Assert(lColumns.Count = maxcoltransitional, "No information provided")
            Return lColumns
        End Get
    End Property

    ''' <summary> NIY </summary>
    Public Overrides ReadOnly Property SectionType() As String
        Get
            Log.Debug.Fail("NIY", "")
        End Get
    End Property

	'''	<summary> n/a for cell</summary>
	Public Overrides ReadOnly Property DataProviderId() As Integer
		Get
			' A range has no data provider of its own, so -1 is returned.
			Return -1
		End Get
	End Property

	''' <summary> dummy function </summary>
	Public Overrides ReadOnly Property CanFormat() As Boolean
		Get
			Return True
		End Get
	End Property

	'''	<summary> dummy function </summary>
	Public Overrides Overloads ReadOnly Property CanBorder() As Boolean
		Get
			Return True
		End Get
	End Property
    ''' <summary> dummy function </summary>
	Public Overrides ReadOnly Property CanCopy() As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary> dummy function - for deletecontent</summary>
	Public Overrides Overloads ReadOnly Property CanDelete() As Boolean
		Get
			Return False
		End Get
	End Property
	'''	<summary>True if possible </summary>
	Public Overrides ReadOnly Property CanPasteInto(ByVal iElement As IRD_Element) As Boolean
		Get
			' Any non-null element is accepted here; the per-cell checks happen later in
			' ProcessInternalPaste.
			If iElement Is Nothing Then
				Return False
			End If
			Return True
		End Get
	End Property
    ''' <summary> dummy function nothing can be inserted into cells </summary>
	Public Overrides ReadOnly Property CanInsert() As Boolean
		Get
			Return False
		End Get
	End Property


	Public Overrides ReadOnly Property HasHorizontalInternalBorders() As Boolean
		Get
			' Counts rows as Bottom - Top + 1. For example, Top 2 and Bottom 2 gives one row and
			' so no horizontal internal borders.
			If (pCoordinates.Bottom - pCoordinates.Top + 1) > 1 Then
				Return (True)
			Else
				Return (False)
			End If
		End Get
	End Property 'HasHorizontalInternalBorders

	Public Overrides ReadOnly Property HasVerticalInternalBorders() As Boolean
		Get
			' Same count for columns: Right - Left + 1 must exceed one before vertical internal
			' borders exist.
			If (pCoordinates.Right - pCoordinates.Left + 1) > 1 Then
				Return (True)
			Else
				Return (False)
			End If
		End Get
	End Property 'HasVerticalInternalBorders


	Public Overrides ReadOnly Property HasComponents() As Boolean
		Get
			Dim lHasComp As Boolean
			For Each lEnumEntry As DictionaryEntry In GetChildCollection()
				' OrElse stops asking further cells once one reports components. An empty range
				' gives False.
				lHasComp = lHasComp OrElse cRDbElement(lEnumEntry.Value).HasComponents
			Next
			Return (lHasComp)
		End Get
	End Property 'HasComponents

	Public Overrides ReadOnly Property HasMergedCells() As Boolean
		Get
			Dim lHasMeCel As Boolean
			For Each lEnumEntry As DictionaryEntry In GetChildCollection()
				lHasMeCel = lHasMeCel OrElse cRDbElement(lEnumEntry.Value).HasMergedCells
			Next
			Return (lHasMeCel)
		End Get
	End Property 'HasMergedCells

	Public ReadOnly Property HasMergedMasterCells() As Boolean
		Get
			' Returns on the first merged-master cell found; an empty range or one without masters
			' gives False.
			For Each lEnumEntry As DictionaryEntry In GetChildCollection()
				If cRDCell(lEnumEntry.Value).isMergedMaster Then
					Return True
				End If
			Next
			Return False
		End Get
	End Property

	'''	<summary> NIY </summary>
    Public Overrides Overloads Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As System.Xml.XmlElement)
        Log.Debug.Fail("NIY", "")
    End Sub
    Public Overrides Sub Deserialize(ByVal iNode As System.Xml.XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement)
        Log.Debug.Fail("NIY", "")
    End Sub
    '''	<summary> NIY </summary>
    Public Overrides ReadOnly Property GetSerializedNode() As System.Xml.XmlElement
        Get
            Log.Debug.Fail("NIY", "")
        End Get
    End Property
   
    ''' <summary>
    ''' Clones every cell, passing iWithSubObjects on, and builds a new range from the clones with
    ''' the same width and height. The new range's coordinates are derived again from the cloned
    ''' cells' own coordinates.
    ''' </summary>
    Public Overrides Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As IRD_Element
        Dim lCells As New RDCells
        For Each mEnumKey As DictionaryEntry In GetChildCollection()
            Dim lEl As RDCell = cRDCell(cRDCell(mEnumKey.Value).Clone(iWithSubObjects))
            lCells.Add(lEl)
        Next
        Dim lRange As New RDRange(GetCoordinates, lCells, Width, Height)
        Return lRange
    End Function

    Public Overrides ReadOnly Property ChangePosition() As Boolean
        Get
            Return False
        End Get
    End Property

	Public Overrides Property PositionInCollection() As Integer
		Get
			Log.Debug.Fail("NIY", "")
		End Get
		Set(ByVal Value As Integer)
			Log.Debug.Fail("NIY", "")
		End Set
	End Property

	Public Overrides Sub setCoordinates(ByVal top As Integer, ByVal left As Integer)
		Log.Debug.Fail("NIY", "")
	End Sub

	Public Overrides Sub SetPositionInCollection(ByVal iPosition As Integer)
		Log.Debug.Fail("NIY", "")
	End Sub

	''' <summary>
	''' Fills the four corner cells through ByRef arguments. Only arguments that arrive as Nothing
	''' are seeded, from the first cell, so non-Nothing inputs act as starting candidates.
	''' </summary>
	Public Sub GetCornerCells(ByRef lLeftTop As RDCell, ByRef lLeftBottom As RDCell, ByRef lRightTop As RDCell, ByRef lRightBottom As RDCell)
		For Each mEnumKey As DictionaryEntry In GetChildCollection
			Dim lCell As RDCell = cRDCell(mEnumKey.Value)
			If lLeftTop Is Nothing Then
				lLeftTop = lCell
			End If
			If lRightTop Is Nothing Then
				lRightTop = lCell
			End If
			If lLeftBottom Is Nothing Then
				lLeftBottom = lCell
			End If
			If lRightBottom Is Nothing Then
				lRightBottom = lCell
			End If
			' The top-left corner stays the first cell. A later cell above or left of it only
			' raises a debug failure, so the method expects the top-left cell first.
			If lCell.GetCoordinates.Top < lLeftTop.GetCoordinates.Top OrElse lCell.GetCoordinates.Left < lLeftTop.GetCoordinates.Left Then
				Log.Debug.Fail("should not happend", "")
			End If
			' For row-major cells A(1,1), B(1,2), C(2,1), D(2,2), right-top moves to B,
			' left-bottom moves to C, and right-bottom moves to B, then C (lower), then D (further
			' right).
			If lCell.GetCoordinates.Right > lRightTop.GetCoordinates.Right Then
				'no top cell found yet, so this is the new top cell
				If lCell.GetCoordinates.Top < lRightTop.GetCoordinates.Top Then
					Log.Debug.Fail("should not happend", "")
				End If
				lRightTop = lCell
			End If
			If lCell.GetCoordinates.Bottom > lLeftBottom.GetCoordinates.Bottom Then
				'no bottom cell found yet, so this is the new bottom cell
				If lCell.GetCoordinates.Left > lLeftBottom.GetCoordinates.Left Then
					Log.Debug.Fail("should not happend", "")
				End If
				lLeftBottom = lCell
			End If
			' Right-bottom moves whenever a cell reaches lower or further right, so in row-major
			' order it ends at the last cell of the bottom row.
			If lCell.GetCoordinates.Bottom > lRightBottom.GetCoordinates.Bottom OrElse lCell.GetCoordinates.Right > lRightBottom.GetCoordinates.Right Then
				lRightBottom = lCell
			End If
		Next
		' An empty range leaves all corners Nothing and trips these assertions;
		' ProcessInternalPaste then reads coordinates from them.
		Log.Trace.Assert(Not lLeftTop Is Nothing, "No information provided")
		Log.Trace.Assert(Not lLeftBottom Is Nothing, "No information provided")
		Log.Trace.Assert(Not lRightTop Is Nothing, "No information provided")
		Log.Trace.Assert(Not lRightBottom Is Nothing, "No information provided")
	End Sub

	''' <summary>
	''' Rebuilds pContextMenu each time. It offers Merge Cells only when CanMerge holds and always
	''' offers Delete Contents, followed by the format entries.
	''' </summary>
	Friend Overrides Sub CreateContextMenu()
		Dim lbi As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem = Nothing
		pContextMenu = New Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
		pContextMenu.ParentBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem("")

		If CanMerge Then
			'starting with 7.0 the merging of cells is allowed as in the general problem
			lbi = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
			lbi.Text = RDCommon.GetTextFromBW("266", "Merge Cells", "", "", "", "")
			AddHandler lbi.Click, New EventHandler(AddressOf ContextMenuMergeRange_Event)
			pContextMenu.ParentBarItem.Items.Add(lbi)
			pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))
		End If

		lbi = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
		lbi.Text = RDCommon.GetTextFromBW("456", "Delete Contents", "", "", "", "") & "..."
		AddHandler lbi.Click, New EventHandler(AddressOf ContextMenuDeleteContent_Event)
		pContextMenu.ParentBarItem.Items.Add(lbi)
		pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))

		' Asked with eventing, so edits made through the format entries in this menu reach the
		' range's handlers.
		Dim lFormat As RDFormat = ToolbarFormat(True)
		Dim CanEditTextStyle As Boolean = True
		' The text style can be edited only when at least one cell has components.
		If Not HasComponents Then
			CanEditTextStyle = False
		End If
		lFormat.CanEditTextStyle = CanEditTextStyle
		If Not (lFormat Is Nothing) Then
			Dim lPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu = lFormat.CreateFormatContextMenu(True, CanEditTextStyle, True)
			' Entries are taken from index 0 one at a time, so they keep their order and leave the
			' temporary popup as they join this menu.
			While lPopupMenu.ParentBarItem.Items.Count > 0
				Dim lBarItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem = lPopupMenu.ParentBarItem.Items(0)
				lPopupMenu.ParentBarItem.Items.Remove(lBarItem)
				pContextMenu.ParentBarItem.Items.Add(lBarItem)
			End While
		End If
		If RDCommon.Trace.Recorder.RecordTrace Then
			' The trace key is the block's position plus the coordinates as Top-Left-Bottom-Right;
			' GetCorrespondingBlock must not be Nothing here.
			RDCommon.Trace.Recorder.AddTraceListener(pContextMenu, "RANGE", GetCorrespondingBlock.PositionInCollection.ToString, "X", GetCoordinates.Top.ToString & "-" & GetCoordinates.Left.ToString & "-" & GetCoordinates.Bottom.ToString & "-" & GetCoordinates.Right.ToString)
		End If
	End Sub

	''' <summary>
	''' Merges, then raises one change event on the block with all redraw flags combined. If Merge
	''' throws, the exception is logged and the redraw is skipped.
	''' </summary>
	Public Sub ContextMenuMergeRange_Event(ByVal sender As Object, ByVal e As System.EventArgs)
		Try
			Merge()
			RDReportCommon.OnElementChanged(RDCommon.RedrawMode.FlushCellStyle + RDCommon.RedrawMode.FlushFonts + RDCommon.RedrawMode.CacheHeaderWidth + RDCommon.RedrawMode.CacheHeaderHeight + RDCommon.RedrawMode.RecalcAllCols + RDCommon.RedrawMode.RedrawAllContent + RDCommon.RedrawMode.RedrawHeaders, GetCorrespondingBlock, Nothing)
		Catch ex As Exception
			Log.Trace.Exception(ex, Nothing)
		End Try
	End Sub
	
    ''' <summary> returns if a range can be merged or not </summary>
    Public ReadOnly Property CanMerge() As Boolean
        Get
            ' False for a single cell or an empty range, for any cell already merged, for cells
            ' drawn from more than one row pattern (compared by Guid), and for more than one
            ' merged-master cell. For example, a 2x2 range of unmerged cells sharing one pattern
            ' gives True.
            Try
                Dim hash_pattern As New Hashtable
                Dim masterCells As New RDCells
                Dim hasNonMergedCells As Boolean = False
                If pCells.Count = 1 Then
                    Return False
                End If
                For Each oCell As RDCell In pCells.Values
                    If oCell.isMerged Then
                        Return False 'can't merge if there is a cell in it that is already merged
                    End If
                    If oCell.isMergedMaster Then
                        masterCells.Add(oCell)
                    End If
                    Dim row_pattern As RDRowpattern = oCell.GetRowPattern
                    If Not hash_pattern.ContainsKey(row_pattern.Guid) Then
                        hash_pattern.Add(row_pattern.Guid, row_pattern)
                    End If
                    If Not hasNonMergedCells AndAlso Not oCell.isMerged Then
                        hasNonMergedCells = True
                    End If
                    ' Stops at the first cell whose row pattern differs from the earlier ones,
                    ' before scanning the rest.
                    If hash_pattern.Count > 1 Then
                        Return False
                    End If
                Next
                If hash_pattern.Count > 1 OrElse Not hasNonMergedCells Then
                    Return False
                End If
                'master cells should be only 1
                If masterCells.Count > 1 Then
                    Return False
                End If
                Return True
            Catch ex As Exception
                ' After a logged exception the getter ends without a Return, so the Boolean
                ' default False is returned.
                Log.Debug.Exception(ex, Nothing)
            End Try
        End Get
    End Property

    ''' <summary> merge cell range </summary>
    Public Sub Merge()
        ' The master is the cell that no later cell lies strictly above or strictly left of, in
        ' iteration order. It is marked as merged into itself first, then every other cell is
        ' merged into it.
        Dim lFirstCell As RDCell = Nothing
        For Each lCell As RDCell In pCells.Values
            If lFirstCell Is Nothing Then
                lFirstCell = lCell
            Else
                If lCell.GetCoordinates.Top < lFirstCell.GetCoordinates.Top OrElse lCell.GetCoordinates.Left < lFirstCell.GetCoordinates.Left Then
                    lFirstCell = lCell
                End If
            End If
        Next
        ' lFirstCell is Nothing for an empty range; the context menu reaches this only through
        ' CanMerge, which rejects ranges of fewer than two cells.
        lFirstCell.SetMerged(lFirstCell)
        For Each lCell As RDCell In pCells.Values
            If lCell IsNot lFirstCell Then
                lCell.SetMerged(lFirstCell)
            End If
        Next
    End Sub

	Public Overrides Sub Copy(ByVal iCutMode As Boolean)
		' The range itself, wrapped in a selection, goes on the clipboard with the cut flag; the
		' cells are not copied at this point.
		RDClipBoard.SetClipBoardEntry(New RDSelection(Me), iCutMode)
	End Sub

	''' <summary>
	''' Me is the paste target and iElement the clipboard source. Every accepted case turns the
	''' source into an RDRange for ProcessInternalPaste.
	''' </summary>
	Public Overrides Sub Paste(ByVal iElement As RDSelection, ByVal iCut As Boolean, ByVal iOnlyContents As Boolean)
		If iElement.Type = RDSelection.myType.Singleonly Then
			Log.Trace.Assert(Not TypeOf iElement.RDElement Is RDRange, "No information provided")
			' A component copy becomes a one-cell range at the element's coordinates. Any other
			' single element becomes the cells of its block that lie fully inside the element's
			' coordinates.
			If RDClipBoard.IsComponentCopy Then
				'create a range out of the component cell
				ProcessInternalPaste(New RDRange(cRDCell(iElement.RDElement), iElement.RDElement.GetCoordinates), iCut, iOnlyContents)
			Else
				Dim lRange As New RDRange(iElement.RDElement.GetCoordinates, iElement.GetCorrespondingBlock)
				ProcessInternalPaste(lRange, iCut, iOnlyContents)
			End If
		ElseIf iElement.Type = RDSelection.myType.Range Then
			If TypeOf iElement.RDElement Is RDRange Then
				ProcessInternalPaste(cRDRange(iElement.RDElement), iCut, iOnlyContents)
			Else
				Log.Trace.Fail("NI", "")
			End If
		ElseIf iElement.Type = RDSelection.myType.NonContiguous Then
			Log.Trace.Fail("NI", "")
		Else
			'ignore all other cases
		End If
	End Sub

    ''' <summary>
    ''' iInsertionRange is the source and Me the target; lCell1 receives and lCell2 gives. All
    ''' checks run before any change, so a rejected paste leaves both ranges untouched.
    ''' </summary>
    Private Sub ProcessInternalPaste(ByVal iInsertionRange As RDRange, ByVal iCut As Boolean, ByVal iOnlyContents As Boolean)
        If iInsertionRange.GetChildCollection.Count <> GetChildCollection.Count Then
            Message.Error("", RDCommon.GetTextFromBW("M11", "Selected area does not equal to the selection in clipboard.", "", "", "", "") & vbNewLine & RDCommon.GetTextFromBW("767", "Action could not be performed", "", "", "", ""))
            Exit Sub
        End If
        ' Size comes from the base element. Matching cell count alone is not enough, since 2x3 and
        ' 3x2 ranges both have six cells.
        If iInsertionRange.Size.Width <> Size.Width OrElse iInsertionRange.Size.Height <> Size.Height Then
            Message.Error("", RDCommon.GetTextFromBW("M11", "Selected area does not equal to the selection in clipboard.", "", "", "", "") & vbNewLine & RDCommon.GetTextFromBW("767", "Action could not be performed", "", "", "", ""))
            Exit Sub
        End If

        ' Overlap only matters within one block. Because both ranges have the same size, testing
        ' whether the target's top or bottom and its left or right edge fall inside the source
        ' span is enough to detect any overlap.
        If iInsertionRange.GetCorrespondingBlock Is GetCorrespondingBlock Then
            Dim lLeftTop1 As RDCell = Nothing
            Dim lLeftBottom1 As RDCell = Nothing
            Dim lRightTop1 As RDCell = Nothing
            Dim lRightBottom1 As RDCell = Nothing
            GetCornerCells(lLeftTop1, lLeftBottom1, lRightTop1, lRightBottom1)

            Dim lLeftTop2 As RDCell = Nothing
            Dim lLeftBottom2 As RDCell = Nothing
            Dim lRightTop2 As RDCell = Nothing
            Dim lRightBottom2 As RDCell = Nothing
            iInsertionRange.GetCornerCells(lLeftTop2, lLeftBottom2, lRightTop2, lRightBottom2)

            ' For example, source rows 3 to 4 and target rows 4 to 5: target top 4 lies in 3..4,
            ' so the rows overlap, and with overlapping columns the paste is refused.
            If IsInBetween(lLeftTop1.GetCoordinates.Top, lLeftTop2.GetCoordinates.Top, lLeftBottom2.GetCoordinates.Bottom) _
                OrElse IsInBetween(lLeftBottom1.GetCoordinates.Bottom, lLeftTop2.GetCoordinates.Top, lLeftBottom2.GetCoordinates.Bottom) Then
                'cell coords in Y axe are equal
                If IsInBetween(lLeftTop1.GetCoordinates.Left, lLeftTop2.GetCoordinates.Left, lRightTop2.GetCoordinates.Right) _
                    OrElse IsInBetween(lRightTop1.GetCoordinates.Right, lLeftTop2.GetCoordinates.Left, lRightTop2.GetCoordinates.Right) Then
                    'cell coords in X axe are equal
                    Message.Error("", RDCommon.GetTextFromBW("M12", "Selected area and selection in clipboard contains same cells.", "", "", "", "") & vbNewLine & RDCommon.GetTextFromBW("767", "Action could not be performed", "", "", "", ""))
                    Exit Sub
                End If
            End If
        End If
        Dim bOK As Boolean = True
        ' Every source component must be accepted by its paired target cell, so a refusal anywhere
        ' stops the paste before anything moves.
        For i As Integer = 1 To GetChildCollection.Count
            Dim lCell1 As RDCell = cRDCell(GetChildCollection.Item(i))
            Dim lCell2 As RDCell = cRDCell(iInsertionRange.GetChildCollection.Item(i))
            For Each mEnumKeyAct As DictionaryEntry In lCell2.GetChildCollection
                Dim lComp As RDCellComponent = cRDCellComponent(mEnumKeyAct.Value)
                If lCell1.CanPasteInto(lComp) = False Then
                    Message.Error("", RDCommon.GetTextFromBW("776", "Could not paste all fields.", "", "", "", "") & vbNewLine & RDCommon.GetTextFromBW("767", "Action could not be performed", "", "", "", ""))
                    Exit Sub
                End If
            Next
        Next
        ' A component copy always pastes contents only, so target cell formats are kept.
        If RDClipBoard.IsComponentCopy Then
            iOnlyContents = True
        End If
        For i As Integer = 1 To GetChildCollection.Count
            Dim lCell1 As RDCell = cRDCell(GetChildCollection.Item(i))
            Dim lCell2 As RDCell = cRDCell(iInsertionRange.GetChildCollection.Item(i))
            'format
            If iCut Then
                ' On cut, the format moves to the target and is cleared from the source
                ' afterwards, unless only contents are pasted.
                If iOnlyContents = False Then
                    lCell1.Format = lCell2.VisibleFormat
                End If
                'comp coordinates
                While lCell2.GetChildCollection.Count > 0
                    Dim lCellComp As RDCellComponent = cRDCellComponent(lCell2.GetChildCollection.Item(1))
                    bOK = bOK AndAlso DoComponentsCopy(lCell2, lCell1, lCellComp, iCut)
                End While
                If iOnlyContents = False Then
                    lCell2.Format = Nothing 'remove the old format
                End If
            Else
                If iOnlyContents = False Then
                    lCell1.Format = lCell2.VisibleFormat
                End If
                ' On copy the source keeps its components; DoComponentsCopy inserts clones into
                ' the target.
                For Each mEnumKeyAct As DictionaryEntry In lCell2.GetChildCollection
                    Dim lComp As RDCellComponent = cRDCellComponent(mEnumKeyAct.Value)
                    'comp coordinates
                    bOK = bOK AndAlso DoComponentsCopy(lCell2, lCell1, lComp, iCut)
                Next
            End If
        Next
        If bOK = False Then
            Log.Debug.Fail("should not come here", "")
            Message.Warning("", RDCommon.GetTextFromBW("776", "Could not paste all fields.", "", "", "", ""))
        End If
        If iCut Then
            'delete the old component only if in original collection
            If RDClipBoard.IsComponentCopy Then
                Log.Trace.Assert(Not RDClipBoard.OriginalComponentForCut Is Nothing, "No information provided")
                cRDCell(RDClipBoard.OriginalComponentForCut.Parent).RemoveComponentFromCollectionByGUID(RDClipBoard.OriginalComponentForCut.Guid)
            End If
            ' Redraws the target block and, when the source lies in another block, that block too.
            ' Copy also adds Recalc and GridRowSizeChanged to the flags.
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.FlushCellStyle + RDCommon.RedrawMode.FlushFonts + RDCommon.RedrawMode.CacheHeaderWidth + RDCommon.RedrawMode.CacheHeaderHeight + RDCommon.RedrawMode.RecalcAllCols + RDCommon.RedrawMode.RedrawAllContent + RDCommon.RedrawMode.RedrawHeaders, GetCorrespondingBlock, Nothing)
            If Not iInsertionRange.GetCorrespondingBlock Is GetCorrespondingBlock Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.FlushCellStyle + RDCommon.RedrawMode.FlushFonts + RDCommon.RedrawMode.CacheHeaderWidth + RDCommon.RedrawMode.CacheHeaderHeight + RDCommon.RedrawMode.RecalcAllCols + RDCommon.RedrawMode.RedrawAllContent + RDCommon.RedrawMode.RedrawHeaders, iInsertionRange.GetCorrespondingBlock, Nothing)
            End If
        Else
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.FlushCellStyle + RDCommon.RedrawMode.FlushFonts + RDCommon.RedrawMode.CacheHeaderWidth + RDCommon.RedrawMode.CacheHeaderHeight + RDCommon.RedrawMode.RecalcAllCols + RDCommon.RedrawMode.RedrawAllContent + RDCommon.RedrawMode.RedrawHeaders + RDCommon.RedrawMode.Recalc + RDCommon.RedrawMode.GridRowSizeChanged, GetCorrespondingBlock, Nothing)
            If Not iInsertionRange.GetCorrespondingBlock Is GetCorrespondingBlock Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.FlushCellStyle + RDCommon.RedrawMode.FlushFonts + RDCommon.RedrawMode.CacheHeaderWidth + RDCommon.RedrawMode.CacheHeaderHeight + RDCommon.RedrawMode.RecalcAllCols + RDCommon.RedrawMode.RedrawAllContent + RDCommon.RedrawMode.RedrawHeaders + RDCommon.RedrawMode.Recalc + RDCommon.RedrawMode.GridRowSizeChanged, iInsertionRange.GetCorrespondingBlock, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inclusive on both ends: 3 lies between 3 and 4, and 5 does not.
    ''' </summary>
    Private Function IsInBetween(ByVal iWhat As Integer, ByVal iFrom As Integer, ByVal iTo As Integer) As Boolean
        If iWhat >= iFrom AndAlso iWhat <= iTo Then
            IsInBetween = True
        Else
            IsInBetween = False
        End If
    End Function

    ''' <summary>
    ''' Returns False without touching either cell when the target refuses the component. On cut,
    ''' the same component object is removed from the source and then inserted. On copy, a clone
    ''' without sub-objects is inserted, carrying the source's visible format so it looks as before.
    ''' </summary>
    Private Function DoComponentsCopy(ByVal iFromCell As RDCell, ByVal iToCell As RDCell, ByVal iComp As RDCellComponent, ByVal iCut As Boolean) As Boolean
        If iToCell.CanPasteInto(iComp) = True Then
            Dim lTempComp As RDCellComponent = Nothing
            If iCut Then
                iFromCell.RemoveComponentFromCollection(iComp)
                lTempComp = iComp
            Else
                lTempComp = cRDCellComponent(iComp.Clone(False))
                lTempComp.Format = iComp.VisibleFormat
            End If
            iToCell.InsertComponent(lTempComp, True)
            Return True
        End If
        Return False
    End Function

#End Region  '	' everything else
End Class 'RDRange
