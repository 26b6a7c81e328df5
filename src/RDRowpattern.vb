' Models a row pattern, a group of report rows inside one section of a block, held in pRow_Coll
' under 1-based keys. Rows come from several sources: the block's query through CreateFromQuery,
' the generic hierarchy kinds, templates through CreateEmptyRow, or XML through Deserialize, which
' Clone also uses after a round trip through GetSerializedNode. Row and column edits suppress
' events while they change pRow_Coll. They then restore the caller's flag, recompute merges over
' every row pattern of the block and fire redraws, and undo commands call back into DeleteRow and
' RestoreRow. setCoordinates stacks the rows below each other and rebuilds the tree node, while
' the Append_XML paths turn IsRule, IsConditionalSum, isHierNode and the generic kind into RI rule
' XML in two versions.
Imports System.Xml
Imports dramevel.bi.et.common.appl
Imports Syncfusion.Windows.Forms.Tools.XPMenus

''' <summary>
''' Every member that reaches the parent casts it with cRDSection, so Parent must be an RDSection; a
''' missing parent is accepted only in the constructor, where it marks the pattern as header.
''' </summary>
Public Class RDRowpattern
    Inherits RDbElement
    ''Functionality: Implements a Rowpattern which holds row definition(s)

    Public Type As String
    ''' <summary>
    ''' Rows are keyed by their 1-based position and the creation paths add with key Count + 1, so a
    ''' pattern with three rows has keys 1 to 3 and pRow_Coll(pRow_Coll.Count) is the last one.
    ''' GetRows and GetChildCollection both hand out this same instance.
    ''' </summary>
    Dim pRow_Coll As New RDRows
    ''' <summary>
    ''' Raised once at the end of CreateFromQuery, after the rows exist and the bottom coordinate
    ''' has been set.
    ''' </summary>
    Public Event RowPatternCreated(ByVal iRowPattern As RDRowpattern)
    ''' <summary>
    ''' The structure member this pattern stands for; GetSerializedNode writes it as a StructMember
    ''' element or, for plain rules, as a RuleMember node, and the rule XML compares the current row
    ''' key with its Member text.
    ''' </summary>
    Private pStructMember As RDMember
    ''' <summary>
    ''' Filled only for hierarchy patterns; Deserialize rebuilds it from the HierNode, HierNodeText,
    ''' HierNodeValue and HierLevel elements, and the hierarchy rule XML reads its key, value and
    ''' level.
    ''' </summary>
    Private pHierNode As RDHierNode
    ''' <summary>
    ''' Serialized by enum name and read back only when Enum.IsDefined accepts the name, so an
    ''' unknown name leaves the current value.
    ''' </summary>
    Private pHeaderFooterType As RDCommon.eHeaderFooterType
    ''' <summary>
    ''' The two page break flags are mirrored into the parent section by their property setters;
    ''' Deserialize writes the fields directly and leaves the section untouched.
    ''' </summary>
    Private pPageBreakBefore As Boolean
    Private pPageBreakAfter As Boolean
    ''' <summary>
    ''' Stays at the first enum value, GenericStructMember, unless CreateGenericRowPattern or
    ''' Deserialize sets it; GenericLeaf and GenericRest change the hierarchy rule XML.
    ''' </summary>
    Private pGenericType As eGenericRowPatternType
    ''' <summary>
    ''' Rule patterns get another tree image, an extra delete item in the context menu, their own
    ''' serialization of the struct member and a rowpatternrule instead of a default rule in the RI
    ''' XML.
    ''' </summary>
    Private pIsRule As Boolean
    ''' <summary>
    ''' Set by CreateFromQuery from its hierarchy argument, by every generic kind except
    ''' GenericStructMember, and by Deserialize; while it is True, GetSerializedNode reads
    ''' pHierNode, so that must be set as well.
    ''' </summary>
    Private pIsHiernode As Boolean
    ''' <summary>
    ''' Exposed as isHeaderOrFooter; the constructor forces it True whenever no parent section is
    ''' given.
    ''' </summary>
    Private pIsHeader As Boolean
    ''' <summary>
    ''' Serialized as IsConditionalSum and read back only for the exact text True.
    ''' </summary>
    Private pIsConditionalSum As Boolean = False

    ''' <summary>
    ''' Shared by all instances and looked up once, when the type is first used; GenerateName puts
    ''' it in front of the position number.
    ''' </summary>
    Private Shared mNamePrefix As String = RDCommon.GetTextFromBW("920", "Section")

