Option Explicit On
Option Strict On

Imports System.Xml
Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports dramevel.bi.et.common.appl

''' <summary>
''' One cell of a row. It holds the components (fields, texts, images, charts) shown in it, its
''' width and height in pixels and its part in a merge. A merge covers a rectangle of cells of
''' one row pattern: the top-left cell is the master and draws the whole area, the other cells
''' follow it. All cells of a merge store the merge rectangle; a follower finds its master by the
''' rectangle's top-left corner, which is unique within the pattern.
''' </summary>
Public Class RDCell
    Inherits RDbElement

#Region "Variables"

    Private pComponents As New RDCellComponents
    Private pWidth As Integer = RDReportCommon.Settings.DefaultCellWidth
    Private pHeight As Integer = RDReportCommon.Settings.DefaultRowHeight
    Private pMergeType As eMergeType = eMergeType.None
    Private pMergeCoordinates As RDCommon.GridCordinates

    ''' <summary>
    ''' Shared, so the localized prefix is looked up once and used for all cells.
    ''' </summary>
    Private Shared mNamePrefix As String = RDCommon.GetTextFromBW("018", "Cell")

    ''' <summary>
    ''' Part of the cell in a merge. The names are written to the designer XML.
    ''' </summary>
    Public Enum eMergeType
        None = 0
        Master = 1
        Follow = 2
    End Enum

#End Region

#Region "Events"

    Public Event CellSelected()
    Public Event CellDeselected()
    Public Event Activate()
    Public Event DeActivate()
    Public Event DoubleClick()
    Public Event KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
    Public Event EditText(ByVal iComponent As RDCellComponent)

    Public Sub RaiseEventCellSelected()
        RaiseEvent CellSelected()
    End Sub

    Public Sub RaiseEventCellDeselected()
        RaiseEvent CellDeselected()
    End Sub

    Public Sub RaiseEventActivate()
        RaiseEvent Activate()
    End Sub

    Public Sub RaiseEventDeActivate()
        RaiseEvent DeActivate()
    End Sub

    Public Sub RaiseEventDoubleClick()
        RaiseEvent DoubleClick()
    End Sub

    Public Sub RaiseEventKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        RaiseEvent KeyDown(sender, e)
    End Sub

    Public Sub RaiseEventEditText(ByVal iComponent As RDCellComponent)
        RaiseEvent EditText(iComponent)
    End Sub

#End Region

#Region "Constructors"

    ''' <summary>
    ''' A cell without row, used for previews and as helper owner of catalogue formats.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The cell takes its level from the row.
    ''' </summary>
    Public Sub New(ByVal iRow As RDRow)
        MyBase.New()
        pParent = iRow
        If iRow IsNot Nothing Then Level = iRow.Level
        pExspandState = False
    End Sub

    ''' <summary>
    ''' An empty cell at column iPos.
    ''' </summary>
    Public Sub CreateEmptyCell(ByVal iPos As Integer)
        SetPositionInCollection(iPos)
        GenerateName()
    End Sub

    ''' <summary>
    ''' A cell generated from the query at column iCol. A cell with content gets the BW field
    ''' that shows its result-set context, e.g. the key figure of its column in a data cell.
    ''' </summary>
    Public Sub CreateFromQuery(ByVal iCol As Integer, ByVal iContext As RDResultSetContext)
        CreateEmptyCell(iCol)
        If iContext Is Nothing Then Exit Sub

        Dim lText As String = GetDisplayStringFromContext(iContext)
        If lText = "" Then Exit Sub

        Dim lComponent As New RDCellComponent(Me)
        lComponent.CreateFromQuery(RDCellComponent.eComponentType.BWField, lText, iContext)
        lComponent.SetPositionInCollection(pComponents.Count + 1)
        pComponents.Add(pComponents.Count + 1, lComponent)
    End Sub

    ''' <summary>
    ''' Text shown for a query field: the member for column headers and data, the
    ''' characteristic or attribute with its presentation (e.g. "Customer.Key") for row headers
    ''' and values, the structure member or "Result" for totals.
    ''' </summary>
    Private Shared Function GetDisplayStringFromContext(ByVal iContext As RDResultSetContext) As String
        Dim lName As String = ""
        If iContext.IsAttribute AndAlso iContext.Attribute IsNot Nothing Then
            lName = iContext.Attribute.Text
        ElseIf iContext.RowDimension IsNot Nothing Then
            lName = iContext.RowDimension.Text
        End If

        Dim lMember As String = ""
        If iContext.Members.Count > 0 Then
            lMember = CType(iContext.Members(1), RDMember).Text
        End If

        Dim lPresentation As String = "Text"
        If iContext.Presentation IsNot Nothing AndAlso iContext.Presentation.IsKey Then lPresentation = "Key"

        Select Case iContext.Type
            Case RDResultSetContext.ResultSetType.ColHeadX, RDResultSetContext.ResultSetType.Data
                Return lMember
            Case RDResultSetContext.ResultSetType.ColHeadY
                Return lName & "." & lPresentation
            Case RDResultSetContext.ResultSetType.DimensionY
                If iContext.MemberX IsNot Nothing Then Return iContext.MemberX.Text
                Return lName & "." & lPresentation
            Case RDResultSetContext.ResultSetType.Sum
                If iContext.IsDataCell Then Return lMember
                If iContext.MemberX IsNot Nothing Then Return iContext.MemberX.Text
                Return (lName & " " & RDCommon.GetTextFromBW("???", "Result")).Trim
            Case Else
                Log.Debug.Fail("Case Else", "")
                Return ""
        End Select
    End Function

    Private Sub GenerateName()
        Name = mNamePrefix & " " & PositionInCollection
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property Components() As RDCellComponents
        Get
            Return pComponents
        End Get
    End Property

    Public Overrides ReadOnly Property GetChildCollection() As IRD_Elements
        Get
            Return pComponents
        End Get
    End Property

    Public Overrides ReadOnly Property getDetailType() As String
        Get
            If Parent Is Nothing Then Return Nothing
            Return Parent.getDetailType
        End Get
    End Property

    Public Overrides ReadOnly Property SectionType() As String
        Get
            If Parent Is Nothing Then Return Nothing
            Return Parent.SectionType
        End Get
    End Property

    Public Overrides ReadOnly Property GetTreenode() As Syncfusion.Windows.Forms.Tools.TreeNodeAdv
        Get
            Return pTreeNode
        End Get
    End Property

    Public Overrides ReadOnly Property GetTypeofMe() As System.Type
        Get
            Return GetType(RDCell)
        End Get
    End Property

    ''' <summary>
    ''' The row pattern of the cell's row; Nothing for a cell without row.
    ''' </summary>
    Public ReadOnly Property GetRowPattern() As RDRowpattern
        Get
            If Parent Is Nothing Then Return Nothing
            Return CType(Parent, RDRow).GetRowPattern
        End Get
    End Property

    ''' <summary>
    ''' The display strings of the components, separated by blanks.
    ''' </summary>
    Public Overrides Property DisplayString() As String
        Get
            Dim lText As String = ""
            For Each lComponent As RDCellComponent In pComponents.Values
                lText = (lText & " " & lComponent.DisplayString).Trim
            Next
            Return lText
        End Get
        Set(ByVal Value As String)
            MyBase.DisplayString = Value
        End Set
    End Property

    Public Overrides Property PositionInCollection() As Integer
        Get
            Return pPositionInCollection
        End Get
        Set(ByVal Value As Integer)
            ' Setting the position moves the cell within its row instead of storing the value
            ' here.
            If Parent Is Nothing Then
                SetPositionInCollection(Value)
            Else
                Parent.MoveChild(PositionInCollection, Value)
            End If
        End Set
    End Property

    Public Overrides Property Height() As Integer
        Get
            Return pHeight
        End Get
        Set(ByVal Value As Integer)
            pHeight = Value
        End Set
    End Property

    Public Overrides Property Width() As Integer
        Get
            Return pWidth
        End Get
        Set(ByVal Value As Integer)
            pWidth = Value
        End Set
    End Property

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

    Public Overrides ReadOnly Property CanInsert() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A selection can be pasted onto a cell, and a component the cell allows into it.
    ''' </summary>
    Public Overrides ReadOnly Property CanPasteInto(ByVal iElement As IRD_Element) As Boolean
        Get
            If TypeOf iElement Is RDSelection Then Return True
            If TypeOf iElement Is RDCellComponent Then Return isAllowed(CType(iElement, RDCellComponent))
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A cell is one area, also when merged, so it has no internal borders.
    ''' </summary>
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

    Public Overrides ReadOnly Property HasComponents() As Boolean
        Get
            Return pComponents.Count > 0
        End Get
    End Property

    Public Overrides ReadOnly Property HasMergedCells() As Boolean
        Get
            Return isMerged
        End Get
    End Property

    ''' <summary>
    ''' Cache key of the rendered cell picture: the visible format, the drawn size and the
    ''' components. Cells that look alike give the same string.
    ''' </summary>
    Public Function ToVisualizedString() As String
        Dim lResult As New System.Text.StringBuilder
        Dim lFormat As RDFormat = VisibleFormat
        If lFormat IsNot Nothing Then lResult.Append(lFormat.ToString)
        lResult.Append("|").Append(MergedWidth).Append("x").Append(MergedHeight)
        For Each lComponent As RDCellComponent In pComponents.Values
            lResult.Append("||").Append(lComponent.ToVisualizedString)
        Next
        Return lResult.ToString
    End Function

