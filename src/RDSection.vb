' Models one band of a report group (a header, footer or detail area) as an ordered collection of
' row patterns, and keeps that collection in step with the owning block's own row-pattern list.
' CreateFromQuery fills the band from the block's query: a plain default pattern, one rule pattern
' per structure member, or hierarchy patterns (per level or per node type, plus Leaf and Rest).
' The context-menu handlers add patterns later in a fixed way: they build a throwaway block and
' group, take the first row pattern of the matching section and re-parent it here. After each
' insert or delete, merge information for every row pattern of the block is recomputed with events
' suppressed, and then a redraw is raised. Formats, borders, coordinates, the tree node and both
' XML outputs are passed down to the row patterns in collection order, and pRowDimension must be
' set by CreateFromQuery or Deserialize before anything inspects the dimension.
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.appl.Log
Imports dramevel.bi.et.selector
Imports dramevel.bi.et.selector.api
Imports dramevel.bi.et.selector.BExSelectorDialog
Imports Syncfusion.Windows.Forms.Tools
Imports System.Drawing
Imports Syncfusion.Windows.Forms.Tools.XPMenus

Public Class RDSection
    Inherits RDbElement
    Implements IRD_Section
    ''' <summary>
    ''' This Property contains the prefix for this class used for generating names
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared mNamePrefix As String = RDCommon.GetTextFromBW("920", "Section")

    ''' <summary>
    ''' Children of this section, addressed 1-based in this class: Item(1) is the first pattern and
    ''' InsertAt(x, Count + 1) appends. The same object is returned by RowPatterns and
    ''' GetChildCollection.
    ''' </summary>
    Private mRowPatterns As New RDRowpatterns
    ''' <summary>
    ''' Set to "header", "footer" or "detail" by CreateFromQuery; a deserialized section may also
    ''' carry "PageHeader", "PageFooter" or an empty string, which Append_XML handles separately.
    ''' </summary>
    Private mType As String
    ''' <summary>
    ''' Backing flags for the page-break properties; they are only read back while RowPatterns has
    ''' nothing at position 1.
    ''' </summary>
    Private pPagebreakBefore As Boolean
    Private pPageBreakAfter As Boolean
    ''' <summary>
    ''' Row dimension of the query at this section's Level; set by CreateFromQuery or resolved by
    ''' name in Deserialize, and read by most hierarchy and rule code.
    ''' </summary>
    Private pRowDimension As RDDimension


#Region "create from query"
    ''' <summary>
    ''' Leaves the section empty and collapsed at position 1; Type, format, dimension and row
    ''' patterns come later from CreateFromQuery or Deserialize.
    ''' </summary>
    Sub New(ByVal iParent As IRD_Element)
        pParent = iParent
        pExspandState = False
        pPositionInCollection = 1
    End Sub

    ''' <summary>
    ''' Used when creating a report with initial default layout
    ''' </summary>
    ''' <param name="iSectiontype">detail,header, footer</param>
    ''' <param name="iStructMember"></param>
    ''' <param name="iHierlevel"></param>
    ''' <remarks></remarks>
    Public Sub CreateFromQuery(ByVal iSectiontype As String, Optional ByVal iStructMember As RDMember = Nothing, Optional ByVal iHierlevel As Boolean = False)

        ' Any exception is traced and swallowed, so a failure part-way leaves a partly built
        ' section, for example with its format set but no row patterns.
        Try
            Dim lBlock As RDBlock
            Dim lmember As RDMember

            RDReportCommon.OnCurrentOperationChanged(RDCommon.GetTextFromBW("036", "Building Section"), 1) 'TXT=Building Section


            ' The block is fetched once here because its query supplies both the row dimensions
            ' and the rows-structure information used in the footer branch.
            lBlock = GetCorrespondingBlock

            ' Picks default cell and text styles by section type. An unknown type only traces a
            ' failure and keeps OwnFormat, and the second Select below then matches no case, so no
            ' pattern is created.
            Select Case iSectiontype
                Case "header"
                    OwnFormat = New RDFormat(RDReportCommon.DefaultHeadCellStyle, RDReportCommon.DefaultHeadTextStyle).Clone
                Case "footer"
                    OwnFormat = New RDFormat(RDReportCommon.DefaultFootCellStyle, RDReportCommon.DefaultFootTextStyle).Clone
                Case "detail"
                    OwnFormat = New RDFormat(RDReportCommon.DefaultDetailCellStyle, RDReportCommon.DefaultDetailTextStyle).Clone
                Case Else
                    Trace.Fail("not in scope")
            End Select


            Type = iSectiontype
            ' Level is taken from the parent group and must be set before the next line, because
            ' it is the key into the query's row dimensions.
            Level = Parent.Level

            pRowDimension = CType(lBlock.Query.RowDimensions.Item(Me.Level), RDDimension)


            Select Case iSectiontype


                ' Header: on group levels, a structure dimension gives one rule per member unless
                ' a single member was passed, an active hierarchy gives hierarchy patterns, and
                ' anything else gets one pattern for the given member (or none). Level 0 always
                ' gets a single memberless pattern.
                Case "header"
                    Name = RDCommon.GetTextFromBW("085", "Group Header") & " " & Level
                    If Level > 0 Then ' Not for total level
                        If RowDimension.IsStructure Then
                            If iStructMember Is Nothing Then
                                For Each lmember In RowDimension.Members.Values
                                    CreateMemberRule(lmember)
                                Next
                                'create a new row pattern for only for the structure
                            Else
                                CreateRowPattern(iStructMember, , )
                            End If
                        ElseIf RowDimension.HierarchyActive Then
                            Me.CreateHierNodes(RowDimension.Hierarchy.UserOptionIsLevel)
                        Else 'all other types
                            CreateRowPattern(iStructMember, , )
                        End If
                    Else  'Level 0
                        CreateRowPattern(Nothing, , ) 'Global header
                    End If

                ' Footer: structure dimensions are handled as in the header, but hierarchy
                ' dimensions get no hierarchy patterns here.
                Case "footer"
                    Name = RDCommon.GetTextFromBW("086", "Group Footer") & " " & Level
                    If Level > 0 Then ' Not for total level
                        If RowDimension.IsStructure Then
                            If iStructMember Is Nothing Then
                                For Each lmember In RowDimension.Members.Values
                                    CreateMemberRule(lmember)
                                Next
                                'create a new row pattern for only for the structure
                            Else
                                CreateRowPattern(iStructMember, , )
                            End If
                        Else
                            ' When the rows also hold a structure that lies after this dimension,
                            ' the footer pattern is built over that structure instead of a member.
                            ' Example: structure at Posit 3 and this dimension at Posit 2 gives 3
                            ' > 2, so the pattern uses the structure; with the structure at Posit
                            ' 1 the member-based pattern is used.
                            If lBlock.Query.ContainsStructureInRows Then
                                If lBlock.Query.RowsStructureDimension.Posit > RowDimension.Posit Then
                                    CreateRowPattern(Nothing, , lBlock.Query.RowsStructureDimension)
                                Else
                                    CreateRowPattern(iStructMember, , )
                                End If
                            Else
                                CreateRowPattern(iStructMember, , )
                            End If

                        End If

                    Else  'Level 0
                        ' Total-level footer: a rows structure beyond the first position yields a
                        ' structure-based pattern, while a structure at Posit 1 creates no pattern
                        ' at all, leaving the total footer empty. Without a rows structure, a
                        ' plain pattern is created.
                        If lBlock.Query.ContainsStructureInRows Then
                            If lBlock.Query.RowsStructureDimension.Posit > 1 Then
                                CreateRowPattern(Nothing, , lBlock.Query.RowsStructureDimension)
                            End If
                        Else
                            CreateRowPattern()  'Global footer
                        End If

                    End If

                ' Detail follows the header rules but has no Level > 0 test, so even a detail area
                ' on level 0 looks at the dimension's structure or hierarchy.
                Case "detail"
                    Name = RDCommon.GetTextFromBW("087", "Detail Area")
                    If RowDimension.IsStructure Then
                        If iStructMember Is Nothing Then
                            For Each lmember In RowDimension.Members.Values
                                CreateMemberRule(lmember)
                            Next
                            'create a new row pattern for only for the structure
                        Else
                            CreateRowPattern(iStructMember, , )
                        End If
                    ElseIf RowDimension.HierarchyActive Then
                        Me.CreateHierNodes(RowDimension.Hierarchy.UserOptionIsLevel)
                    Else 'for other types, user options and others
                        CreateRowPattern(iStructMember, , )
                    End If

            End Select

        Catch ex As Exception
            Trace.Exception(ex, "Error when creating RDSection from Query.")
        End Try

    End Sub

    ''' <summary>
    ''' Builds either one pattern per hierarchy level or one per node type, and then always the Leaf
    ''' and Rest patterns. Each creator skips keys that CheckRuleExistence already finds, so calling
    ''' this again from the context menu adds only missing patterns. Expanders are set last, once
    ''' all hierarchy patterns exist.
    ''' </summary>
    Private Sub CreateHierNodes(ByVal iCreateLevels As Boolean)
        If iCreateLevels Then
            CreateHierLevelRowpatterns()
        Else
            CreateHierNodeTypeRowpatterns()
        End If
        Me.CreateHierExtraRowpatterns()
        Me.SetInitialHierarchyExpander()
    End Sub

    ''' <summary>
    ''' Each Levels entry is expected to map a numeric level key to its display text. The new
    ''' pattern is flagged for headers only (the second constructor argument), marked as a rule and
    ''' appended at the end.
    ''' </summary>
    Private Sub CreateHierLevelRowpatterns()
        Dim lHierLevel As DictionaryEntry
        Dim lRP As RDRowpattern
        For Each lHierLevel In RowDimension.Hierarchy.Levels
            ' A numeric key matches an existing rule by HierNode.Level, so key "2" finds a rule
            ' already built for level 2 and that level is skipped.
            If Me.CheckRuleExistence(lHierLevel.Key) Is Nothing Then
                lRp = New RDRowpattern(Me, IIf(Me.SectionType = "header", True, False))
                lRp.HierNode = New RDHierNode
                Debug.Assert(IsNumeric(lHierLevel.Key), "Hier. Level is not integer!")
                lRp.HierNode.Level = CType(lHierLevel.Key, Integer)
                lRp.HierNode.Displaystring = CType(lHierLevel.Value, String)
                lRp.CreateGenericRowPattern(RDRowpattern.eGenericRowPatternType.GenericMembernode)
                lRp.IsRule = True
                ' The name is the localized level word, an underscore and the level number, so
                ' level 3 gives "<word>_3".
                lRp.Name = RDCommon.GetTextFromBW("493", "Level") & "_" & lRp.HierNode.Level.ToString
                mRowPatterns.InsertAt(lRP, mRowPatterns.Count + 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same as the level variant, but each entry maps a node-type key to its text, and the key
    ''' itself becomes both NodeKey and the pattern name.
    ''' </summary>
    Private Sub CreateHierNodeTypeRowpatterns()
        Dim lHierNodeType As DictionaryEntry
        Dim lRP As RDRowpattern
        For Each lHierNodeType In RowDimension.Hierarchy.NodeTypes
            If Me.CheckRuleExistence(lHierNodeType.Key) Is Nothing Then
                lRp = New RDRowpattern(Me, IIf(Me.SectionType = "header", True, False))
                lRp.HierNode = New RDHierNode
                lRp.HierNode.NodeKey = CType(lHierNodeType.Key, String)
                lRp.HierNode.Displaystring = CType(lHierNodeType.Value, String)
                lRp.CreateGenericRowPattern(RDRowpattern.eGenericRowPatternType.GenericMembernode)
                lRp.IsRule = True
                lRp.Name = lRp.HierNode.NodeKey
                mRowPatterns.InsertAt(lRP, mRowPatterns.Count + 1)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Create hier. specific default row patterns for Leaf and Rest
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateHierExtraRowpatterns()
        Dim lRp As RDRowpattern
        Dim lKey As String

        ' The Leaf key is the hierarchy's technical name plus "_Leaf" (for example "H1" gives
        ' "H1_Leaf"). It serves as NodeKey and pattern name, while the display text uses the
        ' hierarchy's Name instead.
        lKey = RowDimension.Hierarchy.TechName & "_Leaf"
        If Me.CheckRuleExistence(lKey) Is Nothing Then
            lRp = New RDRowpattern(Me, IIf(Me.SectionType = "header", True, False))
            lRp.HierNode = New RDHierNode
            lRp.HierNode.NodeKey = lKey
            lRp.HierNode.Displaystring = RowDimension.Hierarchy.Name & "_Leaf"
            lRp.CreateGenericRowPattern(RDRowpattern.eGenericRowPatternType.GenericLeaf)
            lRp.IsRule = True
            lRp.Name = lRp.HierNode.NodeKey
            mRowPatterns.InsertAt(lRP, mRowPatterns.Count + 1)
        End If

        ' The Rest pattern is built the same way with the "_Rest" suffix and the GenericRest
        ' layout, and it is appended after the Leaf pattern.
        lKey = RowDimension.Hierarchy.TechName & "_Rest"
        If Me.CheckRuleExistence(lKey) Is Nothing Then
            lRp = New RDRowpattern(Me, IIf(Me.SectionType = "header", True, False))
            lRp.HierNode = New RDHierNode
            lRp.HierNode.NodeKey = lKey
            lRp.HierNode.Displaystring = RowDimension.Hierarchy.Name & "_Rest"
            lRp.CreateGenericRowPattern(RDRowpattern.eGenericRowPatternType.GenericRest)
            lRp.IsRule = True
            lRp.Name = lRp.HierNode.NodeKey
            mRowPatterns.InsertAt(lRP, mRowPatterns.Count + 1)
        End If
    End Sub

    ''' <summary>
    ''' Has three modes. A rows-structure dimension builds the pattern over that structure;
    ''' otherwise, unless iHierlevel is set, it is built from the member, where Nothing gives the
    ''' default layout. With iHierlevel True and no structure dimension, CreateFromQuery is not
    ''' called and the pattern stays as constructed.
    ''' </summary>
    Private Sub CreateRowPattern(Optional ByVal iStructMember As RDMember = Nothing, _
                    Optional ByVal iHierlevel As Boolean = False, Optional ByVal iRowsStructureDimension As RDDimension = Nothing)

        Dim lRowpattern As New RDRowpattern(Me, False)
        If iRowsStructureDimension IsNot Nothing Then
            lRowpattern.CreateFromQuery(Nothing, False, iRowsStructureDimension)
        ElseIf Not iHierlevel Then
            lRowpattern.CreateFromQuery(iStructMember, False)
        End If
        ' Footers become conditional-sum rules when the query does not put results on top. Passing
        ' False only marks the pattern, because the registration and insertion below are done
        ' here.
        If Type = "footer" AndAlso Not GetCorrespondingBlock.Query.Result_Position_Top Then
            ChangeToConditionalSum(lRowpattern, False)
        End If
        ' The pattern must be known both to the block (for block-wide operations such as merge
        ' updates) and to this section; DeleteRowPattern removes it from both.
        GetCorrespondingBlock.addRowPattern(lRowpattern)
        mRowPatterns.InsertAt(lRowPattern, mRowPatterns.Count + 1)
    End Sub

    ''' <summary>
    ''' In merged-format mode the getter hands back OwnFormat itself after lazy initialisation, so
    ''' ClearGuids below acts on the stored format. Otherwise it starts from a clone of
    ''' VisibleFormat and folds in every row pattern's Format through AddFormat.
    ''' </summary>
    Public Overrides Property Format() As RDFormat
        Get
            Dim lFormat As RDFormat
            Dim o As DictionaryEntry

            If RDReportCommon.UseMergedFormating Then
                InitializeFormatIfNotYetDone()
                lformat = OwnFormat
            Else
                lFormat = VisibleFormat.Clone

            End If
            lFormat.ClearGuids()
            If Not RDReportCommon.UseMergedFormating Then
                For Each o In Me.GetChildCollection
                    lFormat.AddFormat(RDReportCommon.cRDRowPattern(o.Value).Format)
                Next
            End If
            Return lFormat
        End Get
        Set(ByVal value As RDFormat)
            ' The merged-mode setter stores a clone, or clears OwnFormat for Nothing or an empty
            ' format; in the other mode the same value is pushed to every row pattern, and the
            ' section keeps nothing itself.
            If RDReportCommon.UseMergedFormating Then
                If value Is Nothing OrElse value.IsEmpty Then
                    OwnFormat = Nothing
                Else
                    OwnFormat = value.Clone()
                End If
            Else
                For Each o As DictionaryEntry In Me.GetChildCollection
                    RDReportCommon.cRDRowPattern(o.Value).Format = value
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirrors Format, but starts from ToolbarFormat and folds in each child's toolbar format, so
    ''' toolbar state reflects all row patterns of the section.
    ''' </summary>
    Public Overrides ReadOnly Property FormatForToolbarCommands() As RDFormat
        Get
            Dim lFormat As RDFormat
            Dim o As DictionaryEntry
            If RDReportCommon.UseMergedFormating Then
                InitializeFormatIfNotYetDone()
                lformat = OwnFormat
            Else
                lFormat = ToolbarFormat.Clone
            End If
            lFormat.ClearGuids()
            If Not RDReportCommon.UseMergedFormating Then
                For Each o In Me.GetChildCollection
                    lFormat.AddFormat(RDReportCommon.cRDRowPattern(o.Value).FormatForToolbarCommands)
                Next
            End If
            Return lFormat
        End Get
    End Property

    ''' <summary>
    ''' Applies outer borders to first or / and last row of group
    ''' </summary>
    ''' <param name="iBorderType">_left, _right, _top,_bottom</param>
    ''' <param name="lStyle"></param>
    ''' <param name="lWidth"></param>
    ''' <param name="lColor"></param>
    ''' <param name="lPadding"></param>
    ''' <param name="lUserDefinedBorderStyle"></param>
    ''' <param name="lUserDefinedBorderWidth"></param>
    ''' <param name="lUserDefinedBorderColor"></param>
    ''' <param name="lUserDefinedPadding"></param>
    ''' <remarks></remarks>
    Public Overrides Sub ApplyOuterBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, _
      ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As Color, _
      ByVal lPadding As Integer, _
      Optional ByVal lUserDefinedBorderStyle As Boolean = True, _
      Optional ByVal lUserDefinedBorderWidth As Boolean = True, _
      Optional ByVal lUserDefinedBorderColor As Boolean = True, _
      Optional ByVal lUserDefinedPadding As Boolean = True)

        Dim lRows As RDRows, c As RDCell, r As RDRow


        ' GetRows joins the rows of all row patterns in collection order, so item 1 is the first
        ' row of the first pattern and item Count is the last row of the last pattern.
        lRows = GetRows

        ' Top styles every cell of the first row, Bottom every cell of the last row, Left the
        ' first cell of each row and Right the last cell of each row. Cell collections are also
        ' indexed from 1.
        Select Case iBorderType
            Case RDReportCommon.eBorderOrientation.Top
                For Each c In RDReportCommon.cRDRow(lRows.Item(1)).getCells.Values
                    c.Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Top, lStyle, lWidth, _
                        lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, _
                        lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case RDReportCommon.eBorderOrientation.Bottom
                For Each c In RDReportCommon.cRDRow(lRows.Item(lRows.Count)).getCells.Values
                    c.Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Bottom, lStyle, lWidth, _
                        lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, _
                        lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case RDReportCommon.eBorderOrientation.Left
                For Each r In lRows.Values
                    RDReportCommon.cRDCell(r.getCells.Item(1)).Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, _
                        lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, _
                        lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case RDReportCommon.eBorderOrientation.Right
                For Each r In lRows.Values
                    With r
                        RDReportCommon.cRDCell(.getCells.Item(.getCells.Count)).Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, _
                            lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, _
                            lUserDefinedBorderColor, lUserDefinedPadding)
                    End With
                Next
            ' None and All both apply the same settings to all four sides through recursive calls.
            ' Any other orientation only raises a trace failure.
            Case RDReportCommon.eBorderOrientation.None, RDReportCommon.eBorderOrientation.All
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Top, lStyle, lWidth, _
                            lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, _
                            lUserDefinedBorderColor, lUserDefinedPadding)
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Bottom, lStyle, lWidth, _
                            lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, _
                            lUserDefinedBorderColor, lUserDefinedPadding)
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, _
                            lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, _
                            lUserDefinedBorderColor, lUserDefinedPadding)
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, _
                            lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, _
                            lUserDefinedBorderColor, lUserDefinedPadding)
            Case Else
                Trace.Fail("NI")
        End Select

    End Sub

    ''' <summary>
    ''' applies internal border in a group
    ''' </summary>
    ''' <param name="iBorderType"></param>
    ''' <param name="lStyle"></param>
    ''' <param name="lWidth"></param>
    ''' <param name="lColor"></param>
    ''' <param name="lPadding"></param>
    ''' <param name="lUserDefinedBorderStyle"></param>
    ''' <param name="lUserDefinedBorderWidth"></param>
    ''' <param name="lUserDefinedBorderColor"></param>
    ''' <param name="lUserDefinedPadding"></param>
    ''' <remarks></remarks>
    Public Overrides Sub ApplyInternalBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, _
      ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As Color, _
      ByVal lPadding As Integer, _
      Optional ByVal lUserDefinedBorderStyle As Boolean = True, _
      Optional ByVal lUserDefinedBorderWidth As Boolean = True, _
      Optional ByVal lUserDefinedBorderColor As Boolean = True, _
      Optional ByVal lUserDefinedPadding As Boolean = True)

        ' Internal borders are left entirely to each row, one row at a time, across all row
        ' patterns of the section.
        Dim lRows As RDRows, r As RDRow
        lRows = GetRows


        For Each r In lRows.Values
            r.ApplyInternalBorders(iBorderType, lStyle, lWidth, _
                    lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, _
                    lUserDefinedBorderColor, lUserDefinedPadding)
        Next
    End Sub

    ''' <summary>
    ''' The getter prefers the first row pattern's setting, while the setter only writes the field,
    ''' so a value set here is read back only while no pattern sits at position 1. Append_XML relies
    ''' on this getter.
    ''' </summary>
    Public Property PageBreakAfter() As Boolean
        Get
            'per cell style, circestance looks strange 
            If RowPatterns.Item(1) IsNot Nothing Then
                Return RDReportCommon.cRDRowPattern(RowPatterns.Item(1)).PageBreakAfter
            Else
                Return pPageBreakAfter
            End If
        End Get
        Set(ByVal Value As Boolean)

            pPageBreakAfter = Value
        End Set
    End Property

    Public Property PageBreakBefore() As Boolean
        Get
            ' Same precedence as PageBreakAfter: the first row pattern wins over the stored field.
            If RowPatterns.Item(1) IsNot Nothing Then
                Return RDReportCommon.cRDRowPattern(RowPatterns.Item(1)).PageBreakBefore
            Else
                Return pPagebreakBefore
            End If
        End Get
        Set(ByVal Value As Boolean)
            pPagebreakBefore = Value
        End Set
    End Property

    Public Property Rules() As RDRules Implements IRD_Section.Rules
        Get
            ' Rules are not held by sections: the getter always yields Nothing and the setter
            ' discards its value.
            Return Nothing
        End Get
        Set(ByVal Value As RDRules)
        End Set
    End Property

    ''' <summary>
    ''' Height not implemented for total grid
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property Height() As Integer
        Get
            ' -1 is returned for both Height and Width; their setters only raise a debug failure
            ' and store nothing.
            Return -1
        End Get
        Set(ByVal Value As Integer)
            Debug.Fail("not applicable")
        End Set
    End Property

    ''' <summary>
    ''' Width not implemented for total grid
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property Width() As Integer
        Get
            Return -1
        End Get
        Set(ByVal Value As Integer)
            Debug.Fail("not applicable")
        End Set
    End Property

    Public Property RowPatterns() As RDRowpatterns Implements IRD_Section.RowPatterns
        Get
            ' The setter replaces the whole collection; GetChildCollection, GetRows and
            ' serialization all read this same field.
            Return mRowPatterns
        End Get
        Set(ByVal Value As RDRowpatterns)
            mRowPatterns = Value
        End Set
    End Property

    Public Property Type() As String Implements IRD_Section.Type
        Get
            Return mType
        End Get
        Set(ByVal value As String)
            mType = value

        End Set
    End Property
    Public ReadOnly Property RowDimension() As RDDimension
        Get
            Return pRowDimension
        End Get
    End Property
    ''' <summary>
    ''' Builds a fresh collection on each call. Patterns that report no rows are skipped, so the row
    ''' order follows the pattern order.
    ''' </summary>
    Public Overrides ReadOnly Property GetRows() As RDRows
        Get
            Dim lRP As RDRowpattern
            Dim lretrows As New RDRows
            For Each lrp In RowPatterns.Values
                If lrp.GetRows IsNot Nothing Then
                    lretrows.Add(lrp.GetRows)
                End If

            Next

            Return lretrows
        End Get
    End Property

#End Region
#Region "interface"
    ''' <summary>
    ''' Used in order to identify the current type as String; this may be header, footer or mdx
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property getDetailType() As String
        Get
            ' Returns the same value as Type and SectionType.
            Return mType
        End Get
    End Property

    ''' <summary>
    ''' Same as above but in this case the function returns the type of the current instance; this is very usefull in
    ''' case of casting
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property GetTypeofMe() As System.Type
        Get
            Return GetType(RDSection)
        End Get
    End Property
    Public Overrides ReadOnly Property SectionType() As String
        Get
            Return Type
        End Get
    End Property
    ''' <summary>
    ''' Returns the live row-pattern collection, which callers here enumerate as DictionaryEntry
    ''' pairs.
    ''' </summary>
    Public Overrides ReadOnly Property GetChildCollection() As IRD_Elements
        Get
            Return mRowPatterns
        End Get
    End Property

    Public Overrides ReadOnly Property GetTreenode() As TreeNodeAdv
        Get
            ' Holds the node built by setCoordinates, so it is Nothing until that method has run
            ' once.
            Return pTreeNode
        End Get
    End Property

    ''' <summary>
    ''' Always returns true, since group will be formated
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property CanFormat() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Always returns true, since group will have a border
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property CanBorder() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' returns False because not applicable
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property HasHorizontalInternalBorders() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' returns false because not applicable
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property HasVerticalInternalBorders() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasComponents() As Boolean
        Get
            ' True as soon as any row pattern reports components; OrElse then skips the remaining
            ' children's checks. An empty section gives False.
            Dim lc As Boolean
            Dim o As DictionaryEntry
            For Each o In Me.GetChildCollection
                lc = lc OrElse RDReportCommon.cRDbElement(o.Value).HasComponents
            Next
            Return lc
        End Get
    End Property

    Public Overrides ReadOnly Property HasMergedCells() As Boolean
        Get
            ' Same short-circuit pattern as HasComponents, applied to merged cells.
            Dim lc As Boolean
            Dim o As DictionaryEntry
            For Each o In Me.GetChildCollection
                lc = lc OrElse RDReportCommon.cRDbElement(o.Value).HasMergedCells
            Next
            Return lc
        End Get
    End Property

    ''' <summary>
    ''' sets creates context menu for the current element and sets the eventhandlers
    ''' </summary>
    ''' <remarks></remarks>
    Friend Overrides Sub CreateContextMenu()
        ' The menu is rebuilt from scratch on each call, so the items match the section's current
        ' state.
        Dim bCreateSepCondRows As Boolean = False, mi As BarItem = Nothing
        Dim lFormat As RDFormat
        Dim lbool As Boolean


        pContextMenu = New PopupMenu()
        pContextMenu.ParentBarItem = New ParentBarItem("")
        If RDCommon.DebugMode Then
            Dim lMenuItem As BarItem
            lMenuItem = Me.GetElementPropertiesItem
            pContextMenu.ParentBarItem.Items.Add(lMenuItem)
            pContextMenu.ParentBarItem.Items.Add(New XPMenus.BarItem("-"))
        End If

        'if no default rowpattern
        If Not (RowPatterns Is Nothing) Then
            If RowPatterns.Count = 0 Then bCreateSepCondRows = True
        Else
            bCreateSepCondRows = True
        End If
        If bCreateSepCondRows Then
            mi = New XPMenus.BarItem()
            mi.Text = RDCommon.GetTextFromBW("002", "Insert Row Pattern")
            pContextMenu.ParentBarItem.Items.Add(mi)
            AddHandler mi.Click, AddressOf CreateDefaultRowpattern
            pContextMenu.ParentBarItem.Items.Add(New XPMenus.BarItem("-"))
        End If

        'hierarchy
        If (GetCorrespondingBlock.Query IsNot Nothing AndAlso GetCorrespondingBlock.Query.QueryType = RDQuery.eQueryType.Dynamic AndAlso Level > 0 AndAlso Not Me.RowDimension.IsStructure) Then
            mi = New XPMenus.BarItem()
            mi.Text = RDCommon.GetTextFromBW("370", "Conditional Formatting ...") 'TXT=Conditional Formatting ...
            mi.ImageList = RDCommon.GlobalImageList
            mi.ImageIndex = 472
            pContextMenu.ParentBarItem.Items.Add(mi)
            AddHandler mi.Click, AddressOf ContextMenuCreateRule
            If RowDimension.HierarchyActive Then

                Dim mimain As New ParentBarItem(RDCommon.GetTextFromBW("293", "Hierarchy"))   'TXT=Hierarchy
                mimain.ImageList = RDCommon.GlobalImageList
                mimain.ImageIndex = 116

                mi = New BarItem(RDCommon.GetTextFromBW("295", "Insert Row Patterns for Hierarchy Levels")) 'TXT=Insert Row Patterns for Hierarchy Levels 
                mimain.Items.Add(mi)
                AddHandler mi.Click, AddressOf ContextMenuAddHierLevels

                mi = New BarItem(RDCommon.GetTextFromBW("294", "Insert Row Patterns for Types of Hierarchy Node")) 'TXT=Insert Row Patterns for Types of Hierarchy Node
                mimain.Items.Add(mi)
                AddHandler mi.Click, AddressOf ContextMenuAddHierNodeTypes

                pContextMenu.ParentBarItem.Items.Add(mimain)

            End If
            pContextMenu.ParentBarItem.Items.Add(New XPMenus.BarItem("-"))
        End If

        'Clear
        mi = New XPMenus.BarItem
        mi.Text = RDCommon.GetTextFromBW("456", "Delete Contents") & "..." 'TXT=Delete Contents
        AddHandler mi.Click, AddressOf ContextMenuDeleteContent_Event
        pContextMenu.ParentBarItem.Items.Add(mi)
        pContextMenu.ParentBarItem.Items.Add(New XPMenus.BarItem("-"))

        'Formats From Tbar
        lFormat = Me.ToolbarFormat
        lbool = True
        If Not (Me.HasComponents) Then
            lbool = False
        End If
        lFormat.CanEdittextstyle = lbool
        If Not (lFormat Is Nothing) Then

            Dim lcontextmenu As PopupMenu = lFormat.CreateFormatContextMenu(True, lbool, True)
            Dim mi3 As BarItem
            ' Items are moved from the format menu by always taking index 0, which keeps their
            ' order and empties the source menu.
            While lcontextmenu.ParentBarItem.Items.Count > 0
                mi3 = lcontextmenu.ParentBarItem.Items(0)
                lcontextmenu.ParentBarItem.Items.Remove(mi3)
                pContextMenu.ParentBarItem.Items.Add(mi3)
            End While

        End If
        ' When trace recording is on, the menu is tagged with the block position and the section's
        ' top row so recorded clicks can be located.
        If (RDCommon.Trace.Recorder.RecordTrace) Then
            RDCommon.Trace.Recorder.AddTraceListener(pContextMenu, "SECTION", GetCorrespondingBlock.PositionInCollection.ToString, GetCoordinates.Top.ToString, "X")
        End If

    End Sub

    ''' <summary>
    ''' Adds a conditional-formatting rule for one member chosen by the user. An existing rule for
    ''' the same member may be replaced, and block-wide merge information is refreshed afterwards.
    ''' </summary>
    Public Sub ContextMenuCreateRule(ByVal sender As Object, ByVal eArgs As EventArgs)
        Dim lMember As RDMember, lRP As RDRowpattern
        Dim lProvisinalRps As RDRowpatterns, lrows As RDRows

        ' The total level (0) never gets member rules.
        If Me.Level < 1 Then
            Exit Sub
        End If

        ' In unit-test mode the member comes from test input, which must split on a backslash into
        ' exactly two parts; they become the RDMember's second and third arguments. Any other
        ' shape throws.
        If Trace.UnitTestsMode Then
            Dim lSplit() As String
            lSplit = Trace.Unit.InputString.Split("\"c)
            If lSplit.Length = 2 Then

                lmember = New RDMember(Me.pRowDimension, lSplit(0), lSplit(1))

            Else
                Throw New Exception("incorrect unit test input")
            End If

        Else
            ' One logon attempt is made, and the handler leaves quietly if the connection still is
            ' not there, since the selector dialog needs it.
            If Not dramevel.bi.et.Communication.CommunicationFactory.Connected Then
                dramevel.bi.et.Communication.CommunicationFactory.LogOn(Nothing, False)
            End If
            If Not dramevel.bi.et.Communication.CommunicationFactory.Connected Then
                Exit Sub
            End If

            lmember = SelectDimensionMember(Me.pRowDimension, GetCorrespondingBlock.Query.InfoCube)
        End If

        If lMember IsNot Nothing Then
            ' A rule already keyed to this member triggers an overwrite question: No cancels
            ' everything, and Yes deletes the old pattern first (which does its own merge update
            ' and redraw).
            lRP = Me.CheckRuleExistence(lMember.Member)

            'existing rowpattern
            If lRP IsNot Nothing Then
                If Message.QuestionYesNo("", RDCommon.GetTextFromBW("604", "Do you want to overwrite the existing conditional formatting?")) = MsgBoxResult.No Then  'TXT=Do you want to overwrite the existing conditional formatting?
                    Exit Sub
                End If
                DeleteRowPattern(lRP)
            End If

            ' The previous suppression state is restored rather than forced off, so callers that
            ' already suppress events keep that state.
            Dim lprevsuppress As Boolean = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True
            ' With an active hierarchy, the rule is a hierarchy node pattern keyed by the
            ' InfoObject with the member as NodeValue. It copies cell widths from the pattern at
            ' position 1 and is then inserted at position 1, ahead of existing patterns.
            If Me.RowDimension.HierarchyActive Then
                lRp = New RDRowpattern(Me, IIf(Me.SectionType = "header", True, False))
                lRp.HierNode = New RDHierNode
                lRp.HierNode.NodeKey = lMember.Dimension.InfoObject
                lRp.HierNode.NodeValue = lMember.Member
                lRp.HierNode.Displaystring = lMember.Text
                lRp.CreateGenericRowPattern(RDRowpattern.eGenericRowPatternType.GenericMembernode)
                'inherit celllwidth from default rowpattern
                lRp.AlignCellsAfterInsertRow(RDReportCommon.cRDRowPattern(RowPatterns.Item(1)))
                lRp.IsRule = True
                ' Name example: InfoObject "X" and member "M" give "X_M".
                lRp.Name = lMember.Dimension.InfoObject & "_" & lMember.Member
                RowPatterns.InsertAt(lRP, 1)

            Else
                Me.CreateMemberRule(lmember)

            End If
            RDCommon.SuppressEvents = lprevsuppress
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, GetCorrespondingBlock)


            'merge
            lProvisinalRps = New RDRowpatterns
            lrows = GetCorrespondingBlock.GetRows
            For Each xrow As RDRow In lrows.Values
                If Not lProvisinalRps.ContainsValue(xrow.GetRowPattern) Then
                    lProvisinalRps.Add(xrow.GetRowPattern)
                End If
            Next

            Dim lbool As Boolean = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True
            lProvisinalRps.UpdateMergeInformation()
            RDCommon.SuppressEvents = lbool

            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.All, GetCorrespondingBlock)

        End If
    End Sub

    ''' <summary>
    ''' Creates the missing level patterns plus Leaf and Rest, then turns events on again and
    ''' redraws the grid.
    ''' </summary>
    Public Sub ContextMenuAddHierLevels(ByVal sender As Object, ByVal eArgs As EventArgs)
        RDCommon.SuppressEvents = True
        Me.CreateHierNodes(True)
        RDCommon.SuppressEvents = False
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Grid, GetCorrespondingBlock)
    End Sub

    ''' <summary>
    ''' Same as ContextMenuAddHierLevels, but with one pattern per hierarchy node type.
    ''' </summary>
    Public Sub ContextMenuAddHierNodeTypes(ByVal sender As Object, ByVal eArgs As EventArgs)
        RDCommon.SuppressEvents = True
        Me.CreateHierNodes(False)
        RDCommon.SuppressEvents = False
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Grid, GetCorrespondingBlock)
    End Sub

    ''' <summary>
    ''' Only rule patterns that are not conditional sums are compared, and the first match in
    ''' collection order wins. Plain rules match on StructMember.Member, hierarchy rules with a
    ''' negative Level match on NodeKey, and others match only a numeric key equal to their Level.
    ''' Example: "H1_Leaf" is not numeric, so it can only hit a NodeKey.
    ''' </summary>
    Private Function CheckRuleExistence(ByVal iKey As String) As RDRowpattern
        Dim lRowpattern As RDRowpattern

        For Each lRowpattern In RowPatterns.Values
            If lRowpattern.IsRule AndAlso Not (lRowpattern.IsConditionalSum) Then
                If Not lRowpattern.isHierNode Then

                    If lRowpattern.StructMember.Member = iKey Then
                        Return lRowpattern
                    End If
                ElseIf lRowpattern.HierNode.Level < 0 Then
                    If lRowpattern.HierNode.NodeKey = iKey Then
                        Return lRowpattern
                    End If
                ElseIf IsNumeric(iKey) Then
                    If lRowpattern.HierNode.Level = CType(iKey, Integer) Then
                        Return lRowpattern
                    End If
                End If
            End If
        Next
        Return Nothing

    End Function
    ''' <param name="iDimension">can be caracteristic or structure, must have plan values</param>
    ''' <param name="iInfoCube"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SelectDimensionMember(ByVal iDimension As RDDimension, ByVal iInfoCube As String) As RDMember
        ' Shows the selector dialog for a characteristic and turns the first chosen value into an
        ' RDMember. Structure dimensions return Nothing without a dialog.
        Dim lSelContext As ISelContext
        Dim lSelector As SelUIDialog
        Dim lSelection As ISelFullSelectedValue

        'create st member

        Dim lMember As String = ""


        If Not iDimension.IsStructure Then
            Try


                lSelector = New SelUIDialog
                ' Hierarchy dimensions open a hierarchy-value selector bound to the hierarchy
                ' name; otherwise a characteristic selector is used with read mode ALL.
                If iDimension.HierarchyActive Then

                    lSelContext = SELContextFactory.GetDefaultContext(SELTCaller.REPORTDESIGNER, _
                                            iDimension.InfoObject, iInfoCube, iDimension.Hiername)
                    lSelContext.SelectorType = SELTSelectorType.STHIERVAL

                Else
                    lSelContext = SELContextFactory.GetDefaultContext(SELTCaller.REPORTDESIGNER, _
                                            iDimension.InfoObject, iInfoCube)
                    lSelContext.SelectorType = SELTSelectorType.SCHA
                    lSelContext.SelectionObject.ReadMode = SELTReadMode.ALL

                End If

                lSelector.SelectorContext = lSelContext
                ' A cancelled or unshown dialog is only logged, and the function falls through to
                ' return Nothing.
                If lSelector.ShowSelector Then

                    If Not (lSelector.Selections Is Nothing) Then
                        ' Only the first selection is used. Its text is preferred, the external
                        ' value is the fallback when the text is empty, and the internal value
                        ' becomes the member key.
                        For Each lSelection In CType(lSelector.Selections, IEnumerable)
                            'hierarchy  and key figure value values
                            If lSelection.ValueLowText IsNot Nothing Then
                                lmember = lSelection.ValueLowText
                            End If
                            If lMember = "" Then
                                lmember = lSelection.ValueLowExt
                            End If
                            Dim lrdmember As New RDMember(iDimension, lmember, lSelection.ValueLowInt)
                            ' Records the internal value and text separated by a backslash when
                            ' trace recording is on.
                            If RDCommon.Trace.Recorder.RecordTrace Then RDCommon.Trace.Recorder.AddTraceInfo(lSelection.ValueLowInt & "\" & lmember)
                            Return lrdmember ' use only the first
                        Next
                    End If
                Else
                    Log.Push(Log.Level.Information, "ShowSelector = False")
                End If
            Catch ex As Exception
                'probability of an error within the BEX selector extremely low
                Trace.Exception(ex, RDCommon.GetTextFromBW("721", "Error in Selector"))  'TXT=Error in Selector
            End Try
        Else 'is structure
            Return Nothing
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a rule pattern by letting a temporary dynamic block and group, bound to the same
    ''' query, lay themselves out for just this member at this level, then adopting the first row
    ''' pattern of the section with the same type. The temporary group, block and section are
    ''' removed from the global element registry by Guid, and their formats are cleared.
    ''' </summary>
    Private Sub CreateMemberRule(ByVal iMember As RDMember)
        Dim lBlock As New RDBlock("dynamic")
        Dim lGroup As New RDGroup(lBlock)
        Dim lTstCurrentSection As RDSection ' the section at the level of the rule member
        ' The member is recreated against this section's row dimension, so the temporary group
        ' resolves it on the right dimension.
        Dim lMember As New RDMember(Me.pRowDimension, iMember.Text, iMember.Member)
        Dim lFirstRp As RDRowpattern
        Dim lLastRP As RDRowpattern

        lBlock.SetQueryID(GetCorrespondingBlock.Query.QueryID)
        lGroup.CreateFromQuery(Level, lMember, False)
        lGroup.OwnFormat = Nothing
        RDReportCommon.Elements_Remove(lGroup.Guid)
        lBlock.OwnFormat = Nothing
        RDReportCommon.Elements_Remove(lBlock.Guid)

        ' For an unknown type the section variable stays Nothing and nothing is adopted.
        If Type = "detail" Then
            lTstCurrentSection = RDReportCommon.cRDSection(lGroup.GetDetails.Item(1))
        ElseIf Type = "header" Then
            lTstCurrentSection = RDReportCommon.cRDSection(lgroup.GetHead)
        ElseIf Type = "footer" Then
            lTstCurrentSection = RDReportCommon.cRDSection(lGroup.GetFoot)
        Else
            Debug.Fail("not a dynamic section")
        End If


        'now lGroup should be disposed of, 
        If lTstCurrentSection IsNot Nothing Then
            lFirstRp = RDReportCommon.cRDRowPattern(lTstCurrentSection.GetChildCollection.Item(1))
            lTstCurrentSection.OwnFormat = Nothing
            RDReportCommon.Elements_Remove(lTstCurrentSection.Guid)
            lTstCurrentSection = Nothing
            lFirstRp.OwnFormat = Nothing

            ' The adopted pattern becomes a rule owned by this section and named after the member
            ' text.
            lFirstRp.IsRule = True
            lFirstRp.Parent = Me
            lFirstRp.Name = iMember.Text
            ' For characteristic rules, cell widths and the first row's height are copied from the
            ' pattern at position 1, and the rule is inserted at position 1. Structure-member
            ' rules are appended instead, so they keep the order in which the members are
            ' iterated.
            If Not Me.RowDimension.IsStructure Then
                Debug.Assert(RDReportCommon.cRDRowPattern(RowPatterns.Item(1)) IsNot Nothing, "No information provided")
                lLastRP = RDReportCommon.cRDRowPattern(RowPatterns.Item(1))
                'inherit celllwidth from default rowpattern
                lFirstRp.AlignCellsAfterInsertRow(lLastRP)

                'lgroup should have same row height as iRP (in report properties with "one row type, only this setting can work"
                Dim lprevsuppress As Boolean = RDCommon.SuppressEvents
                RDCommon.SuppressEvents = True
                RDReportCommon.cRDRow(lFirstRp.GetRows.Item(1)).Height = RDReportCommon.cRDRow(lLastRP.GetRows.Item(1)).Height
                RDCommon.SuppressEvents = lprevsuppress

                mRowPatterns.InsertAt(lFirstRp, 1)

            Else
                mRowPatterns.InsertAt(lFirstRp, mRowpatterns.Count + 1)
            End If
            ' Registration with the block by Guid mirrors what DeleteRowPattern removes.
            GetCorrespondingBlock.RowPatterns.Add(lFirstRp.guid, lFirstRp)

        End If


    End Sub

    ''' <summary>
    ''' Creates a non-rule pattern through the same temporary block and group used by
    ''' CreateMemberRule, but without a member, and appends it. It then aligns the cells to a
    ''' template pattern, refreshes block-wide merges and redraws.
    ''' </summary>
    Private Sub CreateDefaultRowpattern(ByVal sender As Object, ByVal eArgs As EventArgs)
        Dim lBlock As RDBlock
        Dim lGroup As RDGroup
        Dim lTstCurrentSection As RDSection
        Dim lFirstRp As RDRowpattern

        lBlock = New RDBlock("dynamic")
        lGroup = New RDGroup(lBlock)
        ' Events stay suppressed from the temporary build until the pattern is registered with the
        ' block.
        Dim lprevsuppress As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True

        lBlock.SetQueryID(GetCorrespondingBlock.Query.QueryID)
        lGroup.CreateFromQuery(Level)
        lGroup.OwnFormat = Nothing
        RDReportCommon.Elements_Remove(lGroup.Guid)
        lBlock.OwnFormat = Nothing
        RDReportCommon.Elements_Remove(lBlock.Guid)


        If Type = "detail" Then
            lTstCurrentSection = RDReportCommon.cRDSection(lGroup.GetDetails.Item(1))
        ElseIf Type = "header" Then
            lTstCurrentSection = RDReportCommon.cRDSection(lgroup.GetHead)
        ElseIf Type = "footer" Then
            lTstCurrentSection = RDReportCommon.cRDSection(lGroup.GetFoot)
        Else
            Debug.Fail("what now")
            lTstCurrentSection = Nothing
        End If


        'now lGroup should be disposed of, 
        lFirstRp = RDReportCommon.cRDRowPattern(lTstCurrentSection.RowPatterns.Item(1))
        lFirstRp.IsRule = False
        lFirstRp.Parent = Me
        mRowpatterns.InsertAt(lFirstRp, mRowpatterns.Count + 1)
        lTstCurrentSection.OwnFormat = Nothing
        RDReportCommon.Elements_Remove(lTstCurrentSection.Guid)
        Dim lTemplateRp As RDRowpattern = Nothing
        ' Looks for a template in the nearest ancestor group, walking down to level 0; for Level 3
        ' it tries groups 2, 1 and then 0. If none has one, the block's first row pattern is used
        ' (GetByIndex is zero-based).
        For i As Integer = Me.Level - 1 To 0 Step -1
            lTemplateRp = Me.GetTemplateRP(i)
            If Not (lTemplateRp Is Nothing) Then
                Exit For
            End If
        Next
        If (lTemplateRp Is Nothing) Then
            lTemplateRp = RDReportCommon.cRDRowPattern(GetCorrespondingBlock.RowPatterns.GetByIndex(0))
        End If
        '1.OnElement again' 
        lFirstRp.AlignCellsAfterInsertRow(lTemplateRp)

        '2.properties
        For Each lc As RDCell In lFirstRp.GetCells.Values
            ' Cells whose style context differs from their pattern take over the pattern's format.
            If lc.Format.CellStyle.StyleContext <> lFirstRp.Format.StyleContext Then
                'can happen with minimum default cellformat
                lc.Format = lFirstRp.Format
            End If
        Next


        'End OnElement again ' 
        GetCorrespondingBlock.RowPatterns.Add(lFirstRp.guid, lFirstRp)

        RDCommon.SuppressEvents = lprevsuppress
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, GetCorrespondingBlock)

        'merge
        Dim lProvisinalRps As New RDRowpatterns
        Dim lrows As RDRows
        lrows = GetCorrespondingBlock.GetRows
        For Each xrow As RDRow In lrows.Values
            If Not lProvisinalRps.ContainsValue(xrow.GetRowPattern) Then
                lProvisinalRps.Add(xrow.GetRowPattern)
            End If
        Next


        lprevsuppress = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True
        lProvisinalRps.UpdateMergeInformation()
        RDCommon.SuppressEvents = lprevsuppress
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.All, GetCorrespondingBlock)

    End Sub
    ''' <summary>
    ''' if part of the product then provides serialisation information for the rp
    ''' if not part then provisinal
    ''' </summary>
    ''' <param name="iCondSumRP"></param>
    ''' <remarks></remarks>
    Public Sub ChangeToConditionalSum(ByVal iCondSumRP As RDRowpattern, ByVal iChangeSection As Boolean)
        ' On backends below the required level this does nothing. Otherwise the pattern becomes a
        ' conditional-sum rule named "Total" on level 0 and "Result" elsewhere.
        If dramevel.bi.et.ReportDesigner.Info.Backend.isMinimumSP10 Then

            iCondSumRP.IsRule = True
            iCondSumRP.IsConditionalSum = True
            If Level = 0 Then 'look at other variations
                iCondSumRP.Name = "Total"
            Else
                iCondSumRP.Name = "Result"
            End If
            ' Only with iChangeSection True is the pattern re-parented here and appended;
            ' CreateRowPattern passes False because it inserts the pattern itself.
            If iChangeSection Then
                iCondSumRP.Parent = Me
                RowPatterns.InsertAt(iCondSumRP, mRowpatterns.Count + 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' returns the first row pattern of the header or footer (in this order) 
    ''' of the group at level iLevel
    ''' return nothing if no template row pattern found
    ''' </summary>
    ''' <param name="iLevel"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTemplateRP(ByVal iLevel As Integer) As RDRowpattern

        ' Returns the first header pattern of the group at iLevel, or its first footer pattern
        ' when the header has none, or Nothing when no group exists at that level.
        Dim lRowpattern As RDRowpattern = Nothing

        If GetCorrespondingBlock.GetGroupByLevel(iLevel) IsNot Nothing Then

            lRowpattern = RDReportCommon.cRDRowPattern(GetCorrespondingBlock.GetGroupByLevel(iLevel).GetHead.RowPatterns.Item(1))

            If lRowpattern Is Nothing Then
                lRowpattern = RDReportCommon.cRDRowPattern(GetCorrespondingBlock.GetGroupByLevel(iLevel).GetFoot.RowPatterns.Item(1))
            End If

        End If
        Return lRowpattern
    End Function

    Public Overrides Sub Deserialize(ByVal iNode As System.Xml.XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement)
        Dim lNewRowPattern As RDRowpattern
        Dim lChildNode As System.Xml.XmlNode
        Dim lChildNodeList As Xml.XmlNodeList
        ' The order matters: base data first, then Type, then the dimension. The dimension is
        ' resolved by name inside the block's query, so the parent chain and query must already be
        ' in place.
        DeserializeBase(iNode, iClone)
        ' Stored positions below 1 are raised to 1, since collections here are 1-based.
        If pPositionInCollection < 1 Then pPositionInCollection = 1
        Type = iNode.SelectSingleNode("Type").InnerText
        pRowDimension = RDReportCommon.GetDimensionByName(iNode.SelectSingleNode("RowDimension").InnerText, Me.GetCorrespondingBlock.Query.QueryID)
        If OwnFormat IsNot Nothing Then
            If Not (OwnFormat.HasCellStyle) Then
                Debug.Fail("Section has to have cell style")
            End If
        End If
        ' Text styles are not stored with the section, so a default one is cloned by type and
        ' registered in the global format collection. Page header and footer reuse the header and
        ' footer defaults, and unknown types get the detail default.
        If OwnFormat IsNot Nothing Then
            If Not OwnFormat.HasTextStyle Then
                Select Case Type
                    Case "header", "PageHeader"
                        'this agglomeration is not saved 
                        'we still have to reconstruct some of its
                        'element
                        Dim lTextStyle As RDTextStyle = RDReportCommon.DefaultHeadTextStyle.Clone
                        RDReportCommon.RDFormats.AddFormat(lTextStyle)
                        OwnFormat.TextStyle = lTextStyle
                    Case "footer", "PageFooter"
                        Dim lTextStyle As RDTextStyle = RDReportCommon.DefaultFootTextStyle.Clone
                        RDReportCommon.RDFormats.AddFormat(lTextStyle)
                        OwnFormat.TextStyle = lTextStyle
                    Case "detail"
                        Dim lTextStyle As RDTextStyle = RDReportCommon.DefaultDetailTextStyle.Clone
                        RDReportCommon.RDFormats.AddFormat(lTextStyle)
                        OwnFormat.TextStyle = lTextStyle

                    Case Else
                        Dim lTextStyle As RDTextStyle = RDReportCommon.DefaultDetailTextStyle.Clone
                        RDReportCommon.RDFormats.AddFormat(lTextStyle)
                        OwnFormat.TextStyle = lTextStyle
                End Select
            End If
        End If
        ' A section without any format gets both cell and text styles rebuilt from the same
        ' per-type defaults.
        If OwnFormat Is Nothing Then
            Debug.Fail("Probably incorrect report XML")
            Select Case Type
                Case "header", "PageHeader"
                    'this agglomeration is not saved 
                    'we still have to reconstruct some of its
                    'element
                    Dim lCellstyle As RDCellStyle = RDReportCommon.DefaultHeadCellStyle.Clone(False)
                    Dim lTextStyle As RDTextStyle = RDReportCommon.DefaultHeadTextStyle.Clone
                    RDReportCommon.RDFormats.AddFormat(lCellStyle)
                    RDReportCommon.RDFormats.AddFormat(lTextStyle)
                    OwnFormat = New RDFormat(lCellStyle, lTextStyle)
                Case "footer", "PageFooter"
                    Dim lCellstyle As RDCellStyle = RDReportCommon.DefaultFootCellStyle.Clone(False)
                    Dim lTextStyle As RDTextStyle = RDReportCommon.DefaultFootTextStyle.Clone
                    RDReportCommon.RDFormats.AddFormat(lCellStyle)
                    RDReportCommon.RDFormats.AddFormat(lTextStyle)
                    OwnFormat = New RDFormat(lCellStyle, lTextStyle)
                Case "detail"
                    Dim lCellstyle As RDCellStyle = RDReportCommon.DefaultDetailCellStyle.Clone(False)
                    Dim lTextStyle As RDTextStyle = RDReportCommon.DefaultDetailTextStyle.Clone
                    RDReportCommon.RDFormats.AddFormat(lCellStyle)
                    RDReportCommon.RDFormats.AddFormat(lTextStyle)
                    OwnFormat = New RDFormat(lCellStyle, lTextStyle)

                Case Else
                    Dim lCellstyle As RDCellStyle = RDReportCommon.DefaultDetailCellStyle.Clone(False)
                    Dim lTextStyle As RDTextStyle = RDReportCommon.DefaultDetailTextStyle.Clone
                    RDReportCommon.RDFormats.AddFormat(lCellStyle)
                    RDReportCommon.RDFormats.AddFormat(lTextStyle)
                    OwnFormat = New RDFormat(lCellStyle, lTextStyle)

            End Select
        End If
        ' Only RowPattern nodes that have children are restored. Each one is added here and
        ' registered with the block, and hierarchy expanders are set once all are loaded.
        lChildNodeList = iNode.SelectNodes("RowPattern")
        For Each lChildNode In lChildNodeList
            If lChildNode.HasChildNodes Then
                lNewRowPattern = New RDRowpattern(Me, False)
                lNewRowPattern.Deserialize(lChildNode, iClone, Me)
                RowPatterns.Add(lNewRowPattern)
                GetCorrespondingBlock.addRowPattern(lNewRowPattern)
            End If

        Next

        Me.SetInitialHierarchyExpander()

    End Sub

    Public Overrides ReadOnly Property GetSerializedNode() As System.Xml.XmlElement
        Get
            Dim lrp As RDRowpattern
            Dim lSectionNode As Xml.XmlElement, lNode As Xml.XmlElement

            ' Element names written here (Type, RowDimension) are the ones Deserialize reads back,
            ' so they must stay in step.
            lSectionNode = RDReportCommon.SerializeXMLDocument.CreateElement("Section")

            SerializeBase(lSectionNode)

            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("Type")
            lNode.InnerText = Me.Type
            lSectionNode.AppendChild(lNode)
            ' The empty Matches element is written only for format versions below 28.
            If RDReportCommon.Version < 28 Then
                'version 28 deletes matches
                lNode = RDReportCommon.SerializeXMLDocument.CreateElement("Matches")
                lSectionNode.AppendChild(lNode)
            End If

            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("RowDimension")
            ' The dimension is stored by InfoObject; with no dimension the element is written
            ' empty.
            If RowDimension IsNot Nothing Then
                lNode.InnerText = RowDimension.InfoObject
            End If
            lSectionNode.AppendChild(lNode)

            For Each lrp In Me.RowPatterns.Values
                lSectionNode.AppendChild(lrp.GetSerializedNode)
            Next

            Return lSectionNode

        End Get
    End Property

    Public Overrides Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As System.Xml.XmlElement)
        Dim lRootNode As Xml.XmlElement
        Dim lBandNode As Xml.XmlElement

        ' Header and footer bands are wrapped in an element named after the type and named type
        ' plus level (footer on level 2 gives "footer2"). Detail bands go directly under the
        ' parent, and page bands use the type, or the section Name when the type is empty.
        Select Case Type
            Case "header", "footer"
                lRootNode = RDReportCommon.RIXMLDocument.CreateElement(Type)
                lBandNode = RDReportCommon.RIXMLDocument.CreateElement("band")
                lBandNode.SetAttribute("name", Type & Level) 'band attribute identifies if Group Header, Group Footer or Total level
                'section properties/

                If PageBreakBefore Then AppendPageBreaksXML(True, lBandNode)
                If PageBreakAfter Then AppendPageBreaksXML(False, lBandNode)

                'Next we save any rows
                RowPatterns.Append_XML(lVersion, lBandNode)

                lRootNode.AppendChild(lBandNode)
                iParentNode.AppendChild(lRootNode)

            Case "detail"

                'Now we do serialisation depending on type (header, footer, detail)
                lBandNode = RDReportCommon.RIXMLDocument.CreateElement("band")
                lBandNode.SetAttribute("name", Type)

                If PageBreakBefore Then AppendPageBreaksXML(True, lBandNode)
                If PageBreakAfter Then AppendPageBreaksXML(False, lBandNode)


                'Next we save any rows
                RowPatterns.Append_XML(lVersion, lBandNode)

                iParentNode.AppendChild(lBandNode)

            Case "PageHeader", "PageFooter", ""
                lBandNode = RDReportCommon.RIXMLDocument.CreateElement("band")
                If Type <> "" Then
                    lBandNode.SetAttribute("name", Type)
                Else
                    lBandNode.SetAttribute("name", Name)
                End If


                'section properties/

                If PageBreakBefore Then AppendPageBreaksXML(True, lBandNode)
                If PageBreakAfter Then AppendPageBreaksXML(False, lBandNode)

                'Next we save any rows
                RowPatterns.Append_XML(lVersion, lBandNode)

                iParentNode.AppendChild(lBandNode)
            Case Else
                Debug.Fail("Case Else")
        End Select
    End Sub
    ''' <summary>
    ''' The flag's lower-cased text becomes a child element name. Since callers here emit it only
    ''' when the flag is True, the child is named "true".
    ''' </summary>
    Private Sub AppendPageBreaksXML(ByVal iBefore As Boolean, ByVal iBandXML As Xml.XmlElement)
        Dim lNode As Xml.XmlElement
        Dim lNode2 As Xml.XmlElement

        If iBefore Then
            lNode = RDReportCommon.RIXMLDocument.CreateElement("pagebreakbefore")
            lNode2 = RDReportCommon.RIXMLDocument.CreateElement(Me.PageBreakBefore.ToString.ToLower)
            lNode.AppendChild(lNode2)
        Else
            lNode = RDReportCommon.RIXMLDocument.CreateElement("pagebreakafter")
            lNode2 = RDReportCommon.RIXMLDocument.CreateElement(Me.PageBreakAfter.ToString.ToLower)
            lNode.AppendChild(lNode2)
        End If
        iBandXML.AppendChild(lNode)
    End Sub