#Region "Creation and Deserialization"
    ''' <summary>
    ''' Kinds of generic pattern made by CreateGenericRowPattern; every kind except
    ''' GenericStructMember marks the pattern as a hierarchy node.
    ''' </summary>
    Public Enum eGenericRowPatternType
        GenericStructMember
        GenericTextNode
        GenericMembernode
        GenericLeaf
        GenericRest
    End Enum

    ''' <summary>
    ''' Init. Rowpattern
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal iParentSection As RDSection, Optional ByVal iIsHeader As Boolean = False)
        ' The parent is stored before anything else because the Nothing check and the Level copy
        ' below both depend on it.
        pParent = iParentSection
        pIsHeader = iIsHeader
        pIsRule = False

        ' Without a section the pattern is treated as a header and keeps its default Level, since
        ' there is nothing to copy it from.
        If Parent Is Nothing Then
            pIsHeader = True
            Return
        End If

        ' A pattern sits on the same grouping level as its section; CreateDetail, CreateFootRow
        ' and the rule XML use this level to index the query's row dimensions.
        Level = pParent.Level

    End Sub

    ''' <summary>
    ''' Stores the struct member and hierarchy flag, then lets the section's type decide how many
    ''' rows to build: header and detail build one, a footer one per member of
    ''' iRowsStructureDimension or a single one when that is Nothing. The bottom coordinate is then
    ''' read from the last row, so each branch has to leave at least one row behind.
    ''' </summary>
    Public Sub CreateFromQuery(Optional ByVal iStructMember As RDMember = Nothing, Optional ByVal iHierlevel As Boolean = False, Optional ByVal iRowsStructureDimension As RDDimension = Nothing)
        ''Functionality: Creates a new Rowpattern depending on its parent and the structure of RowDimensions

        pStructMember = iStructMember
        pIsHiernode = iHierlevel

        ' Progress notice for the UI, shown before any row is built.
        RDReportCommon.OnCurrentOperationChanged(RDCommon.GetTextFromBW("038", "Building Rowpattern"), 1)

        ' The section's type string is copied here and later written to the Type element on
        ' serialization.
        Type = RDReportCommon.cRDSection(Parent).Type

        Select Case Type
            Case "header"
                CreateHead()
            Case "detail"
                If iRowsStructureDimension Is Nothing Then
                    CreateDetail(pStructMember)
                Else
                    CreateDetail(iStructMember)
                End If


            ' The footer receives both the member and the dimension; CreateFoot decides between
            ' one row and one row per member.
            Case "footer"
                CreateFoot(pStructMember, iRowsStructureDimension)

            ' Any other section type only logs a debug failure and adds no row.
            Case Else
                Log.Debug.Fail("Case Else")
        End Select


        ' With keys 1 to Count, key Count addresses the last row, so the pattern ends where its
        ' last row ends; a footer built with two members reads the row under key 2.
        pCoordinates.Bottom = CType(pRow_Coll(pRow_Coll.Count), RDRow).GetCoordinates.Bottom
        ' Listeners receive the finished pattern with rows and bottom coordinate in place.
        RaiseEvent RowPatternCreated(Me)

    End Sub

    ''' <summary>
    ''' Builds the single header row from the query; level 0 gets the generic Headers text as name,
    ''' deeper levels take the InfoObject of the section's row dimension.
    ''' </summary>
    Private Sub CreateHead()
        Dim lRow As New RDRow(Me)
        lRow.CreateFromQuery(False)

        If Level = 0 Then
            pName = RDCommon.GetTextFromBW("052", "Headers") 'Headers
        Else
            pName = DirectCast(Parent, RDSection).RowDimension.InfoObject
        End If
        ' + binds tighter than &, so the number is computed first: on an empty collection the name
        ' becomes "Row 1" when the fallback text is used.
        lRow.Name = RDCommon.GetTextFromBW("015", "Row") & " " & pRow_Coll.Count + 1
        lRow.SetPositionInCollection(pRow_Coll.Count + 1)
        ' The key is the constant 1, which equals Count + 1 only while the collection is empty, as
        ' it is right after construction.
        pRow_Coll.Add(1, lRow)

    End Sub

    ''' <summary>
    ''' Names the pattern after the InfoObject of the query's row dimension at this Level and
    ''' appends one row built for iMember under key Count + 1.
    ''' </summary>
    Private Sub CreateDetail(Optional ByVal iMember As RDMember = Nothing)
        Dim iDimension As RDDimension = GetCorrespondingBlock.Query.RowDimensions(Level)
        Dim lRow As New RDRow(Me)
        lRow.CreateFromQuery(False, iMember)

        pName = iDimension.InfoObject
        ' The name number is Count + 1 taken before the add, so the first detail row is numbered
        ' 1.
        lRow.Name = RDCommon.GetTextFromBW("015", "Row") & " " & pRow_Coll.Count + 1

        lRow.SetPositionInCollection(pRow_Coll.Count + 1)
        pRow_Coll.Add(pRow_Coll.Count + 1, lRow)
    End Sub

    ''' <summary>
    ''' Without a structure dimension one row is made for the given member; with one, each member of
    ''' the dimension gets its own row in the order Members.Values yields them, so three members
    ''' give rows keyed 1, 2 and 3.
    ''' </summary>
    Private Sub CreateFoot(Optional ByVal iSuccDimStructMember As RDMember = Nothing, Optional ByVal iRowsStructureDimension As RDDimension = Nothing)
        If iRowsStructureDimension Is Nothing Then
            CreateFootRow(iSuccDimStructMember)
        Else
            Dim lStructMember As RDMember
            For Each lStructMember In iRowsStructureDimension.Members.Values
                CreateFootRow(lStructMember)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Adds one footer row for iStructMember at key Count + 1; the pattern name is reset on each
    ''' call to the same value, the Footers text on level 0 or the row dimension's InfoObject
    ''' otherwise.
    ''' </summary>
    Private Sub CreateFootRow(ByVal iStructMember As RDMember)
        Dim iDimension As RDDimension = GetCorrespondingBlock.Query.RowDimensions(Level)
        Dim lRow As New RDRow(Me)
        lRow.CreateFromQuery(False, iStructMember)
        If Level = 0 Then
            pName = RDCommon.GetTextFromBW("053", "Footers") 'Footers
        Else
            pName = iDimension.InfoObject
        End If

        lRow.Name = RDCommon.GetTextFromBW("015", "Row") & " " & pRow_Coll.Count + 1

        lRow.SetPositionInCollection(pRow_Coll.Count + 1)
        pRow_Coll.Add(pRow_Coll.Count + 1, lRow)
    End Sub

    ''' <summary>
    ''' Builds a pattern for one generic kind: the kind fixes the name and the hierarchy flag, then
    ''' one row is created from the query and appended. The row is built after the Select, so even
    ''' an unknown kind, which only logs, still gets a row.
    ''' </summary>
    Public Sub CreateGenericRowPattern(ByVal iType As eGenericRowPatternType)
        Type = RDReportCommon.cRDSection(Parent).Type
        pGenericType = iType
        Dim lGenericRow As New RDRow(Me)
        Select Case iType
            Case eGenericRowPatternType.GenericTextNode
                pName = "Generic_Textnode"
                pIsHiernode = True

            Case eGenericRowPatternType.GenericStructMember
                pName = "Generic_StructMember"

            Case eGenericRowPatternType.GenericMembernode
                pName = "Generic_MemberNode"
                pIsHiernode = True

            Case eGenericRowPatternType.GenericLeaf
                pName = "Generic_Leaf"
                pIsHiernode = True

            Case eGenericRowPatternType.GenericRest
                pName = "Generic_Rest"
                pIsHiernode = True

            Case Else
                Log.Debug.Fail("Case Else")
        End Select
        lGenericRow.CreateFromQuery(False)
        lGenericRow.SetPositionInCollection(pRow_Coll.Count + 1)
        ' This Add overload takes only the row; its position was set to Count + 1 on the line
        ' before.
        pRow_Coll.Add(lGenericRow)

    End Sub

    ''' <summary>
    ''' Uses the first row of iRowpat as the column template for this pattern; a Nothing pattern
    ''' passes Nothing on, where AdjustNoCols logs and returns. Any exception is logged and
    ''' swallowed, so the caller is never interrupted.
    ''' </summary>
    Public Sub AlignCellsAfterInsertRow(ByVal iRowpat As RDRowpattern)
        Try
            Dim lSourceRow As RDRow = Nothing
            If iRowpat IsNot Nothing Then
                lSourceRow = RDReportCommon.cRDRow(iRowpat.pRow_Coll.Item(1))
            End If
            AdjustNoCols(lSourceRow)
        Catch ex As Exception
            Log.Trace.Exception(ex, "error in CopyCellsforRule")
        End Try


    End Sub


    ''' <summary>
    ''' Makes this pattern's first row match iSourceRow: missing columns are cloned from the source,
    ''' surplus columns are folded into the last source column and deleted, and then widths are
    ''' copied. With a source of 3 cells and a rule row of 5, the components of cells 5 and 4 move
    ''' into cell 3, columns 5 and 4 are deleted from every row, and widths 1 to 3 follow the
    ''' source.
    ''' </summary>
    Public Sub AdjustNoCols(ByVal iSourceRow As RDRow)
        Dim lCell As RDCell
        Dim lNewCell As RDCell

        Dim lCompLastCell As RDCell
        Dim lRuleCell As RDCell
        Dim lNewCellComp As RDCellComponent


        Dim lRule_Row As RDRow


        'Here we stand if we want to insert a row from a rule

        Dim i As Integer
        ' A missing source row ends the method after a debug failure, before pRow_Coll is touched.
        If iSourceRow Is Nothing Then
            Log.Debug.Fail("Parent Section's Row is Nothing")
            Return
        End If
        ' The source column count drives both the grow and the shrink branch below.
        Dim lSourceNoCols As Integer = iSourceRow.getCells.Count

        ' Only the first row is compared and grown; shrinking goes through DeleteColumn, which
        ' acts on every row of the pattern.
        lRule_Row = RDReportCommon.cRDRow(pRow_Coll.Item(1))

        Log.Debug.Assert(lRule_Row IsNot Nothing, "Rowpattern is empty")


        Dim lCurrentCols As Integer = lRule_Row.getCells.Count
        'we need to change <SourceRow and the ones built from the query
        If lCurrentCols < lSourceNoCols Then
            'The row has to get new Cells

            For i = lCurrentCols + 1 To lSourceNoCols
                ' Each new cell is a clone of the source cell at the same column, reparented to
                ' the rule row before it is added.
                lCell = RDReportCommon.cRDCell(iSourceRow.getCells(i))

                lNewCell = RDReportCommon.cRDCell(lCell.Clone)
                lNewCell.Parent = lRule_Row
                lRule_Row.AddCell(lNewCell)

            Next i
        ElseIf lSourceNoCols < lCurrentCols Then
            'The the last cell of the SourceRow has to hold more than one component, we have to move the components of the last cells to the last source cell...

            lCompLastCell = RDReportCommon.cRDCell(lRule_Row.getCells(lSourceNoCols))

            ' Walks from the right so that deleting column i never shifts a column still to be
            ' visited.
            For i = lCurrentCols To lSourceNoCols + 1 Step -1
                lRuleCell = RDReportCommon.cRDCell(lRule_Row.getCells(i))

                'Move the components from the external row to the  last cell of the other row
                For Each lNewCellComp In lRuleCell.Components.Values
                    ' Each component is reparented before insertion so it points at the cell that
                    ' now holds it.
                    lNewCellComp.Parent = lCompLastCell
                    lCompLastCell.InsertComponent(lNewCellComp)
                Next
                'delete  the last cell of the rule-row
                DeleteColumn(i)
            Next

        End If


        ' The loop bound is the column count taken before growing, and the check keeps i inside
        ' the source: with a rule row of 2 and a source of 4, widths are copied for columns 1 and
        ' 2 only, and the two cloned cells keep what cloning gave them.
        For i = 1 To lCurrentCols


            If i <= lSourceNoCols Then
                lRuleCell = RDReportCommon.cRDCell(lRule_Row.getCells(i))
                lRuleCell.Width = RDReportCommon.cRDCell(iSourceRow.getCells(i)).Width
            End If

        Next
    End Sub

    ''' <summary>
    ''' Walks rows, cells and components in collection order; the first BWField component tied to a
    ''' hierarchy node gets HasExpander True and every later one gets False.
    ''' </summary>
    Public Sub SetHierarchyExpander()
        Dim lExpanderSet As Boolean = False
        Dim lRow As RDRow
        Dim lCell As RDCell
        For Each lRow In GetRows.Values
            For Each lCell In lRow.getCells.Values
                For Each lComponent As RDCellComponent In lCell.Components.Values
                    If lComponent.Type = RDCellComponent.eComponentType.BWField AndAlso lComponent.CellContext.HierNode IsNot Nothing Then
                        lComponent.CellContext.HierNode.HasExpander = Not lExpanderSet
                        If Not lExpanderSet Then
                            lExpanderSet = True
                        End If
                    End If
                Next
            Next
        Next
    End Sub


#End Region


#Region "Properties"

    ''' <summary>
    ''' Setting either page break flag also writes it to the parent section, so Parent must be set;
    ''' the context-menu toggles go through these setters.
    ''' </summary>
    Public Property PageBreakAfter As Boolean
        Get
            Return pPageBreakAfter
        End Get
        Set(ByVal value As Boolean)
            pPageBreakAfter = value
            RDReportCommon.cRDSection(Parent).PageBreakAfter = pPageBreakAfter
        End Set
    End Property

    Public Property PageBreakBefore As Boolean
        Get
            Return pPageBreakBefore
        End Get
        Set(ByVal value As Boolean)
            pPageBreakBefore = value
            RDReportCommon.cRDSection(Parent).PageBreakBefore = pPageBreakBefore
        End Set
    End Property



    ''' <summary>
    ''' With merged formatting the pattern's own format is used, initialized on first use; otherwise
    ''' a clone of the visible format is combined with every row's Format through AddFormat. Guids
    ''' are cleared on the result in both modes.
    ''' </summary>
    Public Overrides Property Format() As RDFormat
        Get
            Dim Result As RDFormat = Nothing

            If RDReportCommon.UseMergedFormating Then
                InitializeFormatIfNotYetDone()
                Result = OwnFormat
            Else
                Result = VisibleFormat.Clone()
            End If

            Result.ClearGuids()

            If Not RDReportCommon.UseMergedFormating Then
                For Each lRow As DictionaryEntry In GetChildCollection
                    Result.AddFormat(RDReportCommon.cRDRow(lRow.Value).Format)
                Next
            End If

            Return Result
        End Get
        Set(ByVal value As RDFormat)
            ' In merged mode a Nothing or empty value removes the own format and anything else is
            ' stored as a clone; otherwise the pattern keeps nothing and the value is passed on to
            ' each row.
            If RDReportCommon.UseMergedFormating Then
                If value Is Nothing OrElse value.IsEmpty Then
                    OwnFormat = Nothing
                Else
                    OwnFormat = value.Clone()
                End If
            Else
                For Each lRow As DictionaryEntry In GetChildCollection
                    RDReportCommon.cRDRow(lRow.Value).Format = value
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same two modes as Format, but starting from ToolbarFormat(True) and collecting the rows'
    ''' toolbar formats.
    ''' </summary>
    Public Overrides ReadOnly Property FormatForToolbarCommands() As RDFormat
        Get
            Dim Result As RDFormat = Nothing

            If RDReportCommon.UseMergedFormating Then
                InitializeFormatIfNotYetDone()
                Result = OwnFormat
            Else

                Result = ToolbarFormat(True).Clone
            End If

            Result.ClearGuids()

            If Not RDReportCommon.UseMergedFormating Then
                For Each lRow As DictionaryEntry In GetChildCollection
                    Result.AddFormat(RDReportCommon.cRDRow(lRow.Value).FormatForToolbarCommands)
                Next
            End If

            Return Result
        End Get
    End Property


    ''' <summary>
    ''' A pattern reports no internal borders of its own, neither horizontal nor vertical.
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
    ''' Both accessors return pRow_Coll itself, so changes made through either reach this pattern.
    ''' </summary>
    Public Overrides ReadOnly Property GetRows() As RDRows
        Get
            Return pRow_Coll
        End Get
    End Property

    Public Overrides ReadOnly Property GetChildCollection() As IRD_Elements
        Get
            Return pRow_Coll
        End Get
    End Property


    ''' <summary>
    ''' Each row adds its cells of column iColumn to eCells, so the caller's collection accumulates
    ''' across rows in row order.
    ''' </summary>
    Public Overloads Sub GetCells(ByRef eCells As RDCells, ByVal iColumn As Integer)
        ''Functionality: Returns all cells (of one column) of my rows

        Dim lRow As RDRow
        For Each lRow In GetRows.Values
            lRow.CollectCells(eCells, iColumn)
        Next
    End Sub


    ''' <summary>
    ''' Flattens all cells, in row order and then cell order, into a new collection;
    ''' UpdateMergeInformation hands this list to each merge master.
    ''' </summary>
    Public Overloads Function GetCells() As RDCells
        ''Functionality: Returns a collection of all cells of all rows


        Dim lRow As RDRow
        Dim lCell As RDCell
        Dim lCells As New RDCells
        For Each lRow In GetRows.Values
            For Each lCell In lRow.getCells.Values
                lCells.Add(lCell)
            Next
        Next
        Return lCells
    End Function