#End Region

#Region "Format"

    ''' <summary>
    ''' The cell's own format, created from the parent's visible format on first use. It is the
    ''' stored object, so changes made through it stay with the cell. The setter stores a copy;
    ''' Nothing or an empty format removes the own format.
    ''' </summary>
    Public Overrides Property Format() As RDFormat
        Get
            ' A cell without row can only show a format that was given to it.
            If Parent IsNot Nothing Then InitializeFormatIfNotYetDone()
            Dim lFormat As RDFormat = OwnFormat
            If lFormat IsNot Nothing Then lFormat.ClearGuids()
            Return lFormat
        End Get
        Set(ByVal Value As RDFormat)
            If Value Is Nothing OrElse Value.IsEmpty Then
                OwnFormat = Nothing
            Else
                OwnFormat = Value.Clone()
                ' Only the components' text styles are saved, so a text style goes to them too.
                If Not RDReportCommon.UseMergedFormating AndAlso Value.HasTextStyle Then
                    For Each lComponent As RDCellComponent In pComponents.Values
                        lComponent.Format = Value
                    Next
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shows the toolbar values. Changes made through it go to the cell's own format and, as
    ''' text styles are kept by the components, to the formats of the components.
    ''' </summary>
    Public Overrides ReadOnly Property FormatForToolbarCommands() As RDFormat
        Get
            Dim lFormat As RDFormat
            If Parent IsNot Nothing Then InitializeFormatIfNotYetDone()
            If RDReportCommon.UseMergedFormating Then
                lFormat = OwnFormat
            Else
                lFormat = ToolbarFormat(False).Clone()
                lFormat.AddFormat(OwnFormat)
                For Each lComponent As RDCellComponent In pComponents.Values
                    lFormat.AddFormat(lComponent.FormatForToolbarCommands)
                Next
            End If
            lFormat.ClearGuids()
            Return lFormat
        End Get
    End Property

    ''' <summary>
    ''' The borders go to the cell's own cell style; All and None set all four sides.
    ''' </summary>
    Public Overrides Sub ApplyOuterBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        Format.CellStyle.DefineBorder(iBorderType, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
    End Sub

    ''' <summary>
    ''' A single cell has no internal borders; nothing is changed.
    ''' </summary>
    Public Overrides Sub ApplyInternalBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
    End Sub

#End Region

#Region "Merging"

    Public ReadOnly Property MergeType() As eMergeType
        Get
            Return pMergeType
        End Get
    End Property

    ''' <summary>
    ''' True for the master and the followers of a merge.
    ''' </summary>
    Public ReadOnly Property isMerged() As Boolean
        Get
            Return pMergeType <> eMergeType.None
        End Get
    End Property

    Public ReadOnly Property isMergedMaster() As Boolean
        Get
            Return pMergeType = eMergeType.Master
        End Get
    End Property

    Public ReadOnly Property isMergedFollow() As Boolean
        Get
            Return pMergeType = eMergeType.Follow
        End Get
    End Property

    ''' <summary>
    ''' The grid rectangle covered by the merge the cell belongs to.
    ''' </summary>
    Public ReadOnly Property MergeCoordinates() As RDCommon.GridCordinates
        Get
            Return pMergeCoordinates
        End Get
    End Property

    ''' <summary>
    ''' The merge rectangle as covered grid range.
    ''' </summary>
    Public ReadOnly Property MergedGridRangeInfo() As Syncfusion.Windows.Forms.Grid.GridRangeInfo
        Get
            Return Syncfusion.Windows.Forms.Grid.GridRangeInfo.Cells(pMergeCoordinates.Top, pMergeCoordinates.Left, pMergeCoordinates.Bottom, pMergeCoordinates.Right)
        End Get
    End Property

    ''' <summary>
    ''' Width drawn for the cell: for a master the widths of all merged columns, otherwise the
    ''' cell's own width.
    ''' </summary>
    Public ReadOnly Property MergedWidth() As Integer
        Get
            If Not isMergedMaster OrElse Parent Is Nothing Then Return pWidth
            Dim lWidth As Integer = 0
            Dim lCells As RDCells = CType(Parent, RDRow).getCells
            For lCol As Integer = pMergeCoordinates.Left To pMergeCoordinates.Right
                Dim lCell As RDCell = RDReportCommon.cRDCell(lCells(lCol))
                If lCell IsNot Nothing Then lWidth += lCell.Width
            Next
            Return lWidth
        End Get
    End Property

    ''' <summary>
    ''' Height drawn for the cell: for a master the heights of all merged rows, otherwise the
    ''' cell's own height.
    ''' </summary>
    Public ReadOnly Property MergedHeight() As Integer
        Get
            Dim lPattern As RDRowpattern = GetRowPattern
            If Not isMergedMaster OrElse lPattern Is Nothing Then Return pHeight
            Dim lHeight As Integer = 0
            For lRow As Integer = pMergeCoordinates.Top To pMergeCoordinates.Bottom
                Dim lCell As RDCell = lPattern(lRow, pMergeCoordinates.Left)
                If lCell IsNot Nothing Then lHeight += lCell.Height
            Next
            Return lHeight
        End Get
    End Property

    ''' <summary>
    ''' The cell that holds the content shown here: the master for a follower, else the cell
    ''' itself.
    ''' </summary>
    Public ReadOnly Property RealCellForUpdate() As RDCell
        Get
            If isMergedFollow AndAlso GetRowPattern() IsNot Nothing Then
                Dim lMaster As RDCell = GetRowPattern()(pMergeCoordinates.Top, pMergeCoordinates.Left)
                If lMaster IsNot Nothing AndAlso lMaster.isMergedMaster Then Return lMaster
            End If
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' True when the cell follows the merge whose master is iMaster.
    ''' </summary>
    Private Function FollowsMaster(ByVal iMaster As RDCell) As Boolean
        Return isMergedFollow AndAlso pMergeCoordinates.Top = iMaster.pMergeCoordinates.Top AndAlso pMergeCoordinates.Left = iMaster.pMergeCoordinates.Left
    End Function

    ''' <summary>
    ''' Makes the cell part of the merge of iMaster. Called with itself first, the cell becomes
    ''' the master; every further cell widens the rectangle of the master and its followers.
    ''' </summary>
    Public Sub SetMerged(ByVal iMaster As RDCell)
        If iMaster Is Me Then
            pMergeType = eMergeType.Master
            pMergeCoordinates = GetCoordinates
        Else
            Dim lRect As RDCommon.GridCordinates = iMaster.pMergeCoordinates
            lRect.Top = Math.Min(lRect.Top, GetCoordinates.Top)
            lRect.Left = Math.Min(lRect.Left, GetCoordinates.Left)
            lRect.Bottom = Math.Max(lRect.Bottom, GetCoordinates.Bottom)
            lRect.Right = Math.Max(lRect.Right, GetCoordinates.Right)
            If GetRowPattern() IsNot Nothing Then
                For Each lCell As RDCell In GetRowPattern.GetCells.Values
                    If lCell.FollowsMaster(iMaster) Then lCell.pMergeCoordinates = lRect
                Next
            End If
            iMaster.pMergeCoordinates = lRect
            pMergeType = eMergeType.Follow
            pMergeCoordinates = lRect
        End If
    End Sub

    ''' <summary>
    ''' Dissolves the merge the cell belongs to and redraws the block.
    ''' </summary>
    Public Sub Unmerge()
        Try
            Dim lMaster As RDCell = RealCellForUpdate
            If Not lMaster.isMergedMaster Then Exit Sub
            If GetRowPattern() IsNot Nothing Then
                For Each lCell As RDCell In GetRowPattern.GetCells.Values
                    If lCell.FollowsMaster(lMaster) Then lCell.pMergeType = eMergeType.None
                Next
            End If
            lMaster.pMergeType = eMergeType.None
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Grid Or RDCommon.RedrawMode.ReportStructureTree, GetCorrespondingBlock, Nothing)
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the merge of this master after rows or columns were inserted or deleted. iCells
    ''' are all cells of the pattern with their new coordinates. The rectangle becomes the one
    ''' spanned by the master and its remaining followers; cells inside it that belong to no
    ''' merge (inserted rows or columns) join it. A merge left with the master alone ends.
    ''' </summary>
    Public Sub ReorganizeMerging(ByVal iCells As RDCells)
        If Not isMergedMaster Then Exit Sub

        Dim lRect As RDCommon.GridCordinates = GetCoordinates
        Dim lFollowers As New ArrayList
        For Each lCell As RDCell In iCells.Values
            If lCell IsNot Me AndAlso lCell.FollowsMaster(Me) Then
                lFollowers.Add(lCell)
                lRect.Top = Math.Min(lRect.Top, lCell.GetCoordinates.Top)
                lRect.Left = Math.Min(lRect.Left, lCell.GetCoordinates.Left)
                lRect.Bottom = Math.Max(lRect.Bottom, lCell.GetCoordinates.Bottom)
                lRect.Right = Math.Max(lRect.Right, lCell.GetCoordinates.Right)
            End If
        Next
        For Each lCell As RDCell In iCells.Values
            If lCell IsNot Me AndAlso Not lCell.isMerged AndAlso _
                    lCell.GetCoordinates.Top >= lRect.Top AndAlso lCell.GetCoordinates.Bottom <= lRect.Bottom AndAlso _
                    lCell.GetCoordinates.Left >= lRect.Left AndAlso lCell.GetCoordinates.Right <= lRect.Right Then
                lFollowers.Add(lCell)
            End If
        Next

        If lFollowers.Count = 0 Then
            pMergeType = eMergeType.None
            Exit Sub
        End If

        pMergeCoordinates = lRect
        For Each lCell As RDCell In lFollowers
            lCell.pMergeType = eMergeType.Follow
            lCell.pMergeCoordinates = lRect
        Next
    End Sub

