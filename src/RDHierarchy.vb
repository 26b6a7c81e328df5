' Holds the definition of one hierarchy on a characteristic of a query's InfoCube and loads its
' nodes from the backend through rszxHierlevelGet. LoadHierachyDefinition fetches the top level
' and wraps each row in an RDHierNode. The node constructor calls ReadNodes for its own children,
' so the tree is built eagerly down to Startlevel. The technical name, info object and Startlevel
' that both load methods use are set through properties or by Deserialize, which must therefore
' run before loading. GetSerializedNode and Deserialize write and read the same XML layout,
' including node types and level texts, but not the loaded nodes.
Imports System.Collections.Generic
Imports System.Xml

Imports COMMON = dramevel.bi.et.common
Imports RZX0 = dramevel.bi.et.Communication.RZX0
Imports ZA09 = dramevel.bi.et.Communication.ZA09
Imports COMM = dramevel.bi.et.Communication
Public Class RDHierarchy


#Region " Declarations"

    Private pName As String
    Private pTechname As String
    Private pIObjName As String
    ''' <summary>
    ''' Node type name mapped to its display text.
    ''' </summary>
    Private pNodeTypes As New SortedList
    ''' <summary>
    ''' Top-level nodes keyed by node key, filled only by LoadHierachyDefinition.
    ''' </summary>
    Private pNodes As New SortedList
    ''' <summary>
    ''' Level key (the index or name attribute from XML) mapped to its text; keys are strings, so
    ''' they sort as text and "10" comes before "2".
    ''' </summary>
    Private pLevels As New SortedList
    Private pDimension As RDDimension
    Private pQuery As RDQuery
    ''' <summary>
    ''' Deepest level ReadNodes will fetch. At the default 0, the level-1 nodes ask for level 2, 2
    ''' &lt;= 0 fails, and only the top level is loaded.
    ''' </summary>
    Private pStartlevel As Integer
    Private pNodeAlignmentTop As Boolean

#End Region

