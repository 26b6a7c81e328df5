' Wraps whatever the user has selected in the report grid as one designer element, so formatting,
' border, menu, copy, paste and delete commands can be sent to it the same way they are sent to a
' single element. The three constructors sort the selection into myType. Singleonly and Range keep
' one wrapped element in mElement; Range can also carry a Rows or Columns subtype with the
' affected rows or columns stored in mRows or mColumns. NonContiguous keeps a list of RDRange
' objects in mCells and leaves mElement empty. Nearly every member then branches on mType: the
' first two forward to mElement, while NonContiguous either combines results over its ranges or
' returns a neutral value. The delete and fit-width commands suppress events while they make bulk
' changes and raise redraw notifications afterwards.
Option Explicit On
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.ReportDesigner.RDCommon
''' <summary>
''' Inherits RDbElement so a selection can be handed to any code that expects a designer element;
''' each override answers for the selection as a whole.
''' </summary>
Public Class RDSelection
    Inherits RDbElement
    ''' <summary>
    ''' Kind of selection, tested by almost every member. Singleonly and Range forward to mElement;
    ''' NonContiguous works over the ranges held in mCells.
    ''' </summary>
    Public Enum myType
        Singleonly = 1
        Range = 2
        NonContiguous = 3
    End Enum

    ''' <summary>
    ''' Refines a Range selection that came from a header click spanning several rows or columns. It
    ''' drives the delete menu text, CanDelete and the delete and fit-width commands.
    ''' </summary>
    Public Enum mySubType
        NotDefined = 1
        Rows = 2
        Columns = 3
    End Enum