#End Region

#Region "Components"

    ''' <summary>
    ''' Appends iComponent to the cell. With iAdopt the cell becomes its parent (a component
    ''' moved from another cell, a clone or a catalogue field) and lends it its level.
    ''' </summary>
    Public Sub InsertComponent(ByVal iComponent As RDCellComponent, Optional ByVal iAdopt As Boolean = False)
        If iAdopt Then
            iComponent.Parent = Me
            iComponent.Level = Level
        End If
        iComponent.SetPositionInCollection(pComponents.Count + 1)
        pComponents.Add(pComponents.Count + 1, iComponent)
        iComponent.setCoordinates(GetCoordinates.Top, GetCoordinates.Left)
        RDReportCommon.OnComponentInserted(Me)
    End Sub

    ''' <summary>
    ''' Inserts a field created for this cell.
    ''' </summary>
    Public Sub InsertField(ByVal iComponent As RDCellComponent)
        InsertComponent(iComponent, True)
        ' an undone delete or a redone insert lists its text, image or chart in the field catalogue again
        Select Case iComponent.Type
            Case RDCellComponent.eComponentType.CustomText, RDCellComponent.eComponentType.Image, RDCellComponent.eComponentType.BWChart
                If Not RDReportCommon.CommonComponents.ContainsKey(iComponent.Guid) Then RDReportCommon.CommonComponents_Add(iComponent.Guid, iComponent)
        End Select
    End Sub

    ''' <summary>
    ''' Undo of an insert, redo of a delete: takes the field out of the cell and of the field
    ''' catalogue.
    ''' </summary>
    Public Sub RemoveField(ByVal iComponent As RDCellComponent)
        RemoveComponentFromCollection(iComponent)
        If RDReportCommon.CommonComponents.ContainsKey(iComponent.Guid) Then RDReportCommon.CommonComponents_Remove(iComponent.Guid)
    End Sub

    ''' <summary>
    ''' Inserts a new custom text and opens it for editing in the cell.
    ''' </summary>
    Public Sub InsertTextField()
        Try
            Dim lComponent As New RDCellComponent(Me)
            lComponent.CreateTextField()
            InsertField(lComponent)
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellWithComponents Or RDCommon.RedrawMode.ComponentsTree, Me, CreateComponentCommand(lComponent, RDCommon.GetTextFromBW("252", "Text")))
            RaiseEventActivate()
            RaiseEventEditText(lComponent)
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts an image field and lets the user choose the picture.
    ''' </summary>
    Public Sub InsertImageField()
        Try
            Dim lComponent As New RDCellComponent(Me)
            lComponent.CreateImageField()
            InsertField(lComponent)
            Dim lCellChanged As Boolean = False
            lComponent.SelectImageFromMime(lCellChanged)
            If lCellChanged Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellWithComponents Or RDCommon.RedrawMode.ComponentsTree, GetCorrespondingBlock, CreateComponentCommand(lComponent, RDCommon.GetTextFromBW("251", "Image")))
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellWithComponents Or RDCommon.RedrawMode.ComponentsTree, Me, CreateComponentCommand(lComponent, RDCommon.GetTextFromBW("251", "Image")))
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    Public Sub InsertChart()
        Try
            Dim lComponent As New RDCellComponent(Me)
            lComponent.CreateChartField()
            InsertField(lComponent)
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellWithComponents Or RDCommon.RedrawMode.ComponentsTree, Me, CreateComponentCommand(lComponent, RDCommon.GetTextFromBW("253", "Chart ...")))
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The undo command of a component inserted into this cell: undo takes it out again, redo
    ''' puts it back.
    ''' </summary>
    Friend Function CreateComponentCommand(ByVal iComponent As RDCellComponent, ByVal iOperation As String) As RDCommandObject
        Return New RDCommandObject(Me, iOperation, "RemoveField", "InsertField", New RDCommand.CreateComponent(iComponent).GetParams)
    End Function

    ''' <summary>
    ''' Removes the component from the cell and from the report's lists; with iRedraw (a user's
    ''' delete) the grid and the component tree are redrawn and the delete can be undone: undo
    ''' inserts a copy taken before the component is taken apart.
    ''' </summary>
    Public Sub DeleteField(ByVal iComponent As RDCellComponent, ByVal iRedraw As Boolean)
        Try
            ' a field of another cell is left alone, and no undo step is recorded
            If pComponents.GetKeyByGuid(iComponent.Guid) Is Nothing Then Exit Sub
            Dim lCopy As RDCellComponent = Nothing
            If iRedraw Then lCopy = CType(iComponent.Clone(), RDCellComponent)
            ' the copy is listed in the field catalogue only once an undo puts it back
            If lCopy IsNot Nothing AndAlso RDReportCommon.CommonComponents.ContainsKey(lCopy.Guid) Then RDReportCommon.CommonComponents_Remove(lCopy.Guid)
            RemoveComponentFromCollection(iComponent)
            iComponent.Delete_Children()
            iComponent.OwnFormat = Nothing
            If RDReportCommon.CommonComponents.ContainsKey(iComponent.Guid) Then RDReportCommon.CommonComponents_Remove(iComponent.Guid)
            If RDReportCommon.Elements.ContainsKey(iComponent.Guid) Then RDReportCommon.Elements_Remove(iComponent.Guid)
            If iRedraw Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellWithComponents Or RDCommon.RedrawMode.ComponentsTree, Me, New RDCommandObject(Me, RDCommon.GetTextFromBW("020", "Delete Field"), "InsertField", "RemoveField", New RDCommand.DeleteComponent(lCopy).GetParams))
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Components are deleted as fields; other elements are not children of a cell.
    ''' </summary>
    Public Overrides Sub DeleteChild(ByVal iElement As IRD_Element)
        If TypeOf iElement Is RDCellComponent Then
            DeleteField(CType(iElement, RDCellComponent), True)
        Else
            MyBase.DeleteChild(iElement)
        End If
    End Sub

    ''' <summary>
    ''' Takes the component out of the cell only; the component itself stays intact, e.g. to be
    ''' inserted elsewhere.
    ''' </summary>
    Public Sub RemoveComponentFromCollection(ByVal iComponent As RDCellComponent)
        RemoveComponentFromCollectionByGUID(iComponent.Guid)
    End Sub

    Public Sub RemoveComponentFromCollectionByGUID(ByVal iGuid As String)
        Dim lKey As Object = pComponents.GetKeyByGuid(iGuid)
        If lKey IsNot Nothing Then
            pComponents.Remove(lKey)
        Else
            Log.Debug.Fail("component not in the cell: " & iGuid, "")
        End If
    End Sub

    ''' <summary>
    ''' Whether iComponent may be dropped or pasted into the cell: a field of a deeper level
    ''' needs a cell of that level, and a BW field a section of its data provider.
    ''' </summary>
    Public Function isAllowed(ByVal iComponent As RDCellComponent) As Boolean
        If iComponent Is Nothing Then Return False
        If iComponent.Level > Level Then Return False
        If iComponent.Type = RDCellComponent.eComponentType.BWField AndAlso iComponent.DataProviderId >= 0 Then
            Dim lBlock As RDBlock = GetCorrespondingBlock
            If lBlock Is Nothing OrElse lBlock.Query Is Nothing Then Return False
            If lBlock.Query.QueryID <> iComponent.DataProviderId Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The custom texts, images and charts also leave the report's common component list.
    ''' </summary>
    Public Overrides Sub Delete_Children()
        For Each lComponent As RDCellComponent In pComponents.Values
            If RDReportCommon.CommonComponents.ContainsKey(lComponent.Guid) Then RDReportCommon.CommonComponents_Remove(lComponent.Guid)
        Next
        MyBase.Delete_Children()
    End Sub

