' Stand-in for Syncfusion's Windows Forms grid (Syncfusion.Windows.Forms.Grid): enums, cell ranges,
' range lists, cell styles and the event arguments of the grid.
Imports System.ComponentModel

Namespace Syncfusion.Windows.Forms.Grid

    ''' <summary>
    ''' Only None and Solid exist here; the library's border style enum also has dashed, dotted and
    ''' other line styles.
    ''' </summary>
    Public Enum GridBorderStyle
        None = 0
        Solid = 1
    End Enum

    Public Enum GridCellActivateAction
        None = 0
    End Enum

    <Flags()> Public Enum GridControllerOptions
        ClickCells = 1
    End Enum

    Public Enum GridDirectionType
        None = 0
    End Enum

    Public Enum GridFloatCellsMode
        None = 0
        OnDemandCalculation = 1
    End Enum

    Public Enum GridHorizontalAlignment
        Left = 0
        Center = 1
    End Enum

    Public Enum GridVerticalAlignment
        Top = 0
        Middle = 1
    End Enum

    ''' <summary>
    ''' Only empty, cell and table ranges exist here. The library also has whole-row and
    ''' whole-column range types, built by GridRangeInfo.Rows and GridRangeInfo.Cols, and this stub
    ''' has neither.
    ''' </summary>
    Public Enum GridRangeInfoType
        Empty = 0
        Cells = 1
        Table = 2
    End Enum

    ''' <summary>Any value other than None lets the user drag header borders.</summary>
    <Flags()> Public Enum GridResizeCellsBehavior
        None = 0
    End Enum

    Public Enum GridResizeCellsReason
        MouseMove = 1
    End Enum

    Public Enum GridScrollCurrentCellReason
        None = 0
    End Enum

    Public Enum GridScrollbarMode
        Disabled = 0
        Automatic = 1
    End Enum

    ''' <summary>
    ''' Only None and Any exist here. The library's selection flags also have separate members for
    ''' rows, columns, cells, the table and multiple selection.
    ''' </summary>
    <Flags()> Public Enum GridSelectionFlags
        None = 0
        Any = 255
    End Enum

    Public Enum GridShowCurrentCellBorder
        GrayWhenLostFocus = 1
    End Enum

    ''' <summary>
    ''' A rectangular block of cells (inclusive bounds; row/column 0 are the headers), the whole
    ''' table, or the empty range.
    ''' </summary>
    Public Class GridRangeInfo
        Public ReadOnly Property Top As Integer
        Public ReadOnly Property Left As Integer
        Public ReadOnly Property Bottom As Integer
        Public ReadOnly Property Right As Integer
        Public ReadOnly Property RangeType As GridRangeInfoType

        Public Sub New()
            RangeType = GridRangeInfoType.Empty
        End Sub

        Private Sub New(ByVal t As Integer, ByVal l As Integer, ByVal b As Integer, ByVal r As Integer, ByVal iType As GridRangeInfoType)
            Top = Math.Min(t, b) : Bottom = Math.Max(t, b)
            Left = Math.Min(l, r) : Right = Math.Max(l, r)
            RangeType = iType
        End Sub

        Public Shared Function Cells(ByVal top As Integer, ByVal left As Integer, ByVal bottom As Integer, ByVal right As Integer) As GridRangeInfo
            Return New GridRangeInfo(top, left, bottom, right, GridRangeInfoType.Cells)
        End Function

        ''' <summary>
        ''' Table takes the row and column counts and stores them as the bounds, and it is Friend
        ''' here. The library's GridRangeInfo.Table() is public and takes no arguments.
        ''' </summary>
        Friend Shared Function Table(ByVal rowCount As Integer, ByVal colCount As Integer) As GridRangeInfo
            Return New GridRangeInfo(0, 0, rowCount, colCount, GridRangeInfoType.Table)
        End Function

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return RangeType = GridRangeInfoType.Empty
            End Get
        End Property

        Public ReadOnly Property IsTable As Boolean
            Get
                Return RangeType = GridRangeInfoType.Table
            End Get
        End Property

        Public ReadOnly Property Width As Integer
            Get
                Return If(IsEmpty, 0, Right - Left + 1)
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return If(IsEmpty, 0, Bottom - Top + 1)
            End Get
        End Property

        ''' <summary>A key that is equal for equal ranges, e.g. "R1C2:R3C4".</summary>
        Public ReadOnly Property Info As String
            Get
                If IsEmpty Then Return "Empty"
                If IsTable Then Return "Table"
                Return "R" & Top & "C" & Left & ":R" & Bottom & "C" & Right
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Info
        End Function

        Friend Function Contains(ByVal row As Integer, ByVal col As Integer) As Boolean
            Return IsTable OrElse (Not IsEmpty AndAlso row >= Top AndAlso row <= Bottom AndAlso col >= Left AndAlso col <= Right)
        End Function

        Friend Function Intersects(ByVal other As GridRangeInfo) As Boolean
            Return Not IsEmpty AndAlso Not other.IsEmpty AndAlso other.Left <= Right AndAlso other.Right >= Left AndAlso other.Top <= Bottom AndAlso other.Bottom >= Top
        End Function
    End Class

    ''' <summary>A list of ranges; reports every change to its owner.</summary>
    Public Class GridRangeInfoList
        Inherits CollectionBase
        Friend Changed As Action

        Public Function Add(ByVal range As GridRangeInfo) As Integer
            Return List.Add(range)
        End Function

        Default Public ReadOnly Property Item(ByVal index As Integer) As GridRangeInfo
            Get
                Return CType(List(index), GridRangeInfo)
            End Get
        End Property

        Friend Sub Remove(ByVal range As GridRangeInfo)
            List.Remove(range)
        End Sub

        Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
            If Changed IsNot Nothing Then Changed()
        End Sub

        Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
            If Changed IsNot Nothing Then Changed()
        End Sub

        Protected Overrides Sub OnClearComplete()
            If Changed IsNot Nothing Then Changed()
        End Sub
    End Class

    Public Class GridBorder
        Friend ReadOnly Style As GridBorderStyle
        Public Sub New(ByVal style As GridBorderStyle)
            Me.Style = style
        End Sub
    End Class

    Public Class GridBordersInfo
        Public Property Top As GridBorder
        Public Property Left As GridBorder
        Public Property Right As GridBorder
        Public Property Bottom As GridBorder
    End Class

    ''' <summary>Space between a cell's edge and its content (the push button of a button cell).</summary>
    Public Class GridMarginsInfo
        Public Property Top As Integer
        Public Property Left As Integer
        Public Property Right As Integer
        Public Property Bottom As Integer
    End Class

    Public Class GridFontInfo
        Public Property Facename As String = ""
        Public Property Size As Single
        Public Property FontStyle As FontStyle

        Public Property Bold As Boolean
            Get
                Return (FontStyle And FontStyle.Bold) <> 0
            End Get
            Set(ByVal value As Boolean)
                FontStyle = If(value, FontStyle Or FontStyle.Bold, FontStyle And Not FontStyle.Bold)
            End Set
        End Property

        ''' <summary>The font to draw with; unset parts come from iBase.</summary>
        Friend Function Create(ByVal iBase As Font) As Font
            Return New Font(If(Facename = "", iBase.FontFamily.Name, Facename), If(Size > 0, Size, iBase.Size), FontStyle)
        End Function
    End Class

    ''' <summary>
    ''' The style of one cell. Styles handed out by a grid are live: changes are shown by the grid
    ''' (at once, or at EndUpdate of the grid or of the style).
    ''' </summary>
    Public Class GridStyleInfo
        Inherits Syncfusion.Styles.StyleInfoBase

        Friend Model As GridModel
        Friend Row, Col As Integer
        Private mUpdate As Integer
        Private mPending As Boolean?
        Private mText As String = ""
        Private mCellType As String = "TextBox"
        Private mControl As Control
        Private mDescription As String = ""
        Private mInterior As Syncfusion.Drawing.BrushInfo
        Private mTextColor As Color = Color.Empty
        Private mHAlign As GridHorizontalAlignment
        Private mVAlign As GridVerticalAlignment

        Public Sub New()
        End Sub

        Public Property Enabled As Boolean = True
        Public Property [ReadOnly] As Boolean
        Public Property Tag As Object
        Public Property BaseStyle As String
        Public Property ImageList As ImageList
        Public ReadOnly Property Font As New GridFontInfo
        Public ReadOnly Property Borders As New GridBordersInfo
        Public ReadOnly Property BorderMargins As New GridMarginsInfo

        Public Property Text As String
            Get
                Return mText
            End Get
            Set(ByVal value As String)
                mText = If(value, "") : Changed(False)
            End Set
        End Property

        Public Property CellType As String
            Get
                Return mCellType
            End Get
            Set(ByVal value As String)
                mCellType = value : Changed(True)
            End Set
        End Property

        ''' <summary>The control shown by a cell of type "Control".</summary>
        Public Property Control As Control
            Get
                Return mControl
            End Get
            Set(ByVal value As Control)
                mControl = value : Changed(True)
            End Set
        End Property

        ''' <summary>The caption of a "PushButton" cell.</summary>
        Public Property Description As String
            Get
                Return mDescription
            End Get
            Set(ByVal value As String)
                mDescription = If(value, "") : Changed(False)
            End Set
        End Property

        Public Property Interior As Syncfusion.Drawing.BrushInfo
            Get
                Return mInterior
            End Get
            Set(ByVal value As Syncfusion.Drawing.BrushInfo)
                mInterior = value : Changed(False)
            End Set
        End Property

        ''' <summary>A solid Interior.</summary>
        Public Property BackColor As Color
            Get
                Return If(mInterior Is Nothing, Color.Empty, mInterior.BackColor)
            End Get
            Set(ByVal value As Color)
                Interior = New Syncfusion.Drawing.BrushInfo(value)
            End Set
        End Property

        Public Property TextColor As Color
            Get
                Return mTextColor
            End Get
            Set(ByVal value As Color)
                mTextColor = value : Changed(False)
            End Set
        End Property

        Public Property HorizontalAlignment As GridHorizontalAlignment
            Get
                Return mHAlign
            End Get
            Set(ByVal value As GridHorizontalAlignment)
                mHAlign = value : Changed(False)
            End Set
        End Property

        Public Property VerticalAlignment As GridVerticalAlignment
            Get
                Return mVAlign
            End Get
            Set(ByVal value As GridVerticalAlignment)
                mVAlign = value : Changed(False)
            End Set
        End Property

        ''' <summary>Holds back change notices until EndUpdate.</summary>
        Public Sub BeginUpdate()
            mUpdate += 1
        End Sub

        Public Sub EndUpdate()
            mUpdate = Math.Max(0, mUpdate - 1)
            If mUpdate = 0 AndAlso mPending.HasValue Then
                Dim lLayout As Boolean = mPending.Value
                mPending = Nothing
                Changed(lLayout)
            End If
        End Sub

        Private Sub Changed(ByVal iLayout As Boolean)
            If mUpdate > 0 Then
                mPending = iLayout OrElse mPending.GetValueOrDefault()
            ElseIf Model IsNot Nothing Then
                Model.Notify(iLayout)
            End If
        End Sub
    End Class

    ''' <summary>A named style of the designer's base-style map (only keeps the settings).</summary>
    Public Class GridBaseStyle
        Public Property Name As String
        Public ReadOnly Property StyleInfo As New GridStyleInfo
    End Class

    ''' <summary>One entry of GridControl.ColWidthEntries.</summary>
    Public Class GridColWidth
        Public ReadOnly Property Width As Integer
        Friend Sub New(ByVal iWidth As Integer)
            Width = iWidth
        End Sub
    End Class

    ''' <summary>The grid's text editing control (this grid never edits in place).</summary>
    Public Class GridTextBoxControl
        Inherits Control
    End Class

    Public Class GridCellCancelEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Property RowIndex As Integer
        Public ReadOnly Property ColIndex As Integer
        Public Sub New(ByVal rowIndex As Integer, ByVal colIndex As Integer)
            Me.RowIndex = rowIndex : Me.ColIndex = colIndex
        End Sub
    End Class

    Public Class GridCellButtonClickedEventArgs
        Inherits GridCellCancelEventArgs
        Public Sub New(ByVal rowIndex As Integer, ByVal colIndex As Integer)
            MyBase.New(rowIndex, colIndex)
        End Sub
    End Class

    Public Class GridCellClickEventArgs
        Inherits EventArgs
        Public ReadOnly Property RowIndex As Integer
        Public ReadOnly Property ColIndex As Integer
        Public Sub New(ByVal rowIndex As Integer, ByVal colIndex As Integer)
            Me.RowIndex = rowIndex : Me.ColIndex = colIndex
        End Sub
    End Class

    Public Class GridCellMouseEventArgs
        Inherits EventArgs
        Public ReadOnly Property RowIndex As Integer
        Public ReadOnly Property ColIndex As Integer
        Public Sub New(ByVal rowIndex As Integer, ByVal colIndex As Integer)
            Me.RowIndex = rowIndex : Me.ColIndex = colIndex
        End Sub
    End Class

    Public Class GridResizingColumnsEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Property Columns As GridRangeInfo
        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Reason As GridResizeCellsReason
        Public Sub New(ByVal columns As GridRangeInfo, ByVal width As Integer, ByVal reason As GridResizeCellsReason)
            Me.Columns = columns : Me.Width = width : Me.Reason = reason
        End Sub
    End Class

    Public Class GridResizingRowsEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Property Rows As GridRangeInfo
        Public ReadOnly Property Height As Integer
        Public ReadOnly Property Reason As GridResizeCellsReason
        Public Sub New(ByVal rows As GridRangeInfo, ByVal height As Integer, ByVal reason As GridResizeCellsReason)
            Me.Rows = rows : Me.Height = height : Me.Reason = reason
        End Sub
    End Class

    Public Class GridRowColSizeChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property From As Integer
        Public ReadOnly Property [To] As Integer
        Public Sub New(ByVal iFrom As Integer, ByVal iTo As Integer)
            From = iFrom : [To] = iTo
        End Sub
    End Class

    ''' <summary>Arguments of ColsHidden/RowsHidden (this grid never hides rows or columns itself).</summary>
    Public Class GridRowColHiddenEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' No constructor sets From and To, so here they always read 0. In the library these
        ''' arguments carry the indexes of the hidden rows or columns.
        ''' </summary>
        Public ReadOnly Property From As Integer
        Public ReadOnly Property [To] As Integer
    End Class

    Public Class GridRowColHidingEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>Arguments of LeftColChanging/TopRowChanging (this grid does not scroll by cells).</summary>
    Public Class GridRowColIndexChangingEventArgs
        Inherits CancelEventArgs
    End Class

    Public Class GridSelectionChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Range As GridRangeInfo
        Public Sub New(ByVal range As GridRangeInfo)
            Me.Range = range
        End Sub
    End Class

End Namespace