#End Region

    ''' <summary>
    ''' Finds the row whose absolute Top equals iTop, as set by setCoordinates, and returns its cell
    ''' keyed iLeft; Nothing when no row starts there. If each row takes one grid line and the
    ''' pattern starts at 10, (11, 2) gives the second row's second cell.
    ''' </summary>
    Default Public ReadOnly Property GetCellAbsolute(ByVal iTop As Integer, ByVal iLeft As Integer) As RDCell
        ''Functionality: Returns a cell at the given abs coordinate

        Get
            For Each lRow As RDRow In pRow_Coll.Values
                If lRow.GetCoordinates.Top = iTop Then
                    Return RDReportCommon.cRDCell(lRow.getCells(iLeft))
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property GetGenericRowPatternType As eGenericRowPatternType
        Get
            Return pGenericType
        End Get
    End Property

    ''' <summary>
    ''' The detail type comes from the parent; without a parent it is the empty string.
    ''' </summary>
    Public Overrides ReadOnly Property getDetailType() As String
        Get
            Dim retv As String
            If Parent IsNot Nothing Then
                retv = Parent.getDetailType
            Else
                retv = ""
            End If
            Return retv
        End Get
    End Property

    Public Overrides ReadOnly Property GetTypeofMe() As System.Type
        Get
            Return GetType(RDRowpattern)
        End Get
    End Property

    Public Overrides ReadOnly Property GetTreenode() As Syncfusion.Windows.Forms.Tools.TreeNodeAdv
        Get
            Return pTreeNode
        End Get
    End Property

    Public Overrides ReadOnly Property CanBorder() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanFormat() As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Nothing can be pasted into a row pattern, whatever element is offered.
    ''' </summary>
    Public Overrides ReadOnly Property CanPasteInto(ByVal iElement As IRD_Element) As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Stops at the first row that has components; a pattern without rows reports False.
    ''' </summary>
    Public Overrides ReadOnly Property HasComponents() As Boolean
        Get
            Dim lHasComponents As Boolean
            For Each lRow As DictionaryEntry In GetChildCollection
                lHasComponents = lHasComponents OrElse (RDReportCommon.cRDbElement(lRow.Value)).HasComponents

                If lHasComponents Then Exit For
            Next
            Return lHasComponents
        End Get
    End Property

    ''' <summary>
    ''' Same short-circuit as HasComponents, applied to merged cells.
    ''' </summary>
    Public Overrides ReadOnly Property HasMergedCells() As Boolean
        Get
            Dim lHasMergedCells As Boolean
            For Each lRow As DictionaryEntry In GetChildCollection
                lHasMergedCells = lHasMergedCells OrElse (RDReportCommon.cRDbElement(lRow.Value)).HasMergedCells

                If lHasMergedCells Then Exit For
            Next
            Return lHasMergedCells
        End Get
    End Property

    ''' <summary>
    ''' Delegated to the parent, with the empty string when there is none; Append_Rowpattern_XML
    ''' checks it for "header".
    ''' </summary>
    Public Overrides ReadOnly Property SectionType() As String
        Get
            Dim retv As String
            If Parent IsNot Nothing Then
                retv = Parent.SectionType
            Else
                retv = ""
            End If
            Return retv
        End Get
    End Property

    ''' <summary>
    ''' The setter stores nothing itself; it asks the parent to move this child from its current
    ''' position to value.
    ''' </summary>
    Public Overrides Property PositionInCollection() As Integer
        Get
            Return pPositionInCollection
        End Get
        Set(ByVal value As Integer)
            Parent.MoveChild(PositionInCollection, value)
        End Set
    End Property

    Public Property IsRule() As Boolean
        Get
            Return pIsRule
        End Get
        Set(ByVal value As Boolean)
            pIsRule = value
        End Set
    End Property

    ''' <summary>
    ''' Returns pIsHeader, which the constructor sets from its argument or forces True when there is
    ''' no parent.
    ''' </summary>
    Public ReadOnly Property isHeaderOrFooter() As Boolean
        Get
            Return pIsHeader
        End Get

    End Property

    Public Property StructMember() As RDMember
        Get
            Return pStructMember
        End Get
        Set(ByVal value As RDMember)
            pStructMember = value
        End Set
    End Property

    Public ReadOnly Property isHierNode() As Boolean
        Get
            Return pIsHiernode
        End Get
    End Property


    Public Property HierNode() As RDHierNode
        Get
            Return pHierNode
        End Get
        Set(ByVal value As RDHierNode)
            pHierNode = value
        End Set
    End Property

    Public Property HeaderFooterType() As RDCommon.eHeaderFooterType
        Get
            Return pHeaderFooterType
        End Get
        Set(ByVal value As RDCommon.eHeaderFooterType)
            pHeaderFooterType = value
        End Set
    End Property

    ''' <summary>
    ''' A pattern has no size of its own: Height and Width both read -1, and setting them only logs
    ''' a debug failure.
    ''' </summary>
    Public Overrides Property Height() As Integer
        Get
            Return -1
        End Get
        Set(ByVal value As Integer)
            Log.Debug.Fail("not applicable")
        End Set
    End Property

    Public Overrides Property Width() As Integer
        Get
            Return -1
        End Get
        Set(ByVal value As Integer)
            Log.Debug.Fail("not applicable")
        End Set
    End Property

    ''' <summary>
    ''' Comes from the parent section; Deserialize resolves struct members only when this is not
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property RowDimension() As RDDimension
        Get
            If Not Parent Is Nothing Then
                Return RDReportCommon.cRDSection(Parent).RowDimension
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds a new collection on every call, passing each row's cell collection to Add in row
    ''' order.
    ''' </summary>
    Public ReadOnly Property Cell_Coll() As RDCells
        Get
            Dim lReturn As New RDCells
            For Each lRow As RDRow In pRow_Coll.Values
                lReturn.Add(lRow.getCells)
            Next

            Return lReturn

        End Get
    End Property



    'Only used by FOOTER! not for hierarchy stuff! Also used in RI for tagging
    Public Property IsConditionalSum As Boolean
        Get
            ' Besides footers, the flag changes serialization, where a rule writes StructMember
            ' only when one is set, and RI output, where it selects the conditional-sum rule and
            ' lets a header's grid include the default row pattern's rows.
            Return pIsConditionalSum
        End Get
        Set(ByVal value As Boolean)
            pIsConditionalSum = value
        End Set
    End Property

#Region "ContextMenu"

    ''' <summary>
    ''' Creates and inits the contextmenu
    ''' </summary>
    ''' <remarks></remarks>
    Friend Overrides Sub CreateContextMenu()
        ''Functionality:Creates either a noderelated contextmenu or the default contextmenu

        If Me.HeaderFooterType = RDCommon.eHeaderFooterType.PageFooter OrElse Me.HeaderFooterType = RDCommon.eHeaderFooterType.NotSet OrElse Me.HeaderFooterType = RDCommon.eHeaderFooterType.ReportFooter OrElse Me.HeaderFooterType = RDCommon.eHeaderFooterType.ReportHeader Then
            'per default create the default menu
            CreateContextMenuDefault()
        Else
            CreateContextMenuDefault()
        End If
        ' When trace recording is on, the menu is registered with the recorder under ROWPATTERN,
        ' the block's position and this pattern's top coordinate.
        If RDCommon.Trace.Recorder.RecordTrace Then
            RDCommon.Trace.Recorder.AddTraceListener(pContextMenu, "ROWPATTERN", GetCorrespondingBlock.PositionInCollection.ToString, GetCoordinates.Top.ToString, "X")
        End If
    End Sub

    ''' <summary>
    ''' Creates and inits the default contextmenu
    ''' </summary>
    ''' <remarks></remarks>

    Private Sub CreateContextMenuDefault()
        ''Functionality: Creates the default contextmenu


        pContextMenu = New PopupMenu
        ' Every item below is added to this parent bar item's Items.
        pContextMenu.ParentBarItem = New ParentBarItem("")
        Dim lMenuItem As BarItem
        Dim lFormat As RDFormat
        Dim lCanEdit As Boolean

        ' The properties submenu and the page break toggles exist only in debug mode; their
        ' checked state is read when the menu is built, so it shows the flags as they were at that
        ' moment.
        If RDCommon.DebugMode Then
            Dim lPropertiesMenuItem As ParentBarItem = GetElementPropertiesItem()
            pContextMenu.ParentBarItem.Items.Add(lPropertiesMenuItem)
            pContextMenu.ParentBarItem.Items.Add(New BarItem("-"))

            lMenuItem = New BarItem
            lMenuItem.Text = RDCommon.GetTextFromBW("411", "Perform Pagebreak before")
            AddHandler lMenuItem.Click, AddressOf Me.ContextMenuPageBreakBefore
            lPropertiesMenuItem.Items.Add(lMenuItem)
            If PageBreakBefore Then
                lMenuItem.Checked = True
            Else
                lMenuItem.Checked = False
            End If
            lMenuItem = New BarItem
            lMenuItem.Text = RDCommon.GetTextFromBW("412", "Perform Pagebreak after")
            AddHandler lMenuItem.Click, AddressOf Me.ContextMenuPageBreakAfter
            lPropertiesMenuItem.Items.Add(lMenuItem)

            If PageBreakAfter Then
                lMenuItem.Checked = True
            Else
                lMenuItem.Checked = False
            End If
        End If

        ' Insert Row is always offered; its handler appends a row copied from the last one.
        lMenuItem = New BarItem
        lMenuItem.Text = RDCommon.GetTextFromBW("003", "Insert Row") 'Insert Row
        AddHandler lMenuItem.Click, AddressOf ContextMenuInsertRowClick
        pContextMenu.ParentBarItem.Items.Add(lMenuItem)


        pContextMenu.ParentBarItem.Items.Add(New BarItem("-"))

        ' Only rule patterns offer deleting the whole pattern, followed by its own separator.
        If IsRule Then

            lMenuItem = New BarItem
            lMenuItem.Text = RDCommon.GetTextFromBW("093", "Delete Conditional Formatting...") 'Delete Conditional Formatting
            lMenuItem.ImageList = RDCommon.GlobalImageList
            lMenuItem.ImageIndex = 10 'delete
            AddHandler lMenuItem.Click, AddressOf ContextMenuDeleteRowPatternClick
            pContextMenu.ParentBarItem.Items.Add(lMenuItem)
            pContextMenu.ParentBarItem.Items.Add(New BarItem("-"))

        End If

        lMenuItem = New BarItem
        ' Delete Contents is offered to every pattern, rule or not.
        lMenuItem.Text = RDCommon.GetTextFromBW("456", "Delete Contents") & "..." 'Delete Contents
        AddHandler lMenuItem.Click, AddressOf ContextMenuDeleteContent_Event
        pContextMenu.ParentBarItem.Items.Add(lMenuItem)

        pContextMenu.ParentBarItem.Items.Add(New BarItem("-"))


        'add the formatting related items
        lFormat = Me.ToolbarFormat(True)
        lCanEdit = True
        ' Text style editing is allowed only when at least one row has components.
        If Not HasComponents Then
            lCanEdit = False
        End If
        lFormat.CanEditTextStyle = lCanEdit


        If Not lFormat Is Nothing Then
            ' The format's default property yields a formatting popup built with the edit flag
            ' above.
            Dim lFormattingContextMenu As PopupMenu = lFormat(True, lCanEdit, True)

            ' Each item is removed from the formatting popup before it is added here, so index 0
            ' is always the next item and the loop ends when that popup is empty.
            While lFormattingContextMenu.ParentBarItem.Items.Count > 0
                Dim lThemeMenuItem As BarItem = lFormattingContextMenu.ParentBarItem.Items(0)
                lFormattingContextMenu.ParentBarItem.Items.Remove(lThemeMenuItem)
                pContextMenu.ParentBarItem.Items.Add(lThemeMenuItem)

            End While

        End If

    End Sub

    ''' <summary>
    ''' Toggling through the property also updates the parent section; the change is then reported
    ''' with RedrawMode.None.
    ''' </summary>
    Public Sub ContextMenuPageBreakBefore(ByVal sender As Object, ByVal e As EventArgs)
        PageBreakBefore = Not PageBreakBefore
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, Me)
    End Sub

    Public Sub ContextMenuPageBreakAfter(ByVal sender As Object, ByVal e As EventArgs)
        PageBreakAfter = Not PageBreakAfter
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, Me)
    End Sub

    ''' <summary>
    ''' The last row, key Count, is the template; with iRow Nothing, iPos 0 and the default Below,
    ''' the new row is appended at the end.
    ''' </summary>
    Private Sub ContextMenuInsertRowClick(ByVal sender As Object, ByVal e As EventArgs)
        InsertRow(Nothing, RDReportCommon.cRDRow(GetRows(GetRows.Count)))
    End Sub

    ''' <summary>
    ''' Asks for confirmation first; on Yes the parent section removes this whole pattern.
    ''' </summary>
    Private Sub ContextMenuDeleteRowPatternClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ''Functionality: Deletes the entire rowpattern

        If Message.QuestionYesNo(RDCommon.GetTextFromBW("013", "Delete"), RDCommon.GetTextFromBW("014", "The Rowpattern Contains sub Objects. Do you really want to Delete?")) = MsgBoxResult.Yes Then
            RDReportCommon.cRDSection(Parent).DeleteRowPattern(Me)
        End If
    End Sub

    ''' <summary>
    ''' Event for clicking the save as reuseable element menu item
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ContextMenuSaveAsReusableElement(ByVal sender As Object, ByVal e As EventArgs)
        ' Both reusable-element handlers pass this pattern to RDReportCommon, which carries out
        ' the action.
        RDReportCommon.OnSaveAsReusableElement(Me)
    End Sub

    ''' <summary>
    ''' Event for clicking the open reusable element menuitem
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ContextMenuOpenReusableElement(ByVal sender As Object, ByVal e As EventArgs)
        RDReportCommon.OnOpenReusableElement(Me)
    End Sub