#End Region

#Region "Coordinates, Clone, Copy and Paste"

    ''' <summary>
    ''' A cell covers one grid cell at (Top, left); its components take the same coordinates.
    ''' </summary>
    Public Overrides Sub setCoordinates(ByVal Top As Integer, ByVal left As Integer)
        pCoordinates.Top = Top
        pCoordinates.Left = left
        pCoordinates.Bottom = Top
        pCoordinates.Right = left

        If pTreeNode Is Nothing Then pTreeNode = New Syncfusion.Windows.Forms.Tools.TreeNodeAdv()
        pTreeNode.Nodes.Clear()
        GenerateName()
        pTreeNode.Text = Name
        pTreeNode.Tag = Me
        RDReportCommon.SetNodeImage(pTreeNode, 470)

        For Each lComponent As RDCellComponent In pComponents.Values
            lComponent.setCoordinates(Top, left)
            pTreeNode.Nodes.Add(lComponent.GetTreenode)
        Next
    End Sub

    ''' <summary>
    ''' The clone is made by an XML round trip into the same row. It takes no part in merges.
    ''' </summary>
    Public Overrides Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As IRD_Element
        Dim lCell As New RDCell(CType(Parent, RDRow))
        ' GetSerializedNode builds on the shared SerializeXMLDocument, so that document is
        ' replaced with a new one for each clone.
        RDReportCommon.SerializeXMLDocument = New XmlDocument
        lCell.Deserialize(GetSerializedNode, True, CType(Parent, RDbElement))
        lCell.pMergeType = eMergeType.None

        ' As for rows, the copied own format gets styles of its own, registered in RDFormats.
        If lCell.OwnFormat IsNot Nothing Then
            Dim lNewFormat As RDFormat = lCell.OwnFormat.Clone()
            RDReportCommon.RDFormats.AddFormat(lNewFormat)
            lCell.OwnFormat.ClearGuids()
            lCell.OwnFormat.CellStyle = lNewFormat.CellStyle
            lCell.OwnFormat.TextStyle = lNewFormat.TextStyle
        End If
        Return lCell
    End Function

    Public Overrides Sub Copy(ByVal iCutMode As Boolean)
        RDClipBoard.SetClipBoardEntry(New RDSelection(Me), iCutMode)
    End Sub

    Public Overrides Sub Paste(ByVal iElement As RDSelection, ByVal iCut As Boolean, ByVal iOnlyContents As Boolean)
        ' Pastes into the block at this cell's coordinates.
        GetCorrespondingBlock.PasteAt(iElement, iCut, iOnlyContents, GetCoordinates)
    End Sub

