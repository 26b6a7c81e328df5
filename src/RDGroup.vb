' Builds and maintains one level of a nested report layout: each group holds an optional header
' section, a collection of details and an optional footer section. CreateFromQuery starts at level
' 0 and recurses by creating child groups at Level + 1, following the row dimensions of the
' block's query, until the level reaches the row dimension count; there the group holds a single
' detail section instead of child groups. pDetails therefore holds either RDGroups or RDSections,
' and isDetail, layout, serialization and export all branch on which one it is. After
' construction, setCoordinates places head, details and foot top to bottom, and GetRows, the tree
' view, GetSerializedNode and Append_XML all visit the parts in that same order.
Imports dramevel.bi.et.common.appl

''' <summary>
''' Level 0 is the report-global group and never gets a group dimension; every other level takes
''' RowDimensions.Item(Level) of its block's query as its dimension.
''' </summary>
Public Class RDGroup
    Inherits RDbElement

    Private pIsRule As Boolean = False
    Private pRules As RDRules
    Private pHead As RDSection
    Private pFoot As RDSection
    ''' <summary>
    ''' Holds RDGroups for inner levels or RDSections for a leaf level; the concrete collection
    ''' type, not a separate flag, is what isDetail tests.
    ''' </summary>
    Private pDetails As IRD_Elements
    ''' <summary>
    ''' Stays Nothing for the level-0 group, so code that reads it either checks for Nothing or only
    ''' runs when Level &gt; 0.
    ''' </summary>
    Private pGroupDimension As RDDimension
    ''' <summary>
    ''' Both flags are toggled from the debug context menu, written to the designer XML only when
    ''' True, and exported as nodes by Append_XML.
    ''' </summary>
    Private pRepeatHeader As Boolean
    Private pKeepGroupTogether As Boolean

    ''' <summary>
    ''' Shared by all groups and read once, when the type is first used; GenerateName appends the
    ''' level to it.
    ''' </summary>
    Private Shared mNamePrefix As String = RDCommon.GetTextFromBW("084", "Group Level", "", "", "", "")

    ''' <summary>
    ''' Creates an empty group; CreateFromQuery or Deserialize must follow to build the head,
    ''' details and foot.
    ''' </summary>
    Public Sub New(ByVal iParent As IRD_Element)
        MyBase.New()
        pParent = iParent
        pPositionInCollection = 1
    End Sub
    ''' <summary>
    ''' Builds this group from the block's query, recursing through CreateDetail into child groups;
    ''' iStructMember and iIsHierLevel are passed down to the header, detail and footer sections so
    ''' that they build structure-member or hierarchy-node rows.
    ''' </summary>
    Public Sub CreateFromQuery(ByVal iLevel As Integer, _
    Optional ByVal iStructMember As RDMember = Nothing, _
    Optional ByVal iIsHierLevel As Boolean = False)

        Dim lRowDimNext As RDDimension = Nothing

        ' Reports progress for each group built, so a query with n row dimensions produces n + 1
        ' such notifications through the recursion.
        RDReportCommon.OnCurrentOperationChanged(RDCommon.GetTextFromBW("035", "Building Group (" & iLevel & ")", "", "", "", ""), 1)

        Me.Level = iLevel
        ' GenerateName reads Level, so Level must be assigned before the name is built.
        GenerateName()

        If Me.Level = 0 Then 'Only special handling for report-global group
            Call ConstructGroupLevel0()
            Exit Sub

        Else 'standard handling for all other levels

            ' Inner groups take the dimension matching their own level and look one dimension
            ' ahead. With three row dimensions, level 1 uses dimension 1 with dimension 2 as the
            ' next one, level 2 uses dimension 2 with dimension 3, and level 3 reaches the count
            ' and becomes the leaf.
            pGroupDimension = Me.GetCorrespondingBlock.Query.RowDimensions.Item(Me.Level)
            If Me.Level < Me.GetCorrespondingBlock.Query.RowDimensions.Count Then
                lRowDimNext = Me.GetCorrespondingBlock.Query.RowDimensions.Item(Me.Level + 1)

            ElseIf Me.Level >= Me.GetCorrespondingBlock.Query.RowDimensions.Count Then
                'Last level, so we put a detail row here
                GenerateDetail(iStructMember, iIsHierLevel)
                ' A leaf group has only a detail section: it gets no head or foot and no
                ' result-position handling.
                Exit Sub
            End If
        End If

        ' Picks one of three builds: a plain group, a hierarchy-node group (iIsHierLevel) or a
        ' structure-member group (iStructMember set).
        If iStructMember Is Nothing Then
            If Not iIsHierLevel Then
                pHead = New RDSection(Me)
                pHead.CreateFromQuery("header", Nothing, False)

                CreateDetail()

                ' Whether a footer is built depends on the next dimension's Sumable and
                ' SuppressResult, not on this group's own dimension.
                If lRowDimNext.Sumable And Not lRowDimNext.SuppressResult Then
                    pFoot = New RDSection(Me)
                    pFoot.CreateFromQuery("footer", Nothing, False)
                End If
            Else
                'RD_create the head & foot of the group for hierarchy nodes
                pHead = New RDSection(Me)
                pHead.CreateFromQuery("header", Nothing, True)

                Call Me.CreateDetail()

                ' For hierarchy nodes the footer is skipped as well when the next dimension
                ' carries key figures.
                If Not lRowDimNext Is Nothing AndAlso _
                    lRowDimNext.ContainsKeyfigure = False Then
                    If lRowDimNext.Sumable AndAlso Not lRowDimNext.SuppressResult Then
                        pFoot = New RDSection(Me)
                        pFoot.CreateFromQuery("footer", Nothing, False)
                    End If
                End If
            End If
            ' Only plain and hierarchy groups go through result positioning; structure-member
            ' groups keep whatever footer they were given.
            Call Me.Apply_ResultPosition(lRowDimNext)
        Else
            pHead = New RDSection(Me)
            pHead.CreateFromQuery("header", iStructMember, False)

            'Structure groups always have a result of their own, their header row is used as condensed sum row.
            Call Me.CreateDetail()

            ' The footer section receives the same struct member as the header.
            If Not lRowDimNext Is Nothing AndAlso lRowDimNext.Sumable And Not lRowDimNext.SuppressResult Then
                pFoot = New RDSection(Me)
                pFoot.CreateFromQuery("footer", iStructMember, False)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Always replaces pDetails with a fresh RDGroups, so this group is never a leaf after this
    ''' call.
    ''' </summary>
    Private Sub CreateDetail()

        pDetails = New RDGroups
        ' For a structure dimension, a single child group is built here at Level + 1, and it is
        ' added only to pDetails, not to the block's Groups list as ConstructDimension does.
        If pGroupDimension.IsStructure Then
            'dimension is Measures, create 1 group per structure member
            Dim lGroup As IRD_Element
            lGroup = New RDGroup(Me)
            RDReportCommon.cRDGroup(lGroup).CreateFromQuery(Me.Level + 1)
            pDetails.Add(lGroup)

        Else
            'create dimension & it's "children" (keyfigures)
            ConstructDimension()
        End If

    End Sub
    ''' <summary>
    ''' Example with one row dimension: the test below compares 1 &lt; 1, which is false, so the
    ''' flat branch builds a child at level 1; that child reaches the dimension count and becomes
    ''' the leaf holding the detail section.
    ''' </summary>
    Private Sub ConstructGroupLevel0()
        'construct Report global group
        'create 1 head with the report global group (query title)
        'create only one detail (group if lvl-dimension>1 or rowpattern if lvl-dimension = 1), no column headers 
        'create footer if 1st dimension is sumable

        Dim lDimension As RDDimension, lDetail As IRD_Element

        'Special 0th-group - no constructor
        pDetails = New RDGroups

        'Get the first dimension
        lDimension = Me.GetCorrespondingBlock.Query.RowDimensions(Me.Level + 1)

        'CREATE "QUERY HEADER"
        'Create & append the 1st header 
        pHead = New RDSection(Me)
        ' The level-0 header carries the query title row; it is built before the details are
        ' created.
        pHead.CreateFromQuery("header", Nothing, False)

        'Create/find  detail
        If Me.Level + 1 < Me.GetCorrespondingBlock.Query.RowDimensions.Count _
        And Not lDimension Is Nothing Then
            'Create groups for 1 to n-1 levels
            If lDimension.HierarchyActive Then
                ' A first dimension with an active hierarchy is handed to CreateHierGroups, which
                ' adds at most one child group.
                CreateHierGroups(lDimension)
            Else
                lDetail = New RDGroup(Me)
                RDReportCommon.cRDGroup(lDetail).CreateFromQuery(Me.Level + 1)
                pDetails.Add(lDetail)
                Me.GetCorrespondingBlock.Groups.Add(lDetail.Guid, lDetail)
            End If
        Else
            'Create groups for completely flat query
            lDetail = New RDGroup(Me)
            ' A flat query still passes the hierarchy flag, so a single hierarchical row dimension
            ' gets hierarchy-node detail rows.
            RDReportCommon.cRDGroup(lDetail).CreateFromQuery(Me.Level + 1, , lDimension IsNot Nothing AndAlso lDimension.HierarchyActive)
            pDetails.Add(lDetail)
            Me.GetCorrespondingBlock.Groups.Add(lDetail.Guid, lDetail)
        End If

        ' No query footer is built for a structure dimension or when no first dimension exists.
        If Not lDimension Is Nothing Then
            If Not lDimension.IsStructure Then
                'CREATE "QUERY FOOTER"
                If lDimension.Sumable And Not lDimension.SuppressResult Then
                    pFoot = New RDSection(Me)
                    pFoot.CreateFromQuery("footer", Nothing, False)
                End If
            End If
        End If

        'applies/reverse changes due to the result-position parameter
        Call Me.Apply_ResultPosition(lDimension)

    End Sub
    ''' <summary>
    ''' When the result should sit at the top, folds the footer's sum row patterns into the header
    ''' as condensed sums and then discards the footer; otherwise the footer is left as built.
    ''' iDimension may be Nothing, in which case the query-wide setting decides.
    ''' </summary>
    Private Sub Apply_ResultPosition(ByVal iDimension As RDDimension)
        'Description: this method is basicly a "copy & paste function" for applying
        '             result_position_top (hier-level)

        If Not dramevel.bi.et.ReportDesigner.Info.Backend.isMinimumSP10 Then
            ' On backends where isMinimumSP10 is false nothing is changed, so the footer stays at
            ' the bottom.
            Exit Sub
        End If

        If Not pFoot Is Nothing Then

            Dim lRowpattern As RDRowpattern = Nothing
            Dim lAlignResultTop As Boolean

            ' The query-wide setting is the default; an active hierarchy on the dimension
            ' overrides it with its own NodeAlignmentTop.
            lAlignResultTop = Me.GetCorrespondingBlock.Query.Result_Position_Top 'to keep backwards compatibility

            'hier level
            If Not iDimension Is Nothing AndAlso iDimension.HierarchyActive Then
                lAlignResultTop = iDimension.Hierarchy.NodeAlignmentTop
            End If

            'apply behaviors
            If lAlignResultTop Then 'true default setting
                'Allways create condensed sum rowpatterns at the header sum rows, 
                'only create on_sum=first rowpatterns once in the header
                For Each lRowpattern In pFoot.RowPatterns.Values

                    'change header rowpattern to condensed & first
                    Call pHead.ChangeToConditionalSum(lRowpattern, True)

                    ' Each footer row pattern is handed to the header as a conditional sum and
                    ' takes the footer's format; pFoot is still set at this point, because it is
                    ' cleared only after the loop.
                    lRowpattern.Format = pFoot.Format

                    'copy existing struct member information into condensed sum rowpatterns
                    For Each lCell As RDCell In lRowpattern.Cell_Coll.Values
                        ' Struct member text is copied only into the cell at the group dimension's
                        ' start column; the Level > 0 test short-circuits before pGroupDimension,
                        ' which is Nothing at level 0.
                        If Me.Level > 0 AndAlso _
                        lRowpattern.RowDimension.IsStructure AndAlso _
                        lCell.PositionInCollection = pGroupDimension.StartCol Then

                            Call CopyStructMemberIntoCondSumRP(lCell, lRowpattern)
                        End If

                        ' Cells whose first component is a data cell get end-of-line alignment in
                        ' the condensed sum row.
                        If lCell.Components.Count > 0 AndAlso RDReportCommon.cRDCellComponent(lCell.Components.GetByIndex(0)).CellContext.IsDataCell Then
                            lCell.Format.CellStyle.HorizontalAlign = RDCellStyle.eHAlignVal.EndOfLine
                        End If
                    Next
                Next
                ' The footer is emptied, unformatted and unregistered before it is dropped, so
                ' nothing else refers to it afterwards.
                pFoot.RowPatterns.Clear()
                pFoot.OwnFormat = Nothing
                RDReportCommon.Elements_Remove(pFoot.Guid)
                pFoot = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Looks up the matching struct member component in the header and inserts a format-adjusted
    ''' clone into the condensed sum cell; when none matches, the cell is left unchanged and a debug
    ''' failure is logged.
    ''' </summary>
    Private Sub CopyStructMemberIntoCondSumRP(ByVal iCell As RDCell, ByVal iCondSum As RDRowpattern)
        'Description: copies a struct-member component from the header into the condensed sum rp
        ' Attention - clones the component, just retains the SetFixCells state

        'Locals:
        Dim lMemberComp As RDCellComponent

        'Begin:
        'get struct member cell-component out of the header
        lMemberComp = GetStructMemberField(iCell.PositionInCollection, iCondSum.StructMember)

        'check if found
        If Not lMemberComp Is Nothing Then
            'structure member found, clone (watches index-column in fix-cells groups), overwrite the format to pick up relevant format
            lMemberComp = RDReportCommon.cRDCellComponent(lMemberComp.Clone(False))
            ' The clone takes the condensed sum row's format so that it looks like the sum row,
            ' not the header row.
            lMemberComp.Format = iCondSum.Format
            iCell.InsertComponent(lMemberComp, True)
        Else
            Log.Debug.Fail("Structure Member not found in BW Catalog Fields.", "")
        End If
    End Sub

    ''' <summary>
    ''' Returns the first component found in the first row of any rule row pattern of the header, at
    ''' position iCellPos, whose dimension InfoObject and member both match iStructMember; returns
    ''' Nothing when no row pattern matches.
    ''' </summary>
    Private Function GetStructMemberField(ByVal iCellPos As Integer, ByVal iStructMember As RDMember) As RDCellComponent
        'Description: searches the head group for the struct member cell component to copy into the condensed sum rp

        'Locals:
        Dim lRowpattern As RDRowpattern, lRow As RDRow, lCell As RDCell, lCellComp As RDCellComponent

        'Begin:
        For Each lRowpattern In pHead.RowPatterns.Values
            If lRowpattern.IsRule Then
                ' Only the first row and the first component of each matching cell are examined.
                lRow = RDReportCommon.cRDRow(lRowpattern.GetRows.Item(1))
                If Not lRow Is Nothing Then
                    lCell = RDReportCommon.cRDCell(lRow.getCells.Item(iCellPos))
                    If Not lCell Is Nothing Then
                        lCellComp = RDReportCommon.cRDCellComponent(lCell.Components.Item(1))
                        ' Both the InfoObject and the member must be equal; a match on the
                        ' dimension alone is not enough.
                        If Not lCellComp Is Nothing AndAlso _
                        (lCellComp.CellContext.RowDimension.InfoObject = iStructMember.Dimension.InfoObject And _
                        lCellComp.CellContext.MemberX.Member = iStructMember.Member) Then
                            Return lCellComp
                        End If
                    Else
                        Log.Debug.Fail("Cell not found in Head Rowpattern at pos.: " & iCellPos, "")
                    End If
                End If
            End If
        Next lRowpattern
        Return Nothing 'no structure member was detected
    End Function
    ''' <summary>
    ''' Adds at most one hierarchy child group at Level + 1; callers rely on this to add one level
    ''' of nesting per call.
    ''' </summary>
    Private Sub CreateHierGroups(ByVal iDim As RDDimension)

        Dim llvl As Integer = 0
        Dim ldictHierLvls As SortedList
        Dim lDetail As RDGroup

        ' When the hierarchy dimension is not the last row dimension, one hierarchy child is built
        ' directly.
        If iDim.Posit < Me.GetCorrespondingBlock.Query.RowDimensions.Count Then
            '1. hierarchy reading structure is independent of the detail query structure
            '2. not leaf level

            lDetail = New RDGroup(Me)
            lDetail.CreateFromQuery(Me.Level + 1, , True)

            pDetails.Add(lDetail)
            Me.GetCorrespondingBlock.Groups.Add(lDetail.Guid, lDetail)

        Else
            'Hierarchy reading structure = hier level 1 - n
            '                              last hier level

            ldictHierLvls = iDim.HierNodeLevels.Item(1)

            ' Only the first node level's list is read, and llvl makes the loop stop after one
            ' pass: three nodes still yield a single child, and an empty list yields none.
            For Each lHierNode As RDHierNode In ldictHierLvls.Values

                If llvl = 1 Then
                    Exit For
                End If

                lDetail = New RDGroup(Me)
                lDetail.CreateFromQuery(Me.Level + 1, , True)
                pDetails.Add(lDetail)
                Me.GetCorrespondingBlock.Groups.Add(lDetail.Guid, lDetail)

                llvl = 1

            Next lHierNode
        End If

    End Sub
    ''' <summary>
    ''' Turns this group into a leaf: pDetails becomes an RDSections holding one detail section,
    ''' which makes isDetail true.
    ''' </summary>
    Private Sub GenerateDetail(Optional ByVal iStructmember As RDMember = Nothing, _
                               Optional ByVal iIsHierLevel As Boolean = False)
        Dim lSection As IRD_Element
        pDetails = New RDSections

        lSection = New RDSection(Me)
        Call RDReportCommon.cRDSection(lSection).CreateFromQuery("detail", iStructmember, iIsHierLevel)

        pDetails.Add(lSection)
    End Sub
    ''' <summary>
    ''' Builds the one child group for the next row dimension and registers it in the block's
    ''' Groups; it is reached only from CreateDetail, where Level is below the dimension count, so
    ''' Item(Level + 1) exists.
    ''' </summary>
    Private Sub ConstructDimension()
        'Description
        '1. creates detail group recursive

        Dim lDim As RDDimension
        Dim lGroup As IRD_Element

        lDim = Me.GetCorrespondingBlock.Query.RowDimensions.Item(Me.Level + 1)

        If Not lDim Is Nothing Then
            ' Plain dimensions get a normal child group; hierarchy dimensions go through the
            ' branch below.
            If Not lDim.IsStructure And Not lDim.HierarchyActive Then

                lGroup = New RDGroup(Me)
                RDReportCommon.cRDGroup(lGroup).CreateFromQuery(Me.Level + 1)
                pDetails.Add(lGroup)
                Me.GetCorrespondingBlock.Groups.Add(lGroup.Guid, lGroup)

            ElseIf lDim.HierarchyActive Then

                ' A hierarchy dimension that is the last row dimension gets a plain child without
                ' the hierarchy flag.
                If lDim.Posit < Me.GetCorrespondingBlock.Query.RowDimensions.Count Then
                    CreateHierGroups(lDim)
                Else
                    'create a group for leaf-level and dimension is left and query has only 1 row dimension (Flat Query)
                    lGroup = New RDGroup(Me)
                    RDReportCommon.cRDGroup(lGroup).CreateFromQuery(Me.Level + 1)
                    pDetails.Add(lGroup)
                    Me.GetCorrespondingBlock.Groups.Add(lGroup.Guid, lGroup)
                End If

            Else
                'create single group for structure member
                lGroup = New RDGroup(Me)
                RDReportCommon.cRDGroup(lGroup).CreateFromQuery(Me.Level + 1)
                pDetails.Add(lGroup)
                Me.GetCorrespondingBlock.Groups.Add(lGroup.Guid, lGroup)
            End If
        Else
            ' If no next dimension is found, pDetails is left as an empty RDGroups.
            Log.Debug.Fail("ConstructDimension: should never get here.", "")
        End If
    End Sub

    ''' <summary>
    ''' Plain flag; the context menu toggle and Deserialize are the writers shown here.
    ''' </summary>
    Public Property RepeatHeader() As Boolean
        Get
            Return pRepeatHeader
        End Get
        Set(ByVal Value As Boolean)
            pRepeatHeader = Value
        End Set
    End Property

    Public Property KeepGroupTogether() As Boolean
        Get
            Return pKeepGroupTogether
        End Get
        Set(ByVal Value As Boolean)
            pKeepGroupTogether = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the format the group shows: in merged mode its own format after initialization,
    ''' otherwise a clone of VisibleFormat with the head, foot and every detail format folded in
    ''' through AddFormat. The setter either stores a clone on the group or pushes the value down to
    ''' all its parts.
    ''' </summary>
    Public Overrides Property Format() As RDFormat
        Get
            Dim lEntry As DictionaryEntry
            Dim lFormat As RDFormat = Nothing

            If RDReportCommon.UseMergedFormating Then
                Call InitializeFormatIfNotYetDone()
                lFormat = MyBase.OwnFormat
            Else
                lFormat = Me.VisibleFormat.Clone

            End If

            ' Guids are cleared before children are folded in.
            lFormat.ClearGuids()

            If Not RDReportCommon.UseMergedFormating Then

                ' Head, foot and details are merged in the same order as the layout.
                If Not pHead Is Nothing Then lFormat.AddFormat(pHead.Format)
                If Not pFoot Is Nothing Then lFormat.AddFormat(pFoot.Format)
                If Not pDetails Is Nothing Then
                    For Each lEntry In pDetails
                        lFormat.AddFormat(CType(lEntry.Value, IRD_Element).Format)
                    Next lEntry

                End If
            End If
            Return lFormat
        End Get
        Set(ByVal Value As RDFormat)

            Dim lEntry As DictionaryEntry

            If RDReportCommon.UseMergedFormating Then

                ' A Nothing or empty value clears the group's own format instead of storing an
                ' empty one.
                If Value Is Nothing OrElse Value.IsEmpty Then
                    MyBase.OwnFormat = Nothing
                Else
                    MyBase.OwnFormat = Value.Clone
                End If

            Else
                ' Outside merged mode the group keeps no format of its own; every part receives
                ' the same value.
                If Not pHead Is Nothing Then pHead.Format = Value
                If Not pFoot Is Nothing Then pFoot.Format = Value
                If Not pDetails Is Nothing Then
                    For Each lEntry In pDetails
                        CType(lEntry.Value, IRD_Element).Format = Value
                    Next lEntry
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same aggregation as Format, but starting from ToolbarFormat and collecting each part's
    ''' FormatForToolbarCommands.
    ''' </summary>
    Public Overrides ReadOnly Property FormatForToolbarCommands() As RDFormat
        Get
            Dim lEntry As DictionaryEntry
            Dim lFormat As RDFormat = Nothing

            If RDReportCommon.UseMergedFormating Then
                Call InitializeFormatIfNotYetDone()
                lFormat = OwnFormat
            Else
                lFormat = Me.ToolbarFormat.Clone

            End If
            lFormat.ClearGuids()
            If Not RDReportCommon.UseMergedFormating Then

                If Not pHead Is Nothing Then lFormat.AddFormat(pHead.FormatForToolbarCommands)
                If Not pFoot Is Nothing Then lFormat.AddFormat(pFoot.FormatForToolbarCommands)
                If Not pDetails Is Nothing Then
                    For Each lEntry In pDetails
                        lFormat.AddFormat(CType(lEntry.Value, IRD_Element).FormatForToolbarCommands)
                    Next lEntry

                End If
            End If
            Return lFormat
        End Get
    End Property
    ''' <summary>
    ''' A group reports no internal borders of its own; its sections and rows carry them.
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

    ''' <summary>
    ''' Exposes the parts directly; Apply_ResultPosition or Delete_Children can leave the foot or
    ''' head as Nothing.
    ''' </summary>
    Public ReadOnly Property GetHead() As RDSection
        Get
            Return pHead
        End Get
    End Property
    Public ReadOnly Property GetFoot() As RDSection
        Get
            Return pFoot
        End Get
    End Property
    Public ReadOnly Property GetDetails() As IRD_Elements
        Get
            Return pDetails
        End Get
    End Property
    Public Overrides ReadOnly Property GetChildCollection() As IRD_Elements
        Get
            Return pDetails
        End Get
    End Property
    ''' <summary>
    ''' Concatenates head rows, the rows of each detail in collection order, then foot rows,
    ''' matching the vertical order used by setCoordinates; ApplyOuterBorders relies on this order
    ''' for its first and last rows.
    ''' </summary>
    Public Overrides ReadOnly Property GetRows() As RDRows
        Get
            Dim lDetail As IRD_Element
            Dim lRows As New RDRows

            If Not pHead Is Nothing Then
                lRows.Add(pHead.GetRows)
            End If

            If Not pDetails Is Nothing Then
                For Each lDetail In CType(pDetails, RDbElements).Values
                    lRows.Add(lDetail.GetRows)
                Next lDetail
            End If

            If pFoot IsNot Nothing Then
                lRows.Add(pFoot.GetRows)
            End If

            Return lRows
        End Get

    End Property
    Public Overrides ReadOnly Property GetTypeofMe() As System.Type
        Get
            GetTypeofMe = GetType(RDGroup)
        End Get
    End Property
    Public Overrides ReadOnly Property GetTreenode() As Syncfusion.Windows.Forms.Tools.TreeNodeAdv
        Get
            Return MyBase.pTreeNode
        End Get
    End Property
    Public Overrides ReadOnly Property CanFormat() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property CanBorder() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' True if the head, the foot or any detail has components; pDetails is expected to be set,
    ''' since, unlike head and foot, it is not checked for Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property HasComponents() As Boolean
        Get
            Dim lDetail As System.Collections.DictionaryEntry
            HasComponents = False

            If Not pHead Is Nothing Then
                HasComponents = HasComponents OrElse pHead.HasComponents
            End If
            If Not pFoot Is Nothing Then
                HasComponents = HasComponents OrElse pFoot.HasComponents
            End If

            For Each lDetail In pDetails
                HasComponents = HasComponents OrElse RDReportCommon.cRDbElement(lDetail.Value).HasComponents
            Next lDetail

            Return HasComponents
        End Get
    End Property
    Public Overrides ReadOnly Property HasMergedCells() As Boolean
        Get
            Dim lDetail As System.Collections.DictionaryEntry
            HasMergedCells = False

            If Not pHead Is Nothing Then
                HasMergedCells = HasMergedCells OrElse pHead.HasMergedCells
            End If
            If Not pFoot Is Nothing Then
                HasMergedCells = HasMergedCells OrElse pFoot.HasMergedCells
            End If

            For Each lDetail In pDetails
                HasMergedCells = HasMergedCells OrElse RDReportCommon.cRDbElement(lDetail.Value).HasMergedCells
            Next lDetail

            Return HasMergedCells
        End Get
    End Property

    ''' <summary>
    ''' Also true when pDetails is Nothing, because TypeOf Nothing Is RDGroups is False.
    ''' </summary>
    Public ReadOnly Property isDetail() As Boolean
        Get
            isDetail = False
            If Not TypeOf pDetails Is RDGroups Then
                isDetail = True
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property SectionType() As String
        Get
            Return Nothing
        End Get
    End Property
    Public Overrides ReadOnly Property getDetailType() As String
        Get
            Return "Group"
        End Get
    End Property
    ''' <summary>
    ''' A group has no size of its own; the getter returns -1 and the setter only logs a debug
    ''' failure.
    ''' </summary>
    Public Overrides Property Height() As Integer
        Get
            Return (-1)
        End Get
        Set(ByVal Value As Integer)
            Log.Debug.Fail("not applicable", "")
        End Set
    End Property
    Public Overrides Property Width() As Integer
        Get
            Return (-1)
        End Get
        Set(ByVal Value As Integer)
            Log.Debug.Fail("not applicable", "")
        End Set
    End Property
    Public Overrides Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As IRD_Element
        ' Copies by round-tripping through XML: the shared SerializeXMLDocument is replaced, this
        ' group is serialized into it and the new group, with the same parent, is deserialized
        ' with iClone True.
        Dim lNewRDGroup As New RDGroup(Parent)
        Dim lXMLelmt As Xml.XmlElement
        ' create a new instance of the drawing xmlfile
        RDReportCommon.SerializeXMLDocument = New Xml.XmlDocument
        ' serialize "this"
        lXMLelmt = Me.GetSerializedNode
        ' create a clone of "this"
        Call lNewRDGroup.Deserialize(lXMLelmt, True, Parent)
        ' If the clone has an own format, a cloned copy is registered in RDFormats and its styles
        ' are assigned back, so the new group's format gets fresh guids and no longer points to
        ' the original's.
        If Not lNewRDGroup.OwnFormat Is Nothing Then
            'set new unique guids
            Dim lCoreFormat As RDFormat = lNewRDGroup.OwnFormat.Clone
            'add format to guid-list
            RDReportCommon.RDFormats.AddFormat(lCoreFormat)

            ' The guids are cleared before the style instances from the registered copy are
            ' assigned.
            lNewRDGroup.OwnFormat.ClearGuids()
            'reuse existing instances
            lNewRDGroup.OwnFormat.CellStyle = lCoreFormat.CellStyle
            lNewRDGroup.OwnFormat.TextStyle = lCoreFormat.TextStyle
        End If

        Return lNewRDGroup
    End Function
    ''' <summary>
    ''' Removes head and foot recursively from the element registry and drops them, then lets the
    ''' base class run before the details and dimension are released.
    ''' </summary>
    Public Overrides Sub Delete_Children()
        If Not pHead Is Nothing Then
            pHead.Delete_Children()
            pHead.OwnFormat = Nothing
            RDReportCommon.Elements_Remove(pHead.Guid)
            pHead = Nothing
        End If
        If Not pFoot Is Nothing Then
            pFoot.Delete_Children()
            pFoot.OwnFormat = Nothing
            RDReportCommon.Elements_Remove(pFoot.Guid)
            pFoot = Nothing
        End If

        ' pDetails is cleared only after this call, so GetChildCollection still returns the
        ' details while the base method runs.
        MyBase.Delete_Children()

        pDetails = Nothing
        pGroupDimension = Nothing
    End Sub

    ''' <summary>
    ''' Applies a border along one outer edge of the group, using GetRows: top goes on every cell of
    ''' the first row, bottom on the last row, left on the first cell and right on the last cell of
    ''' each row. The group must have at least one row.
    ''' </summary>
    Public Overrides Sub ApplyOuterBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, _
        ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, _
        ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, _
        Optional ByVal lUserDefinedBorderWidth As Boolean = True, _
        Optional ByVal lUserDefinedBorderColor As Boolean = True, _
        Optional ByVal lUserDefinedPadding As Boolean = True)

        Dim lRows As RDRows = Me.GetRows

        Select Case iBorderType
            Case RDReportCommon.eBorderOrientation.Top
                ' The first row comes from the head when there is one.
                For Each lCell As RDCell In RDReportCommon.cRDRow(lRows.Item(1)).getCells.Values
                    lCell.Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Top, _
                        lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, _
                        lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next lCell

            Case RDReportCommon.eBorderOrientation.Bottom
                ' lRows.Count indexes the last row, which is a foot row when a foot exists.
                For Each lCell As RDCell In RDReportCommon.cRDRow(lRows.Item(lRows.Count)).getCells.Values
                    lCell.Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Bottom, _
                        lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, _
                        lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next lCell

            Case RDReportCommon.eBorderOrientation.Left
                For Each lRow As RDRow In lRows.Values
                    ' Left and right borders go on the first and last cell of every row; for a row
                    ' with 5 cells, the right border goes on cell 5.
                    RDReportCommon.cRDCell(lRow.getCells.Item(1)).Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Left, _
                        lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, _
                        lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next lRow

            Case RDReportCommon.eBorderOrientation.Right
                For Each lRow As RDRow In lRows.Values
                    RDReportCommon.cRDCell(lRow.getCells.Item(lRow.getCells.Count)).Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Right, _
                        lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, _
                        lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next lRow

            ' All and None both apply the four edges in turn through recursive calls.
            Case RDReportCommon.eBorderOrientation.All, RDReportCommon.eBorderOrientation.None
                Me.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Top, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, _
                    lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)

                Me.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Bottom, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, _
                    lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)

                Me.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, _
                    lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)

                Me.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, _
                    lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)

            Case Else
                'should never get here!
                Log.Trace.Fail("NI", "")

        End Select



    End Sub
    ''' <summary>
    ''' Passes every row of the group to that row's ApplyInternalBorders; iBorderType is not
    ''' consulted.
    ''' </summary>
    Public Overrides Sub ApplyInternalBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, _
        ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, _
        ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, _
        Optional ByVal lUserDefinedBorderWidth As Boolean = True, _
        Optional ByVal lUserDefinedBorderColor As Boolean = True, _
        Optional ByVal lUserDefinedPadding As Boolean = True)

        Dim lRows As RDRows = Me.GetRows()

        For Each lRow As RDRow In lRows.Values
            ' Each row receives the Right orientation with the caller's style, width, color and
            ' padding.
            lRow.ApplyInternalBorders(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, _
                                 lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, _
                                 lUserDefinedBorderColor, lUserDefinedPadding)

        Next
    End Sub

    ''' <summary>
    ''' Builds the group's popup menu: debug-only toggles, Delete Contents, then the items of the
    ''' format menu moved over from a menu created by the toolbar format.
    ''' </summary>
    Friend Overrides Sub CreateContextMenu()
        Dim lMenuItem As New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem

        pContextMenu = New Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
        pContextMenu.ParentBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem("")

        ' Repeat Header and Keep Group Together appear only in debug mode, inside the element
        ' properties submenu.
        If RDCommon.DebugMode Then
            Dim lElementMenu As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem = Me.GetElementPropertiesItem

            pContextMenu.ParentBarItem.Items.Add(lElementMenu)
            pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))

            lMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lMenuItem.Text = RDCommon.GetTextFromBW("432", "Repeat Header", "", "", "", "")
            AddHandler lMenuItem.Click, AddressOf ContextMenuRepeatHeader
            lElementMenu.Items.Add(lMenuItem)

            If RepeatHeader Then
                lMenuItem.Checked = True
            Else
                lMenuItem.Checked = False
            End If
            ' Repeat Header is disabled for leaf groups, whose details are sections rather than
            ' child groups.
            lMenuItem.Enabled = Not isDetail

            lMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lMenuItem.Text = RDCommon.GetTextFromBW("433", "Keep Group together", "", "", "", "")
            AddHandler lMenuItem.Click, AddressOf ContextMenuKeepGroupTogether
            lElementMenu.Items.Add(lMenuItem)

            If KeepGroupTogether Then
                lMenuItem.Checked = True
            Else
                lMenuItem.Checked = False
            End If
        End If

        ' Delete Contents and the separator are added in every mode, before the format check that
        ' can end the method early.
        lMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        lMenuItem.Text = RDCommon.GetTextFromBW("456", "Delete Contents", "", "", "", "") & "..."
        AddHandler lMenuItem.Click, AddressOf ContextMenuDeleteContent_Event
        pContextMenu.ParentBarItem.Items.Add(lMenuItem)

        pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))

        Dim lFormat As RDFormat = Me.ToolbarFormat
        ' Without a toolbar format, the menu keeps only the items added so far.
        If lFormat Is Nothing Then
            'No Context Menu item for nothing to format (special groups, custom cells) 
            Exit Sub
        End If

        'Allow Format LINE change there. Hier
        Dim lCanEditTextStyle As Boolean = True
        ' Text style editing is offered only if some part of the group has components.
        If Not Me.HasComponents Then
            lCanEditTextStyle = False
        End If
        lFormat.CanEditTextStyle = lCanEditTextStyle

        Dim pContextMenuStyle As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu = lFormat.CreateFormatContextMenu(True, lCanEditTextStyle, True)

        ' Always takes item 0 and removes it from the source menu before adding it here, so the
        ' items keep their order and the loop ends when the source is empty.
        While pContextMenuStyle.ParentBarItem.Items.Count > 0
            Dim lCurmenu As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem = pContextMenuStyle.ParentBarItem.Items(0)
            pContextMenuStyle.ParentBarItem.Items.Remove(lCurmenu)
            pContextMenu.ParentBarItem.Items.Add(lCurmenu)
        End While

        If RDCommon.Trace.Recorder.RecordTrace Then
            ' When trace recording is on, the menu is tagged with the block position and the
            ' group's top coordinate.
            RDCommon.Trace.Recorder.AddTraceListener(pContextMenu, "GROUP", Me.GetCorrespondingBlock.PositionInCollection.ToString, Me.GetCoordinates.Top.ToString, "X")
        End If

    End Sub
    ''' <summary>
    ''' Each toggle flips its flag and raises OnElementChanged with RedrawMode.None.
    ''' </summary>
    Sub ContextMenuRepeatHeader(ByVal sender As Object, ByVal e As EventArgs)

        RepeatHeader = Not RepeatHeader

        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, Me, Nothing)
    End Sub

    Sub ContextMenuKeepGroupTogether(ByVal sender As Object, ByVal e As EventArgs)

        KeepGroupTogether = Not KeepGroupTogether

        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, Me, Nothing)

    End Sub
    Private Sub GenerateName()

        ' For example, level 2 gives the shared prefix followed by " 2".
        Name = mNamePrefix & " " & Me.Level

    End Sub
    ''' <summary>
    ''' Lays out the group from iTop/iLeft and rebuilds its tree node. Inner groups chain head,
    ''' details and foot downwards; a leaf places only its first section. The group's bottom becomes
    ''' the bottom of the last part placed.
    ''' </summary>
    Public Overrides Sub setCoordinates(ByVal iTop As Integer, ByVal iLeft As Integer)
        Dim lCoordinates As New RDCommon.GridCordinates
        ' The tree node is created once and reused; its child nodes are cleared and re-added on
        ' every call.
        If pTreeNode Is Nothing Then pTreeNode = New Syncfusion.Windows.Forms.Tools.TreeNodeAdv
        pTreeNode.Nodes.Clear()

        If Not pGroupDimension Is Nothing Then
            pTreeNode.Text = Name & ": " & pGroupDimension.Text
        Else
            pTreeNode.Text = Name
        End If
        pTreeNode.Tag = Me

        pTreeNode.Font = New Font(pTreeNode.Font.FontFamily, 10, FontStyle.Bold)
        ' Bold 10-point text and node image 464 distinguish group nodes in the tree.
        RDReportCommon.SetNodeImage(pTreeNode, 464, 0, 0)

        pCoordinates.Top = iTop
        pCoordinates.Left = iLeft
        ' A group always spans the block's full column count.
        pCoordinates.Right = Me.GetCorrespondingBlock.GetCols

        If Not isDetail Then

            If Not pHead Is Nothing Then
                pHead.setCoordinates(iTop, iLeft)
                lCoordinates = pHead.GetCoordinates
            End If

            If Not pDetails Is Nothing Then
                Dim lDetail As IRD_Element
                For Each lDetail In CType(pDetails, RDbElements).Values
                    ' Each part starts one row below the bottom of the part before it, chaining
                    ' from the head: if the head's Bottom is 6, the first detail starts at 7.
                    lDetail.setCoordinates(lCoordinates.Bottom + 1, lCoordinates.Left)
                    lCoordinates = lDetail.GetCoordinates
                Next lDetail
            End If

            If Not pFoot Is Nothing Then
                pFoot.setCoordinates(lCoordinates.Bottom + 1, lCoordinates.Left)
                lCoordinates = pFoot.GetCoordinates
            End If

            pCoordinates.Bottom = lCoordinates.Bottom
        Else
            Dim lSection As RDSection
            ' A leaf group takes only its first section into account, both for placement and for
            ' its bottom.
            lSection = RDReportCommon.cRDSection(pDetails.Item(1))
            lSection.setCoordinates(iTop, iLeft)
            pCoordinates.Bottom = lSection.GetCoordinates.Bottom
        End If

        If Not pHead Is Nothing Then
            pTreeNode.Nodes.Add(pHead.GetTreenode)
        End If


        ' Tree children follow the layout order: head, then child groups or the first detail
        ' section, then foot.
        If Not isDetail Then
            For Each lGroup As RDGroup In CType(pDetails, RDGroups).Values
                pTreeNode.Nodes.Add(lGroup.GetTreenode)
            Next lGroup
        Else
            Dim lSection As RDSection, lDetail As IRD_Element
            lDetail = pDetails.Item(1)
            lSection = RDReportCommon.cRDSection(lDetail)
            pTreeNode.Nodes.Add(lSection.GetTreenode)
        End If

        If Not pFoot Is Nothing Then
            pTreeNode.Nodes.Add(pFoot.GetTreenode)
        End If


    End Sub
    ''' <summary>
    ''' Writes a "Group" element: the IsDetail attribute, base data, a Dimension element (empty at
    ''' level 0), optional flag elements, a Head wrapper, each detail's own element, then a Foot
    ''' wrapper. SerializeXMLDocument must already be set, as Clone does before calling this.
    ''' </summary>
    Public Overrides ReadOnly Property GetSerializedNode() As Xml.XmlElement
        Get
            Dim lXMLelmt As Xml.XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Group")
            Dim lXMLchild1 As Xml.XmlElement

            ' Deserialize reads this attribute to choose between RDSections and RDGroups.
            lXMLelmt.SetAttribute("IsDetail", Me.isDetail.ToString)
            SerializeBase(lXMLelmt)

            lXMLchild1 = RDReportCommon.SerializeXMLDocument.CreateElement("Dimension")
            If Not pGroupDimension Is Nothing Then
                ' Only the InfoObject name is stored; Deserialize resolves it against the block's
                ' query.
                lXMLchild1.InnerText = pGroupDimension.InfoObject
            End If
            lXMLelmt.AppendChild(lXMLchild1)

            ' The flag elements are written only when True, so on reading, absence means False.
            If pRepeatHeader Then
                lXMLchild1 = RDReportCommon.SerializeXMLDocument.CreateElement("RepeatHeader")
                lXMLelmt.AppendChild(lXMLchild1)
                lXMLchild1.InnerText = pRepeatHeader.ToString
            End If

            If pKeepGroupTogether Then
                lXMLchild1 = RDReportCommon.SerializeXMLDocument.CreateElement("KeepGroupTogether")
                lXMLelmt.AppendChild(lXMLchild1)
                lXMLchild1.InnerText = pKeepGroupTogether.ToString
            End If

            If Not pHead Is Nothing Then
                lXMLchild1 = RDReportCommon.SerializeXMLDocument.CreateElement("Head")
                lXMLchild1.AppendChild(pHead.GetSerializedNode)
                lXMLelmt.AppendChild(lXMLchild1)
            End If

            ' Details are written unwrapped, so they come back as "Group" or "Section" child
            ' elements of this node.
            For Each lDetail As IRD_Element In CType(pDetails, RDbElements).Values
                lXMLelmt.AppendChild(lDetail.GetSerializedNode)
            Next lDetail

            If Not pFoot Is Nothing Then
                lXMLchild1 = RDReportCommon.SerializeXMLDocument.CreateElement("Foot")
                lXMLchild1.AppendChild(pFoot.GetSerializedNode)
                lXMLelmt.AppendChild(lXMLchild1)
            End If

            Return lXMLelmt
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the group from a node written by GetSerializedNode: base data, dimension, flags,
    ''' head, then either detail sections or child groups plus foot. Child groups are registered in
    ''' the block's Groups, as during construction.
    ''' </summary>
    Public Overrides Sub Deserialize(ByVal iNode As Xml.XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement)
        Dim lNodeList As Xml.XmlNodeList
        Dim lNewRDGroup As RDGroup
        Dim lNewRDSection As RDSection

        DeserializeBase(iNode, iClone)  'base attributes

        ' Keeps the position at 1 or above, the value set by the constructor.
        If pPositionInCollection < 1 Then
            pPositionInCollection = 1
        End If

        ' The Dimension element must be present; an empty value at level 0 is also passed to the
        ' lookup.
        pGroupDimension = RDReportCommon.GetDimensionByName(iNode.SelectSingleNode("Dimension").InnerText, GetCorrespondingBlock.Query.QueryID)

        ' Flags are only overwritten when their element exists, so a new group keeps False
        ' otherwise.
        If Not iNode.SelectSingleNode("RepeatHeader") Is Nothing Then
            pRepeatHeader = CBool(iNode.SelectSingleNode("RepeatHeader").InnerText)
        End If

        If Not iNode.SelectSingleNode("KeepGroupTogether") Is Nothing Then
            pKeepGroupTogether = CBool(iNode.SelectSingleNode("KeepGroupTogether").InnerText)
        End If

        lNodeList = iNode.SelectNodes("Head")
        If lNodeList.Count > 0 Then
            pHead = New RDSection(Me)
            pHead.Deserialize(lNodeList.Item(0).SelectSingleNode("Section"), iClone, Me)
        End If


        ' CBool reads the "True"/"False" text that Boolean.ToString wrote.
        If CBool(iNode.GetAttribute("IsDetail")) Then
            pDetails = New RDSections

            For Each lChild As Xml.XmlNode In iNode.SelectNodes("Section")
                lNewRDSection = New RDSection(Me)
                lNewRDSection.Deserialize(lChild, iClone, Me)
                pDetails.Add(lNewRDSection)
            Next lChild

        Else

            ' Child groups are deserialized recursively and registered as they are read.
            pDetails = New RDGroups
            lNodeList = iNode.SelectNodes("Group")
            For Each lChild As Xml.XmlElement In lNodeList
                lNewRDGroup = New RDGroup(Me)
                lNewRDGroup.Deserialize(lChild, iClone, Me)
                pDetails.Add(lNewRDGroup)
                Me.GetCorrespondingBlock.Groups.Add(lNewRDGroup.Guid, lNewRDGroup)
            Next lChild


            ' The Foot element is read only for non-leaf groups; leaf groups built by
            ' CreateFromQuery never have a foot.
            lNodeList = iNode.SelectNodes("Foot")
            If lNodeList.Count > 0 Then
                pFoot = New RDSection(Me)
                pFoot.Deserialize(lNodeList.Item(0).SelectSingleNode("Section"), iClone, Me)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Exports the group to the RI XML document. Inner levels become a "group" element named "g"
    ''' plus Level, with flags, header, a detail wrapper and footer. A leaf appends its detail
    ''' sections directly to the parent, so with two row dimensions g0 and g1 are written and the
    ''' level-2 sections land inside g1's detail node.
    ''' </summary>
    Public Overrides Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As Xml.XmlElement)

        If Level < Me.GetCorrespondingBlock.Query.RowDimensions.Count Then
            Dim lGroupNode As Xml.XmlElement
            'structure

            lGroupNode = RDReportCommon.RIXMLDocument.CreateElement("group")
            lGroupNode.SetAttribute("name", "g" & Level)
            ' Level 0 has no dimension, so characname is omitted there.
            If Level <> 0 Then
                lGroupNode.SetAttribute("characname", pGroupDimension.InfoObject)
            End If

            Dim lSubNode As Xml.XmlElement 'node to allow a uniform structure

            If pRepeatHeader Then

                lSubNode = RDReportCommon.RIXMLDocument.CreateElement("repeatheaderonnewpage")
                lGroupNode.AppendChild(lSubNode)

                ' The flag value is written as an element named after the lowercase Boolean, which
                ' is "true" since this runs only when the flag is set.
                Dim lNodeValue As Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement(pRepeatHeader.ToString.ToLower)
                lSubNode.AppendChild(lNodeValue)

            End If

            If pKeepGroupTogether Then

                lSubNode = RDReportCommon.RIXMLDocument.CreateElement("keepgrouptogether")
                lGroupNode.AppendChild(lSubNode)

                Dim lNodeValue As Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement(KeepGroupTogether.ToString.ToLower)
                lSubNode.AppendChild(lNodeValue)
            End If

            ' A missing head or foot is replaced by an empty placeholder, so each exported group
            ' has both a header and a footer.
            If pHead Is Nothing Then
                lGroupNode.AppendChild(Get_Empty_HeadFoot_XML("header"))
            Else
                pHead.Append_XML(lVersion, lGroupNode)
            End If

            If Not pDetails Is Nothing Then

                ' Every detail is wrapped in one "detail" element, written between header and
                ' footer.
                Dim lDetailNode As Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("detail")
                pDetails.Append_XML(lVersion, lDetailNode)
                lGroupNode.AppendChild(lDetailNode)

            End If

            If pFoot Is Nothing Then
                lGroupNode.AppendChild(Get_Empty_HeadFoot_XML("footer"))
            Else
                pFoot.Append_XML(lVersion, lGroupNode)
            End If

            iParentNode.AppendChild(lGroupNode)
        Else

            ' Leaf groups add no wrapper of their own; only their detail sections are exported.
            pDetails.Append_XML(lVersion, iParentNode)

        End If

    End Sub

    ''' <summary>
    ''' Builds an empty header or footer holding one band named by type and level, for example
    ''' "footer2" at level 2.
    ''' </summary>
    Function Get_Empty_HeadFoot_XML(ByVal iType As String) As Xml.XmlElement

        Dim lXMLElmtP As Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement(iType)
        Dim lXMLElmtBnd As Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("band")
        lXMLElmtBnd.SetAttribute("name", iType & Level)
        lXMLElmtP.AppendChild(lXMLElmtBnd)
        Return lXMLElmtP

    End Function
End Class
