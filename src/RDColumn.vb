' Presents one vertical stripe of a grid block as a single editable element, built from the cells
' that share a column position across the block's rows. The column is not kept as a stored element
' of its own. Reads combine the per-cell values: formats are merged, heights are summed, and the
' width comes from the first cell. Writes push the same value down to every cell. Context-menu
' handlers for delete, insert, merge, set width and fit-to-page all follow the same order: save
' and raise SuppressEvents, change the rows, clear the undo stack, then rebuild the merge data of
' each distinct row pattern and fire a redraw.
Option Explicit On
Option Strict On

Imports System.Xml
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.ReportDesigner.RDCommon



''' <summary>
''' A column element whose cells belong to their rows; this object only holds references to them
''' plus its position, and derives its block, parent and coordinates from its cells.
''' </summary>
Public Class RDColumn
    Inherits RDbElement

#Region "Variables"
    ''' <summary>
    ''' Column index inside each row. It is the source index when the column is moved and the anchor
    ''' when a column is inserted beside it; it changes only in the PositionInCollection setter.
    ''' </summary>
    Private pColPosition As Integer
    ''' <summary>
    ''' One cell per row. Code here treats Item(1) as the top cell and Item(Count) as the bottom
    ''' cell, while Width reads GetByIndex(0), so the order of entries matters.
    ''' </summary>
    Private pCells As New RDCells
#End Region

#Region "Constructors and Overloads"
    ''' <summary>
    ''' Leaves pCells empty until AddCell is called, so members that read Item(1), such as
    ''' GetCorrespondingBlock, Parent and setCoordinates, need at least one cell first.
    ''' </summary>
    Public Sub New(ByVal iColumn As Integer)
        MyBase.New()

        Try
            'as columns are not stored in the elements collection, they are never removed
            'therefore we have to do this at creation time
            Elements_Remove(pGuid)
        Catch ex As Exception
            ' A failing removal is only logged, so the column is still built and its position
            ' still set.
            dramevel.bi.et.common.appl.Log.Debug.Exception(ex)
        End Try

        pColPosition = iColumn

    End Sub

    ''' <summary>
    ''' Fills pCells by asking every row to contribute its cell at iColumn, then computes the
    ''' bounding box from those cells.
    ''' </summary>
    Public Sub New(ByVal iRows As RDRows, ByVal iColumn As Integer)
        MyBase.New()

        Try
            'as columns are not stored in the elements collection, they are never removed
            'therefore we have to do this at creation time
            Elements_Remove(pGuid)
        Catch ex As Exception
            dramevel.bi.et.common.appl.Log.Debug.Exception(ex)
        End Try

        pColPosition = iColumn

        Dim lRow As RDRow
        ' Cells are added in the order the rows are enumerated, and that order later decides which
        ' cell counts as the top or the bottom.
        For Each lRow In iRows.Values
            lRow.CollectCells(pCells, iColumn)
        Next

        ' The arguments are ignored by setCoordinates; it needs pCells to be non-empty, so iRows
        ' must supply at least one cell.
        Call setCoordinates(0, 0)

    End Sub
#End Region


#Region "Properties"