#Region "changes"
    ''' <summary>
    ''' generates a name for the current element
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GenerateName()
        ' Joins the shared prefix and the position with a space, so position 2 gives "<prefix> 2".
        Name = mNamePrefix & " " & PositionInCollection
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Removes the pattern from this section by its position and from the block by its Guid, clears
    ''' the selection and then refreshes block-wide merges the same way as the insert paths.
    ''' </summary>
    Friend Sub DeleteRowPattern(ByVal iRowpattern As RDRowpattern)
        'ideally the "SuppressEvents" shouldn't be needed for updatemerge
        Dim lprevsuppress As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True
        RowPatterns.Remove(iRowpattern.PositionInCollection)
        GetCorrespondingBlock.RowPatterns.Remove(iRowpattern.Guid)
        RDReportCommon.OnClearSelection()
        RDCommon.SuppressEvents = lprevsuppress
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, GetCorrespondingBlock)


        'merge
        Dim lProvisinalRps As New RDRowpatterns
        Dim lrows As RDRows
        lrows = GetCorrespondingBlock.GetRows
        For Each xrow As RDRow In lrows.Values
            If Not lProvisinalRps.ContainsValue(xrow.GetRowPattern) Then
                lProvisinalRps.Add(xrow.GetRowPattern)
            End If
        Next


        lprevsuppress = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True
        lProvisinalRps.UpdateMergeInformation()
        RDCommon.SuppressEvents = lprevsuppress
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.All, GetCorrespondingBlock)
    End Sub

    Public Overrides Sub setCoordinates(ByVal Top As Integer, ByVal Left As Integer)
        Dim lRP As RDRowpattern
        Dim lactpostion As RDCommon.GridCordinates

        pCoordinates.Top = Top
        pCoordinates.Left = Left
        ' The right edge always spans all block columns.
        pCoordinates.Right = Me.GetCorrespondingBlock.GetCols

        lactpostion = Nothing
        lactpostion.Top = Top
        lactpostion.Left = Left
        lactpostion.Bottom = Top

        ' The tree node is reused across calls but its children are cleared and rebuilt each time.
        If pTreeNode Is Nothing Then pTreeNode = New Syncfusion.Windows.Forms.Tools.TreeNodeAdv

        pTreeNode.Nodes.Clear()
        If Name Is Nothing Then GenerateName()

        pTreeNode.Text = Name
        pTreeNode.Tag = Me
        Select Case Type
            Case "header"
                RDReportCommon.SetNodeImage(pTreeNode, 463, 0, 0)
            Case "footer"
                RDReportCommon.SetNodeImage(pTreeNode, 462, 0, 0)
            Case Else
                RDReportCommon.SetNodeImage(pTreeNode, 461, 0, 0)
        End Select
        ' Patterns are stacked vertically, each one starting one row below the previous bottom.
        ' Example: with Top 5 and a first pattern covering rows 5 to 6, the next one starts at row
        ' 7. The section's Bottom is the last pattern's bottom, or Top - 1 when there are no
        ' patterns.
        For Each lRP In RowPatterns.Values
            lRP.setCoordinates(lactpostion.Bottom, lactpostion.Left)
            lactpostion = lRP.GetCoordinates
            lactpostion.Bottom += 1 'because the SetCoordinates Procedure sets the Lowerright
        Next
        pCoordinates.Bottom = lactpostion.Bottom - 1


        ' Child tree nodes are added after coordinates are set, so each child's node is already
        ' current.
        For Each lRP In RowPatterns.Values
            pTreeNode.Nodes.Add(lRP.getTreeNode)
        Next


    End Sub

    Public Overrides Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As IRD_Element
        ' Copies by round-tripping through serialization into a fresh shared XML document, so row
        ' patterns are always copied with the section.
        Dim lElement As RDSection = New RDSection(CType(Me.Parent, RDGroup))

        RDReportCommon.SerializeXMLDocument = New System.Xml.XmlDocument
        Dim lnode As Xml.XmlElement = Me.GetSerializedNode
        lElement.Deserialize(lnode, True, CType(Me.Parent, RDGroup))

        ' The clone's format then takes its cell and text styles from a new copy registered in the
        ' global format collection, after its own Guids are cleared.
        If Not (lElement.OwnFormat Is Nothing) Then
            ' for the case of the copy of the section 
            'it is well possible that the clone will come either from a format collection
            'or from a unique format


            Dim lFormat As RDFormat
            lFormat = lElement.OwnFormat.Clone
            RDReportCommon.RDFormats.AddFormat(lFormat)

            lElement.OwnFormat.ClearGuids()
            lElement.OwnFormat.CellStyle = lFormat.CellStyle
            lElement.OwnFormat.TextStyle = lFormat.TextStyle

        End If

        Return lElement

    End Function
    ''' <summary>
    ''' returns default rowpattern
    ''' </summary>
    ''' <returns>default RowPattern for creating a new section; used
    ''' in clone (copying conditonal formatting) and also for other operations (e.g. select all in 
    ''' a section by rightclick)
    ''' </returns>
    ''' <remarks></remarks>
    Public Function GetDefaultRowPattern() As RDRowpattern
        ' Returns the first non-rule pattern in collection order, or Nothing when the section is
        ' empty or holds only rules.
        Dim lRowpattern As RDRowpattern
        Dim lReturn As RDRowpattern = Nothing
        For Each lRowpattern In RowPatterns.Values
            If Not lRowpattern.IsRule Then
                lReturn = lRowpattern
                Exit For
            End If
        Next
        Return lReturn
    End Function

    ''' <summary>
    ''' Only hierarchy node patterns get an expander; other patterns are left as they are.
    ''' </summary>
    Private Sub SetInitialHierarchyExpander()
        Dim lRp As RDRowpattern

        For Each lRp In RowPatterns.Values
            If lRp.isHierNode Then
                lRp.SetHierarchyExpander()
            End If

        Next
    End Sub

End Class