#End Region


    ''' <summary>
    ''' Used by setCoordinates when Name is missing: position 2 gives the prefix, a space and 2.
    ''' </summary>
    Private Sub GenerateName()
        ''Functionality: Generates a Name for the Section

        Name = mNamePrefix & " " & PositionInCollection
    End Sub

#Region "Coordinates..."

    ''' <summary>
    ''' Init. and calculates the relative coordinates of this element
    ''' </summary>
    ''' <param name="Top">$4.3.8 abs. pos in grid</param>
    ''' <param name="left">$4.3.8 relative pos</param>
    ''' <remarks>$4.3.8 </remarks>
    Public Overrides Sub setCoordinates(ByVal Top As Integer, ByVal left As Integer)
        ''Functionality: Calculates and Sets the relative coordinates of this element and therein the child elements
        ''Document:$4.3.8 

        Dim lNextCoordinate As New RDCommon.GridCordinates
        ' Top and left are taken as given; lNextCoordinate starts with Bottom equal to Top so that
        ' the first row is placed exactly at Top.
        pCoordinates.Top = Top
        pCoordinates.Left = left
        lNextCoordinate.Top = Top
        lNextCoordinate.Left = left
        lNextCoordinate.Bottom = Top
        If pRow_Coll.Count > 0 Then
            ' GetByIndex is zero-based, unlike the keyed access elsewhere, so index 0 is the first
            ' row and its cell count becomes the right edge. An empty pattern keeps its old Right.
            pCoordinates.Right = RDReportCommon.cRDRow(pRow_Coll.GetByIndex(0)).getCells.Count
        End If

        ' The tree node is created once and reused; its children are cleared and rebuilt on every
        ' call.
        If pTreeNode Is Nothing Then
            pTreeNode = New Syncfusion.Windows.Forms.Tools.TreeNodeAdv()
        End If

        If Name Is Nothing Then
            Log.Debug.Fail("Name Nothing?!")
            ' A missing name is replaced by the section prefix and position before it reaches the
            ' tree node.
            GenerateName()
        End If

        pTreeNode.Text = Name

        pTreeNode.Nodes.Clear()
        pTreeNode.Text = Name
        pTreeNode.Tag = Me
        ' Rule patterns get a different node image from plain ones.
        If IsRule = False Then
            RDReportCommon.SetNodeImage(pTreeNode, 469, 0, 0)
        Else
            RDReportCommon.SetNodeImage(pTreeNode, 472, 0, 0)
        End If

        For Each lRow As RDRow In pRow_Coll.Values

            ' Each row starts one line below the previous row's bottom, so a row spanning several
            ' lines pushes the following rows down.
            lRow.setCoordinates(lNextCoordinate.Bottom, lNextCoordinate.Left)
            lNextCoordinate = lRow.GetCoordinates 'Bottom
            lNextCoordinate.Bottom += 1
        Next
        ' The bottom comes from the row count alone, one line per row: Top 5 with three rows gives
        ' 7.
        pCoordinates.Bottom = Top + pRow_Coll.Count - 1
        ' Row nodes are added after the rows have laid themselves out, so their tree nodes are
        ' current.
        For Each lRow As RDRow In pRow_Coll.Values
            pTreeNode.Nodes.Add(lRow.GetTreenode)
        Next
    End Sub

#End Region

#Region "Clone..."
    ''' <summary>
    ''' Copies the pattern by serializing it and deserializing the XML into a new pattern under the
    ''' same section with iClone True; the rows come along because they are part of the serialized
    ''' node.
    ''' </summary>
    Public Overrides Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As IRD_Element
        ''Functionality: Clones the rowpattern and returns the clone

        Dim lNewRowpattern As New RDRowpattern(RDReportCommon.cRDSection(Parent))
        ' GetSerializedNode builds its elements in the shared SerializeXMLDocument, so a fresh
        ' document is installed first.
        RDReportCommon.SerializeXMLDocument = New XmlDocument
        Dim lElement As XmlElement = GetSerializedNode
        lNewRowpattern.Deserialize(lElement, True, RDReportCommon.cRDSection(Parent))


        ' When the copy has an own format, a clone of it is registered in RDFormats, the copy's
        ' guids are cleared, and its cell and text styles are taken from the registered clone.
        If Not lNewRowpattern.OwnFormat Is Nothing Then

            Dim lFormat As RDFormat = lNewRowpattern.OwnFormat.Clone
            RDReportCommon.RDFormats.AddFormat(lFormat)
            lNewRowpattern.OwnFormat.ClearGuids()
            lNewRowpattern.OwnFormat.CellStyle = lFormat.CellStyle
            lNewRowpattern.OwnFormat.TextStyle = lFormat.TextStyle
        End If
        Return lNewRowpattern
    End Function

    Public Overrides Sub Delete_Children()
        '4.4.3.3.17 Rows
        MyBase.Delete_Children()
    End Sub
    ''' <summary>
    ''' Only rows are handled, by calling the row's own context-menu delete handler with this
    ''' pattern as sender; other elements are ignored.
    ''' </summary>
    Public Overrides Sub DeleteChild(ByVal iElement As IRD_Element)
        If TypeOf iElement Is RDRow Then
            RDReportCommon.cRDRow(iElement).ContextMenuDeleteRow(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Removes the row stored under key iPos and dismantles it: zero height, children deleted,
    ''' format dropped and its guid removed from the element registry. A missing key only logs an
    ''' error.
    ''' </summary>
    Private Sub DeleteRow(ByVal iPos As Integer)
        ''Functionality: Deletes a row determined by its position in the collection, includes the deletion of cells during serialization

        Dim lElement As RDRow = RDReportCommon.cRDRow(pRow_Coll(iPos))
        If lElement IsNot Nothing Then
            pRow_Coll.Remove(iPos)
            lElement.Height = 0
            lElement.Delete_Children()
            lElement.OwnFormat = Nothing
            RDReportCommon.Elements_Remove(lElement.Guid)
        Else
            Log.Push(Log.Level.Error, "no Row at position: " & iPos)
        End If
    End Sub
#End Region

#Region "Modifications"
    ''' <summary>
    ''' Wraps InsertRowInternal in event suppression; UpdateMergesAndFireChange restores the
    ''' caller's flag, recomputes merges and fires the redraw. Exceptions are logged and swallowed.
    ''' </summary>
    Public Sub InsertRow(ByVal iRow As RDRow, ByVal iRowToCopy As RDRow, Optional ByVal iLocation As RDReportCommon.InsertDirection = RDReportCommon.InsertDirection.Below, Optional ByVal iPos As Integer = 0)
        ''Functionality: makes a row-insertion and takes all necessary parameters
        ''Document:Insert Row

        Try  'Make a try to hide any exception
            Dim lLastSuppressEvents As Boolean = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True

            InsertRowInternal(iRow, iRowToCopy, iLocation, iPos)


            UpdateMergesAndFireChange(lLastSuppressEvents)


        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Asks for a count and a direction in a dialog, or runs offline in unit-test mode, then
    ''' inserts that many rows. Below moves the position one further, and every row goes in at that
    ''' same position, so each new one pushes the earlier ones down: iPos 2, Below and a count of 3
    ''' insert three rows at position 3.
    ''' </summary>
    Public Sub InsertRows(ByVal iRow As RDRow, ByVal iRowToCopy As RDRow, Optional ByVal iPos As Integer = 0)
        ''Functionality: Inserts one or more rows and begins with determining the insertion's number (by an interactive site)

        Try
            Dim lFrmInsertSeveral As New frmInsertRowsCols

            lFrmInsertSeveral.InsertionType = frmInsertRowsCols.eInsertionType.Rows

            Dim Result As DialogResult = DialogResult.OK


            ' In unit-test mode no dialog is shown; ProcessOffline supplies the values and Result
            ' stays OK.
            If Not Log.Trace.UnitTestsMode Then

                Result = lFrmInsertSeveral.ShowDialog(RDReportCommon.Controller.RDControl)
            Else
                lFrmInsertSeveral.ProcessOffline()

            End If

            If Result = DialogResult.OK Then
                Dim lLastSuppressEvents As Boolean = RDCommon.SuppressEvents
                RDCommon.SuppressEvents = True

                Dim lNumOfCols As Integer = lFrmInsertSeveral.NumberOfRowsCols
                Dim lDirection As RDReportCommon.InsertDirection = lFrmInsertSeveral.Direction
                Log.Trace.Assert((lDirection = RDReportCommon.InsertDirection.Below OrElse lDirection = RDReportCommon.InsertDirection.Above), "No information provided")
                ' A count of zero or less logs a debug failure and leaves without inserting.
                If lNumOfCols <= 0 Then
                    Log.Debug.Fail("how possible?")
                    Return
                End If

                If lDirection = RDReportCommon.InsertDirection.Below Then
                    iPos += 1
                End If

                For i As Integer = 1 To lNumOfCols

                    InsertRowInternal(iRow, iRowToCopy, lDirection, iPos)

                Next

                ' One merge update and redraw covers the whole batch, not each inserted row.
                UpdateMergesAndFireChange(lLastSuppressEvents)
            ElseIf Result = DialogResult.Cancel Then
            Else
                Log.Trace.Fail("NI")
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try

    End Sub

    ''' <summary>
    ''' With iRow Nothing a new row is built from the query, copying format from iRowToCopy, placed
    ''' by iPos or iLocation, and an undo command is recorded. Otherwise iRow, a clipboard row, is
    ''' added under its own PositionInCollection with no undo command.
    ''' </summary>
    Public Sub InsertRowInternal(ByVal iRow As RDRow, ByVal iRowToCopy As RDRow, ByVal iLocation As RDReportCommon.InsertDirection, ByVal iPos As Integer)
        ''Functionality: makes a row-insertion and takes all necessary parameters; is called by the routines above


        Dim lNewRow As New RDRow(Me)
        If iRow Is Nothing Then

            ' The position is set to Count + 1 before insertion, whichever place the row then
            ' takes.
            lNewRow.SetPositionInCollection(pRow_Coll.Count + 1)
            lNewRow.CreateFromQuery(True, Nothing, iRowToCopy) 'Row aus Query erzeugen und Formatinfos kopieren

            ' A positive iPos wins over iLocation; with iPos 0, Below appends and Above puts the
            ' row at position 1.
            If iPos > 0 Then

                pRow_Coll.InsertAt(lNewRow, iPos)
            ElseIf iLocation = RDReportCommon.InsertDirection.Below Then
                pRow_Coll.Add(pRow_Coll.Count + 1, lNewRow)
            ElseIf iLocation = RDReportCommon.InsertDirection.Above Then
                pRow_Coll.InsertAt(lNewRow, 1)
            Else
                Log.Debug.Fail("wrong location")
            End If
            ' Inserted rows get the plain row text without a number, unlike rows built at
            ' creation.
            lNewRow.Name = RDCommon.GetTextFromBW("015", "Row") 'Row
            ' The undo command keeps a copy of the new row for its redo.
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, Me, New RDCommandObject(Me, RDCommon.GetTextFromBW("003", "Insert Row"), "DeleteRow", "RestoreRow", New RDCommand.InsertRow(RDReportCommon.cRDRow(lNewRow.Clone(True))).GetParams))
        Else 'copy from clipbord
            lNewRow = iRow
            pRow_Coll.Add(iRow.PositionInCollection, lNewRow)
        End If
    End Sub

    ''' <summary>
    ''' Meant to run after edits made with events suppressed: it restores lLastSuppressEvents,
    ''' reports the change on the block, collects each distinct row pattern of the block's rows,
    ''' updates their merges with events suppressed again, and finally requests the insert and
    ''' delete row redraws.
    ''' </summary>
    Public Sub UpdateMergesAndFireChange(ByVal lLastSuppressEvents As Boolean)
        'Merges wiederherstellen!
        RDCommon.SuppressEvents = lLastSuppressEvents
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, GetCorrespondingBlock)


        Dim lRowpatterns As New RDRowpatterns
        Dim lRows As RDRows = GetCorrespondingBlock.GetRows
        For Each lRow As RDRow In lRows.Values
            ' Several rows of a block can share a pattern, so each pattern is added only once.
            If Not lRowpatterns.ContainsValue(lRow.GetRowPattern) Then
                lRowpatterns.Add(lRow.GetRowPattern)
            End If
        Next

        ' The parameter is reused to hold the current flag across the merge update, so the value
        ' restored afterwards is the one set above.
        lLastSuppressEvents = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True
        lRowpatterns.UpdateMergeInformation()
        RDCommon.SuppressEvents = lLastSuppressEvents


        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.OnInsertRow Or RDCommon.RedrawMode.OnDeleteRow, GetCorrespondingBlock)
    End Sub

    ''' <summary>
    ''' Records an undo command, removes the row by its position, and drops the whole pattern from
    ''' its section once no row is left. Merges and redraw follow only when events are not
    ''' suppressed after restoring the caller's flag.
    ''' </summary>
    Public Sub DeleteRow(ByVal iRdRow As RDRow)
        ''Functionality: makes a row-deletion and takes all necessary parameters

        Dim lLastSuppressEvents As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True

        ' The undo command keeps a copy of the row; the last row takes its pattern along and
        ' cannot be put back.
        If pRow_Coll.Count > 1 Then
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, Me, New RDCommandObject(Me, RDCommon.GetTextFromBW("771", "Delete Row"), "RestoreRow", "DeleteRow", New RDCommand.DeleteRow(RDReportCommon.cRDRow(iRdRow.Clone(True))).GetParams))
        End If
        ' Calls the Integer overload, which removes the row by its key.
        DeleteRow(iRdRow.PositionInCollection)
        ' A pattern without rows is removed from its section.
        If pRow_Coll.Count = 0 Then
            RDReportCommon.cRDSection(Parent).DeleteRowPattern(Me)
        End If

        RDCommon.SuppressEvents = lLastSuppressEvents
        ' The selection is cleared whether or not events are suppressed.
        RDReportCommon.OnClearSelection()
        ' Mirrors UpdateMergesAndFireChange, but the redraw also includes OnDeleteColumn, and the
        ' whole block is skipped while the caller keeps events suppressed.
        If Not RDCommon.SuppressEvents Then

            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, GetCorrespondingBlock)
            Dim lRowpatterns As New RDRowpatterns
            Dim lRows As RDRows = GetCorrespondingBlock.GetRows
            For Each lRow As RDRow In lRows.Values
                If Not lRowpatterns.ContainsValue(lRow.GetRowPattern) Then
                    lRowpatterns.Add(lRow.GetRowPattern)
                End If
            Next

            lLastSuppressEvents = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True
            lRowpatterns.UpdateMergeInformation()
            RDCommon.SuppressEvents = lLastSuppressEvents


            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.OnDeleteRow Or RDCommon.RedrawMode.OnInsertRow Or RDCommon.RedrawMode.OnDeleteColumn, GetCorrespondingBlock)

        End If
    End Sub

    ''' <summary>
    ''' Undo and redo target of RDCommand.InsertRow and RDCommand.DeleteRow: puts a new copy of
    ''' iRow, the copy the command took of the row, back at the row's position.
    ''' </summary>
    Public Sub RestoreRow(ByVal iRow As RDRow)
        Dim lLastSuppressEvents As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True
        ' A fresh clone is inserted, so the command's own copy stays unchanged and can restore the
        ' row again on the next undo or redo.
        pRow_Coll.InsertAt(iRow.Clone(True), iRow.PositionInCollection)
        UpdateMergesAndFireChange(lLastSuppressEvents)
    End Sub

    ''' <summary>
    ''' Columns exist only as cells inside rows, so each row inserts its own cell at iColumn.
    ''' </summary>
    Public Sub InsertColumn(ByVal iColumn As Integer, Optional ByVal iLocation As RDReportCommon.InsertDirection = RDReportCommon.InsertDirection.Right)
        ''Functionality:Because a column is not an explicit element, we loop the rows and call their insertcolumn method

        For Each row As RDRow In pRow_Coll.Values
            row.InsertColumn(iColumn, iLocation)
        Next
    End Sub

    ''' <summary>
    ''' Each row deletes its cell at iColumn; AdjustNoCols relies on this to shrink all rows at
    ''' once.
    ''' </summary>
    Public Sub DeleteColumn(ByVal iColumn As Integer)
        ''Functionality:Because Column isnt an explicit Element, we loop the rows and call their deletecolumn method
        For Each row As RDRow In pRow_Coll.Values
            row.DeleteColumn(iColumn)
        Next
    End Sub

    ''' <summary>
    ''' Appends a row of iCols header cells with the report width and the default row height. From
    ''' the second row on, each cell takes the width of the cell at the same column in the previous
    ''' row, so that row needs at least iCols cells.
    ''' </summary>
    Public Sub CreateEmptyRow(ByVal iCols As Integer)
        ''Functionality:Use for Template. Creates an empty Row based on a default NumberOfcolumns determined by type of template.

        Dim lHeaderRow As New RDRow(Me)
        lHeaderRow.CreateHeaderCells(iCols)
        lHeaderRow.Width = GetReportWidth()
        lHeaderRow.Height = RDReportCommon.Settings.DefaultRowHeight
        lHeaderRow.SetPositionInCollection(pRow_Coll.Count + 1)
        lHeaderRow.Name = RDCommon.GetTextFromBW("015", "Row") 'Row
        pRow_Coll.Add(pRow_Coll.Count + 1, lHeaderRow)

        If lHeaderRow.PositionInCollection > 1 Then
            Dim lPrevRow As RDRow = RDReportCommon.cRDRow(GetRows(lHeaderRow.PositionInCollection - 1))
            If lPrevRow IsNot Nothing Then
                For i As Integer = 1 To lHeaderRow.getCells.Count
                    RDReportCommon.cRDCell(lHeaderRow.getCells(i)).Width = RDReportCommon.cRDCell(lPrevRow.getCells(i)).Width
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' A dynamic block gives its own width; otherwise, or without a block, the widest report width
    ''' from the controller is used. Exceptions are swallowed and leave 0.
    ''' </summary>
    Private Function GetReportWidth() As Integer
        ''Functionality:Use for Template. Gets the ReportWidth based on the Block Width in Template or if BlockType Report, gets the max-width of Blocks, or if not Template, default width of 500 is used.

        Dim Result As Integer
        Dim lCorrespondingBlock As RDBlock = GetCorrespondingBlock
        If lCorrespondingBlock IsNot Nothing Then
            If lCorrespondingBlock.BlockType = "dynamic" Then
                Result = lCorrespondingBlock.Width
            Else
                Try
                    Result = RDReportCommon.Controller.Report.Blocks.GetMaxReportWidth
                Catch
                End Try
            End If
        Else
            Try
                Result = RDReportCommon.Controller.Report.Blocks.GetMaxReportWidth
            Catch
            End Try
        End If

        ' A width of 0 falls back to 500: no block and a failing controller lookup give a 500 wide
        ' row.
        If Result = 0 Then
            Result = 500
        End If

        Return Result
    End Function


    'Align to RICommand 12 (ALIGN_COLUMNS_TO_BLOCK)
    Public Sub AlignColumnsToBlock()

        ' Assigning each column its current width runs the Width setter once per column without
        ' changing the value.
        Dim lColumns As RDColumns = GetCorrespondingBlock.GetColumns
        For Each lColumn As RDColumn In lColumns.Values
            lColumn.Width = lColumn.Width
        Next
    End Sub


    ''' <summary>
    ''' Applys outer Borders to a set of cells
    ''' </summary>
    ''' <param name="iBorderType">borders, that should be processed e.g. right,left..</param>
    ''' <param name="lStyle">border style</param>
    ''' <param name="lWidth">border width</param>
    ''' <param name="lColor">border color</param>
    ''' <param name="lPadding">padding</param>
    ''' <remarks></remarks>
    Public Overrides Sub ApplyOuterBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        ' Top styles every cell of the first row, Bottom every cell of the last row, Left the
        ' first cell and Right the last cell of each row. With two rows of three cells, All gives
        ' six cells a top or bottom border, and the four corner cells also get a left or right
        ' one.
        Dim lRows As RDRows = GetRows
        Select Case iBorderType
            Case RDReportCommon.eBorderOrientation.Top
                For Each lCell As RDCell In (RDReportCommon.cRDRow(lRows(1))).getCells.Values
                    lCell.Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Top, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case RDReportCommon.eBorderOrientation.Bottom
                For Each lCell As RDCell In (RDReportCommon.cRDRow(lRows(lRows.Count))).getCells.Values
                    lCell.Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Bottom, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case RDReportCommon.eBorderOrientation.Left
                For Each oRow As RDRow In lRows.Values
                    RDReportCommon.cRDCell(oRow.getCells(1)).Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case RDReportCommon.eBorderOrientation.Right
                For Each oRow As RDRow In lRows.Values
                    RDReportCommon.cRDCell(oRow.getCells(oRow.getCells.Count())).Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next

            ' None and All both apply every side by calling this method once per side.
            Case RDReportCommon.eBorderOrientation.None, RDReportCommon.eBorderOrientation.All 'Applied to the RowPattern separately
                Me.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Top, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Me.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Bottom, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Me.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Me.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)

            Case Else
                ' Any other orientation logs a trace failure and changes no cell.
                Log.Trace.Fail("NI")

        End Select

    End Sub

    ''' <summary>
    ''' Applies inner border of a set of cells
    ''' </summary>
    ''' <param name="iBorderType">borders, that should be processed e.g. right,left..</param>
    ''' <param name="lStyle">border style</param>
    ''' <param name="lWidth">border width</param>
    ''' <param name="lColor">border color</param>
    ''' <param name="lPadding">padding</param>
    ''' <remarks></remarks>

    Public Overrides Sub ApplyInternalBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        ' Every row receives orientation Right whatever iBorderType is, with the same style,
        ' width, color and padding.
        Dim lRows As RDRows = Me.GetRows

        For Each lRow As RDRow In lRows.Values
            lRow.ApplyInternalBorders(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
        Next
    End Sub
#End Region

#Region "Serialization..."

    ''' <summary>
    ''' Writes one RowPattern element holding the base data, then Type, GenericType, the flags,
    ''' HeaderFooterType, the struct member, the hierarchy data and finally one child per row.
    ''' </summary>
    Public Overrides ReadOnly Property GetSerializedNode() As XmlElement
        ''Functionality: Serialize

        Get
            Dim lMyNode As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("RowPattern")
            SerializeBase(lMyNode)

            'Type
            Dim lNode As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Type")
            lNode.InnerText = Type
            lMyNode.AppendChild(lNode)

            'GenericType
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("GenericType")
            ' Enum names are written so that Deserialize can check them with Enum.IsDefined.
            lNode.InnerText = Me.pGenericType.ToString
            lMyNode.AppendChild(lNode)

            'IsHeader
            'Attention: Needs to be serialized before!!! Other Stuff depends of this information
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("IsHeader")
            ' Booleans are written with ToString, giving True or False, which Deserialize compares
            ' with the exact text "True".
            lNode.InnerText = pIsHeader.ToString
            lMyNode.AppendChild(lNode)


            'IsRule
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("IsRule")
            lNode.InnerText = pIsRule.ToString
            lMyNode.AppendChild(lNode)


            'IsConditionalSum
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("IsConditionalSum")
            lNode.InnerText = pIsConditionalSum.ToString
            lMyNode.AppendChild(lNode)

            'PageBreakBefore
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("PageBreakBefore")
            lNode.InnerText = pPageBreakBefore.ToString
            lMyNode.AppendChild(lNode)

            'PageBreakAfter
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("PageBreakAfter")
            lNode.InnerText = pPageBreakAfter.ToString
            lMyNode.AppendChild(lNode)

            'HeaderFooterType
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("HeaderFooterType")
            lNode.InnerText = pHeaderFooterType.ToString
            lMyNode.AppendChild(lNode)

            'Struct Member
            If Not pIsRule Then
                lNode = RDReportCommon.SerializeXMLDocument.CreateElement("StructMember")
                If Not StructMember Is Nothing Then
                    lNode.InnerText = StructMember.Member
                End If
                lMyNode.AppendChild(lNode)

            Else
                ' A conditional sum writes StructMember only when a member is set; a hierarchy
                ' rule writes no member at all.
                If Me.IsConditionalSum Then
                    If StructMember IsNot Nothing Then
                        lNode = RDReportCommon.SerializeXMLDocument.CreateElement("StructMember")
                        lNode.InnerText = StructMember.Member
                        lMyNode.AppendChild(lNode)
                    End If
                ElseIf Not isHierNode Then
                    ' A plain rule that is not a hierarchy node writes its struct member as a
                    ' RuleMember element. On load, Deserialize looks for a RuleMember element
                    ' first and falls back to a StructMember element.
                    lMyNode.AppendChild(StructMember.GetSerializedNode("Rule"))
                End If
            End If

            'IsHierNode
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("IsHierNode")
            lNode.InnerText = pIsHiernode.ToString
            lMyNode.AppendChild(lNode)


            'HierNode and HierNodeValue
            If Me.isHierNode Then
                lNode = RDReportCommon.SerializeXMLDocument.CreateElement("HierNode")
                lNode.InnerText = HierNode.NodeKey
                lMyNode.AppendChild(lNode)

                lNode = RDReportCommon.SerializeXMLDocument.CreateElement("HierNodeText")
                lNode.InnerText = HierNode.Displaystring
                lMyNode.AppendChild(lNode)

                lNode = RDReportCommon.SerializeXMLDocument.CreateElement("HierNodeValue")
                lNode.InnerText = HierNode.NodeValue
                lMyNode.AppendChild(lNode)

                ' The level is written only when it is 0 or more; the rule XML uses the same test
                ' to choose between HierLevel and HierNodeType.
                If HierNode.Level >= 0 Then
                    lNode = RDReportCommon.SerializeXMLDocument.CreateElement("HierLevel")
                    lNode.InnerText = HierNode.Level.ToString
                    lMyNode.AppendChild(lNode)
                End If

            End If

            'Child Rows
            For Each lRow As RDRow In pRow_Coll.Values
                ' Rows are serialized last, in collection order, and Deserialize rebuilds them in
                ' that order.
                lMyNode.AppendChild(lRow.GetSerializedNode)
            Next

            Return lMyNode
        End Get
    End Property

    ''' <summary>
    ''' Reads the elements written by GetSerializedNode: the Type element is required, the others
    ''' keep the current values when absent. Struct members are resolved only when the parent
    ''' section gives a row dimension, and the rows are rebuilt last.
    ''' </summary>
    Public Overrides Sub Deserialize(ByVal iNode As XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement)
        ''Functionality: Deserialize

        Dim lRow As RDRow
        DeserializeBase(iNode, iClone)

        Type = iNode.SelectSingleNode("Type").InnerText

        ' An unknown generic type name logs a debug failure and keeps the current kind.
        If iNode.SelectSingleNode("GenericType") IsNot Nothing Then
            Dim lTypeString As String = iNode.SelectSingleNode("GenericType").InnerText
            If [Enum].IsDefined(GetType(eGenericRowPatternType), lTypeString) Then
                pGenericType = System.Enum.Parse(GetType(eGenericRowPatternType), lTypeString)
            Else
                Log.Debug.Fail("undfined GenericRowPatternType: " & lTypeString)
            End If
        End If

        If iNode.SelectSingleNode("IsHierNode") IsNot Nothing Then
            ' An IsHierNode of True demands a HierNode element and builds a new node; text, value
            ' and level are optional.
            pIsHiernode = iNode.SelectSingleNode("IsHierNode").InnerText = "True"

            If pIsHiernode Then
                pHierNode = New RDHierNode
                pHierNode.NodeKey = iNode.SelectSingleNode("HierNode").InnerText
                If Not iNode.SelectSingleNode("HierNodeText") Is Nothing Then
                    pHierNode.Displaystring = iNode.SelectSingleNode("HierNodeText").InnerText
                End If
                If Not iNode.SelectSingleNode("HierNodeValue") Is Nothing Then
                    pHierNode.NodeValue = iNode.SelectSingleNode("HierNodeValue").InnerText
                End If
                If Not iNode.SelectSingleNode("HierLevel") Is Nothing Then
                    ' The level text is assigned to Level by implicit conversion.
                    pHierNode.Level = iNode.SelectSingleNode("HierLevel").InnerText
                End If
            End If
        End If

        If iNode.SelectSingleNode("IsHeader") IsNot Nothing Then
            ' Each flag becomes True only for the exact text True, as written by ToString.
            pIsHeader = iNode.SelectSingleNode("IsHeader").InnerText = "True"
        End If

        If iNode.SelectSingleNode("IsRule") IsNot Nothing Then
            pIsRule = iNode.SelectSingleNode("IsRule").InnerText = "True"
        End If


        If iNode.SelectSingleNode("IsConditionalSum") IsNot Nothing Then
            pIsConditionalSum = iNode.SelectSingleNode("IsConditionalSum").InnerText = "True"
        End If

        If iNode.SelectSingleNode("PageBreakBefore") IsNot Nothing Then
            ' PageBreakAfter is read only when PageBreakBefore exists, since the serializer writes
            ' both together.
            pPageBreakBefore = iNode.SelectSingleNode("PageBreakBefore").InnerText = "True"
            pPageBreakAfter = iNode.SelectSingleNode("PageBreakAfter").InnerText = "True"
        End If

        If iNode.SelectSingleNode("HeaderFooterType") IsNot Nothing Then
            Dim lTypeString As String = iNode.SelectSingleNode("HeaderFooterType").InnerText

            If [Enum].IsDefined(GetType(RDCommon.eHeaderFooterType), lTypeString) Then
                pHeaderFooterType = System.Enum.Parse(GetType(RDCommon.eHeaderFooterType), lTypeString)
            Else
                Log.Debug.Fail("undfined HeaderFooterType: " & lTypeString)
            End If
        End If


        If RowDimension IsNot Nothing Then
            Dim lStrct As RDMember
            ' A non-rule pattern looks its member up by name in the row dimension and needs the
            ' StructMember element.
            If Not pIsRule Then
                pStructMember = RowDimension.GetMemberByName(iNode.SelectSingleNode("StructMember").InnerText)
            Else

                If Me.IsConditionalSum Then

                    If iNode.SelectSingleNode("StructMember") IsNot Nothing Then  'At hierarchies in row-header we don`t have the structmember. Formatting is assigned in a different way.
                        pStructMember = RowDimension.GetMemberByName(iNode.SelectSingleNode("StructMember").InnerText)

                    End If

                Else

                    ' A plain rule prefers a RuleMember node, built into a new member; otherwise a
                    ' non-hierarchy rule gets a new member made from the StructMember text.
                    If iNode.SelectSingleNode("RuleMember") IsNot Nothing Then
                        lStrct = New RDMember(RowDimension, CType(iNode.SelectSingleNode("RuleMember"), XmlElement))
                        pStructMember = lStrct

                    ElseIf Not isHierNode Then
                        If iNode.SelectSingleNode("StructMember") IsNot Nothing Then
                            'Lets check for a reported null pointer problem
                            If iNode.SelectSingleNode("StructMember").InnerText = "" Then
                                ' An empty member name shows an error naming the dimension and
                                ' group level, and the member is still created from the empty
                                ' text.
                                Message.Error("", "Conditional Formatting Rowpattern for Dimension: " & RowDimension.InfoObject & ", Grouplevel: " & Level & " is corrupt. Please delete it!")
                            End If
                            lStrct = New RDMember(RowDimension, iNode.SelectSingleNode("StructMember").InnerText, iNode.SelectSingleNode("StructMember").InnerText)
                            pStructMember = lStrct
                        End If

                    End If
                End If
            End If
        End If

        'Now we need to deserialize our rows
        Dim lRows As XmlNodeList = iNode.SelectNodes("Row")
        ' Each Row element becomes a row of this pattern, added in document order.
        For Each lRowNode As XmlElement In lRows
            lRow = New RDRow(Me)
            lRow.Deserialize(lRowNode, iClone, Me)
            pRow_Coll.Add(lRow)
        Next
    End Sub