#Region "property: Format, OwnFormat"
    ''' <summary>
    ''' Merges the cells' formats into a new object in collection order; whenever the accumulated
    ''' result still lacks a cell style or a text style after a cell is added, that cell's style
    ''' object is assigned directly.
    ''' </summary>
    Overrides Property Format() As RDFormat
        Get
            Dim lResult As New RDFormat
            Dim lEntry As DictionaryEntry
            For Each lEntry In GetChildCollection
                Dim lRDC As RDCell = cRDCell(lEntry.Value)
                Dim lFormatTemp As RDFormat = lRDC.Format
                lResult.AddFormat(lFormatTemp)
                If Not lResult.HasCellStyle Then
                    lResult.CellStyle = lFormatTemp.CellStyle
                End If
                If Not lResult.HasTextStyle Then
                    lResult.TextStyle = lFormatTemp.TextStyle
                End If
            Next lEntry
            'for the owner in the RDColumn object is technically not defined
            'resulting format object was created the previous step - the owner has to be existing to avoid later null pointer exceptions
            lResult.OwnerElement = Nothing
            Return lResult
        End Get
        Set(ByVal Value As RDFormat)
            'changes the formatting of the colum cells! what about the current format object?
            Dim lEntry As DictionaryEntry
            ' The same Value reference is handed to every cell's Format setter, so a column-wide
            ' format change reaches each row's cell.
            For Each lEntry In GetChildCollection
                Dim lRDC As RDCell = cRDCell(lEntry.Value)
                lRDC.Format = Value
            Next lEntry
        End Set
    End Property

    ''' <summary>
    ''' Same merge as Format, but over each cell's toolbar format, so toolbar state reflects the
    ''' whole column.
    ''' </summary>
    Public Overrides ReadOnly Property FormatForToolbarCommands() As RDFormat
        Get
            Dim lResult As New RDFormat
            Dim lEntry As DictionaryEntry
            For Each lEntry In GetChildCollection
                Dim lRDC As RDCell = cRDCell(lEntry.Value)
                Dim lFormatTemp As RDFormat = lRDC.FormatForToolbarCommands
                lResult.AddFormat(lFormatTemp)
                If Not lResult.HasCellStyle Then
                    lResult.CellStyle = lFormatTemp.CellStyle
                End If
                If Not lResult.HasTextStyle Then
                    lResult.TextStyle = lFormatTemp.TextStyle
                End If
            Next lEntry
            'for the owner in the RDColumn object is technically not defined
            'resulting format object was created the previous step - the owner has to be existing to avoid later null pointer exceptions
            lResult.OwnerElement = Nothing
            Return lResult
        End Get
    End Property

    ''' <summary>
    ''' Same merge pattern over the cells' master formats, except that missing styles are filled
    ''' with clones rather than the cells' own style objects, and the result is owned by this
    ''' column.
    ''' </summary>
    Public Overrides ReadOnly Property MasterFormat() As RDFormat
        Get
            Dim lResult As New RDFormat
            Dim lEntry As DictionaryEntry
            For Each lEntry In GetChildCollection
                Dim lRDC As RDCell = cRDCell(lEntry.Value)
                Dim lFormatTemp As RDFormat = lRDC.MasterFormat
                lResult.AddFormat(lFormatTemp)
                If Not lResult.HasCellStyle Then
                    lResult.CellStyle = lFormatTemp.CellStyle.Clone(False)
                End If
                If Not lResult.HasTextStyle Then
                    lResult.TextStyle = lFormatTemp.TextStyle.Clone()
                End If
                lResult.AddFormat(cRDCell(lEntry.Value).MasterFormat)
            Next lEntry
            lResult.OwnerElement = Me
            ' The events are hooked after OwnerElement is set, so the format knows which element
            ' it belongs to when its handlers run.
            Call AddEventsToFormat(lResult)

            'lResult should be full, because it is based on the master format
            If Not lResult.HasCellStyle Then Log.Debug.Fail("not allowed. the format has to be full")
            ' Master formats are expected to carry both styles, so a gap here is reported as a
            ' debug failure rather than filled in.
            If Not lResult.HasTextStyle Then Log.Debug.Fail("not allowed. the format has to be full")

            Return lResult
        End Get
    End Property

    ''' <summary>
    ''' The getter always returns a fresh, ownerless, empty format; the setter reports a debug
    ''' failure and still writes Value to every cell's OwnFormat.
    ''' </summary>
    Public Overrides Property OwnFormat() As RDFormat
        Get
            Return New RDFormat(Nothing)
        End Get
        Set(ByVal Value As RDFormat)

            Log.Debug.Fail("who uses this function")

            Dim lEntry As DictionaryEntry
            For Each lEntry In GetChildCollection
                Dim lRDC As RDCell = cRDCell(lEntry.Value)
                lRDC.OwnFormat = Value
            Next lEntry


        End Set
    End Property

    ''' <summary>
    ''' Merges the cells' merged formats the same way as MasterFormat, cloning the first styles
    ''' found, and owns the result.
    ''' </summary>
    Public Overrides ReadOnly Property MergedFormat() As RDFormat
        Get
            Dim lResult As New RDFormat
            Dim lEntry As DictionaryEntry
            For Each lEntry In GetChildCollection
                Dim lRDC As RDCell = cRDCell(lEntry.Value)
                Dim lFormatTemp As RDFormat = lRDC.MergedFormat
                lResult.AddFormat(lFormatTemp)
                If Not lResult.HasCellStyle Then
                    lResult.CellStyle = lFormatTemp.CellStyle.Clone(False)
                End If
                If Not lResult.HasTextStyle Then
                    lResult.TextStyle = lFormatTemp.TextStyle.Clone()
                End If
            Next lEntry
            lResult.OwnerElement = Me
            Call AddEventsToFormat(lResult)

            'lResult should be full, because it is based on the master format
            If Not lResult.HasCellStyle Then Log.Debug.Fail("not allowed. the format has to be full")
            If Not lResult.HasTextStyle Then Log.Debug.Fail("not allowed. the format has to be full")
            Return lResult
        End Get
    End Property
#End Region

