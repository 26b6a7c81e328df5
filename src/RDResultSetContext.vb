' Describes one area of a result set (its kind, section, query, row dimension with an optional
' structure member, column dimensions and their members, rule, hierarchy node and level,
' attribute, data-cell flag and presentation) and converts it to and from XML. GetSerializedNode
' builds a ResultSetContext element from the shared RDReportCommon.SerializeXMLDocument, and
' Deserialize reads the same layout back. Deserialize turns stored names into objects through the
' query that QueryID identifies, so QueryID is read first and the column dimensions before their
' members. Equals compares two contexts by serializing both and comparing the resulting XML text.
' Both directions branch on RDReportCommon.Version: below 26 a single IsKey flag stands for the
' presentation, and from 26 on a full Presentation element is used.
Option Explicit On

Imports dramevel.bi.et.common.appl

''' <summary>
''' Context of an area in the result set.
''' </summary>
''' <remarks>
''' This class is used for using copy/paste with different dimensions
''' </remarks>
Public Class RDResultSetContext
    ''' <summary>
    ''' The numeric value of this enum is what gets stored, so the numbers in ResultSetType must
    ''' stay stable for saved reports to load.
    ''' </summary>
    Private pType As ResultSetType
    Private pSectionType As String
    Private pRowDimension As RDDimension
    ''' <summary>
    ''' Written to XML only when RowDimension is also set; on reading it is resolved against the
    ''' query's RowsStructureDimension, not against RowDimension.
    ''' </summary>
    Private pMemberX As RDMember
    ''' <summary>
    ''' Deserialize keys this collection by each dimension's InfoObject so members can be matched to
    ''' it by name; as a VB Collection it is 1-based.
    ''' </summary>
    Private pColDimensions As New Collection
    ''' <summary>
    ''' Deserialize keys this collection by member name, so two members with the same name cannot
    ''' both be held.
    ''' </summary>
    Private pMembers As New Collection
    Private pRule As String
    Private pHierNode As RDHierNode
    ''' <summary>
    ''' Only meaningful alongside pHierNode; it is neither written nor read when pHierNode is
    ''' Nothing.
    ''' </summary>
    Private pHierLevel As Integer
    Private pIsAttribute As Boolean
    Private pAttribute As RDAttribute
    Private pIsDataCell As Boolean
    Private pQueryID As Integer
    Private pPresentation As RDPresentation

    Enum ResultSetType
        ColHeadX = 1
        ColHeadY = 2
        DimensionY = 3
        Data = 4
        Sum = 5
    End Enum

    ''' <summary>
    ''' Elements are created from RDReportCommon.SerializeXMLDocument, so that document must be set
    ''' before this is read. Optional elements are left out when their value is unset, and the fixed
    ''' child order matters because Equals compares the output as text.
    ''' </summary>
    Public ReadOnly Property GetSerializedNode() As Xml.XmlElement
        Get
            Dim lNode As Xml.XmlElement
            Dim lChildNode As Xml.XmlElement
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("ResultSetContext")
            lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("Type")
            ' The enum converts implicitly to its number, which Deserialize reads back with CInt;
            ' the Name attribute only carries the readable enum name.
            lChildNode.InnerText = Type
            lChildNode.SetAttribute("Name", Type.ToString)
            lNode.AppendChild(lChildNode)

            lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("SectionType")
            lChildNode.InnerText = SectionType
            lNode.AppendChild(lChildNode)

            lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("QueryID")
            lChildNode.InnerText = QueryID
            lNode.AppendChild(lChildNode)

            If Not RowDimension Is Nothing Then
                lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("RowDimension")
                lChildNode.InnerText = RowDimension.InfoObject
                lNode.AppendChild(lChildNode)

                If Not MemberX Is Nothing Then
                    ' Deserialize does not read this element; it finds MemberX by name in the
                    ' query's rows structure instead.
                    lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("MemberY.Dimension")
                    lChildNode.InnerText = MemberX.Dimension.InfoObject
                    lNode.AppendChild(lChildNode)

                    lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("MemberX")
                    lChildNode.InnerText = MemberX.Member
                    lNode.AppendChild(lChildNode)
                End If
            End If

            Dim lColNode As Xml.XmlElement
            lColNode = RDReportCommon.SerializeXMLDocument.CreateElement("ColDimensions")
            For Each lDim As RDDimension In ColDimensions
                lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("Dimension")
                ' A Nothing entry still yields an empty Dimension element, so the element count
                ' matches the collection count.
                If Not lDim Is Nothing Then
                    lChildNode.InnerText = lDim.InfoObject
                End If
                lColNode.AppendChild(lChildNode)
            Next
            lNode.AppendChild(lColNode)

            lColNode = RDReportCommon.SerializeXMLDocument.CreateElement("Members")
            For Each lMember As RDMember In Members
                lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("Member")
                ' On reading, this attribute must match a key of ColDimensions or the member is
                ' skipped.
                lChildNode.SetAttribute("Dimension", lMember.Dimension.InfoObject)
                lChildNode.InnerText = lMember.Member
                lColNode.AppendChild(lChildNode)
            Next
            lNode.AppendChild(lColNode)

            ' In VB an unset String equals "", so a Rule never assigned is omitted rather than
            ' written empty.
            If Rule <> "" Then
                lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("Rule")
                lChildNode.InnerText = Rule
                lNode.AppendChild(lChildNode)
            End If

            If Not HierNode Is Nothing Then
                lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("HierNode")
                lChildNode.InnerText = HierNode.NodeKey
                lNode.AppendChild(lChildNode)

                lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("HierLevel")
                lChildNode.InnerText = HierLevel.ToString
                lNode.AppendChild(lChildNode)
            End If

            lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("IsAttribute")
            lChildNode.InnerText = IsAttribute.ToString
            lNode.AppendChild(lChildNode)

            If Not Attribute Is Nothing Then
                lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("Attribute")
                lChildNode.InnerText = Attribute.AttributeName
                lNode.AppendChild(lChildNode)
            End If

            lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("IsDataCell")
            lChildNode.InnerText = IsDataCell.ToString
            lNode.AppendChild(lChildNode)

            ' Old format: IsKey stands for the presentation, defaulting to "True" when none is
            ' set, which Deserialize turns back into DISPLAY_KEY.
            If RDReportCommon.Version < 26 Then
                lChildNode = RDReportCommon.SerializeXMLDocument.CreateElement("IsKey")
                If Not Presentation Is Nothing Then
                    lChildNode.InnerText = pPresentation.IsKey.ToString
                Else
                    lChildNode.InnerText = "True"
                End If
                lNode.AppendChild(lChildNode)
            ElseIf RDReportCommon.Version >= 26 Then
                ' With no presentation nothing is written, and Deserialize then leaves
                ' pPresentation as it was.
                If Not Presentation Is Nothing Then
                    lNode.AppendChild(Presentation.GetSerializedNode)
                End If
            End If

            Return lNode
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the context from a ResultSetContext element. Type, SectionType, QueryID,
    ''' ColDimensions, Members, IsAttribute and IsDataCell must be present, or reading InnerText
    ''' fails on Nothing. Dimensions and members are added to the existing collections, so reading
    ''' into an instance that already holds them adds more and a repeated key throws.
    ''' </summary>
    Public Sub Deserialize(ByVal iNode As System.Xml.XmlElement)
        Type = CInt(iNode.SelectSingleNode("Type").InnerText)
        SectionType = iNode.SelectSingleNode("SectionType").InnerText
        pQueryID = CInt(iNode.SelectSingleNode("QueryID").InnerText)

        ' The assertion only traces; processing continues even if the query is not found.
        Log.Trace.Assert(Not RDReportCommon.getFromQueryCollection(QueryID) Is Nothing, "ResultSetContext Deserialization: Query not found. Query ID: " & QueryID.ToString)
        If Not iNode.SelectSingleNode("RowDimension") Is Nothing Then
            RowDimension = RDReportCommon.GetDimensionByName(iNode.SelectSingleNode("RowDimension").InnerText, QueryID)
            If Not iNode.SelectSingleNode("MemberX") Is Nothing Then
                ' The structure member is looked up on the query's rows structure dimension, not
                ' on the RowDimension just restored.
                Dim lDim As RDDimension = RDReportCommon.getFromQueryCollection(QueryID).RowsStructureDimension
                If lDim Is Nothing Then
                    Log.Debug.Fail("Structure on Rows is Nothing", "")
                Else
                    MemberX = lDim.GetMemberByName(iNode.SelectSingleNode("MemberX").InnerText)
                    If MemberX Is Nothing Then
                        Log.Push(Log.Level.warning, "Deserialize: Struct Member not found: " & iNode.SelectSingleNode("MemberX").InnerText, Nothing)
                    End If
                End If
            End If
        End If

        Dim lNodeList As System.Xml.XmlNodeList
        Dim lNode As System.Xml.XmlNode
        Dim lDimensionName As String = Nothing
        Dim lDimension As RDDimension
        lNodeList = iNode.SelectSingleNode("ColDimensions").SelectNodes("Dimension")
        If Not lNodeList Is Nothing Then
            Dim lDim As RDDimension
            For Each lNode In lNodeList
                lDim = RDReportCommon.GetDimensionByName(lNode.InnerText, QueryID)
                If Not lDim Is Nothing Then
                    ColDimensions.Add(lDim, lDim.InfoObject)
                Else
                    Log.Debug.Fail("ResultSetContext Deserialization: Dimension not found: " & lNode.InnerText, "")
                    ' Leaving here skips everything below, so Members, Rule, HierNode,
                    ' IsAttribute, IsDataCell and Presentation keep their previous values.
                    Exit Sub
                End If
            Next

            lNodeList = iNode.SelectSingleNode("Members").SelectNodes("Member")
            For Each lNode In lNodeList
                Try
                    lDimensionName = lNode.Attributes("Dimension").InnerText
                    ' Indexing the Collection by a key it lacks throws, and so does a missing
                    ' Dimension attribute; both go to the Catch below, which logs and moves on to
                    ' the next member.
                    lDimension = ColDimensions(lDimensionName)
                    Dim lMember As RDMember = lDimension.GetMemberByName(lNode.InnerText)
                    If Not lMember Is Nothing Then
                        ' Example: members "A" of dimension X and "A" of dimension Y share the key
                        ' "A", so the second Add throws, is caught, and only the first is kept.
                        Members.Add(lMember, lMember.Member)
                    End If
                Catch e As Exception
                    Log.Trace.Exception(e, "Dimension: " & lDimensionName & " not found for Member: " & lNode.InnerText)
                End Try
            Next
        End If

        If Not iNode.SelectSingleNode("Rule") Is Nothing Then
            Rule = iNode.SelectSingleNode("Rule").InnerText
        End If

        If Not iNode.SelectSingleNode("HierNode") Is Nothing Then
            ' Only the key is restored on a fresh RDHierNode; HierLevel must be present whenever
            ' HierNode is.
            HierNode = New RDHierNode
            HierNode.NodeKey = iNode.SelectSingleNode("HierNode").InnerText
            HierLevel = CInt(iNode.SelectSingleNode("HierLevel").InnerText)
        End If

        ' CBool parses the "True"/"False" text written by Boolean.ToString.
        IsAttribute = CBool(iNode.SelectSingleNode("IsAttribute").InnerText)
        If IsAttribute Then
            lNode = iNode.SelectSingleNode("Attribute")
            If lNode Is Nothing Then
                If Not RowDimension Is Nothing Then
                    Message.Error("Attribute is missing", "Attribute Name is missing in Report XML for Dimension: " & RowDimension.InfoObject)
                Else
                    ' Falls back to the first column dimension (index 1) only to name it in the
                    ' message.
                    Message.Error("Attribute is missing", "Attribute Name is missing in Report XML for Dimension: " & CType(ColDimensions.Item(1), RDDimension).InfoObject)
                End If
            Else
                If Not RowDimension Is Nothing Then
                    Dim lAttribute As RDAttribute
                    Dim lFound As Boolean = False
                    ' Linear search by AttributeName; lAttribute is used afterwards only when
                    ' lFound is True.
                    For Each lAttribute In RowDimension.Attributes.Values()
                        If lAttribute.AttributeName = lNode.InnerText Then
                            lFound = True
                            Exit For
                        End If
                    Next
                    If Not lFound Then
                        Message.Error("Attribute is missing", "Attribute '" & lNode.InnerText & "' is not in Attribute List of the RowDimension")
                    Else
                        Attribute = lAttribute
                    End If
                Else
                    ' An attribute on a column dimension is only warned about, and Attribute stays
                    ' unset.
                    Message.Warning("Attribute in column dimension not supported", "Use a query structure on column axis")
                End If
            End If
        End If
        IsDataCell = CBool(iNode.SelectSingleNode("IsDataCell").InnerText)
        ' Below version 26 the presentation is rebuilt from IsKey: True maps to DISPLAY_KEY,
        ' False to TEXT.
        If RDReportCommon.Version < 26 Then
            ' The old format requires the IsKey element whenever Version is below 26.
            If CBool(iNode.SelectSingleNode("IsKey").InnerText) Then
                pPresentation = New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY)
            Else
                pPresentation = New RDPresentation(RDPresentation.ePresentation.TEXT)
            End If
        Else
            If RDReportCommon.Version >= 26 Then
                If Not iNode.SelectSingleNode("Presentation") Is Nothing Then
                    ' The TEXT value is only a starting value that lPres.Deserialize is expected
                    ' to overwrite from the stored Presentation element.
                    Dim lPres As New RDPresentation(RDPresentation.ePresentation.TEXT)
                    lPres.Deserialize(iNode.SelectSingleNode("Presentation"))
                    pPresentation = lPres
                End If
            End If
        End If
    End Sub

    Public Property Type() As ResultSetType
        Get
            Return pType
        End Get
        Set(ByVal Value As ResultSetType)
            pType = Value
        End Set
    End Property

    Public Property SectionType() As String
        Get
            Return pSectionType
        End Get
        Set(ByVal Value As String)
            pSectionType = Value
        End Set
    End Property

    Public Property RowDimension() As RDDimension
        Get
            Return pRowDimension
        End Get
        Set(ByVal Value As RDDimension)
            pRowDimension = Value
        End Set
    End Property

    Public Property MemberX() As RDMember
        Get
            Return pMemberX
        End Get
        Set(ByVal Value As RDMember)
            pMemberX = Value
        End Set
    End Property

    ''' <summary>
    ''' Replacing the collection through the setter drops the keys Deserialize relies on unless the
    ''' new collection is keyed the same way.
    ''' </summary>
    Public Property ColDimensions() As Collection
        Get
            Return pColDimensions
        End Get
        Set(ByVal Value As Collection)
            pColDimensions = Value
        End Set
    End Property

    Public Property Members() As Collection
        Get
            Return pMembers
        End Get
        Set(ByVal Value As Collection)
            pMembers = Value
        End Set
    End Property

    Public Property Rule() As String
        Get
            Return pRule
        End Get
        Set(ByVal Value As String)
            pRule = Value
        End Set
    End Property

    Public Property HierNode() As RDHierNode
        Get
            Return pHierNode
        End Get
        Set(ByVal Value As RDHierNode)
            pHierNode = Value
        End Set
    End Property

    Public Property HierLevel() As Integer
        Get
            Return pHierLevel
        End Get
        Set(ByVal Value As Integer)
            pHierLevel = Value
        End Set
    End Property

    Public Property IsAttribute() As Boolean
        Get
            Return pIsAttribute
        End Get
        Set(ByVal Value As Boolean)
            pIsAttribute = Value
        End Set
    End Property

    Public Property Attribute() As RDAttribute
        Get
            Return pAttribute
        End Get
        Set(ByVal Value As RDAttribute)
            pAttribute = Value
        End Set
    End Property

    Public Property IsDataCell() As Boolean
        Get
            Return pIsDataCell
        End Get
        Set(ByVal Value As Boolean)
            pIsDataCell = Value
        End Set
    End Property

    Public Property QueryID() As Integer
        Get
            Return pQueryID
        End Get
        Set(ByVal Value As Integer)
            pQueryID = Value
        End Set
    End Property

    ''' <summary>
    ''' Looked up again on every read through RDReportCommon.getFromQueryCollection, so it follows
    ''' whatever query currently has pQueryID.
    ''' </summary>
    Public ReadOnly Property Query() As RDQuery
        Get
            Return RDReportCommon.getFromQueryCollection(pQueryID)
        End Get
    End Property

    Public Property Presentation() As RDPresentation
        Get
            Return pPresentation
        End Get
        Set(ByVal Value As RDPresentation)
            pPresentation = Value
        End Set
    End Property

    ''' <summary>
    ''' Declared Overloads, not Overrides, so it hides Object.Equals and calls made through an
    ''' Object-typed reference use the base reference comparison. Both contexts are serialized and
    ''' their inner XML compared. Example: two contexts that differ only in HierLevel, both with
    ''' HierNode Nothing, compare equal because HierLevel is not written.
    ''' </summary>
    Public Overloads Function Equals(ByVal iObject As Object) As Boolean
        If iObject Is Nothing Then
            Return False
        End If
        If TypeOf iObject Is RDResultSetContext Then
            Dim lObject As RDResultSetContext = CType(iObject, RDResultSetContext)
            ' Assigns a fresh shared document so both nodes are created in the same one; this
            ' replaces RDReportCommon.SerializeXMLDocument for every other user too.
            RDReportCommon.SerializeXMLDocument = New System.Xml.XmlDocument()
            If lObject.GetSerializedNode.InnerXml = GetSerializedNode.InnerXml Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
End Class