#End Region


#Region "ResultsInformation"

    ''' <summary>
    ''' Writes the content of the Page into the XmlNode iParentNode
    ''' </summary>
    Public Overrides Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As System.Xml.XmlElement)

        ' Only V1_0 and V2_0 are written; any other version logs a trace failure and writes
        ' nothing.
        Select Case lVersion
            Case RDReportCommon.RIVersion.V1_0
                Append_XML_V1_0(lVersion, iParentNode)
            Case RDReportCommon.RIVersion.V2_0
                Append_XML_V2_0(lVersion, iParentNode)
            Case Else
                Log.Trace.Fail("Not supported RI XML Version")

        End Select
    End Sub

    ''' <summary>
    ''' Rule patterns write a rowpatternrule holding a rule element and then the rowpattern; other
    ''' patterns write a defaultrowpatternrule with just the rowpattern. What goes into the rule
    ''' depends on conditional sum, hierarchy kind and result position.
    ''' </summary>
    Private Sub Append_XML_V2_0(ByVal iVersion As RDReportCommon.RIVersion, ByVal iParentNode As System.Xml.XmlElement)
        ' Element toplevel
        Dim lToplevel As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("and")

        'Create a new Logical Expression to combine the 2 rules

        Dim lLogicalExpressionNode As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("logicalexpression")

        ' The and element and the logicalexpression are created up front but used only where a
        ' member comparison is combined with a conditional-sum test.
        If IsRule Then

            Dim lRuleNode As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("rowpatternrule")
            iParentNode.AppendChild(lRuleNode)

            'Element rule
            Dim lRuleElement As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("rule")
            lRuleNode.AppendChild(lRuleElement)

            If IsConditionalSum Then ' we have a conditional sum
                ' Without a member only the conditional-sum test with true is written; with one,
                ' the logicalexpression holds the member comparison, then and, then the test,
                ' appended in that order.
                If StructMember Is Nothing Then 'Detect if it is a BEX resultsrow
                    Append_XML_ConditionalSum(lRuleElement, True)
                Else

                    lRuleElement.AppendChild(lLogicalExpressionNode)

                    Append_XML_Rule(lLogicalExpressionNode)

                    lLogicalExpressionNode.AppendChild(lToplevel)

                    Append_XML_ConditionalSum(lLogicalExpressionNode, True)

                End If
            Else


                ' GenericLeaf tests that the current member is no node; otherwise a node with
                ' level 0 or more is matched by display level, and one without a level by node key
                ' or value.
                If isHierNode Then ' Rules for a Hierarchy
                    If pGenericType = RDRowpattern.eGenericRowPatternType.GenericLeaf Then
                        Append_XML_HierLeaf(lRuleElement)
                    Else
                        If HierNode.Level >= 0 Then ' node has a level
                            Append_XML_HierLevel(lRuleElement)
                        Else
                            Append_XML_HierNodeType(lRuleElement)
                        End If
                    End If
                Else 'Rules for not hierarchy
                    ' When results are on top, a structure dimension without key figures combines
                    ' the member comparison with a conditional-sum test of false; in every other
                    ' case only the member comparison is written.
                    If Not IsResultTop() Then  'not results on top
                        Append_XML_Rule(lRuleElement)
                    Else
                        If RowDimension.IsStructure = False OrElse RowDimension.ContainsKeyfigure Then 'Query has no result row or Rowdimension holds KF the footer is NOT a resultsthing
                            Append_XML_Rule(lRuleElement)

                        Else

                            lRuleElement.AppendChild(lLogicalExpressionNode)

                            Append_XML_Rule(lLogicalExpressionNode)

                            lLogicalExpressionNode.AppendChild(lToplevel)

                            Append_XML_ConditionalSum(lLogicalExpressionNode, False)

                        End If
                    End If
                End If
            End If


            'element rowpattern is added by the call below 
            Append_Rowpattern_XML(iVersion, lRuleNode)

        Else

            Dim lRuleNode As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("defaultrowpatternrule")
            iParentNode.AppendChild(lRuleNode)
            ' Default patterns carry no condition, only their rowpattern.
            Append_Rowpattern_XML(iVersion, lRuleNode)
        End If


    End Sub

    ''' <summary>
    ''' If the next row dimension has an active hierarchy, its node alignment decides; otherwise the
    ''' query's result position does.
    ''' </summary>
    Private Function IsResultTop() As Boolean

        Dim Result As Boolean = False
        Dim lRowDimension As RDDimension = GetCorrespondingBlock.Query.RowDimensions(Level + 1) 'next dimension holds hierarchy
        If Not lRowDimension Is Nothing AndAlso lRowDimension.HierarchyActive Then
            Result = lRowDimension.Hierarchy.NodeAlignmentTop
        Else
            Result = GetCorrespondingBlock.Query.Result_Position_Top
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Writes a comparestring: the key of the current member of this pattern's row dimension, eq,
    ''' and the struct member's name as constant, left empty when there is none.
    ''' </summary>
    Private Sub Append_XML_Rule(ByVal iRuleNode As XmlElement)

        Dim lNodeComparestring As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("comparestring")
        iRuleNode.AppendChild(lNodeComparestring)

        'Elm binds
        Dim lNodeBindString As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("bindstring")
        lNodeComparestring.AppendChild(lNodeBindString)

        'Element characteristicmember
        Dim lNodeChar As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("characteristicmember")
        lNodeBindString.AppendChild(lNodeChar)
        lNodeChar.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)
        lNodeChar.SetAttribute("characname", RowDimension.InfoObject)

        ' Element presentation
        Dim lNodePres As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("presentation")
        lNodeChar.AppendChild(lNodePres)
        lNodePres.SetAttribute("type", "key")

        ' Element y
        Dim lNodeY As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("y")
        lNodeChar.AppendChild(lNodeY)

        ' Element current
        Dim lNodeCurrent As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("current")
        lNodeY.AppendChild(lNodeCurrent)

        ' Element eq
        Dim lNodeEq As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("eq")
        lNodeComparestring.AppendChild(lNodeEq)

        ' Element constantstring
        Dim lNodeConst As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("constantstring")
        lNodeComparestring.AppendChild(lNodeConst)

        If StructMember IsNot Nothing Then
            lNodeConst.InnerText = StructMember.Member
        End If

    End Sub

    ''' <summary>
    ''' Writes a compareboolean on the row dimension one level below this pattern, using
    ''' presentation isreferencefound on the current aggregate, compared with a true or false
    ''' element chosen by iValue.
    ''' </summary>
    Private Sub Append_XML_ConditionalSum(ByVal iRuleNode As XmlElement, ByVal iValue As Boolean)
        Dim lCompareBoolean As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("compareboolean")
        iRuleNode.AppendChild(lCompareBoolean)


        ' Element bindboolean
        Dim lBindBoolean As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("bindboolean")
        lCompareBoolean.AppendChild(lBindBoolean)

        ' Element characteristicmember
        Dim lCharacteristicmember As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("characteristicmember")
        lBindBoolean.AppendChild(lCharacteristicmember)
        lCharacteristicmember.SetAttribute("characname", CType(GetCorrespondingBlock.Query.RowDimensions(Level + 1), RDDimension).InfoObject)
        lCharacteristicmember.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)

        ' Element presentation
        Dim lPresentation As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("presentation")
        lCharacteristicmember.AppendChild(lPresentation)
        lPresentation.SetAttribute("type", "isreferencefound")

        ' Element y
        Dim lY As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("y")
        lCharacteristicmember.AppendChild(lY)

        ' Element currentaggregate
        Dim lCurrentAggregate As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("currentaggregate")
        lY.AppendChild(lCurrentAggregate)

        ' Element eq
        Dim lEqual As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("eq")
        lCompareBoolean.AppendChild(lEqual)

        ' Element true/false
        Dim lValue As XmlElement = RDReportCommon.RIXMLDocument.CreateElement(IIf(iValue, "true", "false"))
        lCompareBoolean.AppendChild(lValue)

    End Sub

    ''' <summary>
    ''' Matches rows whose current member is not a node: isnode eq false.
    ''' </summary>
    Private Sub Append_XML_HierLeaf(ByVal iRuleNode As System.Xml.XmlElement)

        ' Element compare boolean
        Dim lNodeCompareboolean As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("compareboolean")
        iRuleNode.AppendChild(lNodeCompareboolean)

        ' Element [bind boolean]
        Dim lNodeBindBoolean As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("bindboolean")
        lNodeCompareboolean.AppendChild(lNodeBindBoolean)

        ' Element characteristicmember
        Dim lNodeCharMember As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("characteristicmember")
        lNodeBindBoolean.AppendChild(lNodeCharMember)
        lNodeCharMember.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)
        lNodeCharMember.SetAttribute("characname", RowDimension.InfoObject)

        ' Element presentation
        Dim lNodePresentations As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("presentation")
        lNodeCharMember.AppendChild(lNodePresentations)
        lNodePresentations.SetAttribute("type", "isnode")

        ' Element y
        Dim lNodeY As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("y")
        lNodeCharMember.AppendChild(lNodeY)

        ' Element current
        Dim lNodeCurrent As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("current")
        lNodeY.AppendChild(lNodeCurrent)

        ' elemet eq
        Dim lNodeEq As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("eq")
        lNodeCompareboolean.AppendChild(lNodeEq)

        ' Element false
        Dim lNodeFalse As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("false")
        lNodeCompareboolean.AppendChild(lNodeFalse)

    End Sub

    ''' <summary>
    ''' Matches the current member's display level against HierNode.Level written as text.
    ''' </summary>
    Private Sub Append_XML_HierLevel(ByVal iRuleNode As System.Xml.XmlElement)

        'Elm combareString
        Dim lNodeComparestring As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("comparestring")
        iRuleNode.AppendChild(lNodeComparestring)

        'Elm binds
        Dim lNodeBindString As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("bindstring")
        lNodeComparestring.AppendChild(lNodeBindString)

        'Element characteristicmember
        Dim lNodeChar As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("characteristicmember")
        lNodeBindString.AppendChild(lNodeChar)
        lNodeChar.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)
        lNodeChar.SetAttribute("characname", RowDimension.InfoObject)

        'Element presentation
        Dim lNodePres As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("presentation")
        lNodeChar.AppendChild(lNodePres)
        lNodePres.SetAttribute("type", "displaylevel")

        'Element y
        Dim lNodeY As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("y")
        lNodeChar.AppendChild(lNodeY)

        'Element current
        Dim lNodeCurrent As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("current")
        lNodeY.AppendChild(lNodeCurrent)

        ' elemet eq
        Dim lNodeEq As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("eq")
        lNodeComparestring.AppendChild(lNodeEq)

        ' Element constantstring
        Dim lNodeConst As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("constantstring")
        lNodeComparestring.AppendChild(lNodeConst)
        lNodeConst.InnerText = HierNode.Level.ToString

    End Sub

    ''' <summary>
    ''' Builds a logicalexpression: the current member is a node, then and, then a string
    ''' comparison. Without a NodeValue the node characteristic name is compared with the node key,
    ''' or with the fixed 1HIER_REST text for GenericRest; with a NodeValue the member key is
    ''' compared with it.
    ''' </summary>
    Private Sub Append_XML_HierNodeType(ByVal iRuleNode As XmlElement)

        'Element logicalexpression
        Dim lNodeLogicalExpression As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("logicalexpression")
        iRuleNode.AppendChild(lNodeLogicalExpression)

        'Element compareboolean
        Dim lNodeCompareBoolean As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("compareboolean")
        lNodeLogicalExpression.AppendChild(lNodeCompareBoolean)


        'Element bindboolean
        Dim lNodeBindBoolean As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("bindboolean")
        lNodeCompareBoolean.AppendChild(lNodeBindBoolean)

        'Element characteristicmember

        Dim lNodeCharMember As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("characteristicmember")
        lNodeBindBoolean.AppendChild(lNodeCharMember)
        lNodeCharMember.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)
        lNodeCharMember.SetAttribute("characname", RowDimension.InfoObject)


        'Element presentation
        Dim lNodePresentations As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("presentation")
        lNodeCharMember.AppendChild(lNodePresentations)
        lNodePresentations.SetAttribute("type", "isnode")

        'Element y
        Dim lNodeY As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("y")
        lNodeCharMember.AppendChild(lNodeY)

        'Element current
        Dim lNodeCurrent As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("current")
        lNodeY.AppendChild(lNodeCurrent)


        'Element eq
        Dim lNodeEq As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("eq")
        lNodeCompareBoolean.AppendChild(lNodeEq)

        'Element true
        Dim lNodeTrue As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("true")
        lNodeCompareBoolean.AppendChild(lNodeTrue)

        'Element and
        Dim lNodeAnd As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("and")
        lNodeLogicalExpression.AppendChild(lNodeAnd)


        If HierNode.NodeValue = "" Then



            'elm compare string
            Dim lNodeCompareString As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("comparestring")
            lNodeLogicalExpression.AppendChild(lNodeCompareString)

            'Element binds
            Dim lNodeBindString As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("bindstring")
            lNodeCompareString.AppendChild(lNodeBindString)

            'Element characteristicmember
            lNodeCharMember = RDReportCommon.RIXMLDocument.CreateElement("characteristicmember")
            lNodeBindString.AppendChild(lNodeCharMember)
            lNodeCharMember.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)
            lNodeCharMember.SetAttribute("characname", RowDimension.InfoObject)

            'Element presentation
            Dim lNodePresentation As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("presentation")
            lNodeCharMember.AppendChild(lNodePresentation)
            lNodePresentation.SetAttribute("type", "nodecharacname")

            'Element y
            lNodeY = RDReportCommon.RIXMLDocument.CreateElement("y")
            lNodeCharMember.AppendChild(lNodeY)

            'Element current
            lNodeCurrent = RDReportCommon.RIXMLDocument.CreateElement("current")
            lNodeY.AppendChild(lNodeCurrent)

            lNodeEq = RDReportCommon.RIXMLDocument.CreateElement("eq")
            lNodeCompareString.AppendChild(lNodeEq)

            'Element constantstring
            Dim lNodeString As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("constantstring")
            lNodeCompareString.AppendChild(lNodeString)
            ' GenericRest always compares with the same fixed text instead of its own node key.
            If pGenericType <> RDRowpattern.eGenericRowPatternType.GenericRest Then
                lNodeString.InnerText = HierNode.NodeKey
            Else
                lNodeString.InnerText = "1HIER_REST"
            End If


        Else

            'elm compare string
            Dim lNodeCompareString As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("comparestring")
            lNodeLogicalExpression.AppendChild(lNodeCompareString)

            'Element binds
            Dim lNodeBindString As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("bindstring")
            lNodeCompareString.AppendChild(lNodeBindString)

            'Element characteristicmember
            lNodeCharMember = RDReportCommon.RIXMLDocument.CreateElement("characteristicmember")
            lNodeBindString.AppendChild(lNodeCharMember)
            lNodeCharMember.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)
            lNodeCharMember.SetAttribute("characname", RowDimension.InfoObject)

            'Element presentation
            Dim lNodePresentation As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("presentation")
            lNodeCharMember.AppendChild(lNodePresentation)
            lNodePresentation.SetAttribute("type", "key")

            'Element y
            lNodeY = RDReportCommon.RIXMLDocument.CreateElement("y")
            lNodeCharMember.AppendChild(lNodeY)

            'Element current
            lNodeCurrent = RDReportCommon.RIXMLDocument.CreateElement("current")
            lNodeY.AppendChild(lNodeCurrent)

            lNodeEq = RDReportCommon.RIXMLDocument.CreateElement("eq")
            lNodeCompareString.AppendChild(lNodeEq)

            'Element constantstring
            lNodeCharMember = RDReportCommon.RIXMLDocument.CreateElement("constantstring")
            lNodeCompareString.AppendChild(lNodeCharMember)
            lNodeCharMember.InnerText = HierNode.NodeValue

        End If
    End Sub


    ''' <summary>
    ''' Writes the content of the Page into the XmlNode iParentNode
    ''' </summary>
    Private Sub Append_XML_V1_0(ByVal iVersion As RDReportCommon.RIVersion, ByVal iParentNode As System.Xml.XmlElement)
        ' Version 1 writes a rule only for rule patterns that are not conditional sums;
        ' conditional sums fall into the default branch and get a defaultrowpatternrule.
        If IsRule And Not IsConditionalSum Then

            Dim lRuleNode As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("rowpatternrule")
            iParentNode.AppendChild(lRuleNode)

            'Element rule
            Dim lRuleElement As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("rule")
            lRuleNode.AppendChild(lRuleElement)

            ' Makes the same hierarchy decisions as version 2 with the element names boolboolop,
            ' boolbind, boolstringop, stringbind and stringconstant, except that a node with a
            ' level is handled like one without.
            If isHierNode Then

                '<elm boolboolop>
                Dim lNodeBoolboolOp As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("boolboolop")
                lRuleElement.AppendChild(lNodeBoolboolOp)

                'Generic textnode like summaries
                If pGenericType = RDRowpattern.eGenericRowPatternType.GenericLeaf Then
                    '<elm boolbind>
                    Dim lNodeBoolBind As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("boolbind")
                    lNodeBoolboolOp.AppendChild(lNodeBoolBind)

                    '<elm characteristicmember>
                    Dim lNodeChar As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("characteristicmember")
                    lNodeBoolBind.AppendChild(lNodeChar)
                    lNodeChar.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)
                    lNodeChar.SetAttribute("characname", RowDimension.InfoObject)

                    '<elm presentation>
                    Dim lNodePres As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("presentation")
                    lNodeChar.AppendChild(lNodePres)
                    lNodePres.SetAttribute("type", "isnode")

                    '<elm y>
                    Dim lNodeY As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("y")
                    lNodeChar.AppendChild(lNodeY)

                    '<elm current>
                    Dim lNodeCurrent As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("current")
                    lNodeY.AppendChild(lNodeCurrent)

                    '<elm eq>
                    Dim lNodeEq As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("eq")
                    lNodeBoolboolOp.AppendChild(lNodeEq)

                    '<elm false>
                    Dim lNodeFalse As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("false")
                    lNodeBoolboolOp.AppendChild(lNodeFalse)

                Else
                    '<elm boolboolop>
                    Dim lNodeInnerBoolboolOp As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("boolboolop")
                    lNodeBoolboolOp.AppendChild(lNodeInnerBoolboolOp)

                    '<elm boolbind>
                    Dim lNodeBoolBind As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("boolbind")
                    lNodeInnerBoolboolOp.AppendChild(lNodeBoolBind)

                    '<elm characteristicmember>
                    Dim lNodeChar As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("characteristicmember")
                    lNodeBoolBind.AppendChild(lNodeChar)
                    lNodeChar.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)
                    lNodeChar.SetAttribute("characname", RowDimension.InfoObject)

                    '<elm presentation>
                    Dim lNodePres As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("presentation")
                    lNodeChar.AppendChild(lNodePres)
                    lNodePres.SetAttribute("type", "isnode")

                    '<elm y>
                    Dim lNodeY As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("y")
                    lNodeChar.AppendChild(lNodeY)

                    '<elm current>
                    Dim lNodeCurrent As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("current")
                    lNodeY.AppendChild(lNodeCurrent)

                    '<elm eq>
                    Dim lNodeEq As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("eq")
                    lNodeInnerBoolboolOp.AppendChild(lNodeEq)

                    '<elm true>
                    Dim lNodeTrue As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("true")
                    lNodeInnerBoolboolOp.AppendChild(lNodeTrue)

                    ' Element and
                    Dim lNodeAnd As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("and")
                    lNodeBoolboolOp.AppendChild(lNodeAnd)

                    ' Without a NodeValue the node characteristic name is compared with the node
                    ' key, or with the fixed rest text for GenericRest; otherwise the member key
                    ' is compared with NodeValue.
                    If HierNode.NodeValue = "" Then

                        'elm boolstringop
                        Dim lNodestringOp As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("boolstringop")
                        lNodeBoolboolOp.AppendChild(lNodestringOp)

                        'Element stringbind
                        lNodeBoolBind = RDReportCommon.RIXMLDocument.CreateElement("stringbind")
                        lNodestringOp.AppendChild(lNodeBoolBind)

                        'Element characteristicmember
                        lNodeChar = RDReportCommon.RIXMLDocument.CreateElement("characteristicmember")
                        lNodeBoolBind.AppendChild(lNodeChar)
                        lNodeChar.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)
                        lNodeChar.SetAttribute("characname", RowDimension.InfoObject)

                        'Element presentation
                        lNodePres = RDReportCommon.RIXMLDocument.CreateElement("presentation")
                        lNodeChar.AppendChild(lNodePres)
                        lNodePres.SetAttribute("type", "nodecharacname")

                        'Element y
                        lNodeY = RDReportCommon.RIXMLDocument.CreateElement("y")
                        lNodeChar.AppendChild(lNodeY)

                        'Element current
                        lNodeCurrent = RDReportCommon.RIXMLDocument.CreateElement("current")
                        lNodeY.AppendChild(lNodeCurrent)

                        lNodeEq = RDReportCommon.RIXMLDocument.CreateElement("eq")
                        lNodestringOp.AppendChild(lNodeEq)

                        'Element constantstring
                        Dim lNodeString As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("stringconstant")
                        lNodestringOp.AppendChild(lNodeString)
                        If pGenericType <> RDRowpattern.eGenericRowPatternType.GenericRest Then
                            lNodeString.InnerText = HierNode.NodeKey
                        Else
                            lNodeString.InnerText = "1HIER_REST"
                        End If

                    Else
                        'elm boolstringop
                        Dim lNodestringOp As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("boolstringop")
                        lNodeBoolboolOp.AppendChild(lNodestringOp)

                        'Element stringbind
                        lNodeBoolBind = RDReportCommon.RIXMLDocument.CreateElement("stringbind")
                        lNodestringOp.AppendChild(lNodeBoolBind)

                        'Element characteristicmember
                        lNodeChar = RDReportCommon.RIXMLDocument.CreateElement("characteristicmember")
                        lNodeBoolBind.AppendChild(lNodeChar)
                        lNodeChar.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)
                        lNodeChar.SetAttribute("characname", RowDimension.InfoObject)

                        'Element presentation
                        lNodePres = RDReportCommon.RIXMLDocument.CreateElement("presentation")
                        lNodeChar.AppendChild(lNodePres)
                        lNodePres.SetAttribute("type", "key")

                        'Element y
                        lNodeY = RDReportCommon.RIXMLDocument.CreateElement("y")
                        lNodeChar.AppendChild(lNodeY)

                        'Element current
                        lNodeCurrent = RDReportCommon.RIXMLDocument.CreateElement("current")
                        lNodeY.AppendChild(lNodeCurrent)

                        lNodeEq = RDReportCommon.RIXMLDocument.CreateElement("eq")
                        lNodestringOp.AppendChild(lNodeEq)

                        'Element constantstring
                        lNodeChar = RDReportCommon.RIXMLDocument.CreateElement("stringconstant")
                        lNodestringOp.AppendChild(lNodeChar)
                        lNodeChar.InnerText = HierNode.NodeValue
                    End If
                End If
            Else

                'old rules "(RowTP??= 'Resultrows')"
                'write ==> "(RowStructTP== 'ResultRows')"

                'elm boolstringop
                Dim lNodestringOp As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("boolstringop")
                ' Non-hierarchy rules compare the current member's key with the struct member
                ' name, empty without a member; the result-position and conditional-sum
                ' combinations of version 2 are not written here.
                lRuleElement.AppendChild(lNodestringOp)

                'Element stringbind
                Dim lNodeBoolBind As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("stringbind")
                lNodestringOp.AppendChild(lNodeBoolBind)

                'Element characteristicmember
                Dim lNodeChar As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("characteristicmember")
                lNodeBoolBind.AppendChild(lNodeChar)
                lNodeChar.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)
                lNodeChar.SetAttribute("characname", RowDimension.InfoObject)

                'Element presentation
                Dim lNodePres As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("presentation")
                lNodeChar.AppendChild(lNodePres)
                lNodePres.SetAttribute("type", "key")

                'Element y
                Dim lNodeY As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("y")
                lNodeChar.AppendChild(lNodeY)

                'Element current
                Dim lNodeCurrent As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("current")
                lNodeY.AppendChild(lNodeCurrent)

                Dim lNodeEq As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("eq")
                lNodestringOp.AppendChild(lNodeEq)

                ' Element constantstring
                Dim lNodeString As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("stringconstant")
                lNodestringOp.AppendChild(lNodeString)
                If StructMember IsNot Nothing Then
                    lNodeString.InnerText = StructMember.Member
                End If
            End If

            'element rowpattern is added by the call below **move to one position upper**
            Append_Rowpattern_XML(iVersion, lRuleNode)


        Else

            Dim lRuleNode As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("defaultrowpatternrule")
            iParentNode.AppendChild(lRuleNode)
            Append_Rowpattern_XML(iVersion, lRuleNode)
        End If

    End Sub

    ''' <summary>
    ''' The rowpattern and its grid are named after this pattern's guid, the grid as grid_ followed
    ''' by the guid. A conditional-sum pattern in a header section writes the rows of its section's
    ''' default row pattern into the grid first, then its own rows.
    ''' </summary>
    Private Sub Append_Rowpattern_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As System.Xml.XmlElement)

        Dim lElement As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("rowpattern")
        lElement.SetAttribute("name", pGuid)

        'Grid Element
        Dim lGridElement As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("grid")
        lGridElement.SetAttribute("name", "grid_" & pGuid)

        If Me.IsConditionalSum AndAlso Me.SectionType = "header" Then
            Dim lFooterRowPattern As RDRowpattern = RDReportCommon.cRDSection(Parent).GetDefaultRowPattern
            If Not lFooterRowPattern Is Nothing Then
                lFooterRowPattern.GetRows.Append_XML(lVersion, lGridElement)
            End If
        End If

        pRow_Coll.Append_XML(lVersion, lGridElement)
        lElement.AppendChild(lGridElement)
        ' The rowpattern is attached to the parent only after its grid is complete.
        iParentNode.AppendChild(lElement)

    End Sub

    ''' <summary>
    ''' Collects the merge masters first, so the loop works on a fixed list even if
    ''' ReorganizeMerging changes merge flags, then gives each master the full flat cell list from
    ''' GetCells.
    ''' </summary>
    Public Sub UpdateMergeInformation()
        Dim lMasterCells As New RDCells
        For Each lRow As RDRow In GetRows.Values
            For Each lCell As RDCell In lRow.getCells.Values
                If lCell.isMergedMaster Then lMasterCells.Add(lCell)
            Next
        Next

        Dim lCellsFromGrid As RDCells = GetCells()
        For Each lMasterCell As RDCell In lMasterCells.Values
            lMasterCell.ReorganizeMerging(lCellsFromGrid)
        Next
    End Sub

#End Region

End Class