#Region "ApplyOuterBorders / Internal Borders"
    ''' <summary>
    ''' Outer borders of a column: every cell touches the left and right edges, but only the first
    ''' cell touches the top and only the last touches the bottom. For example, with 4 cells a Top
    ''' call changes Item(1) and a Bottom call changes Item(4).
    ''' </summary>
    Public Overrides Sub ApplyOuterBorders(ByVal iBorderType As eBorderOrientation, _
                                            ByVal lStyle As RDCellstyle.eBorderStyle, _
                                            ByVal lWidth As Integer, _
                                            ByVal lColor As System.Drawing.Color, _
                                            ByVal lPadding As Integer, _
                                            Optional ByVal lUserDefinedBorderStyle As Boolean = True, _
                                            Optional ByVal lUserDefinedBorderWidth As Boolean = True, _
                                            Optional ByVal lUserDefinedBorderColor As Boolean = True, _
                                            Optional ByVal lUserDefinedPadding As Boolean = True)

        With pCells
            Select Case iBorderType
                Case eBorderOrientation.Left
                    Dim lRDC As RDCell
                    For Each lRDC In .Values
                        lRDC.Format.CellStyle.DefineBorder(eBorderOrientation.Left, _
                                                           lStyle, _
                                                           lWidth, _
                                                           lColor, _
                                                           lPadding, _
                                                           lUserDefinedBorderStyle, _
                                                           lUserDefinedBorderWidth, _
                                                           lUserDefinedBorderColor, _
                                                           lUserDefinedPadding)
                    Next lRDC
                Case eBorderOrientation.Right
                    Dim lRDC As RDCell
                    For Each lRDC In .Values
                        lRDC.Format.CellStyle.DefineBorder(eBorderOrientation.Right, _
                                                           lStyle, _
                                                           lWidth, _
                                                           lColor, _
                                                           lPadding, _
                                                           lUserDefinedBorderStyle, _
                                                           lUserDefinedBorderWidth, _
                                                           lUserDefinedBorderColor, _
                                                           lUserDefinedPadding)
                    Next lRDC
                Case eBorderOrientation.Top
                    ' On an empty column, Top and Bottom are skipped here and the Left and Right
                    ' loops run zero times, so nothing changes.
                    If .Count > 0 Then
                        cRDCell(.Item(1)).Format.CellStyle.DefineBorder(eBorderOrientation.Top, _
                                                                        lStyle, _
                                                                        lWidth, _
                                                                        lColor, _
                                                                        lPadding, _
                                                                        lUserDefinedBorderStyle, _
                                                                        lUserDefinedBorderWidth, _
                                                                        lUserDefinedBorderColor, _
                                                                        lUserDefinedPadding)
                    End If
                Case eBorderOrientation.Bottom
                    If .Count > 0 Then
                        cRDCell(.Item(.Count)).Format.CellStyle.DefineBorder(eBorderOrientation.Bottom, _
                                                                            lStyle, _
                                                                            lWidth, _
                                                                            lColor, _
                                                                            lPadding, _
                                                                            lUserDefinedBorderStyle, _
                                                                            lUserDefinedBorderWidth, _
                                                                            lUserDefinedBorderColor, _
                                                                            lUserDefinedPadding)
                    End If


                ' None and All both draw all four sides by recursing once per orientation with the
                ' same parameters.
                Case eBorderOrientation.None, eBorderOrientation.All
                    Call ApplyOuterBorders(eBorderOrientation.Top, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                    Call ApplyOuterBorders(eBorderOrientation.Bottom, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                    Call ApplyOuterBorders(eBorderOrientation.Left, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                    Call ApplyOuterBorders(eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)

                Case Else
                    ' Any other orientation is only logged and nothing is drawn.
                    Log.Trace.Fail("NI")
            End Select
        End With

    End Sub

    ''' <summary>
    ''' Internal borders are the horizontal lines between stacked cells; the outer top and bottom
    ''' edges are left untouched.
    ''' </summary>
    Public Overrides Sub ApplyInternalBorders(ByVal iBorderType As eBorderOrientation, _
                                         ByVal lStyle As RDCellstyle.eBorderStyle, _
                                         ByVal lWidth As Integer, _
                                         ByVal lColor As System.Drawing.Color, _
                                         ByVal lPadding As Integer, _
                                         Optional ByVal lUserDefinedBorderStyle As Boolean = True, _
                                         Optional ByVal lUserDefinedBorderWidth As Boolean = True, _
                                         Optional ByVal lUserDefinedBorderColor As Boolean = True, _
                                         Optional ByVal lUserDefinedPadding As Boolean = True)

        With pCells
            Select Case iBorderType
                Case eBorderOrientation.Top
                    Dim i As Integer
                    ' Starts at 2 so the first cell's top edge stays an outer border. With 3
                    ' cells, cells 2 and 3 get a top border; with 0 or 1 cells the loop does
                    ' nothing.
                    For i = 2 To .Count
                        'bottom of the top row
                        cRDCell(.Item(i)).Format.CellStyle.DefineBorder(eBorderOrientation.Top, _
                                                                        lStyle, _
                                                                        lWidth, _
                                                                        lColor, _
                                                                        lPadding, _
                                                                        lUserDefinedBorderStyle, _
                                                                        lUserDefinedBorderWidth, _
                                                                        lUserDefinedBorderColor, _
                                                                        lUserDefinedPadding)
                    Next i
                Case eBorderOrientation.Bottom
                    Dim i As Integer
                    ' Stops at Count-1 so the last cell's bottom edge stays an outer border. With
                    ' 3 cells, cells 1 and 2 get a bottom border.
                    For i = 1 To .Count - 1
                        'bottom of the top row
                        cRDCell(.Item(i)).Format.CellStyle.DefineBorder(eBorderOrientation.Bottom, _
                                                                        lStyle, _
                                                                        lWidth, _
                                                                        lColor, _
                                                                        lPadding, _
                                                                        lUserDefinedBorderStyle, _
                                                                        lUserDefinedBorderWidth, _
                                                                        lUserDefinedBorderColor, _
                                                                        lUserDefinedPadding)
                    Next i

                Case Else
                    ' Vertical orientations land here and are only logged, matching
                    ' HasVerticalInternalBorders returning False.
                    Log.Trace.Fail("NI")
            End Select
        End With

    End Sub

   
#End Region

#Region "Height, Width"
    ''' <summary>
    ''' Height is the sum of the cell heights; for example, cells of 20, 20 and 30 give 70, and an
    ''' empty column gives 0. Setting it is not supported and is only logged.
    ''' </summary>
    Public Overrides Property Height() As Integer
        Get
            Dim lHeight As Integer = 0
            Dim lRDC As RDCell
            For Each lRDC In pCells.Values
                lHeight += lRDC.Height
            Next lRDC
            Return lHeight
        End Get
        Set(ByVal Value As Integer)
            Log.Debug.Fail("not applicable")
        End Set
    End Property

    ''' <summary>The undo command of a width change of this column (undone through Width).</summary>
    Friend Function SetWidthCommand(ByVal iNewWidth As Integer) As RDCommandObject
        ' Width is read at this moment, so call this before the width is changed; the old and new
        ' widths become the command's parameters.
        Return New RDCommandObject(Me, RDCommon.GetTextFromBW("405", "Width"), "set_Width", "set_Width", New RDCommand.SetColumnWidth(Width, iNewWidth).GetParams)
    End Function

    ''' <summary>
    ''' The Width setter writes the same value to every cell, so reading the first cell stands for
    ''' the whole column.
    ''' </summary>
    Public Overrides Property Width() As Integer
        Get
            If pCells.Count > 0 Then
                Return cRDCell(pCells.GetByIndex(0)).Width
            Else
                Log.Debug.Fail("no cells?")
                ' With no cells there is no width; -1 is returned after the debug failure.
                Return -1
            End If
        End Get
        Set(ByVal Value As Integer)
            Dim lCell As RDCell
            For Each lCell In pCells.Values
                lCell.Width = Value
            Next
        End Set
    End Property
