' Models one characteristic (dimension) of a report query, built either from the query's BICS XML
' description or from a previously saved report node. The query constructor fills the fields from
' the XML: result visibility, structure members, presentation choices and active presentations,
' visible attributes, the active hierarchy and, on one axis, the sheet column range.
' GetSerializedNode writes the same state into the shared RDReportCommon.SerializeXMLDocument, and
' the second constructor reads it back element by element. Presentations and their stored form
' depend on RDReportCommon.Version, so GetSerializedPresentations and
' DeserializePresentationsByReportVersion must stay in step, as must the byte converters
' ConvertToDimensionKeyTextPresentation and ConvertDimensionPresentation, which undo each other.
Imports System.Xml
Imports dramevel.bi.et.common.appl
Imports BExAnalyzer = dramevel.bi.et.analyzer.api
Imports VB = Microsoft.VisualBasic

Public Class RDDimension

    ''' <summary>
    ''' First and last sheet column taken by this dimension, 1-based and inclusive; set by the query
    ''' constructor only when Axis equals 0, otherwise they keep whatever the saved report stored.
    ''' </summary>
    Private pStartCol As Integer
    Private pEndCol As Integer
    ''' <summary>
    ''' True when the result row of this dimension is hidden; unknown or missing visibility
    ''' information also ends up True.
    ''' </summary>
    Private pSuppressResult As Boolean
    Private pIsStructure As Boolean
    Private pAxis As BExAnalyzer.BExDimension.BExAxis
    Private pPosit As Integer
    ''' <summary>
    ''' Visible attributes keyed by their Position (1, 2, 3 … in the order they were found), so
    ''' iterating Values yields that order.
    ''' </summary>
    Private pAttributes As New SortedList()
    ''' <summary>
    ''' Structure members keyed by RDMember.Position; SortedList.Add throws if two members report
    ''' the same position.
    ''' </summary>
    Private pMembers As New SortedList()
    Private pSelection As New SortedList()
    Private pInfoobject As String
    ''' <summary>
    ''' Active presentations, a subset chosen from pPresentationsChoice; their count decides how
    ''' many columns the dimension itself takes.
    ''' </summary>
    Private pPresentations As New VB.Collection
    ''' <summary>
    ''' All display presentations offered for this dimension; stays an empty collection when the
    ''' source XML has no PRESENTATIONS node.
    ''' </summary>
    Private pPresentationsChoice As New VB.Collection
    Private pHierActive As Boolean
    Private pHierName As String
    Private pHierarchy As RDHierarchy
    Private pHiernodeLevels As New SortedList()
    Private pHierNodeAlignmentTop As Boolean
    ''' <summary>
    ''' Both levels are only read back by the loading constructor; the XML constructor leaves them
    ''' at 0.
    ''' </summary>
    Private pMinTlevel As Integer
    Private pMaxTlevel As Integer
    Private pSumable As Boolean
    Private pText As String
    Private pContainsKeyfigure As Boolean

    ''' <summary>
    ''' Owning query; used to find the previous row dimension when computing StartCol and passed on
    ''' to the hierarchy.
    ''' </summary>
    Private pQuery As RDQuery

    ReadOnly Property StartCol() As Integer
        Get
            Return pStartCol
    End Get
    End Property
    ReadOnly Property EndCol() As Integer
        Get
            Return pEndCol
    End Get
    End Property

    ReadOnly Property SuppressResult() As Boolean
        Get
            Return pSuppressResult
    End Get
    End Property
    ReadOnly Property IsStructure() As Boolean
        Get
            Return pIsStructure
        End Get
    End Property
    ReadOnly Property Axis() As BExAnalyzer.BExDimension.BExAxis
        Get
            Return pAxis
        End Get
    End Property
    ReadOnly Property Posit() As Integer
        Get
            Return pPosit
        End Get
    End Property
    ReadOnly Property InfoObject() As String
        Get
            Return pInfoobject
        End Get
    End Property
    ReadOnly Property Presentations() As VB.Collection
        Get
            Return pPresentations
        End Get
    End Property
    ReadOnly Property PresentationsChoice() As VB.Collection
        Get
            Return pPresentationsChoice
        End Get
    End Property

    ReadOnly Property Attributes() As SortedList
        Get
            Return pAttributes
        End Get
    End Property

    ReadOnly Property Members() As SortedList
        Get
            Return pMembers
        End Get
    End Property

    ReadOnly Property Hierarchy() As RDHierarchy
        Get
            Return pHierarchy
    End Get
    End Property

    ReadOnly Property HierarchyActive() As Boolean
        Get
            Return pHierActive
    End Get
    End Property

    ReadOnly Property Hiername() As String
        Get
            Return pHierName
    End Get
    End Property

    ReadOnly Property HierNodeLevels() As SortedList
        Get
            Return pHiernodeLevels
    End Get
    End Property


    ReadOnly Property HierNodeAlignmentTop() As Boolean
        Get
            Return pHierNodeAlignmentTop
    End Get
    End Property

    ReadOnly Property MaxTLevel() As Integer
        Get
            Return pMaxTlevel
    End Get
    End Property

    ReadOnly Property MinTLevel() As Integer
        Get
            Return pMinTlevel
    End Get
    End Property
    ReadOnly Property Sumable() As Boolean
        Get
            Return pSumable
    End Get
    End Property
    ReadOnly Property Text() As String
        Get
            Return pText
        End Get
    End Property
    ReadOnly Property ContainsKeyfigure() As Boolean
        Get
            Return pContainsKeyfigure
        End Get
    End Property


    ''' <summary>
    ''' Builds a new "Dimension" element on every call from the shared serialize document; the
    ''' caller must append it. The loading constructor finds children by element name, so the order
    ''' here is not relied on, but every element it reads without a null check must stay present.
    ''' </summary>
    ReadOnly Property GetSerializedNode() As XmlElement
        Get
            Dim myNode As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Dimension")
            Dim myChildnode As XmlElement

            '=== InfoObject ===
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("InfoObject")
            myChildnode.InnerText = pInfoobject
            myNode.AppendChild(myChildnode)

            '=== Text ===
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("Text")
            myChildnode.InnerText = pText
            myNode.AppendChild(myChildnode)

            '=== ContainsKeyfigure === v1022
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("ContainsKeyfigure")
            ' Boolean fields are written as their string form ("True"/"False"), which the loading
            ' constructor turns back into Boolean by implicit conversion.
            myChildnode.InnerText = pContainsKeyfigure
            myNode.AppendChild(myChildnode)

            '==== Axis ===
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("Axis")
            ' The axis enum is written as its numeric value, which the loading constructor parses
            ' with CInt before checking it against BExAxis.
            myChildnode.InnerText = pAxis
            myNode.AppendChild(myChildnode)
            '==== Summmable ===
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("Summable")
            myChildnode.InnerText = pSumable
            myNode.AppendChild(myChildnode)

            '==== Presentation
            myNode.AppendChild(GetSerializedPresentations)

            '=== Suppress Result ==
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("SuppressResult")
            myChildnode.InnerText = pSuppressResult
            myNode.AppendChild(myChildnode)

            '=== is Structure ===
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("IsStructure")
            myChildnode.InnerText = pIsStructure
            myNode.AppendChild(myChildnode)

            '=== Position of Dimension
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("Position")
            myChildnode.InnerText = pPosit
            myNode.AppendChild(myChildnode)

            '=== Hiername
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("HierarchyName")
            ' Written even when no hierarchy was read, in which case the text is empty.
            myChildnode.InnerText = pHierName
            myNode.AppendChild(myChildnode)

            '=== Hierarchy Active
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("HierarchyActive")
            myChildnode.InnerText = pHierActive
            myNode.AppendChild(myChildnode)

            '=== Hierarchy
            If pHierActive Then
                ' The hierarchy subtree exists only for an active hierarchy; the loading
                ' constructor logs a warning and builds a minimal hierarchy if it is missing.
                myNode.AppendChild(Hierarchy.GetSerializedNode)
            End If

            '=== MinT-Level
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("MinLevel")
            myChildnode.InnerText = pMinTlevel
            myNode.AppendChild(myChildnode)
            '=== MaxT-Level
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("MaxLevel")
            myChildnode.InnerText = pMaxTlevel
            myNode.AppendChild(myChildnode)


            ' Start-Colum
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("StartCol")
            myChildnode.InnerText = pStartCol
            myNode.AppendChild(myChildnode)

            '=== EndCol
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("EndCol")

            myChildnode.InnerText = pEndCol
            myNode.AppendChild(myChildnode)


            '=== Attributes ===
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("Attributes")
            ' SortedList.Values returns attributes in ascending Position order, so the saved order
            ' matches the column order.
            For Each myAttribute As RDAttribute In pAttributes.Values
                myChildnode.AppendChild(myAttribute.GetSerializedNode)
            Next
            myNode.AppendChild(myChildnode)

            '=== Members ===
            myChildnode = RDReportCommon.SerializeXMLDocument.CreateElement("Members")
            ' Members are written in Position order; on loading they are re-keyed by the Position
            ' each RDMember reads back.
            For Each myMember As RDMember In pMembers.Values
                myChildnode.AppendChild(myMember.GetSerializedNode)
            Next
            myNode.AppendChild(myChildnode)

            Return myNode
        End Get
    End Property

    ''' <summary>
    ''' The selection is held only in memory; GetSerializedNode does not write it.
    ''' </summary>
    Property Selection() As SortedList
        Get
            Return pSelection
        End Get
        Set(ByVal Value As SortedList)
            pSelection = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds the dimension from the query's XML description of one characteristic. The "name",
    ''' "text" and IS_STRUCTURE entries are read without null checks and must be present. Axis and
    ''' position come from the caller; Posit is expected to be 1-based among the row dimensions when
    ''' the column range is computed.
    ''' </summary>
    Sub New(ByVal iQuery As RDQuery, ByVal iXMLDimension As XmlNode, ByVal iAxis As BExAnalyzer.BExDimension.BExAxis, ByVal iPosit As Integer)
        Dim myXMLAttributes As XmlNode
        Dim myXMLMember As XmlNode
        Dim myMember As RDMember
        pQuery = iQuery
        pAxis = iAxis
        pInfoobject = iXMLDimension.Attributes("name").InnerText
        pText = iXMLDimension.Attributes("text").InnerText
        pPosit = iPosit


        ' VISIBLE and CONDITIONAL both show the result row; HIDDEN and any unrecognised value
        ' suppress it.
        If Not (iXMLDimension.SelectSingleNode("RESULT_SET/RESULT_VISIBILITY") Is Nothing) Then
            Select Case iXMLDimension.SelectSingleNode("RESULT_SET/RESULT_VISIBILITY").InnerText
                Case "VISIBLE"
                    pSuppressResult = False
                Case "CONDITIONAL"
                    pSuppressResult = False
                Case "HIDDEN"
                    pSuppressResult = True
                Case Else
                    Log.Debug.Fail("Unknown BICS RESULT_VISIBILITY: " + iXMLDimension.SelectSingleNode("RESULT_SET/RESULT_VISIBILITY").InnerText, "")
                    pSuppressResult = True
            End Select
        Else
            ' A missing RESULT_VISIBILITY is logged as a warning and treated like HIDDEN.
            Log.Push(Log.Level.Warning, "BICS RESULT_VISIBILITY missing. Charachteristic: " + pInfoobject, Nothing)
            pSuppressResult = True
        End If

        ' Dimensions are summable by default; only structures are switched off below.
        pSumable = True
        If iXMLDimension.SelectSingleNode("IS_STRUCTURE").InnerText = "true" Then
            pIsStructure = True
            pSumable = False

            If Not (iXMLDimension.SelectSingleNode("CONTAINS_KEYFIGURES") Is Nothing) Then
                ' Any text other than exactly "true" (case-sensitive) gives False, as does a
                ' missing CONTAINS_KEYFIGURES node.
                pContainsKeyfigure = IIf(iXMLDimension.SelectSingleNode("CONTAINS_KEYFIGURES").InnerText = "true", True, False)
            Else
                pContainsKeyfigure = False
            End If

            ' if dimension is a structure we need to read
            ' members into report cache, otherwise members will not be read in Refresh()
            For Each myXMLMember In iXMLDimension.SelectNodes("MEMBERS/MEMBER")
                ' Only nodes typed MEMBER become RDMember objects; the position used as key comes
                ' from the RDMember constructor.
                If myXMLMember.Attributes("type").InnerText = "MEMBER" Then 'could be LEAVE or LEAVESELECT: read only structure-tree
                    myMember = New RDMember(Me, myXMLMember.Attributes("text").InnerText, myXMLMember.Attributes("name").InnerText)
                    pMembers.Add(myMember.Position, myMember)
                End If
            Next

        Else
            pIsStructure = False
        End If

        ' The choices are read from the PRESENTATIONS child of the dimension node itself;
        ' ExtractPresentationChoices needs that child to exist, which this check ensures.
        If Not (iXMLDimension.SelectSingleNode("PRESENTATIONS") Is Nothing) Then
            'SPS10 -> SPS11
            'choice and active presentations
            pPresentationsChoice = ExtractPresentationChoices(iXMLDimension)
        Else
            Log.Push(Log.Level.Info, "BICS XML < SPS 13: 'Presentations' missing", Nothing)
        End If

        '==================================
        'SPS14
        '==================================
        Dim mypres As XmlElement = iXMLDimension.SelectSingleNode("RESULT_SET/PRESENTATIONS")
        ' The RESULT_SET/PRESENTATIONS "binding" attribute holds an XPath, relative to the
        ' dimension node, to where the active presentations live; with no node or no binding,
        ' "RESULT_SET" is used, so the lookup becomes SelectSingleNode("RESULT_SET").
        Dim myResultSetBinding As String
        If Not mypres Is Nothing AndAlso Not mypres.Attributes("binding") Is Nothing Then
            myResultSetBinding = mypres.Attributes("binding").InnerText
        Else
            myResultSetBinding = "RESULT_SET" 'default
        End If
        ' Active presentations are resolved against the choice list, so the choice list must
        ' already be filled at this point.
        pPresentations = RDReportCommon.ExtractActivePresentations(iXMLDimension.SelectSingleNode(myResultSetBinding), pPresentationsChoice, True)
        '==================================
        'SPS13
        '==================================
        If Not iXMLDimension.SelectSingleNode("RESULT_SET/ATTRIBUTES") Is Nothing Then
            ' Two layouts: visible attributes listed directly under RESULT_SET/ATTRIBUTES, or an
            ' empty RESULT_SET/ATTRIBUTES whose "binding" points to another node holding an
            ' ATTRIBUTES list. In both cases the full attribute definitions come from the
            ' dimension's own ATTRIBUTES node.
            If iXMLDimension.SelectSingleNode("RESULT_SET/ATTRIBUTES").HasChildNodes Then
                'SPS10 -> SPS11
                'choice and active attributes
                ExtractAttributes(iXMLDimension.SelectSingleNode("RESULT_SET/ATTRIBUTES"), iXMLDimension.SelectSingleNode("ATTRIBUTES"))
            Else
                'SPS14 binding
                Dim myAttributes As XmlNode
                Dim myAttributeNode As XmlNode = iXMLDimension.SelectSingleNode("RESULT_SET/ATTRIBUTES")
                If Not myAttributeNode.Attributes("binding") Is Nothing Then
                    ' The bound node must exist; its ATTRIBUTES child, if missing, is passed as
                    ' Nothing and ExtractAttributes then does nothing.
                    myAttributes = iXMLDimension.SelectSingleNode(myAttributeNode.Attributes("binding").InnerText)
                    ExtractAttributes(myAttributes.SelectSingleNode("ATTRIBUTES"), iXMLDimension.SelectSingleNode("ATTRIBUTES"))
                End If
            End If
        End If

        '---- Hierarchy ----
        myXMLAttributes = iXMLDimension.SelectSingleNode("HIERARCHY")
        ' A HIERARCHY node without children counts as no hierarchy; then the name stays empty and
        ' HierarchyActive stays False.
        If Not myXMLAttributes Is Nothing AndAlso myXMLAttributes.HasChildNodes Then
            pHierName = myXMLAttributes.Attributes("name").InnerText
            If Not myXMLAttributes.SelectSingleNode("ACTIVE") Is Nothing Then
                ' Only the exact text "true" activates the hierarchy; an inactive hierarchy keeps
                ' its name but no RDHierarchy object.
                pHierActive = IIf(myXMLAttributes.SelectSingleNode("ACTIVE").InnerText = "true", True, False)
                If pHierActive Then
                    pHierarchy = New RDHierarchy(Me, iQuery)
                    pHierarchy.Name = myXMLAttributes.Attributes("text").InnerText
                    pHierarchy.TechName = pHierName
                    pHierarchy.InfoObjectName = InfoObject
                    ' DRILL_LEVEL must be an integer string, otherwise CInt throws and the
                    ' constructor fails.
                    pHierarchy.Startlevel = CInt(myXMLAttributes.SelectSingleNode("DRILL_LEVEL").InnerText)
                    pHierarchy.NodeAlignmentTop = (IIf(myXMLAttributes.SelectSingleNode("NODE_ALIGNMENT").InnerText = "TOP", True, False))
                    pHierarchy.ReadNodeTypes(myXMLAttributes.SelectSingleNode("NODE_TYPES"))
                    ' Node types are read before levels; the ACTIVE, DRILL_LEVEL, NODE_ALIGNMENT,
                    ' NODE_TYPES and LEVELS children are all expected to exist.
                    pHierarchy.ReadLevels(myXMLAttributes.SelectSingleNode("LEVELS"))
                    ' The formatting dialog is shown only for hierarchies on the ROWS axis and
                    ' never in unit-test mode; the user's choice is stored only when the dialog
                    ' closes with OK.
                    If Me.Axis = BExAnalyzer.BExDimension.BExAxis.ROWS AndAlso Not Log.Trace.UnitTestsMode Then
                        Dim infoForm As New RDfHierarchyFormatting
                        infoForm.InfoObject = Me
                        If infoForm.ShowDialog = DialogResult.OK Then
                            pHierarchy.UserOptionIsLevel = infoForm.HierFormatOption
                        End If
                        infoForm.Dispose()
                    End If
                End If
            Else
                ' A hierarchy without an ACTIVE node is reported to the user and left inactive.
                Message.Error("BICS Hierarchy Extraction", "XMl Node 'Active'is missing.")
            End If
        End If

        '---- Start column ----
        If Me.Axis = 0 Then
            If Posit = 1 Then
                pStartCol = 1 'first dimension
            Else
                pStartCol = CType(pQuery.RowDimensions(Posit - 1), RDDimension).EndCol + 1
            End If
            ' getColCount relies on Presentations and Attributes being filled, which is why this
            ' step comes last.
            pEndCol = pStartCol + getColCount() - 1
        End If

    End Sub


	''' <summary>
	''' Rebuilds a dimension from a node written by GetSerializedNode and registers it with the
	''' query at the end. Every element except Hierarchy is read without a null check, so a report
	''' missing one of them fails to load.
	''' </summary>
	Sub New(iSerializedNode As XmlElement, iQuery As RDQuery)
		pQuery = iQuery
		pInfoobject = iSerializedNode.SelectSingleNode("InfoObject").InnerText
		pText = iSerializedNode.SelectSingleNode("Text").InnerText
		' Implicit String-to-Boolean conversion of the "True"/"False" text written by
		' GetSerializedNode.
		pContainsKeyfigure = iSerializedNode.SelectSingleNode("ContainsKeyfigure").InnerText

		Dim myStrAxis As String = iSerializedNode.SelectSingleNode("Axis").InnerText
		' The stored number is checked against the enum first; an undefined value is reported and
		' pAxis keeps its default value.
		If System.Enum.IsDefined(GetType(BExAnalyzer.BExDimension.BExAxis), CInt(myStrAxis)) Then
			pAxis = CType(System.Enum.Parse(GetType(BExAnalyzer.BExDimension.BExAxis), myStrAxis), BExAnalyzer.BExDimension.BExAxis)
		Else
			Log.Debug.Fail("undefined BExAxis: " & myStrAxis, "")
		End If

		pSumable = iSerializedNode.SelectSingleNode("Summable").InnerText

		' Presentations are read before the flags below; the form they take depends on the saved
		' report version.
		DeserializePresentationsByReportVersion(iSerializedNode)

		pSuppressResult = iSerializedNode.SelectSingleNode("SuppressResult").InnerText

		pIsStructure = iSerializedNode.SelectSingleNode("IsStructure").InnerText
		pPosit = CInt(iSerializedNode.SelectSingleNode("Position").InnerText)

		pHierName = iSerializedNode.SelectSingleNode("HierarchyName").InnerText
		pHierActive = iSerializedNode.SelectSingleNode("HierarchyActive").InnerText
		' An active hierarchy always gets an RDHierarchy object, even when its saved subtree is
		' missing.
		If pHierActive Then
			pHierarchy = New RDHierarchy(Me, pQuery)
			If Not iSerializedNode.SelectSingleNode("Hierarchy") Is Nothing Then
				pHierarchy.Deserialize(iSerializedNode.SelectSingleNode("Hierarchy"))
			Else
				Log.Push(Log.Level.Warning, "Error in loading Hierarchy info: " & pHierName & "." & vbCrLf & _
					"Report might be corrupted.", Nothing)
				' Fallback state when the subtree is missing: only the names and a start level of
				' 1 are set.
				pHierarchy.TechName = pHierName
				pHierarchy.InfoObjectName = pInfoobject
				pHierarchy.Startlevel = 1

			End If
		End If

		pMinTlevel = CInt(iSerializedNode.SelectSingleNode("MinLevel").InnerText)
		pMaxTlevel = CInt(iSerializedNode.SelectSingleNode("MaxLevel").InnerText)

		pStartCol = CInt(iSerializedNode.SelectSingleNode("StartCol").InnerText)
		pEndCol = CInt(iSerializedNode.SelectSingleNode("EndCol").InnerText)

		' Empty Member elements are skipped; the others are keyed by the Position each RDMember
		' restores, so duplicate positions throw.
		Dim myNodes As XmlNodeList = iSerializedNode.SelectSingleNode("Members").SelectNodes("Member")
		For Each myNode As XmlNode In myNodes
			If myNode.HasChildNodes Then
				Dim myMember As New RDMember(Me, myNode)
				pMembers.Add(myMember.Position, myMember)
			End If
		Next

		' Attributes are rebuilt entirely from their saved nodes and keyed by their restored
		' Position, which getColCount and the column order rely on.
		myNodes = iSerializedNode.SelectSingleNode("Attributes").SelectNodes("Attribute")
		For Each myNode As XmlNode In myNodes
			If myNode.HasChildNodes Then
				Dim myAttribute As New RDAttribute(myNode)
				pAttributes.Add(myAttribute.Position, myAttribute)
			End If
		Next
		' Registration happens last, so the query only ever sees a fully loaded dimension.
		pQuery.addDimension(Me)
	End Sub

	''' <summary>
	''' Version below 24: one "Presentation" element holding a byte code, converted by
	''' ConvertDimensionPresentation. From 24 up to 25: a plain "Presentations" list. From 26 on: a
	''' choice list plus the active names. For versions below 24 with no Presentation element,
	''' pPresentations keeps its empty initial collection.
	''' </summary>
	Private Sub DeserializePresentationsByReportVersion(ByVal iSerializedNode As XmlNode)
		If RDReportCommon.Version < 24 Then ' v200906
			If Not iSerializedNode.SelectSingleNode("Presentation") Is Nothing Then
				Log.Debug.Assert(RDReportCommon.Version < 24, "Version Inconsistency", "unexpected Presentation")
				' CByte fails for text outside 0 to 255; values not handled by the converter give
				' an empty collection after a debug stop.
				pPresentations = ConvertDimensionPresentation(CByte(iSerializedNode.SelectSingleNode("Presentation").InnerText))
			End If
		ElseIf RDReportCommon.Version >= 24 And RDReportCommon.Version < 26 Then ' v201104
			Dim mypres As XmlNode = iSerializedNode.SelectSingleNode("Presentations")
			pPresentations = RDReportCommon.DeserializePresentations_v24(mypres)
		Else
			pPresentationsChoice = RDReportCommon.DeserializePresentationsChoice(iSerializedNode)
			pPresentations = RDReportCommon.ExtractActivePresentations(iSerializedNode, pPresentationsChoice, False)
		End If
	End Sub

    ''' <summary>
    ''' Reads the PRESENTATIONS/PRESENTATION children of the given node, which must have a
    ''' PRESENTATIONS child. Standard presentations are kept only if they are display presentations;
    ''' unrecognised ones are treated as custom and kept when "isDisplayPresentation" is true or
    ''' missing. The collection keeps the XML order.
    ''' </summary>
    Private Function ExtractPresentationChoices(ByVal iXmlPresentations As XmlNode) As VB.Collection
        Dim myCol As New VB.Collection

        Dim myActKey As Boolean
        Dim myActText As Boolean
        Dim myName As String
        Dim myPresentation As RDPresentation = Nothing

        If iXmlPresentations.SelectSingleNode("PRESENTATIONS").HasChildNodes Then
            For Each myXMLPres As XmlNode In iXmlPresentations.SelectNodes("PRESENTATIONS/PRESENTATION")
                'standard presentations
                myPresentation = RDReportCommon.ExtractStandardPresentation(myXMLPres)
                If Not myPresentation Is Nothing Then
                    If myPresentation.IsDisplay Then

                        myCol.Add(myPresentation)
                    End If
                Else
                    'custom presentations
                    Dim myIsDisplayPresentation As Boolean
                    Dim myCustomPresentation As Boolean

                    ' Missing flags get defaults: display True, custom True, key False, text True,
                    ' name "Custom Presentation". Present flags are converted from their text to
                    ' Boolean.
                    If Not (myXMLPres.Attributes("isDisplayPresentation") Is Nothing) Then
                        myIsDisplayPresentation = myXMLPres.Attributes("isDisplayPresentation").InnerText
                    Else
                        myIsDisplayPresentation = True
                    End If
                    If myIsDisplayPresentation Then
                        If Not (myXMLPres.Attributes("isCustomPresentation") Is Nothing) Then
                            myCustomPresentation = myXMLPres.Attributes("isCustomPresentation").InnerText
                        Else
                            myCustomPresentation = True     ' SPS12 -> query information does not contain "isCustomPresentation" for custom presentations
                        End If
                        Log.Push(Log.Level.Info, "Custom Presentation = " & myCustomPresentation.ToString, Nothing)

                        If Not myXMLPres.Attributes("text") Is Nothing Then
                            myName = myXMLPres.Attributes("text").InnerText
                        Else
                            myName = "Custom Presentation"
                        End If
                        If Not (myXMLPres.Attributes("isKeyPresentation") Is Nothing) Then
                            myActKey = myXMLPres.Attributes("isKeyPresentation").InnerText
                        Else
                            myActKey = False
                        End If
                        If Not (myXMLPres.Attributes("isTextPresentation") Is Nothing) Then
                            myActText = myXMLPres.Attributes("isTextPresentation").InnerText
                        Else
                            myActText = True    ' SPS12 -> query information does not contain "isTextPresentation" for custom presentations
                        End If
                        ' A custom presentation is created with the node's inner text, the chosen
                        ' name, type CUSTOM and the three flags read above.
                        myPresentation = New RDPresentation(myXMLPres.InnerText, myName, RDPresentation.ePresentation.CUSTOM, myActKey, myActText, myIsDisplayPresentation)
                        myCol.Add(myPresentation)
                    End If
                End If
            Next
        End If
        Return myCol
    End Function

    ''' <summary>
    ''' Takes the visible-attribute list and the full attribute definitions; each visible name is
    ''' looked up by its "name" attribute in the full list. An attribute whose active presentations
    ''' turn out empty is dropped, and the kept ones are numbered consecutively, so the Attributes
    ''' keys stay 1..n in visible-list order.
    ''' </summary>
    Private Sub ExtractAttributes(ByVal iXmlVisibileAttributes As XmlNode, ByVal iXmlAttributeList As XmlNode)
        Dim myXmlVisibleAttribute As XmlElement
        Dim myXmlAttribute As XmlElement
        Dim myAttribute As RDAttribute
        Dim myPresBinding As String

        If Not iXmlVisibileAttributes Is Nothing Then
            Try
                For Each myXmlVisibleAttribute In iXmlVisibileAttributes.SelectNodes("ATTRIBUTE")
                    ' The lookup matches the visible entry's inner text against the "name"
                    ' attribute of the ATTRIBUTE elements.
                    myXmlAttribute = iXmlAttributeList.SelectSingleNode("ATTRIBUTE[@name='" & myXmlVisibleAttribute.InnerText & "']")

                    If Not myXmlAttribute Is Nothing Then


                        myAttribute = New RDAttribute
                        myAttribute.AttributeName = myXmlAttribute.GetAttribute("name")
                        myAttribute.Text = myXmlAttribute.GetAttribute("text")

                        ' Without a PRESENTATIONS child the attribute's choice list is left as
                        ' RDAttribute sets it, and active presentations are resolved against that.
                        If Not myXmlAttribute.SelectSingleNode("PRESENTATIONS") Is Nothing Then
                            'SPS10 -> SPS11 choice and active attributes
                            myAttribute.PresentationsChoice = ExtractPresentationChoices(myXmlAttribute)
                        Else
                            Log.Push(Log.Level.Info, "BICS XML < SPS 13: 'Attribute Presentations' missing", Nothing)
                        End If

                        ' As for the dimension, the "binding" attribute names the XPath of the
                        ' active presentations, defaulting to "RESULT_SET".
                        If Not myXmlAttribute.SelectSingleNode("RESULT_SET/PRESENTATIONS").Attributes("binding") Is Nothing Then
                            myPresBinding = myXmlAttribute.SelectSingleNode("RESULT_SET/PRESENTATIONS").Attributes("binding").InnerText
                        Else
                            myPresBinding = "RESULT_SET" 'default
                        End If
                        myAttribute.Presentations = RDReportCommon.ExtractActivePresentations(myXmlAttribute.SelectSingleNode(myPresBinding), myAttribute.PresentationsChoice, True)

                        ' An attribute counts as visible only if at least one active presentation
                        ' survived the resolution.
                        myAttribute.Visible = IIf(myAttribute.Presentations.Count > 0, True, False)

                        If myAttribute.Visible Then
                            ' The position is one past the current count, e.g. with two attributes
                            ' already stored the next gets 3, which keeps the keys gap-free.
                            myAttribute.Position = Attributes.Count + 1
                            Attributes.Add(myAttribute.Position, myAttribute)
                        End If
                    Else
                        ' A visible name without a matching definition is reported and skipped;
                        ' processing continues with the next name.
                        Log.Debug.Fail("Attribute not found in Characteristic Attribute node: " + myXmlVisibleAttribute.InnerText, "")
                    End If
                Next
            Catch ex As Exception
                Log.Debug.Exception(ex, "Extracting Attributes from Dimension")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Linear search in position order; returns the first member whose Member text equals iName
    ''' exactly, or Nothing.
    ''' </summary>
    Public Function GetMemberByName(ByVal iName As String) As RDMember
        For Each myMember As RDMember In Members.Values
            If myMember.Member = iName Then
                Return myMember
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same linear search over the visible attributes by AttributeName; Nothing when not found.
    ''' </summary>
    Public Function GetAttributeByName(ByVal iName As String) As RDAttribute
        For Each myAttribute As RDAttribute In Attributes.Values
            If myAttribute.AttributeName = iName Then
                Return myAttribute
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Number of sheet columns: one per active presentation of the dimension plus one per active
    ''' presentation of each visible attribute. Example: 2 dimension presentations and visible
    ''' attributes with 1 and 2 presentations give 5.
    ''' </summary>
    Private Function getColCount() As Integer

        Dim myAttribute As RDAttribute

        getColCount = Presentations.Count

        If Attributes.Count > 0 Then
            For Each myAttribute In Attributes.Values
                If myAttribute.Visible Then
                    getColCount = getColCount + myAttribute.Presentations.Count
                End If
            Next
        End If

    End Function


	''' <summary>
	''' Converts v200906 (pre-NW7.03) presentation collection to v200903 keyText presentation 
	''' </summary>
	''' <param name="iPres"></param>
	''' <returns>
	''' ### v200906 KeyText Presentation ###
	''' Public Enum eZeroSuppression
	'''   TEXT = 1
	'''   DISPLAY_KEY = 2
	'''   KEY_TEXT = 3
	'''   TEXT_KEY = 4
	'''   LONG_TEXT = 5
	'''   MIDDLE_TEXT = 6
	''' End Enum
	''' ### v201104 KeyText Presentation ###
	''' Public Enum eZeroSuppression
	'''    TEXT_DISPLAY_KEY = 0
	'''    DISPLAY_KEY = 1
	'''    KEY_TEXT = 2
	'''    TEXT_KEY = 3
	'''    LONG_TEXT = 4
	'''    MIDDLE_TEXT = 5
	'''    NO_ZERO_SUPPRESSION = 6
	'''    SHORT_TEXT = 7
	'''    SHORT_KEY_SHORT_TEXT = 8
	'''    SHORT_KEY_MIDDLE_TEXT = 9
	'''    SHORT_KEY_LONG_TEXT = 10
	'''    SHORT_TEXT_DISPLAY_KEY = 11
	'''    MIDDLE_TEXT_DISPLAY_KEY = 12
	'''    LONG_TEXT_DISPLAY_KEY = 13
	''' End Enum
	''' </returns> 
    Private Function ConvertToDimensionKeyTextPresentation(ByVal iPres As VB.Collection) As Byte

        ' Turns the active presentation collection into the single byte written for reports with
        ' version below 24. Empty gives 6, one presentation maps by type, and two presentations
        ' map by type and order. It is the inverse of ConvertDimensionPresentation for the handled
        ' cases.
        Dim myPres1 As RDPresentation
        Dim myPres2 As RDPresentation

        ' An empty collection is stored as 6, which ConvertDimensionPresentation turns back into
        ' an empty collection.
        If iPres.Count = 0 Then
            Return 6
        End If

        'one presentation
        If iPres.Count = 1 Then
            ' Single presentation: TEXT 0, DISPLAY_KEY 1, LONG_TEXT 4, MIDDLE_TEXT 5, SHORT_TEXT
            ' 7.
            myPres1 = RDReportCommon.cRDPresentation(iPres.Item(1))
            Dim presType As Integer
            Select Case myPres1.Type
                Case RDPresentation.ePresentation.TEXT
                    presType = 0
                Case RDPresentation.ePresentation.DISPLAY_KEY
                    presType = 1
                Case RDPresentation.ePresentation.LONG_TEXT
                    presType = 4
                Case RDPresentation.ePresentation.MIDDLE_TEXT
                    presType = 5
                Case RDPresentation.ePresentation.SHORT_TEXT
                    presType = 7
                Case Else
                    Log.Debug.StopHere("Inconsistent Value: Dimension Presentation conversion")
            End Select
            Return CByte(presType)
        End If

        'two presentations
        If iPres.Count = 2 Then
            myPres1 = RDReportCommon.cRDPresentation(iPres.Item(1))
            myPres2 = RDReportCommon.cRDPresentation(iPres.Item(2))

            Select Case myPres1.Type
                Case RDPresentation.ePresentation.DISPLAY_KEY
                    Select Case myPres2.Type
                        Case RDPresentation.ePresentation.TEXT
                            Return 3
                        Case RDPresentation.ePresentation.SHORT_TEXT
                            Return 11
                        Case RDPresentation.ePresentation.MIDDLE_TEXT
                            Return 12
                        Case RDPresentation.ePresentation.LONG_TEXT
                            Return 13
                        Case Else
                            Log.Debug.StopHere("Inconsistent Value: Dimension Presentation conversion")
                    End Select

                Case RDPresentation.ePresentation.TEXT
                    ' Unlike the other branches this one sets the return value and leaves through
                    ' the Exit Function below, so it returns 2.
                    ConvertToDimensionKeyTextPresentation = 2
                    If myPres2.Type <> RDPresentation.ePresentation.DISPLAY_KEY Then
                        Log.Debug.StopHere("Inconsistent Value: Dimension Presentation conversion")
                    End If

                Case RDPresentation.ePresentation.SHORT_TEXT
                    If myPres2.Type <> RDPresentation.ePresentation.DISPLAY_KEY Then
                        Log.Debug.StopHere("Inconsistent Value: Dimension Presentation conversion")
                    End If
                    Return 8

                Case RDPresentation.ePresentation.MIDDLE_TEXT
                    If myPres2.Type <> RDPresentation.ePresentation.DISPLAY_KEY Then
                        Log.Debug.StopHere("Inconsistent Value: Dimension Presentation conversion")
                    End If
                    Return 9

                Case RDPresentation.ePresentation.LONG_TEXT
                    If myPres2.Type <> RDPresentation.ePresentation.DISPLAY_KEY Then
                        Log.Debug.StopHere("Inconsistent Value: Dimension Presentation conversion")
                    End If
                    Return 10
                Case Else
                    Log.Debug.StopHere("Inconsistent Value '" & myPres1.Type & "' : Dimension Presentation conversion")
            End Select
            Exit Function
        End If

        Log.Debug.StopHere("Inconsistent Value: Dimension Presentation conversion")

    End Function


    ''' <summary>
    ''' Rebuilds the presentation collection from a stored byte code, keeping the order in which key
    ''' and text appear, e.g. 9 becomes MIDDLE_TEXT followed by DISPLAY_KEY.
    ''' </summary>
    Private Function ConvertDimensionPresentation(ByVal iPres As Byte) As VB.Collection
        Dim myPresentations As New VB.Collection

        Select Case iPres
            Case 0
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.TEXT))
            Case 1
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))
            Case 2
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.TEXT))
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))
            Case 3
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.TEXT))
            Case 4
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.LONG_TEXT))
            Case 5
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.MIDDLE_TEXT))
            Case 7
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.SHORT_TEXT))
            Case 8
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.SHORT_TEXT))
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))
            Case 9
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.MIDDLE_TEXT))
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))
            Case 10
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.LONG_TEXT))
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))
            Case 11
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.SHORT_TEXT))
            Case 12
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.MIDDLE_TEXT))
            Case 13
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))
                myPresentations.Add(New RDPresentation(RDPresentation.ePresentation.LONG_TEXT))
            ' 6 yields an empty collection, matching what ConvertToDimensionKeyTextPresentation
            ' writes for no presentations.
            Case 6 ' no presentation == zero suppression
            Case Else
                Log.Debug.StopHere("Inconsistent Value '" & iPres & "' : Dimension Presentation conversion")
        End Select
        Return myPresentations
    End Function

    ''' <summary>
    ''' Writes presentations in the form the current report version expects. Below 24 it is a single
    ''' "Presentation" element holding the byte code. Otherwise it is a "Presentations" element with
    ''' an optional "PresentationsChoice" child and one "Presentation" child per active
    ''' presentation, holding only its name.
    ''' </summary>
    Private Function GetSerializedPresentations() As XmlElement
        Dim myNode As XmlElement
        If RDReportCommon.Version < 24 Then
            Dim node As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Presentation")
            node.InnerText = ConvertToDimensionKeyTextPresentation(pPresentations)
            myNode = node
        Else
            myNode = RDReportCommon.SerializeXMLDocument.CreateElement("Presentations")
            Dim pres As RDPresentation
            ' The choice block is written only when there are choices; the loading side reads it
            ' through RDReportCommon.DeserializePresentationsChoice.
            If pPresentationsChoice.Count > 0 Then
                Dim myChoiceNode As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("PresentationsChoice")
                myNode.AppendChild(myChoiceNode)
                For Each pres In pPresentationsChoice
                    myChoiceNode.AppendChild(pres.GetSerializedNode)
                Next
            End If
            ' Only names are stored for active presentations; on loading they are matched against
            ' the choice list by RDReportCommon.ExtractActivePresentations.
            For Each pres In Presentations
                Dim myChild As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Presentation")
                myChild.InnerText = pres.Name
                myNode.AppendChild(myChild)
            Next
        End If
        Return myNode
    End Function

End Class 'RDDimension
