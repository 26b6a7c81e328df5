' Stand-in for Syncfusion's Windows Forms grid (Syncfusion.Windows.Forms.Grid): the grid model
' (row/column counts and sizes, the per-cell style store, settings) and the selection list.

Namespace Syncfusion.Windows.Forms.Grid

    ''' <summary>
    ''' The data of a grid. Row 0 and column 0 are the headers, cells are 1-based. A model made with
    ''' New GridModel stands alone (only as the owner of a detached selection list).
    ''' </summary>
    Public Class GridModel
        Friend Grid As GridControl
        Private mRowCount, mColCount As Integer
        Friend ReadOnly Cells As New Dictionary(Of Long, GridStyleInfo)
        Public ReadOnly Property Options As GridProperties
        Public ReadOnly Property RowHeights As GridRowColSizes
        Public ReadOnly Property ColWidths As GridRowColSizes

        Public Sub New()
            Options = New GridProperties(Me)
            RowHeights = New GridRowColSizes(Me, 17)
            ColWidths = New GridRowColSizes(Me, 64)
            ColWidths(0) = 30
        End Sub

        ''' <summary>Rows(i).Hidden etc.: the same object as RowHeights.</summary>
        Public ReadOnly Property Rows As GridRowColSizes
            Get
                Return RowHeights
            End Get
        End Property

        Public ReadOnly Property Cols As GridRowColSizes
            Get
                Return ColWidths
            End Get
        End Property

        Public Property RowCount As Integer
            Get
                Return mRowCount
            End Get
            Set(ByVal value As Integer)
                mRowCount = Math.Max(0, value) : Notify(True)
            End Set
        End Property

        Public Property ColCount As Integer
            Get
                Return mColCount
            End Get
            Set(ByVal value As Integer)
                mColCount = Math.Max(0, value) : Notify(True)
            End Set
        End Property

        ''' <summary>Drops all cells (content and styles) and sets both counts to 0.</summary>
        Public Sub Clear()
            Cells.Clear()
            mRowCount = 0
            mColCount = 0
            Notify(True)
        End Sub

        ''' <summary>The live style of a cell; made on first use when iCreate is set.</summary>
        Friend Function GetCell(ByVal iRow As Integer, ByVal iCol As Integer, ByVal iCreate As Boolean) As GridStyleInfo
            Dim lKey As Long = CLng(iRow) * 1000000L + iCol
            Dim lStyle As GridStyleInfo = Nothing
            If Not Cells.TryGetValue(lKey, lStyle) AndAlso iCreate Then
                lStyle = New GridStyleInfo With {.Model = Me, .Row = iRow, .Col = iCol}
                Cells.Add(lKey, lStyle)
            End If
            Return lStyle
        End Function

        ''' <summary>Tells the grid that something changed (iLayout: sizes, counts or hosted controls).</summary>
        Friend Sub Notify(ByVal iLayout As Boolean)
            If Grid IsNot Nothing Then Grid.ModelChanged(iLayout)
        End Sub
    End Class

    ''' <summary>
    ''' Row heights or column widths (default indexer, GetTotal) and the hidden flags of one axis.
    ''' A hidden row/column, or a header switched off in GridProperties, counts as size 0.
    ''' </summary>
    Public Class GridRowColSizes
        Private ReadOnly mModel As GridModel
        Private ReadOnly mDefault As Integer
        Private ReadOnly mSizes As New Dictionary(Of Integer, Integer)
        Private ReadOnly mHidden As New HashSet(Of Integer)

        Friend Sub New(ByVal iModel As GridModel, ByVal iDefault As Integer)
            mModel = iModel
            mDefault = iDefault
        End Sub

        Default Public Property Item(ByVal index As Integer) As Integer
            Get
                If mHidden.Contains(index) Then Return 0
                If index = 0 AndAlso Not If(Me Is mModel.RowHeights, mModel.Options.ColHeaders, mModel.Options.RowHeaders) Then Return 0
                Dim lSize As Integer
                Return If(mSizes.TryGetValue(index, lSize), lSize, mDefault)
            End Get
            Set(ByVal value As Integer)
                mSizes(index) = Math.Max(0, value)
                mModel.Notify(True)
            End Set
        End Property

        ''' <summary>Sum of the sizes from iFrom to iTo, both included.</summary>
        Public Function GetTotal(ByVal iFrom As Integer, ByVal iTo As Integer) As Integer
            Dim lTotal As Integer
            For i As Integer = iFrom To iTo
                lTotal += Item(i)
            Next
            Return lTotal
        End Function

        Public Property Hidden(ByVal index As Integer) As Boolean
            Get
                Return mHidden.Contains(index)
            End Get
            Set(ByVal value As Boolean)
                If value Then mHidden.Add(index) Else mHidden.Remove(index)
                mModel.Notify(True)
            End Set
        End Property
    End Class

    ''' <summary>Grid-wide settings (GridControl.Properties and GridModel.Options).</summary>
    Public Class GridProperties
        Private ReadOnly mModel As GridModel
        Private mColHeaders As Boolean = True
        Private mRowHeaders As Boolean = True
        Friend Sub New(ByVal iModel As GridModel)
            mModel = iModel
        End Sub

        Public Property BackgroundColor As Color = SystemColors.Window
        Public Property DisplayHorzLines As Boolean = True
        Public Property DisplayVertLines As Boolean = True
        Public Property DefaultGridBorderStyle As GridBorderStyle = GridBorderStyle.Solid
        Public Property MarkColHeader As Boolean

        ''' <summary>Shows header row 0.</summary>
        Public Property ColHeaders As Boolean
            Get
                Return mColHeaders
            End Get
            Set(ByVal value As Boolean)
                mColHeaders = value : mModel.Notify(True)
            End Set
        End Property

        ''' <summary>Shows header column 0.</summary>
        Public Property RowHeaders As Boolean
            Get
                Return mRowHeaders
            End Get
            Set(ByVal value As Boolean)
                mRowHeaders = value : mModel.Notify(True)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The selected ranges. SelectRange raises the grid's SelectionChanged once the list holds the
    ''' range; Add and Clear raise nothing.
    ''' </summary>
    Public Class GridModelSelections
        Private ReadOnly mModel As GridModel
        Public ReadOnly Property Ranges As New GridRangeInfoList

        Public Sub New(ByVal model As GridModel)
            mModel = model
            Ranges.Changed = Sub() model.Notify(False)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Ranges.Count
            End Get
        End Property

        Public Sub Add(ByVal range As GridRangeInfo)
            Ranges.Add(range)
        End Sub

        Public Sub Clear()
            Ranges.Clear()
        End Sub

        Public Sub SelectRange(ByVal range As GridRangeInfo, ByVal [select] As Boolean)
            Dim lFound As GridRangeInfo = Nothing
            For Each lRange As GridRangeInfo In Ranges
                If lRange.Info = range.Info Then lFound = lRange
            Next
            If [select] AndAlso lFound Is Nothing Then
                Ranges.Add(range)
            ElseIf Not [select] AndAlso lFound IsNot Nothing Then
                Ranges.Remove(lFound)
            End If
            If mModel.Grid IsNot Nothing Then mModel.Grid.RaiseSelectionChanged(range)
        End Sub
    End Class

    ''' <summary>The current cell: only its position is kept (the grid has no in-place editing).</summary>
    Public Class GridCurrentCell
        Friend RowIndex As Integer = -1
        Friend ColIndex As Integer = -1

        Public Sub SetCurrentCellNoActivate(ByVal rowIndex As Integer, ByVal colIndex As Integer)
            Me.RowIndex = rowIndex : Me.ColIndex = colIndex
        End Sub

        Public Sub Activate(ByVal rowIndex As Integer, ByVal colIndex As Integer)
            SetCurrentCellNoActivate(rowIndex, colIndex)
        End Sub

        Public Sub Deactivate(ByVal discardChanges As Boolean)
        End Sub

        Public Sub ResetCurrentCellWithoutDeactivate()
            SetCurrentCellNoActivate(-1, -1)
        End Sub
    End Class

End Namespace