#End Region

    Public Overrides Property DisplayString() As String
        Get
            ' The label is fixed and does not depend on position or content.
            Return "Column"
        End Get
        Set(ByVal Value As String)
            Log.Debug.Fail("NIY")
        End Set
    End Property

    ''' <summary>
    ''' Upper bound of the column position: the number of cells in the block's first row, paired
    ''' with Minimum.
    ''' </summary>
    Public Overrides ReadOnly Property Maximum() As Integer
        Get
            Try
                ' Any exception, for example from a block with no rows, is logged rather than
                ' rethrown.
                Return cRDRow(GetCorrespondingBlock.GetRows(1)).getCells.Count
            Catch ex As Exception
                'cop out
                dramevel.bi.et.common.appl.Log.Debug.Exception(ex)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Minimum() As Integer
        Get
            ' Column positions start at 1.
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property getDetailType() As String
        'NIY
        Get
            Log.Debug.Fail("NIY")
            Return Nothing
        End Get
    End Property


    Public Overrides ReadOnly Property GetRows() As RDRows
        'NIY
        Get
            Log.Debug.Fail("NIY")
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property GetSerializedNode() As System.Xml.XmlElement
        'NIY
        Get
            Log.Debug.Fail("NIY")
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property GetTreenode() As Syncfusion.Windows.Forms.Tools.TreeNodeAdv
        'NIY
        Get
            Log.Debug.Fail("NIY")
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property GetTypeofMe() As System.Type
        Get
            Return GetType(RDColumn)
        End Get
    End Property

    ''' <summary>
    ''' Moving a column asks each cell's row to move its child from the old to the new index. For
    ''' example, going from 2 to 4 calls MoveChild(2, 4) on every row.
    ''' </summary>
    Public Overrides Property PositionInCollection() As Integer
        Get
            Return pColPosition
        End Get
        Set(ByVal Value As Integer)
            Dim lCell As RDCell
            For Each lCell In pCells.Values
                cRDRow(lCell.Parent).MoveChild(pColPosition, Value)
            Next lCell
            ' Stored only after the loop, because the loop still needs the old index in
            ' pColPosition.
            pColPosition = Value
        End Set
    End Property


    Public Overrides ReadOnly Property SectionType() As String
        Get
            Log.Debug.Fail("NIY")
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns the cell collection itself, so the format and component loops in this class walk the
    ''' cells; enumeration yields DictionaryEntry items with the cell in Value.
    ''' </summary>
    Public Overrides ReadOnly Property GetChildCollection() As IRD_Elements
        Get
            Return pCells
        End Get
    End Property

    ''' <summary>
    ''' A column has no name: the getter always returns Nothing and the setter discards the value.
    ''' </summary>
    Public Overrides Property Name() As String
        Get
            Return Nothing
        End Get
        Set(ByVal Value As String)
            'ignore
        End Set
    End Property

    Public Overrides Property Parent() As IRD_Element
        Get
            ' The parent is not stored but derived from the first cell's block.
            Return GetCorrespondingBlock
        End Get
        Set(ByVal Value As IRD_Element)
            Log.Debug.Fail("NIY")
        End Set
    End Property

    Public Overrides ReadOnly Property DataProviderId() As Integer
        Get
            ' Columns do not belong to a data provider; -1 is returned.
            Return -1
        End Get
    End Property


    ''' <summary>
    ''' Taken from the first cell, so this needs a non-empty pCells; many handlers below depend on
    ''' it.
    ''' </summary>
    Public Overrides ReadOnly Property GetCorrespondingBlock() As RDBlock
        Get
            Return cRDCell(pCells.Item(1)).GetCorrespondingBlock
        End Get
    End Property


    ''' <summary>
    ''' Returns the live collection, so changes made through it change this column.
    ''' </summary>
    Public ReadOnly Property getCells() As RDCells
        Get
            Return pCells
        End Get
    End Property

    ''' <summary>
    ''' Appends without checking position or duplicates and does not recompute coordinates.
    ''' </summary>
    Public Sub AddCell(ByVal lCell As RDCell)
        pCells.Add(lCell)
    End Sub

#Region "Property Checks"
    Public Overrides ReadOnly Property CanFormat() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanBorder() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanCopy() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Only a selection can be pasted onto a column; any other element type is refused.
    ''' </summary>
    Public Overrides ReadOnly Property CanPasteInto(ByVal iElement As IRD_Element) As Boolean
        Get
            If TypeOf iElement Is RDSelection Then Return True
            Return False 'no pasting INTO!!
        End Get
    End Property

    Public Overrides ReadOnly Property CanDelete() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanInsert() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Stacked cells have horizontal lines between them, while a single column has no vertical
    ''' ones.
    ''' </summary>
    Public Overrides ReadOnly Property HasHorizontalInternalBorders() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasVerticalInternalBorders() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True when any cell has components; OrElse stops asking further cells once a true is found,
    ''' though the loop itself continues.
    ''' </summary>
    Public Overrides ReadOnly Property HasComponents() As Boolean
        Get
            Dim lResult As Boolean
            Dim lEntry As DictionaryEntry
            For Each lEntry In GetChildCollection
                lResult = lResult OrElse cRDbElement(lEntry.Value).HasComponents
            Next lEntry
            Return lResult
        End Get
    End Property

    ''' <summary>
    ''' Same test for merged cells, but it leaves the loop at the first true.
    ''' </summary>
    Public Overrides ReadOnly Property HasMergedCells() As Boolean
        Get
            Dim lResult As Boolean
            Dim lEntry As DictionaryEntry
            For Each lEntry In GetChildCollection
                lResult = lResult OrElse cRDbElement(lEntry.Value).HasMergedCells
                If lResult = True Then Exit For
            Next lEntry
            Return lResult
        End Get
    End Property
#End Region

    Public Overrides Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As System.Xml.XmlElement)
        'NIY
        Log.Debug.Fail("NIY")
    End Sub

    Public Overrides Sub Deserialize(ByVal iNode As System.Xml.XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement)
        'NIY
        Log.Debug.Fail("NIY")
    End Sub

    ''' <summary>
    ''' Builds the popup in a fixed order: copy/paste, debug-only properties and width items, merge
    ''' if possible, insert items, fit width, delete items, then the format items taken from a
    ''' generated format menu.
    ''' </summary>
    Friend Overrides Sub CreateContextMenu()
        pContextMenu = New Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu()
        pContextMenu.ParentBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem("")
        Call AddCopyPasteMenu()

        Dim lItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem

        If DebugMode Then
            Dim l As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem = GetElementPropertiesItem()
            pContextMenu.ParentBarItem.Items.Add(l)

            lItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lItem.Text = GetTextFromBW("405", "Width") & "..."
            AddHandler lItem.Click, AddressOf ContextMenu_SetWidth
            pContextMenu.ParentBarItem.Items.Add(lItem)

            pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))
        End If

        'MergeCommand
        If CanMerge Then
            lItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lItem.Text = GetTextFromBW("266", "Merge Cells")
            lItem.ImageList = GlobalImageList
            lItem.ImageIndex = 181
            AddHandler lItem.Click, AddressOf Me.MergeColumn
            pContextMenu.ParentBarItem.Items.Add(lItem)
            pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))
        End If

        'Insert Menu
        Dim lMenuInsertColumn As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
        lMenuInsertColumn = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem

        ' In debug mode the insert commands sit in a submenu with left and right variants;
        ' otherwise only the multi-column dialog item is shown, at top level.
        If DebugMode Then
            lMenuInsertColumn.Text = GetTextFromBW("250", "Insert") 'Insert
            pContextMenu.ParentBarItem.Items.Add(lMenuInsertColumn)

            lItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lItem.Text = GetTextFromBW("006", "Insert Column") & " " & GetTextFromBW("039", "(left)") 'Column (left)
            AddHandler lItem.Click, AddressOf Me.InsertColumnLeft
            lMenuInsertColumn.Items.Add(lItem)

            lItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lItem.Text = GetTextFromBW("006", "Insert Column") & " " & GetTextFromBW("040", "(right)") 'Column (right)
            AddHandler lItem.Click, AddressOf Me.InsertColumnRight
            lMenuInsertColumn.Items.Add(lItem)
        End If

        lItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        lItem.Text = GetTextFromBW("228", "Insert Columns") & " ..."
        AddHandler lItem.Click, AddressOf Me.InsertColumns
        If DebugMode Then
            lMenuInsertColumn.Items.Add(lItem)
        Else
            'no submenu L/R - put to top level
            pContextMenu.ParentBarItem.Items.Add(lItem)
        End If
        'fatcolumnwidth
        lItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        lItem.Text = GetTextFromBW("800", "Fit Width to Page")
        AddHandler lItem.Click, AddressOf ContextMenu_FitWidthToPageMargins
        pContextMenu.ParentBarItem.Items.Add(lItem)
        pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))


        lItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        lItem.Text = GetTextFromBW("008", "Delete Column")
        lItem.ImageList = GlobalImageList
        lItem.ImageIndex = 10
        AddHandler lItem.Click, AddressOf ContextMenuDeleteColumn
        pContextMenu.ParentBarItem.Items.Add(lItem)

        lItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        lItem.Text = GetTextFromBW("456", "Delete Contents") & "..."
        AddHandler lItem.Click, AddressOf ContextMenuDeleteContent_Event
        pContextMenu.ParentBarItem.Items.Add(lItem)

        pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))

        'use ALL, but remove border features
        Dim lFormat As RDFormat = ToolbarFormat(True)
        Dim lCanStyleText As Boolean = True
        ' Text styling is offered only when some cell has components.
        If Me.HasComponents = False Then lCanStyleText = False
        lFormat.CanEditTextStyle = lCanStyleText

        Dim lMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu

        If Not lFormat Is Nothing Then
            lMenu = lFormat.CreateFormatContextMenu(True, lCanStyleText, True)
            ' Moves every item from the generated menu into this one; index 0 is taken each time
            ' because removing an item shifts the rest down, and the loop ends once the source is
            ' empty.
            Do Until lMenu.ParentBarItem.Items.Count = 0
                Dim lItemToRemove As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                lItemToRemove = lMenu.ParentBarItem.Items(0)
                lMenu.ParentBarItem.Items.Remove(lItemToRemove)
                pContextMenu.ParentBarItem.Items.Add(lItemToRemove)
            Loop
        Else
            'so what now? - currently show just the properties options
        End If

        If Trace.Recorder.RecordTrace Then
            ' The trace entry identifies the menu by the block's position and this column's left
            ' coordinate.
            Trace.Recorder.AddTraceListener(pContextMenu, "COLUMN", GetCorrespondingBlock.PositionInCollection.ToString, GetCoordinates.Left.ToString, "X")
        End If
    End Sub

    ''' <summary>
    ''' Deletes this column from every row of the block, or offers to delete the whole block when it
    ''' is the block's last column.
    ''' </summary>
    Sub ContextMenuDeleteColumn(ByVal sender As Object, ByVal e As System.EventArgs)

        'check if cells are master of a merge
        Dim lCell As RDCell
        For Each lCell In pCells.Values
            ' One merge master anywhere in the column blocks the whole deletion before any row is
            ' touched.
            If lCell.isMergedMaster Then
                Message.Info(GetTextFromBW("770", "Delete Column"), _
                             GetTextFromBW("767", "Action cannot be performed.") & vbCrLf & GetTextFromBW("768", "Area contains merged cells.")) 'Action cannot be performed. Area contains merged cells.
                Exit Sub
            End If
        Next lCell

        'this is a Column deletion - if the last "stripe" is chosen, ask for deletion of the block

        If GetCorrespondingBlock.GetColumns.Count = 1 Then
            'this was the last column in the block
            Dim lMessage As String = GetTextFromBW("608", "This is the last Column in this Section.") & " " & GetTextFromBW("605", "Do you really want to delete this Section?") 'This is the last Column in this Section. Do you really want to delete this Section?
            ' On Yes the block is made the current selection first, because DeleteBlock acts on
            ' the selection.
            If Message.QuestionYesNo(GetTextFromBW("008", "Delete Column"), lMessage) = MsgBoxResult.Yes Then
                'select the block and delete it
                Controller.RDControl.MainDocument.CurrentSelection = New RDSelection(GetCorrespondingBlock)
                Controller.DeleteBlock(True)
            End If
        Else
            'decrease the number of columns in the rows
            Call OnStartProcessing()
            ' Progress reporting starts before the rows change and stops once all rows are done.
            Call OnCurrentOperationChanged(GetTextFromBW("008", "Delete Column"), 0) 'Delete Column

            'remove column
            Dim lOldSuppressEventsValue As Boolean
            ' The caller's SuppressEvents value is saved and restored, so this handler does not
            ' change it for later work.
            lOldSuppressEventsValue = SuppressEvents
            SuppressEvents = True
            For Each lCell In pCells.Values
                ' The row is taken from each cell's Parent, so every row loses exactly the cell
                ' that belongs to this column.
                Dim lRow As RDRow = CType(lCell.Parent, RDRow) 'caution: for iteration we take each row an each column. if in a row a cell is merged, then we remove all columns to the right. In case of a different sequence of calls of delete column we get a mix an bad event handling).
                'DeleteColumn will modify the CollOfCells thus we take positions from outside
                lRow.DeleteColumn(lCell.PositionInCollection)
            Next
            ' the rows that undo and redo put back have the old columns
            Call RDUndoFrameWork.Clear()
            ' Listeners are told about the cleared undo stack while events are still suppressed.
            Call OnUndoStackChanged()
            SuppressEvents = lOldSuppressEventsValue

            Call OnStopProcessing()

            Call OnClearSelection()
            ' The merge update and redraw run only when events were not already suppressed by the
            ' caller.
            If Not SuppressEvents Then

                Call OnElementChanged(RedrawMode.None, GetCorrespondingBlock)

                ' Several rows can share one row pattern; the ContainsValue check makes sure each
                ' pattern is updated only once.
                Dim lMergePatternToUpdate As New RDRowpatterns
                Dim lRows As RDRows = GetCorrespondingBlock.GetRows
                Dim lRow As RDRow
                For Each lRow In lRows.Values
                    If Not lMergePatternToUpdate.ContainsValue(lRow.GetRowPattern) Then
                        lMergePatternToUpdate.Add(lRow.GetRowPattern)
                    End If
                Next lRow

                Dim lLastSuppressEvents As Boolean
                lLastSuppressEvents = SuppressEvents
                SuppressEvents = True
                ' Merge information is rebuilt with events suppressed so the update does not fire
                ' per-cell changes.
                lMergePatternToUpdate.UpdateMergeInformation()
                SuppressEvents = lLastSuppressEvents
                ' One full redraw of grid, cells and outline follows, after the merge data is
                ' consistent.
                Call OnElementChanged(CType(RedrawMode.Grid + RedrawMode.Cells + RedrawMode.Outline, RedrawMode), GetCorrespondingBlock)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Inserts one column on the left of this one.
    ''' </summary>
    Private Sub InsertColumnLeft(ByVal sender As Object, ByVal e As System.EventArgs)
        Call InsertColumnLocal(RDReportCommon.InsertDirection.Left)
    End Sub

    ''' <summary>
    ''' Inserts one column on the right of this one.
    ''' </summary>
    Private Sub InsertColumnRight(ByVal sender As Object, ByVal e As System.EventArgs)
        Call InsertColumnLocal(RDReportCommon.InsertDirection.Right)
    End Sub

    ''' <summary>
    ''' Asks for a count and a direction, then inserts that many columns next to this one, with
    ''' events suppressed for the whole batch.
    ''' </summary>
    Private Sub InsertColumns(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            Using lFRMInsertRowsCols As New frmInsertRowsCols
                lFRMInsertRowsCols.InsertionType = frmInsertRowsCols.eInsertionType.Columns
                Dim lDialogResult As DialogResult = DialogResult.OK
                ' In unit test mode no dialog is shown: the form processes its values offline and
                ' the result stays OK.
                If Not Log.Trace.UnitTestsMode Then
                    lDialogResult = lFRMInsertRowsCols.ShowDialog(Controller.RDControl)
                Else
                    lFRMInsertRowsCols.ProcessOffline()
                End If

                If lDialogResult = DialogResult.OK Then
                    Dim lOldSuppressEventsValue As Boolean = SuppressEvents
                    SuppressEvents = True

                    ' These defaults are replaced by the dialog's values on the next lines.
                    Dim lNumberOfCols As Integer = 2
                    Dim lDirection As InsertDirection = InsertDirection.Below

                    lNumberOfCols = lFRMInsertRowsCols.NumberOfRowsCols
                    lDirection = lFRMInsertRowsCols.Direction
                    ' Only Left and Right make sense for columns; any other direction is reported
                    ' by the assertion.
                    Log.Trace.Assert(lDirection = InsertDirection.Left OrElse lDirection = InsertDirection.Right, "No information provided")

                    ' A count of 0 or less stops before any row is changed.
                    If lNumberOfCols <= 0 Then
                        Log.Debug.Fail("how possible?")
                        Exit Sub
                    End If

                    Call OnStartProcessing()
                    Dim i As Integer
                    ' Each pass inserts relative to pColPosition with the current Width, so N
                    ' passes add N columns of this width on the chosen side.
                    For i = 1 To lNumberOfCols Step 1
                        Call InsertColumn(lDirection)
                    Next i
                    Call OnStopProcessing()

                    Call OnClearSelection()
                    ' Restores the saved SuppressEvents value, then updates the merges and redraws
                    ' once for the whole batch.
                    Call UpdateMergesAndFireChange(lOldSuppressEventsValue)

                ElseIf lDialogResult = DialogResult.Cancel Then
                    'do nothing
                    Exit Sub
                Else
                    Log.Trace.Fail("NI")
                    Exit Sub
                End If
            End Using
        Catch ex As Exception
            ' Any failure in the dialog or the insertion is logged and not rethrown.
            Log.Trace.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a single column with a progress label, suppressing events while the rows change and
    ''' restoring them through UpdateMergesAndFireChange.
    ''' </summary>
    Private Sub InsertColumnLocal(ByVal iDirection As RDReportCommon.InsertDirection)
        Try
            Call OnStartProcessing()
            Call OnCurrentOperationChanged(GetTextFromBW("006", "Insert Column"), 0) 'Insert Column
            'prevent change message from within merge property functions
            Dim lOldSuppressEventsValue As Boolean
            lOldSuppressEventsValue = SuppressEvents
            SuppressEvents = True
            InsertColumn(iDirection)
            Call OnStopProcessing()
            Call OnClearSelection()
            Call UpdateMergesAndFireChange(lOldSuppressEventsValue)
        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every row of the block gets a new cell at pColPosition in the given direction, sized to this
    ''' column's current width so the new column matches it.
    ''' </summary>
    Private Sub InsertColumn(ByVal iDirection As RDReportCommon.InsertDirection)
        Dim lBlock As RDBlock = cRDCell(pCells(1)).GetCorrespondingBlock
        Dim lRDRow As RDRow
        For Each lRDRow In lBlock.GetRows.Values
            lRDRow.InsertColumn(pColPosition, iDirection, Width)
        Next
        ' the rows that undo and redo put back have the old columns
        Call RDUndoFrameWork.Clear()
        Call OnUndoStackChanged()
    End Sub

    ''' <summary>
    ''' Restores the caller's saved SuppressEvents value first, fires a plain change, then rebuilds
    ''' the merge data once per distinct row pattern and fires a full redraw; the parameter is
    ''' reused to hold the state around the merge update.
    ''' </summary>
    Private Sub UpdateMergesAndFireChange(ByVal lLastSuppressEvents As Boolean)
        SuppressEvents = lLastSuppressEvents
        Call OnElementChanged(RedrawMode.None, GetCorrespondingBlock)


        Dim lMergePatternToUpdate As New RDRowpatterns
        Dim lRows As RDRows = GetCorrespondingBlock.GetRows
        Dim lRow As RDRow
        For Each lRow In lRows.Values
            If Not lMergePatternToUpdate.ContainsValue(lRow.GetRowPattern) Then
                lMergePatternToUpdate.Add(lRow.GetRowPattern)
            End If
        Next lRow

        lLastSuppressEvents = SuppressEvents
        SuppressEvents = True
        ' The rebuild runs with events suppressed so that only the final redraw reaches listeners.
        lMergePatternToUpdate.UpdateMergeInformation()
        SuppressEvents = lLastSuppressEvents
        Call OnElementChanged(CType(RedrawMode.Grid + RedrawMode.Cells + RedrawMode.Outline, RedrawMode), GetCorrespondingBlock)
    End Sub

    ''' <summary>
    ''' Asks for a new width with the current width as the default; a non-integer or a value of 0 or
    ''' less shows a message and changes nothing.
    ''' </summary>
    Private Sub ContextMenu_SetWidth(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim lInput As String = Message.Input(GetTextFromBW("405", "Width"), GetTextFromBW("UT?", "Input new width (in pixels)"), CType(Width, String))
            Dim lValue As Integer = Height()
            Try
                ' Integer.Parse throws on empty or non-numeric text such as "12.5", which leads to
                ' the message below.
                lValue = Integer.Parse(lInput)
            Catch ex As Exception
                Message.Info(GetTextFromBW("405", "Width"), GetTextFromBW("UT?", "New value is incorrect. Integer value is required."))
                Exit Sub
            End Try

            If lValue <= 0 Then
                Message.Info(GetTextFromBW("405", "Width"), GetTextFromBW("UT?", "New value is incorrect. Value must be greater than 0."))
                Exit Sub
            End If

            ' Only a real change updates the cells and redraws. For example, with width 80, input
            ' "120" sets every cell to 120 and records YES, while input "80" records CANCEL and
            ' changes nothing.
            If Width <> lValue Then
                If Trace.Recorder.RecordTrace Then
                    Trace.Recorder.AddTraceInfo(CStr(lValue) & "\" & "YES")
                End If
                Width = lValue
                Call OnElementChanged(RedrawMode.Grid, GetCorrespondingBlock)
            Else
                If Trace.Recorder.RecordTrace Then
                    Trace.Recorder.AddTraceInfo(CStr(lValue) & "\" & "CANCEL")
                End If
            End If

        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try
    End Sub

    Private Sub ContextMenu_FitWidthToPageMargins(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Runs the fit logic below from the menu.
        Call FitWidthToPageMargins()
    End Sub

    Public Overrides Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As IRD_Element
        Log.Debug.Fail("NIY")
        Return Nothing
    End Function

    ''' <summary>
    ''' Top and left are ignored: the box starts at 0, takes its left from the first cell, and its
    ''' bottom and right from the last cell. For example, a first cell left of 100 and a last cell
    ''' with bottom 240 and right 180 give (0,100) to (240,180).
    ''' </summary>
    Public Overrides Sub setCoordinates(ByVal Top As Integer, ByVal left As Integer)

        pCoordinates.Top = 0
        pCoordinates.Left = cRDCell(pCells.Item(1)).GetCoordinates.Left

        pCoordinates.Bottom = cRDCell(pCells.Item(pCells.Count)).GetCoordinates.Bottom
        pCoordinates.Right = cRDCell(pCells.Item(pCells.Count)).GetCoordinates.Right
    End Sub

    Public Overrides ReadOnly Property ChangePosition() As Boolean
        Get
            Return True
        End Get
    End Property


    Public Overrides Sub SetPositionInCollection(ByVal iPosition As Integer)
        Log.Debug.Fail("NIY")
    End Sub

    ''' <summary>
    ''' Asks a range built from this column's coordinates, cells, width and height whether the cells
    ''' can be merged.
    ''' </summary>
    Public ReadOnly Property CanMerge() As Boolean
        Get
            Dim lRange As New RDRange(GetCoordinates, pCells, Width, Height)
            Return lRange.CanMerge
        End Get
    End Property

    ''' <summary>
    ''' Merges the whole column as one range, then redraws grid, cells and outline of the block.
    ''' </summary>
    Public Sub MergeColumn(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lRange As New RDRange(GetCoordinates, pCells, Width, Height)
        lRange.Merge()
        Call OnElementChanged(CType(RedrawMode.Grid + RedrawMode.Cells + RedrawMode.Outline, RedrawMode), GetCorrespondingBlock)
    End Sub

    Public Overrides Sub Copy(ByVal iCutMode As Boolean)
        ' Puts a selection holding this column on the clipboard; iCutMode decides whether it is a
        ' cut.
        Call RDClipBoard.SetClipBoardEntry(New RDSelection(Me), iCutMode)
    End Sub

    Public Overrides Sub Paste(ByVal iElement As RDSelection, ByVal iCut As Boolean, ByVal iOnlyContents As Boolean)
        ' Pasting is done by the block at this column's coordinates.
        GetCorrespondingBlock.PasteAt(iElement, iCut, iOnlyContents, GetCoordinates)
    End Sub

    ''' <summary>
    ''' Lets this column take up whatever width is left on the page: page width minus both margins
    ''' minus the block width, plus this column's own width.
    ''' </summary>
    Sub FitWidthToPageMargins()
        Try
            ' For example, page 800, margins 50 and 50, block 600 and column 100 give
            ' 800-50-50-600+100 = 200; a block of 750 gives 50, so the column shrinks.
            Dim lNewWidth As Integer = RDReportCommon.Report.PageSetup.WidthPixel _
                                         - RDReportCommon.Report.PageSetup.MarginLeft _
                                         - RDReportCommon.Report.PageSetup.MarginRight _
                                         - GetCorrespondingBlock.Width _
                                         + Width
            ' A result of 0 or less, or one equal to the current width, leaves the column as it is
            ' and fires no redraw.
            If Width <> lNewWidth And lNewWidth > 0 Then
                Width = lNewWidth
                Call OnElementChanged(RedrawMode.Grid, GetCorrespondingBlock)
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try
    End Sub


#End Region


End Class