#Region " --- 2a --- Properties"

    ''' <summary>
    ''' Neither written by GetSerializedNode nor read by Deserialize, so it is False again after a
    ''' reload.
    ''' </summary>
    Public Property UserOptionIsLevel() As Boolean
        Get
            Return pUserHierOption
        End Get
        Set(value As Boolean)
            pUserHierOption = value
        End Set
    End Property
    Private pUserHierOption As Boolean = False

    Public Property NodeAlignmentTop() As Boolean
        Get
            Return pNodeAlignmentTop
        End Get
        Set(ByVal iValue As Boolean)
            pNodeAlignmentTop = iValue
        End Set
    End Property

    ''' <summary>
    ''' restrict the selection to start from the given level (current selection)
    ''' </summary>
    Public Property Startlevel() As Integer
        Get
            Return pStartlevel
        End Get
        Set(ByVal iValue As Integer)
            pStartlevel = iValue
        End Set
    End Property

    Public ReadOnly Property NodeTypes() As SortedList
        Get
            Return pNodeTypes
        End Get
    End Property

    Public ReadOnly Property Nodes() As SortedList
        Get
            Return pNodes
        End Get
    End Property
    Public ReadOnly Property Levels() As SortedList
        Get
            Return pLevels
        End Get
    End Property


    Public Property Name() As String
        Get
            Return pName
        End Get
        Set(ByVal iValue As String)
            pName = iValue
        End Set
    End Property

    Public Property TechName() As String
        Get
            Return pTechname
        End Get
        Set(ByVal iValue As String)
            pTechname = iValue
        End Set
    End Property

    Public Property InfoObjectName() As String
        Get
            Return pIObjName
        End Get
        Set(ByVal iValue As String)
            pIObjName = iValue
        End Set
    End Property

#End Region

#Region " --- 2b --- Constructors"

    Public Sub New(ByVal iDim As RDDimension, ByVal iQuery As RDQuery)
        pDimension = iDim
        pQuery = iQuery
    End Sub

#End Region

#Region " --- 2c --- Methods"

    ''' <summary>
    ''' Sends no NODEKEY, so the result is the top level. Each row becomes a level-1 node whose
    ''' constructor loads deeper levels, and the list is then registered as level 1 in the
    ''' dimension's HierNodeLevels. Needs pQuery, the technical name and the info object name set
    ''' first. Because pNodes.Add throws on a duplicate key, a second call on the same instance
    ''' fails.
    ''' </summary>
    Public Sub LoadHierachyDefinition()
        Dim iPARTable As New RZX0.RSZX_IPAR_HLVL_GETTable
        Dim oPARTable As New RZX0.RSZX_EPAR_HLVL_GETTable
        Dim oNodes As New RZX0.RSZX_HVALUESTable
        Dim iPAR As New RZX0.RSZX_IPAR_HLVL_GET
        iPAR.HIENM = pTechname
        iPAR.INFOCUBE = pQuery.InfoCube
        iPAR.CHANM = pIObjName
        iPAR.CONTEXT = "00"
        iPAR.HANDLE = "0000"
        iPARTable.Add(iPAR)

        ' Only this method logs on; ReadNodes relies on the connection opened here.
        If Not COMM.CommunicationFactory.Connected Then
            COMM.CommunicationFactory.LogOn(Nothing, False, COMM.BExSAPConnection.BExDebugLevel.Undefined)
        End If
        Dim iExceptionNumber As Integer
        COMM.CommunicationFactory.RZX0.rszxHierlevelGet(iPARTable, oPARTable, oNodes, iExceptionNumber)

        Dim iIsFolder As Boolean
        Dim iNode As RDHierNode
        For Each iNodeRow As RZX0.RSZX_HVALUES In oNodes
            ' Only the flag "X" marks a folder; any other value, blank included, makes a leaf.
            If iNodeRow.IS_FOLDER = "X" Then
                iIsFolder = True
            Else
                iIsFolder = False
            End If
            iNode = New RDHierNode(Me, iNodeRow.NODEKEY, iNodeRow.RELATKEY, iNodeRow.CHAVL, iNodeRow.CHAVL_EXT, iNodeRow.TXTLG, iNodeRow.NIOBJNM, iIsFolder, 1)
            pNodes.Add(iNodeRow.NODEKEY, iNode)
        Next
        pDimension.HierNodeLevels.Add(1, pNodes)
    End Sub

    ''' <summary>
    ''' load the nodes of the given parent
    ''' </summary>
    Public Function ReadNodes(ByVal iNodekey As String, ByVal ilevel As Integer) As SortedList

        Dim iPARTable As New RZX0.RSZX_IPAR_HLVL_GETTable
        Dim oPARTable As New RZX0.RSZX_EPAR_HLVL_GETTable
        Dim oNodes As New RZX0.RSZX_HVALUESTable
        Dim iPAR As New RZX0.RSZX_IPAR_HLVL_GET
        Dim iNode As RDHierNode

        Dim iRetval As New SortedList
        ' Worked case: with Startlevel 3, calls for levels 2 and 3 reach the backend, while a call
        ' for level 4 returns at once.
        If ilevel <= pStartlevel Then
            iPAR.HIENM = pTechname
            iPAR.INFOCUBE = pQuery.InfoCube
            iPAR.NODEKEY = iNodekey
            iPAR.CHANM = pIObjName
            iPAR.CONTEXT = "00"
            iPAR.HANDLE = "0000"
            iPARTable.Add(iPAR)

            Dim iExceptionNumber As Integer
            COMM.CommunicationFactory.RZX0.rszxHierlevelGet(iPARTable, oPARTable, oNodes, iExceptionNumber)

            Dim iIsFolder As Boolean

            For Each iNodeRow As RZX0.RSZX_HVALUES In oNodes
                If iNodeRow.IS_FOLDER = "X" Then
                    iIsFolder = True
                Else
                    iIsFolder = False
                End If
                ' Passing ilevel makes the child call ReadNodes again for ilevel + 1.
                iNode = New RDHierNode(Me, iNodeRow.NODEKEY, iNodeRow.RELATKEY, iNodeRow.CHAVL, iNodeRow.CHAVL_EXT, iNodeRow.TXTLG, iNodeRow.NIOBJNM, iIsFolder, ilevel)
                ' A duplicate node key in one result throws, as SortedList rejects equal keys.
                iRetval.Add(iNodeRow.NODEKEY, iNode)
            Next
            Return iRetval
        Else
            Return New SortedList
        End If

    End Function


    ''' <summary>
    ''' Reads NODE_TYPE children. A missing name or text attribute throws a NullReferenceException,
    ''' and a name already present throws on Add.
    ''' </summary>
    Public Sub ReadNodeTypes(ByVal iXMLNodeTypes As XmlNode)
        Dim iName As String
        Dim iText As String
        For Each iXMLNodeType As XmlNode In iXMLNodeTypes.SelectNodes("NODE_TYPE")
            iName = iXMLNodeType.Attributes("name").InnerText
            iText = iXMLNodeType.Attributes("text").InnerText
            ' An empty text falls back to the name, so after a save and reload the name is stored
            ' as the text.
            If iText = "" Then
                iText = iName
            End If
            pNodeTypes.Add(iName, iText)
        Next
    End Sub
    ''' <summary>
    ''' Writes the entries in sorted-key order with the same attribute names ReadNodeTypes reads.
    ''' </summary>
    Public Sub WriteNodeTypes(ByVal iXMLNodeTypes As XmlNode)
        Dim iNodeType As XmlElement
        For Each iNodeTypeDE As DictionaryEntry In pNodeTypes
            iNodeType = RDReportCommon.SerializeXMLDocument.CreateElement("NODE_TYPE")
            iNodeType.SetAttribute("name", iNodeTypeDE.Key)
            iNodeType.SetAttribute("text", iNodeTypeDE.Value)
            iXMLNodeTypes.AppendChild(iNodeType)
        Next
    End Sub

    ''' <summary>
    ''' Accepts an index attribute or, failing that, a name attribute as the key, and both need a
    ''' text attribute. Because WriteLevels always writes index, a level read by name is saved back
    ''' by index.
    ''' </summary>
    Public Sub ReadLevels(ByVal iXMLLevels As XmlNode)
        For Each iXMLLevel As XmlNode In iXMLLevels.SelectNodes("LEVEL")
            If iXMLLevel.Attributes("index") IsNot Nothing Then
                Me.pLevels.Add(iXMLLevel.Attributes("index").InnerText, iXMLLevel.Attributes("text").InnerText)
            Else
                Me.pLevels.Add(iXMLLevel.Attributes("name").InnerText, iXMLLevel.Attributes("text").InnerText)
            End If
        Next
    End Sub
    Public Sub WriteLevels(ByVal iXMLLevels As XmlNode)
        Dim iLevel As XmlElement
        For Each iLevelDE As DictionaryEntry In Me.pLevels
            iLevel = RDReportCommon.SerializeXMLDocument.CreateElement("LEVEL")
            iLevel.SetAttribute("index", iLevelDE.Key)
            iLevel.SetAttribute("text", iLevelDE.Value)
            iXMLLevels.AppendChild(iLevel)
        Next
    End Sub

    ''' <summary>
    ''' Builds a new element on the shared RDReportCommon.SerializeXMLDocument on every access; the
    ''' caller must attach the element, since it is not placed in the document here.
    ''' </summary>
    Public ReadOnly Property GetSerializedNode() As XmlElement
        Get
            Dim iXMLHierarchy As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Hierarchy")
            iXMLHierarchy.SetAttribute("name", pTechname)
            iXMLHierarchy.SetAttribute("text", pName)

            Dim iXMLElement As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("InfoObjectName")
            iXMLElement.InnerText = pIObjName
            iXMLHierarchy.AppendChild(iXMLElement)

            iXMLElement = RDReportCommon.SerializeXMLDocument.CreateElement("StartLevel")
            ' The integer is converted to its decimal text, which Deserialize converts back.
            iXMLElement.InnerText = pStartlevel
            iXMLHierarchy.AppendChild(iXMLElement)

            iXMLElement = RDReportCommon.SerializeXMLDocument.CreateElement("NodeAlignmentTop")
            iXMLElement.InnerText = pNodeAlignmentTop.ToString
            iXMLHierarchy.AppendChild(iXMLElement)

            iXMLElement = RDReportCommon.SerializeXMLDocument.CreateElement("NODE_TYPES")
            iXMLHierarchy.AppendChild(iXMLElement)
            WriteNodeTypes(iXMLElement)

            iXMLElement = RDReportCommon.SerializeXMLDocument.CreateElement("LEVELS")
            iXMLHierarchy.AppendChild(iXMLElement)
            WriteLevels(iXMLElement)

            Return iXMLHierarchy
        End Get
    End Property

    ''' <summary>
    ''' Expects the layout written by GetSerializedNode. A missing InfoObjectName, StartLevel or
    ''' NodeAlignmentTop element throws a NullReferenceException. Node types and levels are added to
    ''' the existing lists, so deserializing into a filled instance throws on duplicate keys. Nodes
    ''' are not restored; LoadHierachyDefinition must be called afterwards.
    ''' </summary>
    Public Sub Deserialize(ByVal iNode As XmlElement)
        pTechname = iNode.GetAttribute("name")
        pName = iNode.GetAttribute("text")
        pIObjName = iNode.SelectSingleNode("InfoObjectName").InnerText
        ' Implicit conversion from text; a non-numeric value throws an InvalidCastException.
        pStartlevel = iNode.SelectSingleNode("StartLevel").InnerText
        ' Converts "True" or "False" implicitly; any other text throws.
        pNodeAlignmentTop = iNode.SelectSingleNode("NodeAlignmentTop").InnerText

        ReadNodeTypes(iNode.SelectSingleNode("NODE_TYPES"))
        ReadLevels(iNode.SelectSingleNode("LEVELS"))
    End Sub

#End Region


End Class
