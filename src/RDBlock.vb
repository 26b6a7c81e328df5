' Models one report section of three kinds, chosen by the string pBlocktype: "dynamic" sections
' hold query-driven groups in pContent, while "static" and "HeaderFooter" sections hold a single
' RDSection in pSection. Most members branch on that string, so CreateStaticSection,
' CreateFromQuery or CreateFromHeaderFooter (or deserialization) must run before rows, children or
' XML are asked for. Formatting follows a global switch: with merged formatting the block's own
' format is read and written, otherwise formats are merged from, or pushed to, the row patterns,
' groups, content groups and section in turn. The query is never held directly; pQueryID is
' resolved through the shared query collection on every access. Cloning writes the block through
' GetSerializedNode into a fresh shared serialization document and reads it back with Deserialize.
Imports System.Xml
Imports Syncfusion.Windows.Forms.Tools
Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports BExCommon
Imports dramevel.bi.et.common.appl
''' <summary>
''' The Class RDReportSection includes the complete functionality of a Report Section.
''' </summary>
''' <remarks></remarks>
Public Class RDBlock
    Inherits RDbElement

    ''' <summary>
    ''' Creates a new section
    ''' </summary>
    ''' <remarks></remarks>

    Public Sub New(Optional ByVal iBlocktype As String = "")
        ' A constructor argument is the only place a dynamic block gets its type, since
        ' CreateFromQuery checks for "dynamic" but never sets it; an empty string matches none of
        ' the branches used later.
        pBlocktype = iBlocktype
        ' The block's own format starts as a clone of the default detail cell and text styles; the
        ' merged-formatting paths of Format and FormatForToolbarCommands return this format.
        OwnFormat = New RDFormat(RDReportCommon.DefaultDetailCellStyle, RDReportCommon.DefaultDetailTextStyle).Clone
    End Sub

    ''' <summary>
    ''' Creates a Block for a Static subsection (containing only one Rowpattern)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CreateStaticSection(ByVal iRowPattern As RDRowpattern)
        With New Log
            .Push(.Level.Debug, "RDBLOCK: create Static Block")
            ' The current global SuppressEvents value is kept and restored afterwards rather than
            ' reset to False, so a caller that had already suppressed events keeps them
            ' suppressed.
            Dim lTempSuppressEvents As Boolean = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True
            pSection = New RDSection(Me)
            ' The name comes from the text lookup keyed "254", with "Report Section" as fallback,
            ' and the section is given the same name below.
            Me.Name = RDCommon.GetTextFromBW("254", "Report Section") 'Section
            pBlocktype = "static"
            ' An empty section Type is what Append_XML tests to write a query-less static block as
            ' a "staticsection" element.
            pSection.Type = ""
            pSection.Name = Me.Name
            ' Inserting at Count + 1 places the pattern after any existing entries; on the freshly
            ' created section that is position 1.
            pSection.RowPatterns.InsertAt(iRowPattern, pSection.RowPatterns.Count + 1)
            pSection.OwnFormat = New RDFormat(RDReportCommon.DefaultDetailCellStyle, RDReportCommon.DefaultDetailTextStyle).Clone
            ' The row pattern's parent is the section, not the block itself.
            iRowPattern.Parent = pSection
            RDCommon.SuppressEvents = lTempSuppressEvents
            .Push(.Level.Debug, "Static Block created")
        End With
    End Sub

    '''<summary>
    ''' Creates a dynamic Block with an associated query
    ''' </summary>
    ''' <param name="iQuery">The associated query. If no query is provided, a new query addin is called.</param>
    ''' <remarks></remarks>
    Public Sub CreateFromQuery(ByVal iQuery As RDQuery)
        With New Log
            .Push(.Level.Debug, "RDBLOCK: createfromQuery start")
            ' A new query is created only when none is passed and the block was constructed as
            ' "dynamic"; if that query is not valid for formatting the method returns before
            ' pQueryID or the name changes.
            If iQuery Is Nothing AndAlso BlockType = "dynamic" Then
                iQuery = New RDQuery
                If Not iQuery.IsQueryValidForFormatting Then
                    Return
                End If
                ' Registering the new query in the shared collection is what lets the Query
                ' property find it later by ID.
                RDReportCommon.addToQueryCollection(iQuery)
            End If

            ' Only the ID is kept; Query, DataProvider and Append_XML resolve it again each time.
            pQueryID = iQuery.QueryID
            ' The provider name is derived from the query name, for example a query named "Sales"
            ' gets the data provider "DP_Sales", which the DataProvider property reads back.
            iQuery.DataProvider = "DP_" & iQuery.QueryName
            ' The group tree is built before the name is taken from the query.
            CreateFromQueryView()
            Me.Name = Query.QueryName
            ' Keeps the block name and tree caption from being Nothing when the query has no name.
            If Me.Name Is Nothing Then Me.Name = ""
            pTreeNode.Text = Me.Name
            .Push(.Level.Debug, "RDBLOCK: createfromquery end")
        End With
    End Sub

    ''' <summary>
    ''' Creates a header/footer from a row pattern (that is handed over to it)
    ''' </summary>
    ''' <param name="iRowPattern"></param>
    ''' <remarks></remarks>
    Public Sub CreateFromHeaderFooter(ByVal iRowPattern As RDRowpattern)
        With New Log
            .Push(.Level.Debug, "RDBLOCK: createfromHeaderFooter start")
            ' Same save, suppress and restore pattern for SuppressEvents as in
            ' CreateStaticSection.
            Dim lTempSuppressEvents As Boolean = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True

            pSection = New RDSection(Me)
            ' Only page header and page footer patterns are handled; for any other kind a debug
            ' failure is logged and the block type and section type are left unset.
            Select Case iRowPattern.HeaderFooterType
                Case RDCommon.eHeaderFooterType.PageHeader
                    Me.Name = RDCommon.GetTextFromBW("056", "Page Header")
                    pBlocktype = "HeaderFooter"
                    ' The section type string is what separates a header from a footer, since both
                    ' share the block type "HeaderFooter".
                    pSection.Type = "PageHeader"
                Case RDCommon.eHeaderFooterType.PageFooter
                    Me.Name = RDCommon.GetTextFromBW("057", "Page Footer")
                    pBlocktype = "HeaderFooter"
                    pSection.Type = "PageFooter"
                Case Else
                    Log.Debug.Fail("other type")
            End Select
            pSection.OwnFormat = New RDFormat(RDReportCommon.DefaultDetailCellStyle, RDReportCommon.DefaultDetailTextStyle).Clone
            ' The row pattern is appended after existing entries and then given the section as its
            ' parent.
            pSection.RowPatterns.InsertAt(iRowPattern, pSection.RowPatterns.Count + 1)
            iRowPattern.Parent = pSection

            RDCommon.SuppressEvents = lTempSuppressEvents
            .Push(.Level.Debug, "RDBLOCK: CreateFromHeaderFooter End")
        End With
    End Sub

    ''' <summary>
    ''' Every dynamic block starts with one top group at level 0; deeper levels are built by that
    ''' group's CreateFromQuery.
    ''' </summary>
    Private Sub CreateFromQueryView()
        ' ##PERFORMACNE
        With New Log
            .Push(.Level.Debug, "RDBLOCK: createFromQueryView Start")
            Const iLevel As Integer = 0
            Dim lRDGroup As RDGroup = New RDGroup(Me)
            ' The parent is set before CreateFromQuery runs on the group.
            lRDGroup.Parent = Me
            lRDGroup.CreateFromQuery(iLevel)
            ' addGroup registers the group in both pContent and pGroups.
            addGroup(lRDGroup)
            .Push(.Level.Debug, "RDBLOCK: createFromQueryView End")
        End With
    End Sub

    Public Sub addRowPattern(ByVal iRowPattern As RDRowpattern)
        ' Row patterns are keyed by their Guid; HasComponents, HasMergedCells and the non-merged
        ' Format paths iterate this collection.
        pRowpatterns.Add(iRowPattern.Guid, iRowPattern)
    End Sub

    Private Sub addGroup(ByVal iGroup As RDGroup)
        ' Content keys are 1-based positions: the first group added gets key 1 and position 1, the
        ' second key 2 and position 2, so a group's key and its position agree.
        pContent.Add(pContent.Count + 1, iGroup)
        iGroup.SetPositionInCollection(pContent.Count)
        ' The same group is also kept in pGroups by Guid, so it is visited by both the pGroups and
        ' the pContent loops of the formatting and component checks.
        pGroups.Add(iGroup.Guid, iGroup)
    End Sub

    ''' <summary>
    ''' Creates / sets the cellstyle / textstyle for each row.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property Format() As RDFormat
        Get
            Dim lFormat As RDFormat = Nothing
            ' With merged formatting the block's own format is the answer; otherwise a clone of
            ' VisibleFormat is the starting point into which every child's format is merged.
            If RDReportCommon.UseMergedFormating Then
                InitializeFormatIfNotYetDone()
                lFormat = OwnFormat
            Else
                lFormat = VisibleFormat.Clone
            End If
            ' Guids are cleared on the result before any child format is merged into it.
            lFormat.ClearGuids()
            If Not RDReportCommon.UseMergedFormating Then
                ' ##PERFORMACNE
                If pRowpatterns IsNot Nothing Then
                    ' Child formats are combined in a fixed order: row patterns, groups, content
                    ' groups, then the section.
                    For Each lRowPattern As RDRowpattern In pRowpatterns.Values
                        lFormat.AddFormat(lRowPattern.Format)
                    Next
                End If
                If pGroups IsNot Nothing Then
                    For Each RDGroup As RDGroup In pGroups.Values
                        lFormat.AddFormat(RDGroup.Format)
                    Next
                End If
                If pContent IsNot Nothing Then
                    For Each lContentGroup As RDGroup In pContent.Values
                        lFormat.AddFormat(lContentGroup.Format)
                    Next
                End If
                If pSection IsNot Nothing Then
                    lFormat.AddFormat(pSection.Format)
                End If
            End If
            Return lFormat
        End Get
        Set(ByVal value As RDFormat)
            ' Under merged formatting an empty or missing value clears OwnFormat and any other
            ' value is stored as a clone; the children are left unchanged in that mode.
            If RDReportCommon.UseMergedFormating Then
                If value Is Nothing OrElse value.IsEmpty Then
                    OwnFormat = Nothing
                Else
                    OwnFormat = value.Clone
                End If
            Else
                ' ##PERFORMACNE
                If pRowpatterns IsNot Nothing Then
                    ' Without merged formatting the block keeps no format of its own: the same
                    ' value is handed to each row pattern, group, content group and the section.
                    For Each lRowPattern As RDRowpattern In pRowpatterns.Values
                        lRowPattern.Format = value
                    Next
                End If
                If pGroups IsNot Nothing Then
                    For Each RDGroup As RDGroup In pGroups.Values
                        RDGroup.Format = value
                    Next
                End If
                If pContent IsNot Nothing Then
                    For Each lContentGroup As RDGroup In pContent.Values
                        lContentGroup.Format = value
                    Next
                End If
                If pSection IsNot Nothing Then
                    pSection.Format = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirrors the Format getter but starts from ToolbarFormat(True) and gathers each child's
    ''' toolbar format instead of its visible format.
    ''' </summary>
    Public Overrides ReadOnly Property FormatForToolbarCommands() As RDFormat
        Get
            Dim lFormat As RDFormat = Nothing
            If RDReportCommon.UseMergedFormating Then
                InitializeFormatIfNotYetDone()
                lFormat = OwnFormat
            Else
                lFormat = ToolbarFormat(True).Clone
            End If
            lFormat.ClearGuids()
            If Not RDReportCommon.UseMergedFormating Then
                ' ##PERFORMACNE
                If pRowpatterns IsNot Nothing Then
                    For Each lRowPattern As RDRowpattern In pRowpatterns.Values
                        lFormat.AddFormat(lRowPattern.FormatForToolbarCommands)
                    Next
                End If
                If pGroups IsNot Nothing Then
                    For Each RDGroup As RDGroup In pGroups.Values
                        lFormat.AddFormat(RDGroup.FormatForToolbarCommands)
                    Next
                End If
                If pContent IsNot Nothing Then
                    For Each lContentGroup As RDGroup In pContent.Values
                        lFormat.AddFormat(lContentGroup.FormatForToolbarCommands)
                    Next
                End If
                If pSection IsNot Nothing Then
                    lFormat.AddFormat(pSection.FormatForToolbarCommands)
                End If
            End If
            Return lFormat
        End Get
    End Property

    Public Overrides Sub ApplyOuterBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        ' Rows are indexed from 1: Top styles every cell of row 1, Bottom every cell of the last
        ' row, Left the first cell of each row and Right the last cell of each row.
        Dim lRows As RDRows = GetRows
        Select Case iBorderType
            Case RDReportCommon.eBorderOrientation.Top
                For Each RDCell As RDCell In RDReportCommon.cRDRow(lRows(1)).getCells.Values
                    RDCell.Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Top, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case RDReportCommon.eBorderOrientation.Bottom
                For Each RDCell As RDCell In RDReportCommon.cRDRow(lRows(lRows.Count)).getCells.Values
                    RDCell.Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Bottom, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case RDReportCommon.eBorderOrientation.Left
                For Each RDRow As RDRow In lRows.Values
                    RDReportCommon.cRDCell(RDRow.getCells.Item(1)).Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case RDReportCommon.eBorderOrientation.Right
                For Each RDRow As RDRow In lRows.Values
                    RDReportCommon.cRDCell(RDRow.getCells.Item(RDRow.getCells.Count)).Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            ' None and All both apply the four sides one after another; on a block of 3 rows by 4
            ' cells that touches 4 top cells, 4 bottom cells, 3 left cells and 3 right cells, so
            ' corner cells receive two borders.
            Case RDReportCommon.eBorderOrientation.None, RDReportCommon.eBorderOrientation.All
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Top, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Bottom, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
            Case Else
                Log.Trace.Fail("NI")
        End Select
    End Sub

    Public Overrides Sub ApplyInternalBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        ' ##PERFORMACNE
        Dim lRows As RDRows = GetRows
        ' Internal borders are delegated row by row, and each row is passed orientation Right
        ' whatever iBorderType is.
        For Each RDRow As RDRow In lRows.Values
            RDRow.ApplyInternalBorders(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
        Next
    End Sub

    ''' <summary>
    ''' Fills in a missing format, cell style or text style from the detail defaults and registers
    ''' each new style in the global RDFormats collection; both deserialization paths call it last.
    ''' </summary>
    Private Sub AssureFormatIsCreated()
        If OwnFormat Is Nothing Then
            ' #Format
            Log.Debug.Fail("Probably incorrect report XML")
            Dim lCellstyle As RDCellStyle = RDReportCommon.DefaultDetailCellStyle.Clone(False)
            Dim lTextstyle As RDTextStyle = RDReportCommon.DefaultDetailTextStyle.Clone
            RDReportCommon.RDFormats.AddFormat(lCellstyle)
            RDReportCommon.RDFormats.AddFormat(lTextstyle)
            OwnFormat = New RDFormat(lCellstyle, lTextstyle)
        End If
        ' Each half is then checked on its own, so a format holding only a text style receives
        ' just a new cell style.
        If Not OwnFormat.HasCellStyle Then
            Dim lCellstyle As RDCellStyle = RDReportCommon.DefaultDetailCellStyle.Clone(False)
            RDReportCommon.RDFormats.AddFormat(lCellstyle)
            OwnFormat.CellStyle = lCellstyle
        End If
        If Not OwnFormat.HasTextStyle Then
            Dim lTextstyle As RDTextStyle = RDReportCommon.DefaultDetailTextStyle.Clone
            RDReportCommon.RDFormats.AddFormat(lTextstyle)
            OwnFormat.TextStyle = lTextstyle
        End If
    End Sub

    Public Overrides ReadOnly Property CanFormat() As Boolean
        Get
            ' Blocks take border commands but report no direct formatting and no internal
            ' horizontal or vertical borders.
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanBorder() As Boolean
        Get
            Return True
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

    Public Overrides ReadOnly Property HasComponents() As Boolean
        Get
            Dim lReturnValue As Boolean
            If pRowpatterns IsNot Nothing Then
                For Each lRowPattern As RDRowpattern In pRowpatterns.Values
                    ' OrElse stops asking further children once one reports components, although
                    ' the loops still run over every child.
                    lReturnValue = lReturnValue OrElse lRowPattern.HasComponents
                Next
            End If
            ' ##PERFORMACNE
            If pGroups IsNot Nothing Then
                For Each RDGroup As RDGroup In pGroups.Values
                    lReturnValue = lReturnValue OrElse RDGroup.HasComponents
                Next
            End If
            ' ##PERFORMACNE
            If pContent IsNot Nothing Then
                For Each lContentGroup As RDGroup In pContent.Values
                    lReturnValue = lReturnValue OrElse lContentGroup.HasComponents
                Next
            End If
            If pSection IsNot Nothing Then
                ' The section counts as well, so static and header/footer blocks answer through
                ' their section.
                lReturnValue = lReturnValue OrElse pSection.HasComponents
            End If
            Return lReturnValue
        End Get
    End Property

    Public Overrides ReadOnly Property HasMergedCells() As Boolean
        Get
            Dim lReturnValue As Boolean
            If pRowpatterns IsNot Nothing Then
                For Each lRowPattern As RDRowpattern In pRowpatterns.Values
                    ' Same accumulation as HasComponents, applied to merged cells.
                    lReturnValue = lReturnValue OrElse lRowPattern.HasMergedCells
                Next
            End If
            ' ##PERFORMACNE
            If pGroups IsNot Nothing Then
                For Each RDGroup As RDGroup In pGroups.Values
                    lReturnValue = lReturnValue OrElse RDGroup.HasMergedCells
                Next
            End If
            ' ##PERFORMACNE
            If pContent IsNot Nothing Then
                For Each lContentGroup As RDGroup In pContent.Values
                    lReturnValue = lReturnValue OrElse lContentGroup.HasMergedCells
                Next
            End If
            If pSection IsNot Nothing Then
                lReturnValue = lReturnValue OrElse pSection.HasMergedCells
            End If
            Return lReturnValue
        End Get
    End Property

    Public Overrides ReadOnly Property CanPasteInto(ByVal iElement As IRD_Element) As Boolean
        Get
            ' Pasting into a block is not done through this check; PasteAt works on a computed
            ' range instead.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the name of the DataProvider 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DataProvider() As String
        Get
            ' Depends on pQueryID resolving to a query in the shared collection.
            Return Query.DataProvider
        End Get
    End Property

    ''' <summary>
    ''' Returns the query
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Query() As RDQuery
        Get
            ' Resolved on every read, so a later SetQueryID or a change in the shared collection
            ' is seen at once.
            Return RDReportCommon.getFromQueryCollection(pQueryID)
        End Get
    End Property

    ''' <summary>
    ''' Returns all cellcomponents for the given block
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property GetBWFields() As RDCellComponents
        Get
            ' Walks every row, cell and cell child and keeps only components of type BWField; any
            ' exception is logged and Nothing is returned, so callers see either a collection or
            ' Nothing.
            Try
                Dim lReturn As New RDCellComponents
                For Each RDRow As RDRow In GetRows.Values
                    For Each lCell As RDCell In RDRow.getCells.Values
                        ' Children that are not cell components are reported through a debug
                        ' failure and skipped.
                        For Each lDictionaryEntry As DictionaryEntry In lCell.GetChildCollection
                            Dim lBWFieldObject As Object = lDictionaryEntry.Value
                            If TypeOf lBWFieldObject Is RDCellComponent Then
                                Dim lBWField As RDCellComponent = RDReportCommon.cRDCellComponent(lBWFieldObject)
                                If lBWField.Type = RDCellComponent.eComponentType.BWField Then
                                    lReturn.Add(lBWField)
                                End If
                            Else
                                Log.Debug.Fail("what a type?")
                            End If
                        Next
                    Next
                Next
                Return lReturn
            Catch ex As Exception
                Log.Trace.Exception(ex)
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property ContainFieldsFromQuery(ByVal iQueryID As Integer) As Boolean
        Get
            ' Same walk as GetBWFields, but matching each component's DataProviderId against the
            ' given query ID; the collection only counts matches, so one match gives True and
            ' none, or an exception, gives False.
            Try
                Dim lReturn As New RDCellComponents
                For Each RDRow As RDRow In GetRows.Values
                    For Each lCell As RDCell In RDRow.getCells.Values
                        For Each lDictionaryEntry As DictionaryEntry In lCell.GetChildCollection
                            Dim lBWFieldObject As Object = lDictionaryEntry.Value
                            If TypeOf lBWFieldObject Is RDCellComponent Then
                                Dim lBWField As RDCellComponent = RDReportCommon.cRDCellComponent(lBWFieldObject)
                                If lBWField.DataProviderId = iQueryID Then
                                    lReturn.Add(lBWField)
                                End If
                            Else
                                Log.Debug.Fail("what a type?")
                            End If
                        Next
                    Next
                Next
                If lReturn.Count = 0 Then
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                Log.Trace.Exception(ex)
                Return False
            End Try
        End Get
    End Property

    Public Sub SetQueryID(ByVal iNewQueryID As Integer)
        With New Log
            ' The assertion comes first and the assignment runs after it without any condition.
            .Debug.Assert(RDReportCommon.getFromQueryCollection(iNewQueryID) IsNot Nothing, "No information provided")
            pQueryID = iNewQueryID
        End With
    End Sub

    Public Overrides Property Height() As Integer
        Get
            ' A block has no height of its own, so -1 is returned and setting a height only logs a
            ' debug failure.
            Return -1
        End Get
        Set(ByVal Value As Integer)
            Log.Debug.Fail("not applicable")
        End Set
    End Property

    Public Overrides Property Width() As Integer
        Get
            With New Log
                Dim lReturn As Integer
                ' Width is the sum of the cell widths in the first row, for example cells of 100,
                ' 50 and 75 give 225; a first row that casts to Nothing gives 0.
                Dim lRDRow As RDRow = RDReportCommon.cRDRow(GetRows.Item(1))
                .Push(.Level.Debug, "No Rows in Block: " & Me.Name & " " & Me.Guid)
                If lRDRow Is Nothing Then Return 0
                For Each lRDcell As RDCell In lRDRow.getCells.Values
                    lReturn += lRDcell.Width
                Next
                Return lReturn
            End With
        End Get
        Set(ByVal Value As Integer)
            Log.Debug.Fail("not applicable")
        End Set
    End Property

    Public Overrides ReadOnly Property Maximum() As Integer
        Get
            ' The highest position a block may take: the block count, or one less when a page
            ' footer exists, since the footer stays last; 5 blocks with a footer give 4.
            If RDReportCommon.PageFooter Is Nothing Then
                Return RDReportCommon.Report.Blocks.Count
            Else
                Return RDReportCommon.Report.Blocks.Count - 1
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Minimum() As Integer
        Get
            ' The lowest position is 1, or 2 when a page header takes the first place.
            If RDReportCommon.PageHeader Is Nothing Then
                Return 1
            Else
                Return 2
            End If
        End Get
    End Property

    Public ReadOnly Property BlockType() As String
        Get
            Return pBlocktype
        End Get
    End Property

    Public Overrides ReadOnly Property GetCorrespondingBlock() As RDBlock
        Get
            Return Me
        End Get
    End Property

    Public Overrides ReadOnly Property GetChildCollection() As IRD_Elements
        Get
            ' Dynamic blocks expose their content groups, static and header/footer blocks expose
            ' their section's children, and any other type gives Nothing.
            Select Case BlockType
                Case "dynamic"
                    Return pContent
                Case "HeaderFooter", "static"
                    Return pSection.GetChildCollection
                Case Else
                    Log.Debug.Fail("no else")
                    Return Nothing
            End Select
        End Get
    End Property

    Public Overrides Property PositionInCollection() As Integer
        Get
            Return pPositionInCollection
        End Get
        Set(ByVal Value As Integer)
            ' Moving is done through the report's MoveBlocks from the current position to the new
            ' one; this setter does not write pPositionInCollection itself.
            RDReportCommon.Report.MoveBlocks(PositionInCollection, Value)
        End Set
    End Property

    Public Overrides ReadOnly Property getDetailType() As String
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property ChangePosition() As Boolean
        Get
            ' Page header and footer blocks are fixed in place; every other block may be moved.
            If BlockType = "HeaderFooter" Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property GetTreenode() As Syncfusion.Windows.Forms.Tools.TreeNodeAdv
        Get
            Return pTreeNode
        End Get
    End Property

    ''' <summary>Undo and redo of a format command: each cell, keyed by its Guid, gets its format.</summary>
    Public Sub SetFormats(ByVal iFormats As RDFormats)
        ' Each key is looked up in the global element registry and cast to a cell, so every key
        ' must name a cell.
        For Each lEntry As DictionaryEntry In iFormats
            RDReportCommon.cRDCell(RDReportCommon.Elements(lEntry.Key)).Format = CType(lEntry.Value, RDFormat)
        Next
    End Sub

    Public Overrides ReadOnly Property SectionType() As String
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property GetTypeofMe() As System.Type
        Get
            Return GetType(RDBlock)
        End Get
    End Property

    Public ReadOnly Property GetGroupByLevel(ByVal iLevel As Integer) As RDGroup
        ' ##PERFORMACNE
        Get
            ' Linear search that returns the first group with the given level, or Nothing when
            ' none matches.
            For Each RDGroup As RDGroup In pGroups.Values
                If RDGroup.Level = iLevel Then
                    Return RDGroup
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Groups() As RDGroups
        Get
            Return pGroups
        End Get
    End Property

    Public Property RowPatterns() As RDRowpatterns
        Get
            Return pRowpatterns
        End Get
        Set(ByVal Value As RDRowpatterns)
            pRowpatterns = Value
        End Set
    End Property

    Public ReadOnly Property GetCols() As Integer
        Get
            ' ##PERFORMACNE
            For Each RDRow As RDRow In GetRows.Values
                ' The column count is the cell count of the first row that has any cells; when no
                ' row has cells, Nothing is returned, which as an Integer is 0.
                If RDRow.getCells.Count > 0 Then
                    Return RDRow.getCells.Count
                End If
            Next
            Log.Debug.Fail("Number of Columns= 0")
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns the section of a block with type static
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property StaticBlockSection() As RDSection
        Get
            Return pSection
        End Get
    End Property

    Public Overrides ReadOnly Property GetRows() As RDRows
        Get
            With New Log
                .Push(.Level.Debug, "RDBLOCK: GetRows")
                Dim lContentRow As RDGroup
                Dim lRDRows As RDRows = Nothing
                ' A dynamic block builds a new RDRows joining each content group's rows in content
                ' order; static and header/footer blocks hand back their section's rows, and any
                ' other type gives Nothing.
                If BlockType = "dynamic" Then
                    lRDRows = New RDRows
                    ' ##PERFORMACNE
                    For Each lContentRow In pContent.Values
                        lRDRows.Add(lContentRow.GetRows)
                    Next

                ElseIf BlockType = "static" Or BlockType = "HeaderFooter" Then
                    lRDRows = pSection.GetRows
                Else
                    Log.Debug.Fail("no else")
                End If
                Return lRDRows
            End With
        End Get
    End Property

    Public Overrides ReadOnly Property GetColumns() As RDColumns
        Get
            Dim lRows As RDRows = GetRows
            Dim lRDColumns As New RDColumns
            Dim lColumnnumber As Integer
            Dim lRDcolumn As RDColumn
            ' Columns are numbered from 1 while cells are read by 0-based index, so a maximum of 3
            ' cells yields columns 1 to 3 filled from indexes 0 to 2.
            For lColumnnumber = 0 To lRows.MaximumColumnsCount - 1
                lRDcolumn = New RDColumn(lColumnnumber + 1)
                For Each lRDRow As RDRow In lRows.Values
                    Dim lRDCell As RDCell = RDReportCommon.cRDCell(lRDRow.getCells.GetByIndex(lColumnnumber))
                    ' A row shorter than the widest one logs a debug failure, and that column is
                    ' left without a cell for that row.
                    If lRDCell IsNot Nothing Then
                        lRDcolumn.AddCell(lRDCell)
                    Else
                        Log.Debug.Fail("number of cells is not equal?")
                    End If
                Next lRDRow
                lRDcolumn.setCoordinates(0, 0)
                lRDColumns.Add(lRDcolumn)
            Next
            Return lRDColumns
        End Get
    End Property


    Public Overrides Sub Delete_Children()
        ' Dynamic blocks use the base deletion; otherwise the section empties its children, drops
        ' its format, is removed from the global element registry and is released, so pSection is
        ' Nothing afterwards.
        If (BlockType = "dynamic") Then
            MyBase.Delete_Children()
        Else
            pSection.Delete_Children()
            pSection.OwnFormat = Nothing
            RDReportCommon.Elements_Remove(pSection.Guid)
            pSection = Nothing
        End If
    End Sub

    Public Overrides Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As System.Xml.XmlElement)
        Log.Push(Log.Level.Debug, "RDBLOCK: Append XML start")
        Dim lBlock As System.Xml.XmlElement
        ' With a query, a dynamic block writes a "dynamicsection" element holding its groups and a
        ' static block a "staticsection" element holding its section; without a query,
        ' header/footer sections write straight into the parent node.
        If Query IsNot Nothing Then
            Dim lComment As XmlComment
            Select Case BlockType
                Case "dynamic"
                    lBlock = RDReportCommon.RIXMLDocument.CreateElement("dynamicsection")
                    lBlock.SetAttribute("name", Name)
                    ' The data provider attribute holds the numeric query ID as text, for example
                    ' ID 3 is written as "3".
                    lBlock.SetAttribute("dataprovider", CStr(Query.QueryID)) ' ##OUT
                    lBlock.SetAttribute("axis", "row")
                    ' Only to have the name so easily accessible
                    lComment = RDReportCommon.RIXMLDocument.CreateComment("Query: " & Query.QueryName)
                    lBlock.AppendChild(lComment)
                    ' The groups are written into the block element before that element is
                    ' attached to the parent.
                    pContent.Append_XML(lVersion, lBlock)
                    iParentNode.AppendChild(lBlock)
                Case "static"
                    lBlock = RDReportCommon.RIXMLDocument.CreateElement("staticsection")
                    lBlock.SetAttribute("name", Name)
                    pSection.Append_XML(lVersion, lBlock)
                    iParentNode.AppendChild(lBlock)
                Case Else
                    Log.Debug.Fail("Case Else")
            End Select
        Else
            If BlockType = "HeaderFooter" Then
                pSection.Append_XML(lVersion, iParentNode)
            Else
                ' A query-less block is written only when its section type is empty, which is the
                ' static case set up by CreateStaticSection.
                If pSection.Type = "" Then
                    lBlock = RDReportCommon.RIXMLDocument.CreateElement("staticsection")
                    iParentNode.AppendChild(lBlock)
                    ' The Guid is appended to the name, for example "Report Section_" followed by
                    ' the Guid, so query-less sections sharing a name stay apart in the XML.
                    lBlock.SetAttribute("name", Name & "_" & Guid)
                    pSection.Append_XML(lVersion, lBlock)
                End If
            End If
        End If
        Log.Push(Log.Level.Debug, "RDBLOCK: AppendXML end")
    End Sub

    Public ReadOnly Overrides Property GetSerializedNode() As System.Xml.XmlElement
        Get
            ' #Serialize
            Log.Push(Log.Level.Debug, "RDBLOCK: Get Serialized Node Start")
            Dim lReportBlock As XmlElement
            ' Static blocks serialize only their base data; other blocks add their type, the query
            ' ID when the query resolves, and one node per content group, all built in the shared
            ' SerializeXMLDocument, which must be set beforehand as Clone does.
            If BlockType = "static" Then
                lReportBlock = RDReportCommon.SerializeXMLDocument.CreateElement("staticBlock")
                SerializeBase(lReportBlock)
            Else
                lReportBlock = RDReportCommon.SerializeXMLDocument.CreateElement("Block")
                SerializeBase(lReportBlock)
                Dim lBlockTypeNode As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Type")
                lBlockTypeNode.InnerText = BlockType
                lReportBlock.AppendChild(lBlockTypeNode)
                If Query IsNot Nothing Then
                    Dim lDataproviderNode As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Query")
                    lDataproviderNode.InnerText = CStr(Query.QueryID)
                    lReportBlock.AppendChild(lDataproviderNode)
                End If
                ' ##PERFORMACNE
                For Each lRDGroup As RDGroup In pContent.Values
                    lReportBlock.AppendChild(lRDGroup.GetSerializedNode)
                Next
                Log.Push(Log.Level.Debug, "RDBLOCK: get Serialized Node End")
            End If
            Return lReportBlock
        End Get
    End Property

    Public Sub DeserializeStaticBlock(ByVal iNode As System.Xml.XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement)
        ' Base data is read only when the node carries a Guid child, but a complete format is
        ' always ensured afterwards.
        If iNode.SelectSingleNode("Guid") IsNot Nothing Then
            DeserializeBase(iNode, iClone)
        End If
        AssureFormatIsCreated()
    End Sub

    Public Overrides Sub Deserialize(ByVal iNode As System.Xml.XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement)
        DeserializeBase(iNode, iClone)
        ' The block type comes from the node's Type child, which GetSerializedNode writes for
        ' non-static blocks.
        pBlocktype = iNode.SelectSingleNode("Type").InnerText
        Dim lGroupNode As System.Xml.XmlElement

        ' SelectSingleNode returns the first Group child only.
        lGroupNode = CType(iNode.SelectSingleNode("Group"), System.Xml.XmlElement)
        If pBlocktype = "dynamic" Then
            Dim lQuery As String = iNode.SelectSingleNode("Query").InnerText
            ' The query ID text is converted with CInt, so "12" gives 12 and non-numeric text
            ' throws; the query itself is then only checked through the trace assertion.
            pQueryID = CInt(lQuery)
            Log.Trace.Assert(Query IsNot Nothing, "Could not find Query for Report Section: " & DisplayString)
            Dim lgroup As RDGroup
            lgroup = New RDGroup(Me)
            lgroup.Deserialize(lGroupNode, iClone, Me)
            ' The deserialized group goes through addGroup, so it receives content key 1 and is
            ' registered in pGroups as well.
            addGroup(lgroup)
        End If

        AssureFormatIsCreated()
    End Sub

    Friend Overrides Sub CreateContextMenu()
        ' #ContextMenu New Handling
        pContextMenu = New PopupMenu
        ' The menu is rebuilt from scratch on each call, so its items always reflect the current
        ' query and components.
        pContextMenu.ParentBarItem = New ParentBarItem("")
        If RDCommon.DebugMode Then
            Dim lNewMenuItem As BarItem = GetElementPropertiesItem()
            pContextMenu.ParentBarItem.Items.Add(lNewMenuItem)
            Dim RDBarItem As BarItem = New BarItem("-") 'Delimiter
            pContextMenu.ParentBarItem.Items.Add(RDBarItem)
        End If
        Dim lMenuItem As BarItem = New BarItem
        lMenuItem.Text = RDCommon.GetTextFromBW("800", "Fit Width to Page")
        AddHandler lMenuItem.Click, AddressOf ContextMenuFitToPageMargins_Event
        pContextMenu.ParentBarItem.Items.Add(lMenuItem)
        pContextMenu.ParentBarItem.Items.Add(New BarItem("-"))

        lMenuItem = New BarItem()
        lMenuItem.Text = RDCommon.GetTextFromBW("075", "Delete Section...")
        lMenuItem.ImageList = RDCommon.GlobalImageList
        lMenuItem.ImageIndex = 10
        AddHandler lMenuItem.Click, AddressOf ContextMenuDeleteBlock
        pContextMenu.ParentBarItem.Items.Add(lMenuItem)

        lMenuItem = New BarItem()
        lMenuItem.Text = RDCommon.GetTextFromBW("456", "Delete Contents") & "..."
        AddHandler lMenuItem.Click, AddressOf ContextMenuDeleteContent_Event
        pContextMenu.ParentBarItem.Items.Add(lMenuItem)

        ' The data provider check is offered only when the block's query resolves and is of the
        ' static query type.
        If (Query IsNot Nothing) AndAlso (Query.QueryType = RDQuery.eQueryType.Static) Then
            pContextMenu.ParentBarItem.Items.Add(New BarItem("-"))
            lMenuItem = New BarItem()
            lMenuItem.Text = RDCommon.GetTextFromBW("900", "Check Dataprovider ...")
            AddHandler lMenuItem.Click, AddressOf ContextMenuCheckDataprovider_Event
            pContextMenu.ParentBarItem.Items.Add(lMenuItem)
        End If

        'Menu-Item "Properties"
        pContextMenu.ParentBarItem.Items.Add(New BarItem("-"))
        Dim lRDFormat As RDFormat = ToolbarFormat(True)
        Dim lCanEditTextStyle As Boolean = True
        ' Text style editing is offered only when some child reports components.
        If Not HasComponents Then
            lCanEditTextStyle = False
        End If
        lRDFormat.CanEditTextStyle = lCanEditTextStyle
        If (lRDFormat IsNot Nothing) Then
            Dim lPopupMenu As PopupMenu = lRDFormat.CreateFormatContextMenu(True, lCanEditTextStyle, True)
            ' Items are moved one by one from index 0 until the format popup is empty, each being
            ' removed there before it is added here.
            While lPopupMenu.ParentBarItem.Items.Count > 0
                Dim lBarItem As BarItem = lPopupMenu.ParentBarItem.Items(0)
                lPopupMenu.ParentBarItem.Items.Remove(lBarItem)
                pContextMenu.ParentBarItem.Items.Add(lBarItem)
            End While
        End If

        ' #Trace UserAction steps
        If RDCommon.Trace.Recorder.RecordTrace Then
            ' Recorded actions on this menu are tagged with the block's current position.
            RDCommon.Trace.Recorder.AddTraceListener(pContextMenu, "BLOCK", PositionInCollection.ToString, "X", "X")
        End If
    End Sub

    Private Sub ContextMenuDeleteBlock(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Deletion goes through the controller rather than the block removing itself.
        RDReportCommon.Controller.DeleteBlock(True)
    End Sub

    Private Sub ContextMenuCheckDataprovider_Event(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RDReportCommon.Controller.UpdateStaticQueryFields(Query)
    End Sub

    Private Sub ContextMenuFitToPageMargins_Event(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FitWidthToPageMargins()
    End Sub

    Public Overrides Sub setCoordinates(ByVal Top As Integer, ByVal left As Integer)
        ' ##PERFORMACNE
        Log.Push(Log.Level.Debug, "RDBLOCK: Set Coordinates Top:" & Top & " Left:" & left)

        ' The tree node is created on first use and its child nodes are rebuilt on each call, with
        ' the image chosen by block type and section type.
        If pTreeNode Is Nothing Then pTreeNode = New TreeNodeAdv
        pTreeNode.Nodes.Clear()
        pTreeNode.Text = Name
        Select Case BlockType
            Case "dynamic"
                RDReportCommon.SetNodeImage(pTreeNode, RDReportCommon.eImageNames.Query, 0, 0)
                For Each lContentGroup As RDGroup In pContent.Values
                    ' Children are always laid out starting at row 1, column 1.
                    lContentGroup.setCoordinates(1, 1)
                Next
            Case "HeaderFooter"
                If pSection.SectionType = "PageHeader" Then
                    RDReportCommon.SetNodeImage(pTreeNode, RDReportCommon.eImageNames.PageHeader, 0, 0)
                ElseIf pSection.SectionType = "PageFooter" Then
                    RDReportCommon.SetNodeImage(pTreeNode, RDReportCommon.eImageNames.PageFooter, 0, 0)
                End If
                pSection.setCoordinates(1, 1)

            Case "static"
                RDReportCommon.SetNodeImage(pTreeNode, RDReportCommon.eImageNames.StaticSection, 0, 0)
                pSection.setCoordinates(1, 1)
            Case Else
                Log.Debug.Fail("Case Else")
        End Select
        ' The child collection must have an entry at key 1; for a dynamic block that is the first
        ' content group added by addGroup.
        pTreeNode.Nodes.Add(CType(CType(GetChildCollection, RDbElements)(1), RDbElement).GetTreenode)
        pTreeNode.Tag = Me
        pTreeNode.Expanded = True
    End Sub

    Public Overrides Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As IRD_Element
        Dim lNewBlock As New RDBlock(BlockType)
        ' A fresh shared serialization document is created before the node is built, since
        ' GetSerializedNode writes into it.
        RDReportCommon.SerializeXMLDocument = New XmlDocument
        Dim lNode As System.Xml.XmlElement = GetSerializedNode
        ' Deserializing with iClone True builds the copy from the serialized node rather than from
        ' this block's fields.
        lNewBlock.Deserialize(lNode, True, Nothing)

        ' The copy's format is cloned, the clone is registered in the global RDFormats collection,
        ' and its cell and text styles are then put onto the copy's format after the Guids are
        ' cleared.
        If lNewBlock.OwnFormat IsNot Nothing Then
            Dim lFormat As RDFormat
            lFormat = lNewBlock.OwnFormat.Clone
            RDReportCommon.RDFormats.AddFormat(lFormat)
            lNewBlock.OwnFormat.ClearGuids()
            lNewBlock.OwnFormat.CellStyle = lFormat.CellStyle
            lNewBlock.OwnFormat.TextStyle = lFormat.TextStyle
        End If
        Return lNewBlock
    End Function

    Public Overrides Sub DeleteChild(ByVal iElement As IRD_Element)
        ' Column deletion runs through the column's own context menu handler, and only when a
        ' current selection exists; for columns without one nothing happens here.
        If TypeOf iElement Is RDColumn Then
            If RDReportCommon.Controller.RDControl.MainDocument.CurrentSelection IsNot Nothing Then 'Wenn ich ein Element lösche, verwende ich es als Fixpunkt der Column-Operation, z.B. Column-left
                RDReportCommon.cRDColumn(iElement).ContextMenuDeleteColumn(iElement, EventArgs.Empty)  ' This applies pCurrentSelection
            End If
        Else
            MyBase.DeleteChild(iElement)
        End If
    End Sub

    ' #Comments
    Public Function GetHierDimPosition() As Integer
        ' Only dynamic blocks whose query is not of the static type can have a hierarchy; every
        ' other case gives 0.
        If Not BlockType = "dynamic" Then
            Return 0
        End If
        Log.Debug.Assert(Query IsNot Nothing, "Dataprovider not available for report section: " & DisplayString)
        If Query.QueryType = RDQuery.eQueryType.Static Then
            Return 0
        End If
        ' The answer is the position of the first row dimension with an active hierarchy, or 0
        ' when none is active.
        For Each RDDim As RDDimension In Query.RowDimensions.Values
            If RDDim.HierarchyActive = True Then
                Return RDDim.Posit
            End If
        Next
        Return 0
    End Function

    Public Sub PasteAt(ByVal iElement As RDSelection, ByVal iCut As Boolean, ByVal iOnlyContents As Boolean, ByVal iStartingCoordinates As RDCommon.GridCordinates)
        ' The target range must fit inside the block; when it does not, an error message is shown
        ' and nothing is pasted.
        Dim lRange As RDRange = GetRangeForSelectionStartingAt(iElement, iStartingCoordinates)
        If lRange IsNot Nothing Then
            lRange.Paste(iElement, iCut, iOnlyContents)
        Else
            Message.Error("", RDCommon.GetTextFromBW("777", "Could not select adequate area for paste operation."))
        End If
    End Sub

    Private Function GetRangeForSelectionStartingAt(ByVal iElement As RDSelection, ByVal iStartingCoordinates As RDCommon.GridCordinates) As RDRange
        Log.Debug.Assert(iElement IsNot Nothing, "RDSelection is Nothing")
        Dim lAreaToSearch As New RDRange(Me)
        Dim lSizeOfElementToBePasted As System.Drawing.Size = iElement.Size
        ' The range is rejected when the pasted element would pass the right or bottom edge, for
        ' example with a right edge of 5 and width 3 a start at column 4 ends at 6 and fails,
        ' while a start at column 3 ends at 5 and fits.
        If (iStartingCoordinates.Left + lSizeOfElementToBePasted.Width - 1 > lAreaToSearch.GetCoordinates.Right) OrElse (iStartingCoordinates.Top + lSizeOfElementToBePasted.Height - 1 > lAreaToSearch.GetCoordinates.Bottom) Then
            Return Nothing
        Else
            Dim lCandidate As New RDCommon.GridCordinates
            ' Starting coordinates below 1 are raised to 1 and the bottom and right edges are
            ' computed from the raised values, so a top of 0 with height 2 gives rows 1 to 2.
            lCandidate.Top = Math.Max(iStartingCoordinates.Top, 1)
            lCandidate.Left = Math.Max(iStartingCoordinates.Left, 1)
            lCandidate.Bottom = Math.Max(iStartingCoordinates.Top, 1) + lSizeOfElementToBePasted.Height - 1
            lCandidate.Right = Math.Max(iStartingCoordinates.Left, 1) + lSizeOfElementToBePasted.Width - 1
            Return New RDRange(lCandidate, Me)
        End If
    End Function

    Public Sub FitWidthToPageMargins()
        ' Fit Blocks to Page
        Try
            ' The selection spans rows 0 to 0 and columns 1 to the cell count of the first row,
            ' built over all of the block's rows; any exception is logged and swallowed.
            Dim lRelevantCells As RDCommon.GridCordinates = New RDCommon.GridCordinates()
            lRelevantCells.Top = 0
            lRelevantCells.Bottom = 0
            lRelevantCells.Left = 1
            lRelevantCells.Right = RDReportCommon.cRDRow(GetRows(1)).getCells.Count
            Dim lSelection As RDSelection = New RDSelection(lRelevantCells, GetRows)
            lSelection.FitWidthToPageMargins()
        Catch e As Exception
            Log.Trace.Exception(e)
        End Try
    End Sub
#Region "Members"
    ''' <summary>
    ''' One of "dynamic", "static" or "HeaderFooter" in normal use; every type-dependent member
    ''' compares against these exact strings.
    ''' </summary>
    Private pBlocktype As String
    ''' <summary>
    ''' Row patterns keyed by Guid, filled through addRowPattern.
    ''' </summary>
    Private pRowpatterns As New RDRowpatterns
    ''' <summary>
    ''' Every group added through addGroup, keyed by Guid; GetGroupByLevel searches it.
    ''' </summary>
    Private pGroups As New RDGroups
    ''' <summary>
    ''' Content groups keyed by 1-based position; only dynamic blocks use it for rows, children and
    ''' XML.
    ''' </summary>
    Private pContent As New RDGroups
    ''' <summary>
    ''' Set only for static and header/footer blocks, and cleared again by Delete_Children.
    ''' </summary>
    Private pSection As RDSection
    ''' <summary>
    ''' Id of the Dataprovider.
    ''' </summary>
    ''' <remarks></remarks>
    Private pQueryID As Integer

#End Region

End Class