#Region "Variable declarations"
    ''' <summary>
    ''' For a single cell or a Range, holds RDCell items (a Range fills it in UnifySelection). For
    ''' NonContiguous it holds RDRange entries, which members read with cRDRange. It is indexed from
    ''' 1.
    ''' </summary>
    Private mCells As RDCells
    ''' <summary>
    ''' Set only for a Range with subtype Rows; holds the existing row objects between Top and
    ''' Bottom, which the delete command removes one by one.
    ''' </summary>
    Private mRows As RDRows
    ''' <summary>
    ''' Set only for a Range with subtype Columns; holds freshly built RDColumn objects for Left to
    ''' Right, used by delete and fit-width.
    ''' </summary>
    Private mColumns As RDColumns
    ''' <summary>
    ''' Receives the row or column index when the grid constructor sees a single header row or
    ''' column.
    ''' </summary>
    Private mPosition As Integer
    Private mContextMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
    Private mElement As IRD_Element
    ''' <summary>
    ''' Copy of the wrapped element's coordinates, taken in UnifySelection; it keeps its default
    ''' value when there is no element.
    ''' </summary>
    Private pRangeCoords As RDCommon.GridCordinates
    Private mType As myType
    ''' <summary>
    ''' Starts as NotDefined; only the grid-coordinates constructor changes it, so selections built
    ''' from an element or a range list never get a subtype.
    ''' </summary>
    Private mSubType As mySubType = mySubType.NotDefined
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Builds the selection from one grid rectangle, where a zero coordinate marks a header click.
    ''' Top 0 means whole columns, Left 0 means whole rows, and both 0 means the corner cell.
    ''' Example: Top 0, Left 3, Right 5 gives a Range with subtype Columns holding columns 3, 4 and
    ''' 5.
    ''' </summary>
    Public Sub New(ByVal iGridSelection As RDCommon.GridCordinates, ByVal iRows As RDRows)
        Dim lRows As RDRows
        Dim lcoords As RDCommon.GridCordinates
        Try
            ' Clears any entry registered under pGuid before setup. A failure here is only logged,
            ' so construction always goes on.
            Elements_Remove(pGuid)
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
        lRows = iRows
        ' Corner click. With no rows the selection becomes a Range with no element, so members
        ' that forward to it fall back to defaults (Format returns default styles, Height returns
        ' -1). Otherwise the whole grid becomes a Singleonly selection of its block.
        If iGridSelection.Top = 0 And iGridSelection.Left = 0 Then
            If lRows.Count = 0 Then
                lcoords = New RDCommon.GridCordinates
                mElement = Nothing
                mType = myType.Range
            Else
                ' Rows are indexed from 1, so Item(Count) is the last row. Its coordinates supply
                ' the bottom-right corner, and the top-left is forced to 1,1 so the range covers
                ' the whole grid; the block that contains that range becomes the element.
                lcoords = cRDRow(lRows.Item(lRows.Count)).GetCoordinates
                lcoords.Top = 1
                lcoords.Left = 1
                mElement = (New RDRange(lcoords, iRows)).GetCorrespondingBlock
                mType = myType.Singleonly
            End If
        ElseIf iGridSelection.Top = 0 And iGridSelection.Left > 0 Then ' selected column(s)
            ' A single column header: Left equals Right. The column is wrapped as a Singleonly
            ' element and its index is kept in mPosition.
            If iGridSelection.Left = iGridSelection.Right Then ' selected singlecolumn
                mElement = New RDColumn(lRows, iGridSelection.Left)
                mPosition = iGridSelection.Left
                mType = myType.Singleonly
            Else 'selected multible columns
                ' Top is 0 throughout this branch, so a Bottom of 0 is always replaced by the row
                ' count. This makes the range span every row of the selected columns.
                If iGridSelection.Top = 1 OrElse iGridSelection.Top = 0 Then
                    If iGridSelection.Bottom = 0 Then
                        iGridSelection.Bottom = lRows.Count
                    End If
                End If
                mElement = New RDRange(iGridSelection, iRows)
                mSubType = mySubType.Columns
                mColumns = New RDColumns
                ' Math.Max keeps the loop from starting at column 0. Each column from Left to
                ' Right gets a new RDColumn over the same rows, for later delete and fit-width
                ' commands.
                For i As Integer = Math.Max(iGridSelection.Left, 1) To iGridSelection.Right
                    mColumns.Add(New RDColumn(lRows, i))
                Next
                mType = myType.Range
            End If
        ElseIf iGridSelection.Top > 0 And iGridSelection.Left = 0 Then ' only a row selected
            ' A single row header: Top equals Bottom. The existing row object, looked up by its
            ' grid number, becomes the Singleonly element.
            If iGridSelection.Top = iGridSelection.Bottom Then
                mElement = cRDRow(lRows(iGridSelection.Top))
                mPosition = iGridSelection.Top
                mType = myType.Singleonly
            Else
                ' Left is 0 throughout this branch, so a Right of 0 takes the right edge of the
                ' first row. Example: rows 2 to 4 with a first row reaching column 6 give Right =
                ' 6, so the range spans the full width.
                If iGridSelection.Left = 1 OrElse iGridSelection.Left = 0 Then
                    If iGridSelection.Right = 0 Then
                        iGridSelection.Right = cRDRow(lRows(1)).GetCoordinates.Right
                    End If
                End If
                mElement = New RDRange(iGridSelection, iRows)
                mSubType = mySubType.Rows
                mRows = New RDRows
                ' The row objects from iRows are added as they are, not copied, so deleting
                ' through mRows acts on the grid's own rows.
                For i As Integer = Math.Max(iGridSelection.Top, 1) To iGridSelection.Bottom
                    mRows.Add(lRows(i))
                Next
                mType = myType.Range
            End If
        ElseIf iGridSelection.Left = iGridSelection.Right And iGridSelection.Top = iGridSelection.Bottom Then ' only one cell selected
            mType = myType.Singleonly
            mElement = cRDCell(cRDRow(lRows(iGridSelection.Top)).getCells.Item(iGridSelection.Left))
            mCells = New RDCells
            mCells.Add(mElement)
        Else
            mType = myType.Range
            mElement = New RDRange(iGridSelection, iRows)
        End If
        ' Must run last because it reads mType and mElement, which the branches above set.
        UnifySelection()
    End Sub

    ''' <summary>
    ''' Wraps an element that already exists. The selection reports Range for an RDRange and
    ''' Singleonly for anything else; a cell is also placed in mCells. Clone and
    ''' CheckIfdeleteSection use this constructor.
    ''' </summary>
    Public Sub New(ByVal iElement As IRD_Element)
        Log.Push(Log.Level.Debug, "RDSelection Constructor: Element")
        Try
            Elements_Remove(pGuid)
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
        mElement = iElement
        mType = myType.Singleonly
        If TypeOf mElement Is RDCell Then
            mCells = New RDCells
            mCells.Add(mElement)
        ElseIf TypeOf mElement Is RDRange Then
            mType = myType.Range
        End If
        UnifySelection()
    End Sub

    ''' <summary>
    ''' Builds a NonContiguous selection from the grid's range list. Each range is turned into
    ''' explicit 1-based coordinates and stored as an RDRange in mCells; mElement stays Nothing and
    ''' UnifySelection is not called.
    ''' </summary>
    Public Sub New(ByVal iRanges As Syncfusion.Windows.Forms.Grid.GridRangeInfoList, ByVal iRows As RDRows)
        Dim lRows As RDRows
        Try
            Elements_Remove(pGuid)
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
        mType = myType.NonContiguous
        mElement = Nothing
        mCells = New RDCells
        lRows = iRows
        ' Count is read through CollectionBase. The source list is walked from 0, while mCells is
        ' later read from index 1.
        For i As Integer = 0 To CType(iRanges, CollectionBase).Count - 1
            Dim lGridRange As Syncfusion.Windows.Forms.Grid.GridRangeInfo
            Dim lcoords As New RDCommon.GridCordinates
            lGridRange = iRanges.Item(i)
            lcoords.Top = lGridRange.Top
            lcoords.Bottom = lGridRange.Bottom
            lcoords.Left = lGridRange.Left
            lcoords.Right = lGridRange.Right
            ' A corner click covers rows 1 to Count and columns 1 to ColumnsCount. With no rows
            ' all four coordinates become zero.
            If lcoords.Top = 0 And lcoords.Left = 0 Then
                If lRows.Count = 0 Then
                    lcoords.Top = 0
                    lcoords.Left = 0
                    lcoords.Right = 0
                    lcoords.Bottom = 0
                Else
                    lcoords.Top = 1
                    lcoords.Left = 1
                    lcoords.Right = lRows.ColumnsCount
                    lcoords.Bottom = lRows.Count
                End If
            ElseIf lcoords.Top = 0 And lcoords.Left > 0 Then ' selected column(s)
                If lcoords.Left = lcoords.Right Then ' selected singlecolumn
                    lcoords.Top = 1
                    lcoords.Bottom = lRows.Count
                Else 'selected multible columns
                    lcoords.Top = 1
                    lcoords.Bottom = lRows.Count
                End If
            ElseIf lcoords.Top > 0 And lcoords.Left = 0 Then ' only a row selected
                If lcoords.Top = lcoords.Bottom Then
                    lcoords.Left = 1
                    lcoords.Right = lRows.ColumnsCount
                Else
                    lcoords.Left = 1
                    lcoords.Right = lRows.ColumnsCount
                End If
            ElseIf lcoords.Left = lcoords.Right And lcoords.Top = lcoords.Bottom Then
            End If
            ' Ranges of plain cells reach this point with their coordinates unchanged. Every
            ' rectangle is wrapped as an RDRange over the same rows and added to mCells, which for
            ' this type holds ranges, not cells.
            Dim lrange As New RDRange(lcoords, iRows)
            mCells.Add(lrange)
        Next
    End Sub

    ''' <summary>
    ''' Completes the first two constructors. For a wrapped element that is neither a block nor a
    ''' Singleonly selection (in practice a range), mCells is replaced by its child collection cast
    ''' to RDCells. A failure in that step is logged and mCells keeps its earlier value. The wrapped
    ''' element's coordinates are always cached. With no element nothing happens.
    ''' </summary>
    Private Sub UnifySelection()
        If Not mElement Is Nothing Then
            Try
                If Not TypeOf mElement Is RDBlock AndAlso Type <> myType.Singleonly Then
                    mCells = CType(mElement.GetChildCollection, RDCells)
                End If
            Catch ex As Exception
                Log.Debug.Exception(ex)
            End Try
            pRangeCoords = mElement.GetCoordinates
        End If
    End Sub
#End Region

#Region "IRDFormatable implementation"
    ''' <summary>
    ''' Singleonly and Range return the wrapped element's format. Without an element they return a
    ''' new format built from clones of the default detail styles, so callers cannot change the
    ''' defaults. NonContiguous builds one combined format over all its ranges.
    ''' </summary>
    Public Overrides Property Format() As RDFormat
        Get
            Dim cellStyle, textStyle, result As RDFormat
            If mType = myType.Singleonly Then
                If mElement Is Nothing Then
                    Return New RDFormat(DefaultDetailCellStyle.Clone(), DefaultDetailTextStyle.Clone())
                Else
                    Return mElement.Format
                End If
            ElseIf mType = myType.Range Then
                If mElement Is Nothing Then
                    Return New RDFormat(DefaultDetailCellStyle.Clone(), DefaultDetailTextStyle.Clone())
                Else
                    Return mElement.Format
                End If
            ElseIf mType = myType.NonContiguous Then
                result = New RDFormat
                ' Each range's format is passed to AddFormat. If the result still lacks a cell or
                ' text style afterwards, that range's style object is assigned directly; the other
                ' combining properties assign clones instead.
                For Each newEntry As Collections.DictionaryEntry In GetChildCollection
                    cellStyle = cRDRange(newEntry.Value).Format
                    result.AddFormat(cellStyle)
                    If Not result.HasCellStyle Then result.CellStyle = cellStyle.CellStyle
                    If Not result.HasTextStyle Then result.TextStyle = cellStyle.TextStyle
                Next
                ' The combined format belongs to no single element.
                result.OwnerElement = Nothing
                Return result
            Else
                Log.Debug.Fail("not expected type")
            End If
        End Get
        Set(ByVal value As RDFormat)
            ' The same RDFormat value is pushed to the wrapped element, or to every range of a
            ' NonContiguous selection. A Singleonly or Range selection with no element ignores the
            ' value.
            If mType = myType.Singleonly Then
                If Not mElement Is Nothing Then
                    mElement.Format = value
                End If
            ElseIf mType = myType.Range Then
                If Not mElement Is Nothing Then
                    mElement.Format = value
                End If
            ElseIf mType = myType.NonContiguous Then
                For Each newEntry As Collections.DictionaryEntry In GetChildCollection
                    cRDRange(newEntry.Value).Format = value
                Next
            Else
                Log.Debug.Fail("not expected type")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Follows the same branches as Format but asks for FormatForToolbarCommands. When the combined
    ''' NonContiguous format lacks a style, it receives a clone of a range's style.
    ''' </summary>
    Public Overrides ReadOnly Property FormatForToolbarCommands() As RDFormat
        Get
            Dim cellStyle, textStyle, result As RDFormat
            If mType = myType.Singleonly Then
                If mElement Is Nothing Then
                    Return New RDFormat(DefaultDetailCellStyle.Clone(), DefaultDetailTextStyle.Clone())
                Else
                    Return mElement.FormatForToolbarCommands
                End If
            ElseIf mType = myType.Range Then
                If mElement Is Nothing Then
                    Return New RDFormat(DefaultDetailCellStyle.Clone(), DefaultDetailTextStyle.Clone())
                Else
                    Return mElement.FormatForToolbarCommands
                End If
            ElseIf mType = myType.NonContiguous Then
                result = New RDFormat
                For Each newEntry As Collections.DictionaryEntry In GetChildCollection
                    cellStyle = cRDRange(newEntry.Value).FormatForToolbarCommands
                    result.AddFormat(cellStyle)
                    If Not result.HasCellStyle Then result.CellStyle = cellStyle.CellStyle.Clone()
                    If Not result.HasTextStyle Then result.TextStyle = cellStyle.TextStyle.Clone()
                Next
                result.OwnerElement = Nothing
                Return result
            Else
                Log.Debug.Fail("not expected type")
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same pattern over MasterFormat. With no element, the default detail styles are returned in
    ''' place of a master format.
    ''' </summary>
    Public Overrides ReadOnly Property MasterFormat() As RDFormat
        Get
            Dim Result, newRepForm As RDFormat
            If mType = myType.Singleonly Then
                If mElement Is Nothing Then
                    Return New RDFormat(DefaultDetailCellStyle.Clone(), DefaultDetailTextStyle.Clone())
                Else
                    Return mElement.MasterFormat
                End If
            ElseIf mType = myType.Range Then
                If mElement Is Nothing Then
                    Return New RDFormat(DefaultDetailCellStyle.Clone(), DefaultDetailTextStyle.Clone())
                Else
                    Return mElement.MasterFormat
                End If
            ElseIf mType = myType.NonContiguous Then
                Result = New RDFormat
                For Each newEntry As Collections.DictionaryEntry In GetChildCollection
                    newRepForm = cRDRange(newEntry.Value).MasterFormat
                    Result.AddFormat(newRepForm)
                    If Not Result.HasCellStyle Then Result.CellStyle = newRepForm.CellStyle.Clone()
                    If Not Result.HasTextStyle Then Result.TextStyle = newRepForm.TextStyle.Clone()
                Next
                Result.OwnerElement = Nothing
                Return Result
            Else
                Log.Debug.Fail("not expected type")
            End If
        End Get
    End Property
    ''' <summary>
    ''' Always returns a new format built around an empty IRD_Format. The setter only logs a debug
    ''' failure and stores nothing.
    ''' </summary>
    Public Overrides Property OwnFormat() As RDFormat
        Get
            Return New RDFormat(CType(Nothing, IRD_Format))
        End Get
        Set(ByVal Value As RDFormat)
            Log.Debug.Fail("Not supported")
        End Set
    End Property

    ''' <summary>
    ''' For Singleonly and Range the element's ToolbarFormat is called with its default argument, so
    ''' iWithEventing has no effect there. For NonContiguous the combined format is owned by this
    ''' selection, and AddEventsToFormat is called on it unless iWithEventing is False.
    ''' </summary>
    Public Overrides ReadOnly Property ToolbarFormat(Optional ByVal iWithEventing As Boolean = True) As RDFormat
        Get
            Dim cellStyle, textStyle, result As RDFormat
            If mType = myType.Singleonly Then
                If mElement Is Nothing Then
                    Return New RDFormat(DefaultDetailCellStyle.Clone(), DefaultDetailTextStyle.Clone())
                Else
                    Return mElement.ToolbarFormat()
                End If
            ElseIf mType = myType.Range Then
                If mElement Is Nothing Then
                    Return New RDFormat(DefaultDetailCellStyle.Clone(), DefaultDetailTextStyle.Clone())
                Else
                    Return mElement.ToolbarFormat()
                End If
            ElseIf mType = myType.NonContiguous Then
                result = New RDFormat
                For Each newEntry As Collections.DictionaryEntry In GetChildCollection
                    cellStyle = cRDRange(newEntry.Value).ToolbarFormat()
                    result.AddFormat(cellStyle)
                    If Not result.HasCellStyle Then result.CellStyle = cellStyle.CellStyle.Clone()
                    If Not result.HasTextStyle Then result.TextStyle = cellStyle.TextStyle.Clone()
                Next
                result.OwnerElement = Me
                If iWithEventing Then AddEventsToFormat(result)
                Return result
            Else
                Log.Debug.Fail("not expected type")
            End If
        End Get
    End Property
    ''' <summary>
    ''' There is no Nothing check here, so a Singleonly or Range selection needs mElement set.
    ''' NonContiguous combines the ranges' merged formats as the other properties do.
    ''' </summary>
    Public Overrides ReadOnly Property MergedFormat() As RDFormat
        Get
            Dim cellStyle, textStyle, result As RDFormat
            If mType = myType.Singleonly Then
                Return mElement.MergedFormat
            ElseIf mType = myType.Range Then
                Return mElement.MergedFormat
            ElseIf mType = myType.NonContiguous Then
                result = New RDFormat
                For Each newEntry As Collections.DictionaryEntry In GetChildCollection
                    cellStyle = cRDRange(newEntry.Value).MergedFormat
                    result.AddFormat(cellStyle)
                    If Not result.HasCellStyle Then result.CellStyle = cellStyle.CellStyle.Clone()
                    If Not result.HasTextStyle Then result.TextStyle = cellStyle.TextStyle.Clone()
                Next
                result.OwnerElement = Nothing
                Return result
            Else
                Log.Debug.Fail("not expected type")
            End If
        End Get
    End Property
#End Region

#Region "IFormatable implementation"
    ''' <summary>
    ''' Singleonly asks the element's format to set the requested border. Range edits the edge cells
    ''' itself, assuming mCells is in row-major order with one row of lColLength cells after
    ''' another. All sets all four edges and None clears each edge (second argument True). A single
    ''' orientation touches only that edge.
    ''' </summary>
    Public Overloads Sub ApplyBorders(ByVal iBorderOrientation As eBorderOrientation)
        If Type = myType.Singleonly Then
            mElement.Format.SetBorder(iBorderOrientation)
        ElseIf Type = myType.Range Then
            Dim lCounter As Integer
            Dim lcoord As RDCommon.GridCordinates
            Dim lCell As RDCell
            Dim lColLength As Integer
            lcoord = GetCoordinates()
            ' Width of the range in cells. Example: a 2-row by 3-column range gives lColLength = 3
            ' over mCells items 1 to 6.
            lColLength = lcoord.Right - lcoord.Left + 1
            ' Stepping by the row width from 1 visits the first cell of each row: items 1 and 4 in
            ' the 2x3 example.
            For cnt As Integer = 1 To mCells.Count Step lColLength
                lCell = cRDCell(mCells.Item(cnt))
                If iBorderOrientation = eBorderOrientation.All Or iBorderOrientation = eBorderOrientation.Left Then
                    lCell.Format.SetBorder(eBorderOrientation.Left)
                ElseIf iBorderOrientation = eBorderOrientation.None Then
                    lCell.Format.SetBorder(eBorderOrientation.Left, True)
                End If
            Next
            ' Starting at lColLength visits the last cell of each row: items 3 and 6 in the 2x3
            ' example.
            For cnt As Integer = lColLength To mCells.Count Step lColLength
                lCell = cRDCell(mCells.Item(cnt))
                If iBorderOrientation = eBorderOrientation.All Or iBorderOrientation = eBorderOrientation.Right Then
                    lCell.Format.SetBorder(eBorderOrientation.Right)
                ElseIf iBorderOrientation = eBorderOrientation.None Then
                    lCell.Format.SetBorder(eBorderOrientation.Right, True)
                End If
            Next
            ' The first lColLength items form the top row: items 1 to 3.
            For lCounter = 1 To lColLength
                lCell = cRDCell(mCells.Item(lCounter))
                If iBorderOrientation = eBorderOrientation.All Or iBorderOrientation = eBorderOrientation.Top Then
                    lCell.Format.SetBorder(eBorderOrientation.Top)
                ElseIf iBorderOrientation = eBorderOrientation.None Then
                    lCell.Format.SetBorder(eBorderOrientation.Top, True)
                End If
            Next
            ' The last row starts at Count - lColLength + 1: 6 - 3 + 1 = 4, so items 4 to 6.
            For lCounter = mCells.Count - lColLength + 1 To mCells.Count
                lCell = cRDCell(mCells.Item(lCounter))
                If iBorderOrientation = eBorderOrientation.All Or iBorderOrientation = eBorderOrientation.Bottom Then
                    lCell.Format.SetBorder(eBorderOrientation.Bottom)
                ElseIf iBorderOrientation = eBorderOrientation.None Then
                    lCell.Format.SetBorder(eBorderOrientation.Bottom, True)
                End If
            Next
        ElseIf Type = myType.NonContiguous Then
            Log.Debug.Fail("NIY")
        End If
    End Sub
    ''' <summary>
    ''' Forwards all style, width, color and padding arguments unchanged: to the wrapped element, or
    ''' to each range of a NonContiguous selection. A Singleonly or Range selection with no element
    ''' does nothing.
    ''' </summary>
    Public Overrides Sub ApplyOuterBorders(ByVal iBorderType As eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        If Type = myType.Singleonly Then
            If Not mElement Is Nothing Then
                mElement.ApplyOuterBorders(iBorderType, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
            End If
        ElseIf Type = myType.Range Then
            If Not mElement Is Nothing Then
                mElement.ApplyOuterBorders(iBorderType, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
            End If
        ElseIf Type = myType.NonContiguous Then
            For Each newEntry As Collections.DictionaryEntry In GetChildCollection
                cRDbElement(newEntry.Value).ApplyOuterBorders(iBorderType, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
            Next
        Else
            Log.Debug.Fail("not expected type")
        End If
    End Sub
    Public Overloads Overrides Sub ApplyInternalBorders(ByVal iBorderType As eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        Log.Debug.Fail("NI")
    End Sub
#End Region
#Region "IMultiElement_Common implementation"
    ''' <summary>
    ''' A NonContiguous selection has no single rectangle, so it reports empty coordinates; other
    ''' code relying on GetCoordinates gets no area for it.
    ''' </summary>
    Public Overrides ReadOnly Property GetCoordinates() As RDCommon.GridCordinates
        Get
            Select Case mType
                Case myType.Singleonly
                    Return mElement.GetCoordinates
                Case myType.Range
                    Return mElement.GetCoordinates
                Case myType.NonContiguous
                    Return New RDCommon.GridCordinates
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return New RDCommon.GridCordinates
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Read from the wrapped element for Singleonly and Range; a NonContiguous selection has no
    ''' detail type.
    ''' </summary>
    Public Overrides ReadOnly Property getDetailType() As String
        Get
            Select Case mType
                Case myType.Singleonly
                    Return mElement.getDetailType
                Case myType.Range
                    Return mElement.getDetailType
                Case myType.NonContiguous
                    Return Nothing
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return Nothing
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Rows of the wrapped element. NonContiguous returns Nothing, so callers must check the type
    ''' first.
    ''' </summary>
    Public Overrides ReadOnly Property GetRows() As RDRows
        Get
            Select Case mType
                Case myType.Singleonly
                    Return mElement.GetRows
                Case myType.Range
                    Return mElement.GetRows
                Case myType.NonContiguous
                    Return Nothing
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return Nothing
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Columns of the wrapped element. NonContiguous returns Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property GetColumns() As RDColumns
        Get
            Select Case mType
                Case myType.Singleonly
                    Return CType(mElement.GetColumns, RDColumns)
                Case myType.Range
                    Return mElement.GetColumns
                Case myType.NonContiguous
                    Return Nothing
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return Nothing
            End Select
        End Get
    End Property
    ''' <summary>
    ''' For NonContiguous the block of the first stored range, at index 1, stands for the whole
    ''' selection; this needs at least one range in mCells.
    ''' </summary>
    Public Overrides ReadOnly Property GetCorrespondingBlock() As RDBlock
        Get
            Select Case mType
                Case myType.Singleonly
                    If mElement Is Nothing Then
                        Return Nothing
                    Else
                        Return mElement.GetCorrespondingBlock
                    End If
                Case myType.Range
                    If mElement Is Nothing Then
                        Return Nothing
                    Else
                        Return mElement.GetCorrespondingBlock
                    End If
                Case myType.NonContiguous
                    Return cRDRange(mCells.Item(1)).GetCorrespondingBlock
                Case Else
                    Log.Debug.Fail("What a type")
                    Return Nothing
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Singleonly wraps a cell or a cell component in a new collection of one. Other single
    ''' elements, such as rows and columns, give Nothing. NonContiguous returns mCells itself, which
    ''' is the collection the combining members iterate.
    ''' </summary>
    Public Overrides ReadOnly Property GetChildCollection() As IRD_Elements
        Get
            If Type = myType.Singleonly Then
                If TypeOf mElement Is RDCell Then
                    Return New RDCells From {mElement}
                ElseIf TypeOf mElement Is RDCellComponent Then
                    Return New RDCellComponents From {mElement}
                Else
                    Return Nothing
                End If
            ElseIf Type = myType.Range Then
                If mElement Is Nothing Then
                    Return Nothing
                Else
                    Return mElement.GetChildCollection
                End If
            ElseIf Type = myType.NonContiguous Then
                Return mCells
            Else
                Log.Debug.Fail("NIY")
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Tree node of the wrapped element; a NonContiguous selection has no node.
    ''' </summary>
    Public Overrides ReadOnly Property GetTreenode() As Syncfusion.Windows.Forms.Tools.TreeNodeAdv
        Get
            Select Case mType
                Case myType.Singleonly
                    Return mElement.GetTreenode
                Case myType.Range
                    Return mElement.GetTreenode
                Case myType.NonContiguous
                    Return Nothing
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return Nothing
            End Select
        End Get
    End Property
    ''' <summary>
    ''' NonContiguous returns Nothing. GetType(RDSelection) comes back only for an mType value
    ''' outside the enum.
    ''' </summary>
    Public Overrides ReadOnly Property GetTypeofMe() As System.Type
        Get
            Select Case mType
                Case myType.Singleonly
                    Return mElement.GetTypeofMe
                Case myType.Range
                    Return mElement.GetTypeofMe
                Case myType.NonContiguous
                    Return Nothing
                Case Else
                    Return GetType(RDSelection)
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Identifier of the wrapped element. A NonContiguous selection has none of its own.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As String
        Get
            Select Case mType
                Case myType.Singleonly
                    Return mElement.Guid
                Case myType.Range
                    Return mElement.Guid
                Case myType.NonContiguous
                    Return Nothing
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return Nothing
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Level of the wrapped element, or 0 for NonContiguous; the setter ignores the value.
    ''' </summary>
    Public Overrides Property Level() As Integer
        Get
            Select Case mType
                Case myType.Singleonly
                    Return mElement.Level
                Case myType.Range
                    Return mElement.Level
                Case myType.NonContiguous
                    Return 0
            End Select
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property
    ''' <summary>
    ''' Only a single element has a name. Both range kinds return Nothing, and the setter ignores
    ''' the value.
    ''' </summary>
    Public Overrides Property Name() As String
        Get
            Select Case mType
                Case myType.Singleonly
                    Return mElement.Name
                Case myType.Range
                    Return Nothing
                Case myType.NonContiguous
                    Return Nothing
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return Nothing
            End Select
        End Get
        Set(ByVal value As String)

        End Set
    End Property
    Public Overrides Property Parent() As IRD_Element
        Get
            Select Case mType
                Case myType.Singleonly
                    Return mElement.Parent
                Case myType.Range
                    Return mElement.Parent
                Case myType.NonContiguous
                    Return Nothing
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return Nothing
            End Select
        End Get
        Set(ByVal value As IRD_Element)
            Log.Debug.Fail("NIY")
        End Set
    End Property
    ''' <summary>
    ''' Position of the wrapped element; NonContiguous and a missing element read as 0. The setter
    ''' forwards only when an element exists and otherwise logs a debug failure.
    ''' </summary>
    Public Overrides Property PositionInCollection() As Integer
        Get
            Select Case mType
                Case myType.Singleonly
                    If mElement Is Nothing Then
                        Return 0
                    Else
                        Return mElement.PositionInCollection
                    End If
                Case myType.Range
                    If mElement Is Nothing Then
                        Return 0
                    Else
                        Return mElement.PositionInCollection
                    End If
                Case myType.NonContiguous
                    Return 0
                Case Else
                    Log.Debug.Fail("Case Else")
            End Select
        End Get
        Set(ByVal value As Integer)
            Select Case mType
                Case myType.Singleonly
                    If mElement Is Nothing Then
                        Log.Debug.Fail("Not supported")
                    Else
                        mElement.PositionInCollection = value
                    End If
                Case myType.Range
                    If mElement Is Nothing Then
                        Log.Debug.Fail("Not supported")
                    Else
                        mElement.PositionInCollection = value
                    End If
                Case myType.NonContiguous
                    Log.Debug.Fail("not supported")
                Case Else
                    Log.Debug.Fail("Case Else")
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Only Singleonly answers, with an empty string when there is no element. Range and
    ''' NonContiguous log the Case Else failure and return Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property SectionType() As String
        Get
            Select Case mType
                Case myType.Singleonly
                    If mElement Is Nothing Then
                        Return ""
                    Else
                        Return mElement.SectionType
                    End If
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return Nothing
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Only a single element has display text. The setter forwards the value for Singleonly and
    ''' quietly ignores it for both range kinds.
    ''' </summary>
    Public Overrides Property DisplayString() As String
        Get
            Select Case mType
                Case myType.Range
                    Return Nothing
                Case myType.Singleonly
                    Return mElement.DisplayString
                Case myType.NonContiguous
                    Return Nothing
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return Nothing
            End Select
        End Get
        Set(ByVal value As String)
            Select Case mType
                Case myType.Singleonly
                    mElement.DisplayString = value
                Case myType.Range
                Case myType.NonContiguous
                Case Else
                    Log.Debug.Fail("Case Else")
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Always -1 for a selection.
    ''' </summary>
    Public Overrides ReadOnly Property DataProviderId() As Integer
        Get
            Return -1
        End Get
    End Property
    ''' <summary>
    ''' -1 means no height: no element, or a NonContiguous selection. The setter rejects every
    ''' value.
    ''' </summary>
    Public Overrides Property Height() As Integer
        Get
            If mType = myType.Singleonly Then
                If mElement Is Nothing Then
                    Return -1
                Else
                    Return mElement.Height
                End If
            ElseIf mType = myType.Range Then
                If mElement Is Nothing Then
                    Return -1
                Else
                    Return mElement.Height
                End If
            ElseIf mType = myType.NonContiguous Then
                Return -1
            Else
                Log.Debug.Fail("not expected type")
            End If
        End Get
        Set(ByVal value As Integer)
            Log.Debug.Fail("not applicable")
        End Set
    End Property
    ''' <summary>
    ''' Same rule as Height: -1 when there is no element or the selection is NonContiguous; the
    ''' setter rejects every value.
    ''' </summary>
    Public Overrides Property Width() As Integer
        Get
            If mType = myType.Singleonly Then
                If mElement Is Nothing Then
                    Return -1
                Else
                    Return mElement.Width
                End If
            ElseIf mType = myType.Range Then
                If mElement Is Nothing Then
                    Return -1
                Else
                    Return mElement.Width
                End If
            ElseIf mType = myType.NonContiguous Then
                Return -1
            Else
                Log.Debug.Fail("not expected type")
            End If
        End Get
        Set(ByVal value As Integer)
            Log.Debug.Fail("not applicable")
        End Set
    End Property
#End Region
#Region "IMultiElement implementation"
    ''' <summary>
    ''' Exposes mType; the class also reads mType through this property internally.
    ''' </summary>
    Public ReadOnly Property Type() As myType
        Get
            Return mType
        End Get
    End Property
    ''' <summary>
    ''' The wrapped element for Singleonly and Range, Nothing for NonContiguous. Members such as
    ''' CanCopy and Copy call through it without a Nothing check.
    ''' </summary>
    Public ReadOnly Property RDElement() As IRD_Element
        Get
            If mType = myType.Singleonly Then
                Return mElement
            ElseIf mType = myType.Range Then
                Return mElement
            ElseIf mType = myType.NonContiguous Then
                Return Nothing
            Else
                Log.Debug.Fail("NYI")
            End If
        End Get
    End Property
    ''' <summary>
    ''' NonContiguous reports 1, and a missing element 0; otherwise the wrapped element's value is
    ''' used.
    ''' </summary>
    Public Overrides ReadOnly Property Maximum() As Integer
        Get
            Select Case mType
                Case myType.Singleonly
                    If mElement Is Nothing Then
                        Return 0
                    Else
                        Return mElement.Maximum
                    End If
                Case myType.Range
                    If mElement Is Nothing Then
                        Return 0
                    Else
                        Return mElement.Maximum
                    End If
                Case myType.NonContiguous
                    Return 1
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return 0
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Both NonContiguous and a missing element report 1.
    ''' </summary>
    Public Overrides ReadOnly Property Minimum() As Integer
        Get
            Select Case mType
                Case myType.Singleonly
                    If mElement Is Nothing Then
                        Return 1
                    Else
                        Return mElement.Minimum
                    End If
                Case myType.Range
                    If mElement Is Nothing Then
                        Return 1
                    Else
                        Return mElement.Minimum
                    End If
                Case myType.NonContiguous
                    Return 1
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return Nothing
            End Select
        End Get
    End Property
#End Region
#Region "IRDElement_Actions_1 Implementation"
    ''' <summary>
    ''' Starts from the generic delete text. It switches to field, row or column wording when the
    ''' single element's type, or a Range's subtype, shows what is selected. NonContiguous and plain
    ''' ranges keep the generic text.
    ''' </summary>
    Public ReadOnly Property MenuDeleteText() As String
        Get
            Dim lDeletetext As String
            Dim result As String = GetTextFromBW("226", "Delete")

            Select Case Type
                Case myType.Singleonly
                    If TypeOf RDElement Is RDCellComponent Then
                        result = GetTextFromBW("020", "Delete Field")
                    ElseIf TypeOf RDElement Is RDRow Then
                        result = GetTextFromBW("771", "Delete Row(s)")
                    ElseIf TypeOf RDElement Is RDColumn Then
                        result = GetTextFromBW("770", "Delete Column(s)")
                    End If
                Case myType.Range
                    If mSubType = mySubType.Rows Then
                        result = GetTextFromBW("771", "Delete Row(s)")
                    ElseIf mSubType = mySubType.Columns Then
                        result = GetTextFromBW("770", "Delete Column(s)")
                    End If
            End Select

            Return (result)
        End Get
    End Property

    Public Overrides ReadOnly Property CanFormat() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Any Range may get borders, matching the per-cell edge handling in ApplyBorders. A single
    ''' element decides for itself, and NonContiguous cannot get borders.
    ''' </summary>
    Public Overrides ReadOnly Property CanBorder() As Boolean
        Get
            Select Case mType
                Case myType.Range
                    Return True
                Case myType.Singleonly
                    If mElement Is Nothing Then
                        Return False
                    Else
                        Return mElement.CanBorder
                    End If
                Case myType.NonContiguous
                    Return False '(for now!)
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Decided by the wrapped element's runtime type, not by mType: a range, row or column answers
    ''' itself. A Range selection with some other element, or none, matches no branch and returns
    ''' the default False.
    ''' </summary>
    Public ReadOnly Property CanMerge() As Boolean
        Get
            If TypeOf mElement Is RDRange Then
                Return cRDRange(mElement).CanMerge
            ElseIf TypeOf mElement Is RDRow Then
                Return cRDRow(mElement).CanMerge
            ElseIf TypeOf mElement Is RDColumn Then
                Return cRDColumn(mElement).CanMerge
            ElseIf mType <> myType.Range Then
                Log.Push(Log.Level.Debug, "no range: cannot merge")
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Only a single cell can be unmerged, and only when it has merged cells.
    ''' </summary>
    Public ReadOnly Property CanUnmerge() As Boolean
        Get
            If Type = myType.Singleonly AndAlso TypeOf mElement Is RDCell Then
                Return mElement.HasMergedCells
            Else
                Return False
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property CanCopy() As Boolean
        Get
            Select Case mType
                Case myType.Singleonly
                    Return RDElement.CanCopy
                Case myType.Range
                    Return RDElement.CanCopy
                Case myType.NonContiguous
                    Return False
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return False
            End Select
        End Get
    End Property
    ''' <summary>
    ''' A Range can be deleted only with a Rows or Columns subtype, matching the delete entries
    ''' CreateContextMenu adds. Ranges of plain cells and NonContiguous selections cannot be
    ''' deleted.
    ''' </summary>
    Public Overrides ReadOnly Property CanDelete() As Boolean
        Get
            Select Case mType
                Case myType.Singleonly
                    Return RDElement.candelete()
                Case myType.Range
                    Select Case mSubType
                        Case mySubType.Rows, mySubType.Columns
                            Return True
                        Case Else
                            Return (False)
                    End Select
                Case myType.NonContiguous
                    Return False
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return False
            End Select
        End Get
    End Property
    Public Overrides ReadOnly Property CanPasteInto(ByVal iElement As IRD_Element) As Boolean
        Get
            Select Case Type
                Case myType.Singleonly
                    Return (RDElement.CanPasteInto(iElement))
                Case myType.Range
                    Return (RDElement.CanPasteInto(iElement))
                Case myType.NonContiguous
                    Return False
                Case Else
                    Return False
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Insertion is offered only for a single cell.
    ''' </summary>
    Public Overrides ReadOnly Property CanInsert() As Boolean
        Get

            If Type = myType.Singleonly AndAlso TypeOf RDElement Is RDCell Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns True for NonContiguous and for any Range whose element is not a row or column, so an
    ''' ordinary rectangular range also counts.
    ''' </summary>
    Public ReadOnly Property isNonContiguousRange() As Boolean
        Get
            If Type = myType.NonContiguous Then
                Return True
            ElseIf Type = myType.Range Then
                If TypeOf mElement Is RDRow OrElse TypeOf mElement Is RDColumn Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' A NonContiguous selection answers True as soon as any one of its ranges lacks a cell format.
    ''' </summary>
    Public Overrides ReadOnly Property DoesNotHaveCellFormat() As Boolean
        Get
            If mType = myType.Singleonly Then
                If mElement Is Nothing Then
                    Return False
                Else
                    Return mElement.DoesNotHaveCellFormat
                End If
            ElseIf mType = myType.Range Then
                If mElement Is Nothing Then
                    Return False
                Else
                    Return mElement.DoesNotHaveCellFormat
                End If
            ElseIf mType = myType.NonContiguous Then
                For Each newEntry As Collections.DictionaryEntry In GetChildCollection
                    If cRDRange(newEntry.Value).DoesNotHaveCellFormat Then
                        Return True
                    End If
                Next
                Return False
            Else
                Log.Debug.Fail("not expected type")
                Return False
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property HasHorizontalInternalBorders() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property HasVerticalInternalBorders() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Combines the answer over the selection. For NonContiguous, OrElse stops asking later ranges
    ''' once one has components. The Singleonly and Range branches need mElement set.
    ''' </summary>
    Public Overrides ReadOnly Property HasComponents() As Boolean
        Get
            Dim lHasComponents As Boolean
            If Type = myType.Singleonly Then
                lHasComponents = lHasComponents OrElse mElement.HasComponents
            ElseIf Type = myType.Range Then
                lHasComponents = lHasComponents OrElse mElement.HasComponents
            ElseIf Type = myType.NonContiguous Then
                For Each newEntry As Collections.DictionaryEntry In GetChildCollection
                    lHasComponents = lHasComponents OrElse cRDbElement(newEntry.Value).HasComponents
                Next
            End If
            Return lHasComponents
        End Get
    End Property
    ''' <summary>
    ''' Same OrElse pattern as HasComponents, applied to merged cells.
    ''' </summary>
    Public Overrides ReadOnly Property HasMergedCells() As Boolean
        Get
            Dim lHasMergedCells As Boolean
            If Type = myType.Singleonly Then
                lHasMergedCells = lHasMergedCells OrElse mElement.HasMergedCells
            ElseIf Type = myType.Range Then
                lHasMergedCells = lHasMergedCells OrElse mElement.HasMergedCells
            ElseIf Type = myType.NonContiguous Then
                For Each newEntry As Collections.DictionaryEntry In GetChildCollection
                    lHasMergedCells = lHasMergedCells OrElse cRDbElement(newEntry.Value).HasMergedCells
                Next
            End If
            Return lHasMergedCells
        End Get
    End Property
    ''' <summary>
    ''' Forwarded to the element. A missing element and NonContiguous give False.
    ''' </summary>
    Public Overrides ReadOnly Property ChangePosition() As Boolean
        Get
            Select Case mType
                Case myType.Singleonly
                    If mElement Is Nothing Then
                        Return False
                    Else
                        Return (mElement.ChangePosition)
                    End If
                Case myType.Range
                    If mElement Is Nothing Then
                        Return False
                    Else
                        Return (mElement.ChangePosition)
                    End If
                Case myType.NonContiguous
                    Return False
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return False
            End Select
        End Get
    End Property
#End Region
#Region "ContextMenu"
    ''' <summary>
    ''' A single element supplies its own menu. Both range kinds rebuild pContextMenu on every call,
    ''' so the menu reflects the current flags. Any other type matches no case.
    ''' </summary>
    Public Overrides ReadOnly Property getContextMenu() As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
        Get
            Select Case Type
                Case myType.Singleonly
                    If Not mElement Is Nothing Then Return mElement.getContextMenu Else Return Nothing
                Case myType.Range
                    CreateContextMenu()
                    Return pContextMenu
                Case myType.NonContiguous
                    CreateContextMenu()
                    Return pContextMenu
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Builds a fresh menu in this order: copy and paste items, merge (when CanMerge) with a
    ''' separator, column or row commands for a Range with a subtype, delete contents, and finally
    ''' the format items. Every click handler is bound to this selection instance.
    ''' </summary>
    Friend Overrides Sub CreateContextMenu()
        Dim lContextMenuItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem = Nothing
        pContextMenu = New Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
        pContextMenu.ParentBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem("")

        AddCopyPasteMenu()

        If DebugMode Then
        End If
        If CanMerge Then
            lContextMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lContextMenuItem.Text = GetTextFromBW("266", "Merge Cells")
            lContextMenuItem.ImageList = GlobalImageList
            lContextMenuItem.ImageIndex = 181
            AddHandler lContextMenuItem.Click, AddressOf Me.ContextMenuMergeRange_Event
            pContextMenu.ParentBarItem.Items.Add(lContextMenuItem)
            pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))
        End If
        ' Columns get fit-width and delete entries, rows only delete. NotDefined adds nothing.
        If Type = myType.Range Then
            If mSubType = mySubType.Columns Then
                lContextMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                lContextMenuItem.Text = GetTextFromBW("800", "Fit Width to Page")
                AddHandler lContextMenuItem.Click, AddressOf Me.ContextMenuFitWidthToPageMargins
                pContextMenu.ParentBarItem.Items.Add(lContextMenuItem)

                pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))

                lContextMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                lContextMenuItem.Text = GetTextFromBW("770", "Delete Column(s)") & "..."
                lContextMenuItem.ImageList = GlobalImageList
                lContextMenuItem.ImageIndex = 10
                AddHandler lContextMenuItem.Click, AddressOf Me.ContextMenuDeleteSelectedRowsOrColumns_Event
                pContextMenu.ParentBarItem.Items.Add(lContextMenuItem)
            ElseIf mSubType = mySubType.Rows Then
                lContextMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                lContextMenuItem.Text = GetTextFromBW("771", "Delete Row(s)") & "..."
                lContextMenuItem.ImageList = GlobalImageList
                lContextMenuItem.ImageIndex = 10
                AddHandler lContextMenuItem.Click, AddressOf Me.ContextMenuDeleteSelectedRowsOrColumns_Event
                pContextMenu.ParentBarItem.Items.Add(lContextMenuItem)
            ElseIf mSubType = mySubType.NotDefined Then
            Else
                Log.Debug.Fail("not supported")
            End If
        End If
        lContextMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        lContextMenuItem.Text = GetTextFromBW("456", "Delete Contents") & "..."
        AddHandler lContextMenuItem.Click, AddressOf Me.ContextMenuDeleteContent_Event
        pContextMenu.ParentBarItem.Items.Add(lContextMenuItem)
        pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))
        ' ToolbarFormat is read with eventing. Text style editing is switched off when the
        ' selection holds no components.
        Dim lFormat As RDFormat = ToolbarFormat
        Dim lIncludeTextStyle = True
        If HasComponents = False Then
            lIncludeTextStyle = False
        End If
        lFormat.CanEditTextStyle = lIncludeTextStyle
        If Not lFormat Is Nothing Then
            ' The format's indexed property returns a popup menu. Its items are moved into this
            ' menu by always taking the front item and removing it before adding it, which keeps
            ' their order and empties the source popup.
            Dim lPopUp As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu = lFormat(True, lIncludeTextStyle, True)
            Dim lRemovedBarItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            Do While lPopUp.ParentBarItem.Items.Count > 0
                lRemovedBarItem = lPopUp.ParentBarItem.Items.Item(0)
                lPopUp.ParentBarItem.Items.Remove(lRemovedBarItem)
                pContextMenu.ParentBarItem.Items.Add(lRemovedBarItem)
            Loop
        End If
        ' The trace records the block position and a Top-Left-Bottom-Right string. Column and row
        ' ranges report Top or Left as 0, as a header click does. Example: columns 2 to 4 over
        ' rows 1 to 10 give "0-2-10-4". NonContiguous selections show an error instead.
        If Trace.Recorder.RecordTrace Then
            Select Case Type
                Case myType.Singleonly
                    Trace.Recorder.AddTraceListener(pContextMenu, "SELECTION", GetCorrespondingBlock.PositionInCollection.ToString(), "1", GetCoordinates.Top.ToString + "-" + GetCoordinates.Left.ToString + "-" + GetCoordinates.Bottom.ToString + "-" + GetCoordinates.Right.ToString)
                Case myType.Range
                    Dim lTop As String = GetCoordinates.Top.ToString
                    If mSubType = mySubType.Columns Then lTop = "0"
                    Dim lLeft As String = GetCoordinates.Left.ToString
                    If mSubType = mySubType.Rows Then lLeft = "0"
                    Trace.Recorder.AddTraceListener(pContextMenu, "SELECTION", GetCorrespondingBlock.PositionInCollection.ToString(), "1", lTop + "-" + lLeft + "-" + GetCoordinates.Bottom.ToString + "-" + GetCoordinates.Right.ToString)
                Case myType.NonContiguous
                    Message.Error(GetTextFromBW("T??", "Trace"), GetTextFromBW("T??", "Trace with multiple selection is not possible"))
                Case Else
                    Log.Trace.Fail("NI")
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Refuses with a message when the range holds merged master cells. If every row or column of
    ''' the block is selected, the user may delete the whole section instead, which ends this
    ''' handler. Otherwise each stored row or column deletes itself with events suppressed, then
    ''' merge data and redraws follow.
    ''' </summary>
    Public Sub ContextMenuDeleteSelectedRowsOrColumns_Event(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Log.Trace.Assert(Type = myType.Range, "type must be range")
            Log.Trace.Assert(TypeOf mElement Is RDRange, "type must be range")
            Dim lText As String
            If cRDRange(mElement).HasMergedMasterCells Then
                If mSubType = mySubType.Columns Then
                    lText = GetTextFromBW("770", "Delete Column(s)")
                Else
                    lText = GetTextFromBW("771", "Delete Row(s)")
                End If
                Message.Info(lText, GetTextFromBW("767", "Action cannot be performed.") & vbCrLf & GetTextFromBW("768", "Area contains merged cells."))
                Exit Sub
            End If
            Select Case mSubType
                Case mySubType.NotDefined
                    Log.Debug.Fail("not defined")
                Case mySubType.Columns
                    ' Because of AndAlso, the section question is asked only when the count of
                    ' selected columns equals the block's column count; a Yes answer has already
                    ' deleted the block.
                    If mColumns.Count = GetCorrespondingBlock.GetColumns.Count AndAlso CheckIfdeleteSection() Then 'Folow-up events in checkifdeletesection obvious
                        Exit Sub
                    End If
                Case mySubType.Rows
                    If mRows.Count = GetCorrespondingBlock.GetRows.Count AndAlso CheckIfdeleteSection() Then 'Folow-up events in checkifdeletesection obvious
                        Exit Sub
                    End If
                Case Else
                    Log.Debug.Fail("else")
            End Select
            ' The current suppression flag is saved and restored, so an outer caller's setting
            ' survives the per-column or per-row deletes.
            Dim lValue As Boolean = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True
            Select Case mSubType
                Case mySubType.NotDefined
                    Log.Debug.Fail("not defined")
                Case mySubType.Columns
                    For Each itm As RDColumn In mColumns.Values
                        itm.ContextMenuDeleteColumn(sender, e)
                    Next
                Case mySubType.Rows
                    For Each itm As RDRow In mRows.Values
                        itm.ContextMenuDeleteRow(sender, e)
                    Next
                Case Else
                    Log.Debug.Fail("else")
            End Select
            RDCommon.SuppressEvents = lValue
            ' One notification for the block replaces the events suppressed during the loop.
            OnElementChanged(RedrawMode.None, GetCorrespondingBlock)
            'Deal with merge + empty flag
            Dim lRowPatterns As New RDRowpatterns
            Dim lRows As RDRows = GetCorrespondingBlock.GetRows
            For Each lRow As RDRow In lRows.Values
                If Not lRowPatterns.ContainsValue(lRow.GetRowPattern) Then
                    lRowPatterns.Add(lRow.GetRowPattern)
                End If
            Next
            lValue = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True
            lRowPatterns.UpdateMergeInformation()
            RDCommon.SuppressEvents = lValue
            'End Deal with merge + empty flag
            If (mRows IsNot Nothing AndAlso GetRows.Count = mRows.Count) Or (mColumns IsNot Nothing AndAlso GetColumns.Count = mColumns.Count) Then
                OnElementChanged(RedrawMode.GridControlAndRuler)
            Else
                Select Case mSubType
                    Case mySubType.NotDefined
                        Log.Debug.Fail("not defined")
                    Case mySubType.Columns
                        OnElementChanged(RedrawMode.GridControlAndRuler, GetCorrespondingBlock)
                    Case mySubType.Rows
                        OnElementChanged(RedrawMode.GridControlAndRuler Or RedrawMode.GridLength, GetCorrespondingBlock)
                    Case Else
                        Log.Debug.Fail("else")
                End Select
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Asks the user for confirmation. On Yes it makes a selection of the whole block the
    ''' document's current selection, then calls DeleteBlock(True), which acts on that selection. It
    ''' returns True so the caller stops; No returns False and the row or column delete goes on.
    ''' </summary>
    Private Function CheckIfdeleteSection() As Boolean
        Dim lText As String = GetTextFromBW("???", "You want to delete all Columns / Rows in this Section") & ". " & GetTextFromBW("605", "Do you really want to delete this Section?")
        If Message.QuestionYesNo(GetTextFromBW("???", "Delete Columns / Rows"), lText) = vbYes Then
            Controller.RDControl.MainDocument.CurrentSelection = New RDSelection(GetCorrespondingBlock)
            Controller.DeleteBlock(True)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Menu handler; the event arguments are not used.
    ''' </summary>
    Public Sub ContextMenuFitWidthToPageMargins(ByVal sender As Object, ByVal e As EventArgs)
        FitWidthToPageMargins()
    End Sub
    ''' <summary>
    ''' Menu handler for the merge item that CreateContextMenu adds when CanMerge is True.
    ''' </summary>
    Private Sub ContextMenuMergeRange_Event(ByVal sender As Object, ByVal e As System.EventArgs)
        MergeCells()
    End Sub

#End Region
#Region "IRDSerializable implementation"
    Public Overrides Sub Append_XML(ByVal lVersion As RIVersion, ByVal iParentNode As System.Xml.XmlElement)
        Log.Debug.Fail("NIY")
    End Sub
    Public Overrides Sub Deserialize(ByVal iNode As System.Xml.XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement)
        Log.Debug.Fail("NIY")
    End Sub
    ''' <summary>
    ''' XML node of the wrapped element; a NonContiguous selection has none.
    ''' </summary>
    Public Overrides ReadOnly Property GetSerializedNode() As System.Xml.XmlElement
        Get
            Select Case mType
                Case myType.Singleonly
                    Return mElement.GetSerializedNode
                Case myType.Range
                    Return mElement.GetSerializedNode
                Case myType.NonContiguous
                    Return Nothing
                Case Else
                    Log.Debug.Fail("Case Else")
                    Return Nothing
            End Select
        End Get
    End Property
#End Region
#Region "IClone Implementation"
    ''' <summary>
    ''' Only a Range clones: its RDRange is copied (with sub-objects when asked) and wrapped through
    ''' the element constructor, which again reports Range. The other types return Nothing.
    ''' </summary>
    Public Overrides Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As IRD_Element
        Select Case Type
            Case myType.Singleonly
                Log.Debug.Fail("NIY")
            Case myType.Range
                Dim lRange As RDRange = cRDRange(cRDRange(RDElement).Clone(iWithSubObjects))
                Return New RDSelection(lRange)
            Case myType.NonContiguous
                Log.Debug.Fail("NIY")
            Case Else
                Log.Debug.Fail("NI")
        End Select
        Return Nothing
    End Function
#End Region

#Region "Obsolete functions "
    Public Overrides Sub setCoordinates(ByVal top As Integer, ByVal left As Integer)
        Log.Debug.Fail("NIY")
    End Sub
    Public Overrides Sub SetPositionInCollection(ByVal iPosition As Integer)

    End Sub
#End Region
#Region "Old methods to be checked"
    ''' <summary>
    ''' Dispatches on the element's runtime type. A range merges and then redraws its block; a row
    ''' or column runs its own merge handler with this selection as sender. Exceptions are logged,
    ''' not rethrown.
    ''' </summary>
    Public Sub MergeCells()
        Try
            If TypeOf mElement Is RDRange Then
                cRDRange(mElement).Merge()
                OnElementChanged(RedrawMode.GridControlAndRuler, GetCorrespondingBlock)
            ElseIf TypeOf mElement Is RDRow Then
                cRDRow(mElement).MergeRow(Me, EventArgs.Empty)
            ElseIf TypeOf mElement Is RDColumn Then
                cRDColumn(mElement).MergeColumn(Me, EventArgs.Empty)
            Else
                Log.Debug.Fail("not supported")
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only a wrapped cell can be unmerged; exceptions are logged.
    ''' </summary>
    Public Sub UnmergeCells()
        Try
            If TypeOf mElement Is RDCell Then
                cRDCell(mElement).Unmerge()
            Else
                Log.Debug.Fail("not supported")
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A single element is copied by building an RDRange over its coordinates within its block's
    ''' rows, so every copy goes through the range copy path. A Range copies its own element.
    ''' </summary>
    Public Overrides Sub Copy(ByVal iCutMode As Boolean)
        If Type = myType.Singleonly Then
            Log.Trace.Assert((Not TypeOf RDElement Is RDRange), "No information provided")
            Dim lrange As New RDRange(RDElement.GetCoordinates, RDElement.GetCorrespondingBlock.GetRows)
            lrange.Copy(iCutMode)
        ElseIf Type = myType.Range Then
            RDElement.Copy(iCutMode)
        Else
            Log.Debug.Fail("NIY")
        End If
    End Sub
    ''' <summary>
    ''' The pasted selection is handed to the target element unchanged; NonContiguous targets do not
    ''' take part.
    ''' </summary>
    Public Overrides Sub Paste(ByVal iElement As RDSelection, ByVal iCut As Boolean, ByVal iOnlyContents As Boolean)
        If Type = myType.Singleonly Then
            RDElement.Paste(iElement, iCut, iOnlyContents)
        ElseIf Type = myType.Range Then
            RDElement.Paste(iElement, iCut, iOnlyContents)
        ElseIf Type = myType.NonContiguous Then
            Log.Trace.Fail("NI")
        End If
    End Sub
    ''' <summary>
    ''' A single column fits itself. For a Range of columns, the width left on the page beside the
    ''' rest of the block is shared equally among the selected columns, and any whole pixels left
    ''' over go to the first column.
    ''' </summary>
    Public Sub FitWidthToPageMargins()
        Try
            If Type = myType.Singleonly Then
                If TypeOf RDElement Is RDColumn Then
                    cRDColumn(RDElement).FitWidthToPageMargins()
                Else
                    Log.Debug.Fail("NS")
                End If
            Else
                Log.Trace.Assert(Type = myType.Range, "type must be range")
                Log.Trace.Assert(TypeOf mElement Is RDRange, "type must be range")
                Log.Trace.Assert(mSubType = mySubType.Columns, "No information provided")
                Dim lValue As Boolean = RDCommon.SuppressEvents
                RDCommon.SuppressEvents = True
                ' Page width minus both margins minus the block's width; adding the selected
                ' columns back below gives the room they may fill. Example: page 800, margins 50
                ' and 50, block 500, three selected columns of 100 each: 800 - 100 - 500 + 300 =
                ' 500.
                Dim lAvailableWidth As Integer = Report.PageSetup.WidthPixel - Report.PageSetup.MarginLeft - Report.PageSetup.MarginRight - GetCorrespondingBlock.Width
                For Each lcol As RDColumn In mColumns.Values
                    lAvailableWidth += lcol.Width
                Next
                Dim lFitWidth As Integer
                ' CInt rounds to the nearest integer, with halves going to the even value.
                ' Example: 500 / 3 gives 167 and 499 / 3 gives 166.
                lFitWidth = CInt(lAvailableWidth / mColumns.Count)
                ' Remainder after giving every column lFitWidth. For 499 and three columns: 499 -
                ' 3 * 166 = 1, so the first column becomes 167. For 500: 500 - 501 = -1, nothing
                ' is added, and the columns slightly overrun.
                Dim lAvailableSpace As Integer = lAvailableWidth
                For Each lcol As RDColumn In mColumns.Values
                    lAvailableSpace -= lFitWidth
                Next
                For Each lcol As RDColumn In mColumns.Values
                    lcol.Width = lFitWidth
                Next
                If Not lAvailableSpace <= 0 Then
                    cRDColumn(mColumns.Item(1)).Width = cRDColumn(mColumns.Item(1)).Width + lAvailableSpace
                End If
                ' Restores the saved suppression flag before the single redraw notification for
                ' the block.
                RDCommon.SuppressEvents = lValue
                Select Case mSubType
                    Case mySubType.NotDefined
                        Log.Debug.Fail("not defined")
                    Case mySubType.Columns
                        OnElementChanged(RedrawMode.GridControlAndRuler, GetCorrespondingBlock)
                    Case Else
                        Log.Debug.Fail("else")
                End Select
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try
    End Sub
#End Region
End Class