#End Region

#Region "XML"

    ''' <summary>
    ''' Writes a report XML cell with its cell style and components. A merge master spans its
    ''' rows and columns with the size of the whole merged area; its followers are covered and
    ''' not written.
    ''' </summary>
    Public Overrides Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As XmlElement)
        If isMergedFollow Then Exit Sub

        Dim lCellNode As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("cell")
        lCellNode.SetAttribute("name", pGuid)
        lCellNode.SetAttribute("width", MergedWidth.ToString)
        lCellNode.SetAttribute("height", MergedHeight.ToString)
        If isMergedMaster Then
            lCellNode.SetAttribute("colspan", (pMergeCoordinates.Right - pMergeCoordinates.Left + 1).ToString)
            lCellNode.SetAttribute("rowspan", (pMergeCoordinates.Bottom - pMergeCoordinates.Top + 1).ToString)
        End If
        iParentNode.AppendChild(lCellNode)

        Dim lFormat As RDFormat = VisibleFormat
        If lFormat IsNot Nothing AndAlso lFormat.HasCellStyle Then
            lFormat.CellStyle.appendXML(lCellNode, True)
        End If

        pComponents.Append_XML(lVersion, lCellNode)
    End Sub

    ''' <summary>
    ''' The designer XML of the cell: base part, size, merge and components. Deserialize reads
    ''' the same shape.
    ''' </summary>
    Public Overrides ReadOnly Property GetSerializedNode() As XmlElement
        Get
            Dim lCellNode As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Cell")
            SerializeBase(lCellNode)

            Dim lNode As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Width")
            lNode.InnerText = pWidth.ToString
            lCellNode.AppendChild(lNode)
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("Height")
            lNode.InnerText = pHeight.ToString
            lCellNode.AppendChild(lNode)

            If isMerged Then
                lNode = RDReportCommon.SerializeXMLDocument.CreateElement("Merge")
                lNode.SetAttribute("Type", pMergeType.ToString)
                lNode.SetAttribute("Top", pMergeCoordinates.Top.ToString)
                lNode.SetAttribute("Left", pMergeCoordinates.Left.ToString)
                lNode.SetAttribute("Bottom", pMergeCoordinates.Bottom.ToString)
                lNode.SetAttribute("Right", pMergeCoordinates.Right.ToString)
                lCellNode.AppendChild(lNode)
            End If

            For Each lComponent As RDCellComponent In pComponents.Values
                lCellNode.AppendChild(lComponent.GetSerializedNode)
            Next
            Return lCellNode
        End Get
    End Property

    Public Overrides Sub Deserialize(ByVal iNode As XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement)
        DeserializeBase(iNode, iClone)
        If pParent Is Nothing Then pParent = iParent

        If iNode.SelectSingleNode("Width") IsNot Nothing Then pWidth = CInt(iNode.SelectSingleNode("Width").InnerText)
        If iNode.SelectSingleNode("Height") IsNot Nothing Then pHeight = CInt(iNode.SelectSingleNode("Height").InnerText)

        Dim lMerge As XmlElement = CType(iNode.SelectSingleNode("Merge"), XmlElement)
        If lMerge IsNot Nothing Then
            pMergeType = CType([Enum].Parse(GetType(eMergeType), lMerge.GetAttribute("Type")), eMergeType)
            pMergeCoordinates.Top = CInt(lMerge.GetAttribute("Top"))
            pMergeCoordinates.Left = CInt(lMerge.GetAttribute("Left"))
            pMergeCoordinates.Bottom = CInt(lMerge.GetAttribute("Bottom"))
            pMergeCoordinates.Right = CInt(lMerge.GetAttribute("Right"))
        End If

        ' Components are appended in document order.
        For Each lComponentNode As XmlElement In iNode.SelectNodes("Component")
            Dim lComponent As New RDCellComponent(Me)
            lComponent.Deserialize(lComponentNode, iClone, Me)
            pComponents.Add(pComponents.Count + 1, lComponent)
        Next
    End Sub

#End Region

#Region "ContextMenu"

    Friend Overrides Sub CreateContextMenu()
        Dim lItem As BarItem

        pContextMenu = New PopupMenu
        pContextMenu.ParentBarItem = New ParentBarItem("")

        AddCopyPasteMenu()
        If RDCommon.DebugMode Then
            pContextMenu.ParentBarItem.Items.Add(GetElementPropertiesItem())
            pContextMenu.ParentBarItem.Items.Add(New BarItem("-"))
        End If

        lItem = New BarItem
        lItem.Text = RDCommon.GetTextFromBW("456", "Delete Contents") & "..."
        AddHandler lItem.Click, AddressOf ContextMenuDeleteContent_Event
        pContextMenu.ParentBarItem.Items.Add(lItem)
        pContextMenu.ParentBarItem.Items.Add(New BarItem("-"))

        ' Text style is editable only when the cell holds components.
        Dim lFormat As RDFormat = ToolbarFormat(True)
        If lFormat IsNot Nothing Then
            lFormat.CanEditTextStyle = HasComponents
            Dim lMenu As PopupMenu = lFormat.CreateFormatContextMenu(True, lFormat.CanEditTextStyle)
            ' Items are moved, not copied, always from index 0 until the format menu is empty.
            Do While lMenu.ParentBarItem.Items.Count > 0
                lItem = lMenu.ParentBarItem.Items(0)
                lMenu.ParentBarItem.Items.Remove(lItem)
                pContextMenu.ParentBarItem.Items.Add(lItem)
            Loop
        End If

        If RDCommon.Trace.Recorder.RecordTrace AndAlso GetCorrespondingBlock IsNot Nothing Then
            RDCommon.Trace.Recorder.AddTraceListener(pContextMenu, "CELL", GetCorrespondingBlock.PositionInCollection.ToString, GetCoordinates.Top.ToString, GetCoordinates.Left.ToString)
        End If
    End Sub

#End Region

End Class
