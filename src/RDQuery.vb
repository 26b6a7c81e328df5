Imports System.Xml
Imports dramevel.bi.et.common.appl
Imports Syncfusion.Windows.Forms.Tools
Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports BExAnalyzer = dramevel.bi.et.analyzer.api
Imports COMM = dramevel.bi.et.Communication

''' <summary>
''' Query dictionary of one data provider (query or query view) of the report. It holds the
''' dimensions read from the query definition, the fields of the field catalogue and the
''' catalogue nodes. The instances live in RDReportCommon.QueryCollection, keyed by QueryID.
''' </summary>
''' <remarks>
''' The definition is a BICS-like XML document with the root element
''' QUERY (name, text, type QUERY or QUERY_VIEW, infoProvider) and the children RESULT_POSITION,
''' ROWS, COLUMNS and FREE_CHARACTERISTICS (each a list of DIMENSION nodes as RDDimension reads
''' them) and VARIABLES (VARIABLE name, text, type, isStateVariable).
''' </remarks>
Public Class RDQuery

#Region " Declarations"

    ''' <summary>
    ''' Static: every row dimension is a structure, so the rows of the result are fixed.
    ''' Dynamic: at least one characteristic drills down in the rows.
    ''' </summary>
    Public Enum eQueryType
        Dynamic = 0
        [Static] = 1
    End Enum

    Private pQueryID As Integer
    Private pQueryName As String = ""
    Private pQueryText As String = ""
    Private pIsQueryView As Boolean
    Private pInfoCube As String = ""
    Private pDataProvider As String
    Private pWADCookie As Object
    Private pResultPositionTop As Boolean
    Private pUnivHierActive As Boolean

    Private pRowDimensions As New SortedList
    Private pColDimensions As New SortedList
    Private pSlicerDimensions As New SortedList
    Private pKeyFigDimension As RDDimension
    ''' <summary>True while dimensions are read that belong to the free characteristics.</summary>
    Private pReadingSlicers As Boolean

    Private pVariables As New System.Collections.Generic.List(Of RDCellComponent.ComponentVariable)

    ' field catalogue (catalogue copies, IsCatalogField = True)
    Private pCatalogBWFields As New RDCellComponents
    Private pTextFields As RDCellComponents
    Private pFilterElements As RDCellComponents
    Private pVariableElements As RDCellComponents

#End Region

#Region " Constructors"

    ''' <summary>
    ''' Empty query; the report loader fills it with Deserialize.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Loads the definition of a query or query view: online from the backend, offline from
    ''' TempPath\Queries\BICS_&lt;name&gt;.xml. When there is no such query, or the definition cannot
    ''' be read, the user is told and QueryName stays "".
    ''' </summary>
    Public Sub New(ByVal iQueryName As String, ByVal iQueryText As String, ByVal iIsQueryView As Boolean)
        pQueryText = iQueryText
        pIsQueryView = iIsQueryView
        Try
            Dim lRoot As XmlElement = LoadDefinition(iQueryName, iIsQueryView)
            If lRoot Is Nothing Then
                Message.Error(RDCommon.GetTextFromBW("211", "Insert Dataprovider"), _
                              RDCommon.GetTextFromBW("708", "Error when loading Query Metadata") & ": " & iQueryName)
                Exit Sub
            End If
            ReadDefinition(lRoot)
            pQueryName = iQueryName

            Dim lReason As String = ""
            If Not CheckValidForFormatting(lReason) Then
                Message.Error(RDCommon.GetTextFromBW("713", "Report Desinger does not support this Query Drilldown."), _
                              iQueryName & ControlChars.NewLine & lReason)
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, "Loading Query Metadata: " & iQueryName)
            pQueryName = ""
            pRowDimensions.Clear()
            pColDimensions.Clear()
            pSlicerDimensions.Clear()
            pKeyFigDimension = Nothing
            pVariables.Clear()
            Message.Error(RDCommon.GetTextFromBW("211", "Insert Dataprovider"), _
                          RDCommon.GetTextFromBW("708", "Error when loading Query Metadata") & ": " & iQueryName)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the root element of the definition, or Nothing when there is none.
    ''' </summary>
    Private Function LoadDefinition(ByVal iQueryName As String, ByVal iIsQueryView As Boolean) As XmlElement
        Dim lXml As String = Nothing
        If iQueryName Is Nothing OrElse iQueryName = "" Then Return Nothing

        If RDCommon.Offline Then
            Dim lFileName As String = RDCommon.TempPath & "Queries\BICS_" & iQueryName & ".xml"
            If System.IO.File.Exists(lFileName) Then
                lXml = System.IO.File.ReadAllText(lFileName)
            Else
                Log.Push(Log.Level.Warning, "Query definition file not found: " & lFileName, Nothing)
            End If
        Else
            If Not COMM.CommunicationFactory.Connected Then
                COMM.CommunicationFactory.LogOn()
            End If
            lXml = COMM.CommunicationFactory.GetQueryMetadata(iQueryName, iIsQueryView)
        End If

        If lXml Is Nothing OrElse lXml.Trim = "" Then Return Nothing
        Dim lDoc As New XmlDocument
        lDoc.LoadXml(lXml)
        Return lDoc.DocumentElement
    End Function

    ''' <summary>
    ''' Builds the dimensions and variables from the definition. Row dimensions are added in
    ''' position order, because each one takes its start column from the one before.
    ''' </summary>
    Private Sub ReadDefinition(ByVal iRoot As XmlElement)
        Dim lPosit As Integer

        pInfoCube = iRoot.GetAttribute("infoProvider")
        If pQueryText Is Nothing OrElse pQueryText = "" Then
            pQueryText = iRoot.GetAttribute("text")
        End If
        ' The definition knows whether it is a query view (an offline pick gives only the name).
        If iRoot.HasAttribute("type") Then
            pIsQueryView = (iRoot.GetAttribute("type") = "QUERY_VIEW")
        End If
        Dim lNode As XmlNode = iRoot.SelectSingleNode("RESULT_POSITION")
        pResultPositionTop = (lNode IsNot Nothing AndAlso lNode.InnerText = "TOP")

        lPosit = 0
        For Each lXmlDimension As XmlNode In iRoot.SelectNodes("ROWS/DIMENSION")
            lPosit += 1
            addDimension(New RDDimension(Me, lXmlDimension, BExAnalyzer.BExDimension.BExAxis.ROWS, lPosit))
        Next
        lPosit = 0
        For Each lXmlDimension As XmlNode In iRoot.SelectNodes("COLUMNS/DIMENSION")
            lPosit += 1
            addDimension(New RDDimension(Me, lXmlDimension, BExAnalyzer.BExDimension.BExAxis.COLUMN, lPosit))
        Next
        lPosit = 0
        pReadingSlicers = True
        Try
            For Each lXmlDimension As XmlNode In iRoot.SelectNodes("FREE_CHARACTERISTICS/DIMENSION")
                lPosit += 1
                addDimension(New RDDimension(Me, lXmlDimension, BExAnalyzer.BExDimension.BExAxis.COLUMN, lPosit))
            Next
        Finally
            pReadingSlicers = False
        End Try

        For Each lXmlVariable As XmlElement In iRoot.SelectNodes("VARIABLES/VARIABLE")
            pVariables.Add(NewVariable(lXmlVariable.GetAttribute("name"), lXmlVariable.GetAttribute("text"), _
                                       lXmlVariable.GetAttribute("type"), lXmlVariable.GetAttribute("isStateVariable")))
        Next
    End Sub

    Private Shared Function NewVariable(ByVal iTechName As String, ByVal iText As String, ByVal iType As String, ByVal iIsStateVariable As String) As RDCellComponent.ComponentVariable
        Dim lVariable As New RDCellComponent.ComponentVariable
        lVariable.TechName = iTechName
        lVariable.Text = iText
        If iType <> "" AndAlso [Enum].IsDefined(GetType(RDCellComponent.eVariableElementType), iType) Then
            lVariable.Type = CType([Enum].Parse(GetType(RDCellComponent.eVariableElementType), iType), RDCellComponent.eVariableElementType)
        Else
            lVariable.Type = RDCellComponent.eVariableElementType.INFO_OBJECT_MEMBER
        End If
        lVariable.isStateVariable = (iIsStateVariable.ToLower = "true")
        Return lVariable
    End Function

#End Region

#Region " Properties"

    Public Property QueryID() As Integer
        Get
            Return pQueryID
        End Get
        Set(ByVal Value As Integer)
            pQueryID = Value
        End Set
    End Property

    ''' <summary>Technical name; "" when the definition could not be loaded.</summary>
    Public Property QueryName() As String
        Get
            Return pQueryName
        End Get
        Set(ByVal Value As String)
            pQueryName = Value
        End Set
    End Property

    Public ReadOnly Property QueryText() As String
        Get
            Return pQueryText
        End Get
    End Property

    Public Property IsQueryView() As Boolean
        Get
            Return pIsQueryView
        End Get
        Set(ByVal Value As Boolean)
            pIsQueryView = Value
        End Set
    End Property

    ''' <summary>InfoProvider of the query; the hierarchy and selector calls need it.</summary>
    Public ReadOnly Property InfoCube() As String
        Get
            Return pInfoCube
        End Get
    End Property

    ''' <summary>Name of the data provider in the report item, "DP_" and the query name by default.</summary>
    Public Property DataProvider() As String
        Get
            If pDataProvider Is Nothing Then
                Return "DP_" & pQueryName
            End If
            Return pDataProvider
        End Get
        Set(ByVal Value As String)
            pDataProvider = Value
        End Set
    End Property

    ''' <summary>The data source cookie of the Web Application Designer, handed through unchanged.</summary>
    Public Property WADCookie() As Object
        Get
            Return pWADCookie
        End Get
        Set(ByVal Value As Object)
            pWADCookie = Value
        End Set
    End Property

    ''' <summary>RDDimension by position (1..n).</summary>
    Public ReadOnly Property RowDimensions() As SortedList
        Get
            Return pRowDimensions
        End Get
    End Property

    ''' <summary>RDDimension by position (1..n).</summary>
    Public ReadOnly Property ColDimensions() As SortedList
        Get
            Return pColDimensions
        End Get
    End Property

    ''' <summary>Free characteristics (filter area), RDDimension by position (1..n).</summary>
    Public ReadOnly Property SlicerDimensions() As SortedList
        Get
            Return pSlicerDimensions
        End Get
    End Property

    ''' <summary>The structure that contains the key figures, on rows or columns.</summary>
    Public Property KeyFigDimension() As RDDimension
        Get
            Return pKeyFigDimension
        End Get
        Set(ByVal Value As RDDimension)
            pKeyFigDimension = Value
        End Set
    End Property

    ''' <summary>The first structure on the rows, or Nothing.</summary>
    Public ReadOnly Property RowsStructureDimension() As RDDimension
        Get
            For Each lDimension As RDDimension In pRowDimensions.Values
                If lDimension.IsStructure Then Return lDimension
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ContainsStructureInRows() As Boolean
        Get
            Return RowsStructureDimension IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property QueryType() As eQueryType
        Get
            If pRowDimensions.Count = 0 Then Return eQueryType.Dynamic
            For Each lDimension As RDDimension In pRowDimensions.Values
                If Not lDimension.IsStructure Then Return eQueryType.Dynamic
            Next
            Return eQueryType.Static
        End Get
    End Property

    ''' <summary>Results are shown above the detail rows.</summary>
    Public ReadOnly Property Result_Position_Top() As Boolean
        Get
            Return pResultPositionTop
        End Get
    End Property

    ''' <summary>
    ''' The report layout needs at least one row dimension, exactly one structure on the columns
    ''' and a key figure structure.
    ''' </summary>
    Public ReadOnly Property IsQueryValidForFormatting() As Boolean
        Get
            Return CheckValidForFormatting("")
        End Get
    End Property

    Public Property UnivHierActive() As Boolean
        Get
            Return pUnivHierActive
        End Get
        Set(ByVal Value As Boolean)
            pUnivHierActive = Value
        End Set
    End Property

    ''' <summary>
    ''' The BW fields of the field catalogue. Setting it stores catalogue copies of the given
    ''' components (they belong to a block whose children are removed afterwards), one per field.
    ''' </summary>
    Public Property CatalogBWFields() As RDCellComponents
        Get
            Return pCatalogBWFields
        End Get
        Set(ByVal Value As RDCellComponents)
            pCatalogBWFields = New RDCellComponents
            If Value Is Nothing Then Exit Property
            ' Clone replaces the shared serialization document, which may be in use by a load.
            Dim lOldDocument As XmlDocument = RDReportCommon.SerializeXMLDocument
            Try
                Dim lKeys As New Hashtable
                For Each lComponent As RDCellComponent In Value.Values
                    Dim lKey As String = FieldKey(lComponent.CellContext)
                    If lComponent.CellContext IsNot Nothing AndAlso lComponent.CellContext.Presentation IsNot Nothing Then
                        lKey &= "|P:" & lComponent.CellContext.Presentation.Name
                    End If
                    If Not lKeys.ContainsKey(lKey) Then
                        lKeys.Add(lKey, Nothing)
                        Dim lCatalogField As RDCellComponent = RDReportCommon.cRDCellComponent(lComponent.Clone(False))
                        lCatalogField.IsCatalogField = True
                        lCatalogField.setCoordinates(0, 0)
                        pCatalogBWFields.Add(lCatalogField)
                    End If
                Next
            Catch ex As Exception
                Log.Debug.Exception(ex, "Generating catalog BW fields of query " & pQueryName)
            Finally
                RDReportCommon.SerializeXMLDocument = lOldDocument
            End Try
        End Set
    End Property

#End Region

#Region " Methods"

    ''' <summary>
    ''' Registers a dimension under its position: rows or columns by its axis, the free
    ''' characteristics while they are read. The first dimension with key figures becomes the
    ''' key figure dimension.
    ''' </summary>
    Public Sub addDimension(ByVal iDimension As RDDimension)
        If pReadingSlicers Then
            pSlicerDimensions.Add(iDimension.Posit, iDimension)
        ElseIf iDimension.Axis = BExAnalyzer.BExDimension.BExAxis.ROWS Then
            pRowDimensions.Add(iDimension.Posit, iDimension)
        Else
            pColDimensions.Add(iDimension.Posit, iDimension)
        End If
        If Not pReadingSlicers AndAlso iDimension.ContainsKeyfigure AndAlso pKeyFigDimension Is Nothing Then
            pKeyFigDimension = iDimension
        End If
    End Sub

    Private Function CheckValidForFormatting(ByRef eReason As String) As Boolean
        If pRowDimensions.Count = 0 OrElse pKeyFigDimension Is Nothing Then
            eReason = RDCommon.GetTextFromBW("717", "Query needs either characteristic or keyfigure structure.")
            Return False
        End If
        If pColDimensions.Count <> 1 OrElse Not CType(pColDimensions.GetByIndex(0), RDDimension).IsStructure Then
            eReason = RDCommon.GetTextFromBW("718", "Exactly 1 structure allowed on column axis. Remove other dimensions.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the catalogue field that stands for the same field of the data provider as the
    ''' given component (same kind, dimension, members and attribute), or Nothing.
    ''' </summary>
    Public Function ContainsBWField(ByVal iComponent As RDCellComponent) As RDCellComponent
        Dim lKey As String = FieldKey(iComponent.CellContext)
        For Each lField As RDCellComponent In pCatalogBWFields.Values
            If FieldKey(lField.CellContext) = lKey Then Return lField
        Next
        Return Nothing
    End Function

    Private Shared Function FieldKey(ByVal iContext As RDResultSetContext) As String
        If iContext Is Nothing Then Return ""
        Dim lKey As String = CInt(iContext.Type).ToString & "|" & iContext.IsDataCell.ToString & "|" & iContext.IsAttribute.ToString
        If iContext.RowDimension IsNot Nothing Then lKey &= "|R:" & iContext.RowDimension.InfoObject
        If iContext.MemberX IsNot Nothing Then lKey &= "|X:" & iContext.MemberX.Member
        If iContext.Attribute IsNot Nothing Then lKey &= "|A:" & iContext.Attribute.AttributeName
        For Each lMember As RDMember In iContext.Members
            lKey &= "|M:" & lMember.Member
        Next
        Return lKey
    End Function

    ''' <summary>
    ''' Removes the query from the query collection unless a section or a component of the report
    ''' still uses it. Sections and cell contexts of the queries behind it follow the new IDs.
    ''' </summary>
    Public Sub DeleteFromCollection()
        Try
            If RDReportCommon.getFromQueryCollection(pQueryID) IsNot Me Then Exit Sub

            Dim lBlocks As New Hashtable    ' RDBlock -> its RDQuery, for the queries behind this one
            If RDReportCommon.Report IsNot Nothing Then
                For Each lBlock As RDBlock In RDReportCommon.Report.Blocks.Values
                    Dim lQuery As RDQuery = lBlock.Query
                    If lQuery Is Me Then Exit Sub
                    If lQuery IsNot Nothing AndAlso lQuery.QueryID > pQueryID Then lBlocks.Add(lBlock, lQuery)
                Next
            End If
            Dim lContexts As New Hashtable  ' contexts that point behind this query
            For Each lElement As Object In RDReportCommon.Elements.Values
                If TypeOf lElement Is RDCellComponent Then
                    Dim lComponent As RDCellComponent = RDReportCommon.cRDCellComponent(lElement)
                    If lComponent.CellContext IsNot Nothing Then
                        If lComponent.CellContext.QueryID = pQueryID AndAlso Not lComponent.IsCatalogField Then Exit Sub
                        If lComponent.CellContext.QueryID > pQueryID AndAlso Not lContexts.ContainsKey(lComponent.CellContext) Then
                            lContexts.Add(lComponent.CellContext, Nothing)
                        End If
                    End If
                End If
            Next

            ' the catalogue copies of this query leave the element registry
            For Each lFields As RDCellComponents In New RDCellComponents() {pCatalogBWFields, pTextFields, pFilterElements, pVariableElements}
                If lFields IsNot Nothing Then
                    For Each lField As RDCellComponent In lFields.Values
                        If RDReportCommon.Elements.ContainsKey(lField.Guid) Then RDReportCommon.Elements_Remove(lField.Guid)
                    Next
                End If
            Next

            RDReportCommon.DeleteFromQueryCollection(pQueryID)

            For Each lEntry As DictionaryEntry In lBlocks
                CType(lEntry.Key, RDBlock).SetQueryID(CType(lEntry.Value, RDQuery).QueryID)
            Next
            For Each lContext As RDResultSetContext In lContexts.Keys
                lContext.QueryID -= 1
            Next
        Catch ex As Exception
            Log.Debug.Exception(ex, "Deleting query " & pQueryName & " from the query collection")
        End Try
    End Sub

#End Region

#Region " Field catalogue"

    Private ReadOnly Property DisplayName() As String
        Get
            If pQueryText Is Nothing OrElse pQueryText = "" Then Return pQueryName
            Return pQueryText & " [" & pQueryName & "]"
        End Get
    End Property

    Public ReadOnly Property ToolTip() As String
        Get
            Return DisplayName & ControlChars.NewLine & RDCommon.GetTextFromBW("062", "InfoProvider") & ": " & pInfoCube
        End Get
    End Property

    ''' <summary>Context menu of the query nodes in the field catalogue.</summary>
    Public ReadOnly Property ContextMenu() As PopupMenu
        Get
            Dim lMenu As New PopupMenu
            lMenu.ParentBarItem = New ParentBarItem("")
            ' Only a static data provider can be checked against a changed query definition.
            Dim lItem As New BarItem(RDCommon.GetTextFromBW("900", "Check Dataprovider ..."))
            lItem.Enabled = (QueryType = eQueryType.Static)
            AddHandler lItem.Click, AddressOf ContextMenuCheckDataprovider_Event
            lMenu.ParentBarItem.Items.Add(lItem)
            Return lMenu
        End Get
    End Property

    Private Sub ContextMenuCheckDataprovider_Event(ByVal sender As Object, ByVal e As EventArgs)
        RDReportCommon.Controller.UpdateStaticQueryFields(Me)
    End Sub

    Public ReadOnly Property TreeNodeForBWFields() As TreeNodeAdv
        Get
            Return CatalogNode(pCatalogBWFields)
        End Get
    End Property

    ''' <summary>The text elements of the report, bound to this query.</summary>
    Public ReadOnly Property TreeNodeForTextFields() As TreeNodeAdv
        Get
            ' built once the report's text elements exist
            If pTextFields Is Nothing OrElse pTextFields.Count = 0 Then
                pTextFields = New RDCellComponents
                Dim lOldDocument As XmlDocument = RDReportCommon.SerializeXMLDocument
                Try
                    For Each lTextElement As RDCellComponent In RDReportCommon.TextElements.Values
                        Dim lField As RDCellComponent = RDReportCommon.cRDCellComponent(lTextElement.Clone(False))
                        lField.IsCatalogField = True
                        lField.setCoordinates(0, 0)
                        pTextFields.Add(lField)
                    Next
                Catch ex As Exception
                    Log.Debug.Exception(ex, "Text elements of query " & pQueryName)
                Finally
                    RDReportCommon.SerializeXMLDocument = lOldDocument
                End Try
            End If
            Return CatalogNode(pTextFields)
        End Get
    End Property

    ''' <summary>One filter element per characteristic of the query (rows, columns, free).</summary>
    Public ReadOnly Property TreeNodeForFilterElements() As TreeNodeAdv
        Get
            If pFilterElements Is Nothing Then
                pFilterElements = New RDCellComponents
                For Each lDimensions As SortedList In New SortedList() {pRowDimensions, pColDimensions, pSlicerDimensions}
                    For Each lDimension As RDDimension In lDimensions.Values
                        If Not lDimension.IsStructure Then
                            Dim lField As New RDCellComponent(Nothing)
                            lField.CreateFilterElement(lDimension, New RDResultSetContext)
                            lField.IsCatalogField = True
                            pFilterElements.Add(lField)
                        End If
                    Next
                Next
            End If
            Return CatalogNode(pFilterElements)
        End Get
    End Property

    Public ReadOnly Property TreeNodeForVariableElements() As TreeNodeAdv
        Get
            If pVariableElements Is Nothing Then
                pVariableElements = New RDCellComponents
                For Each lVariable As RDCellComponent.ComponentVariable In pVariables
                    Dim lField As New RDCellComponent(Nothing)
                    lField.CreateVariableElement(lVariable, New RDResultSetContext)
                    lField.IsCatalogField = True
                    pVariableElements.Add(lField)
                Next
            End If
            Return CatalogNode(pVariableElements)
        End Get
    End Property

    ''' <summary>
    ''' A query node (Tag = this query) with one node per field (Tag = the catalogue component).
    ''' The fields are bound to the current QueryID.
    ''' </summary>
    Private Function CatalogNode(ByVal iFields As RDCellComponents) As TreeNodeAdv
        Dim lNode As New TreeNodeAdv(DisplayName)
        lNode.Tag = Me
        RDReportCommon.SetNodeImage(lNode, RDReportCommon.eImageNames.Query, 0, 0)
        For Each lField As RDCellComponent In iFields.Values
            If lField.CellContext IsNot Nothing Then lField.CellContext.QueryID = pQueryID
            lNode.Nodes.Add(CType(lField.GetTreenode.Clone(), TreeNodeAdv))
        Next
        lNode.Expanded = True
        Return lNode
    End Function

#End Region

#Region " Serialization"

    ''' <summary>
    ''' Appends a Query element to the QueryMetaData element of the report XML.
    ''' </summary>
    Public Sub GetSerializedNode(ByVal iParent As XmlElement)
        Dim lDocument As XmlDocument = iParent.OwnerDocument
        Dim lNode As XmlElement = lDocument.CreateElement("Query")
        iParent.AppendChild(lNode)

        AppendValue(lNode, "QueryID", pQueryID.ToString)
        AppendValue(lNode, "QueryName", pQueryName)
        AppendValue(lNode, "QueryText", pQueryText)
        AppendValue(lNode, "IsQueryView", pIsQueryView.ToString)
        AppendValue(lNode, "InfoCube", pInfoCube)
        AppendValue(lNode, "DataProvider", DataProvider)
        AppendValue(lNode, "ResultPositionTop", pResultPositionTop.ToString)
        AppendValue(lNode, "UnivHierActive", pUnivHierActive.ToString)

        Dim lDimensions As XmlElement = lDocument.CreateElement("Dimensions")
        lNode.AppendChild(lDimensions)
        For Each lDimension As RDDimension In pRowDimensions.Values
            lDimensions.AppendChild(lDocument.ImportNode(lDimension.GetSerializedNode, True))
        Next
        For Each lDimension As RDDimension In pColDimensions.Values
            lDimensions.AppendChild(lDocument.ImportNode(lDimension.GetSerializedNode, True))
        Next
        lDimensions = lDocument.CreateElement("SlicerDimensions")
        lNode.AppendChild(lDimensions)
        For Each lDimension As RDDimension In pSlicerDimensions.Values
            lDimensions.AppendChild(lDocument.ImportNode(lDimension.GetSerializedNode, True))
        Next

        Dim lVariables As XmlElement = lDocument.CreateElement("Variables")
        lNode.AppendChild(lVariables)
        For Each lVariable As RDCellComponent.ComponentVariable In pVariables
            Dim lVariableNode As XmlElement = lDocument.CreateElement("Variable")
            lVariableNode.SetAttribute("TechName", lVariable.TechName)
            lVariableNode.SetAttribute("Text", lVariable.Text)
            lVariableNode.SetAttribute("Type", lVariable.Type.ToString)
            lVariableNode.SetAttribute("isStateVariable", lVariable.isStateVariable.ToString)
            lVariables.AppendChild(lVariableNode)
        Next
    End Sub

    Private Shared Sub AppendValue(ByVal iNode As XmlElement, ByVal iName As String, ByVal iValue As String)
        Dim lChild As XmlElement = iNode.OwnerDocument.CreateElement(iName)
        lChild.InnerText = iValue
        iNode.AppendChild(lChild)
    End Sub

    ''' <summary>
    ''' Reads a Query element written by GetSerializedNode and adds the query to the query
    ''' collection, so that the report's sections and fields can find it by its ID.
    ''' </summary>
    Public Sub Deserialize(ByVal iNode As XmlNode)
        Try
            pQueryName = iNode.SelectSingleNode("QueryName").InnerText
            pQueryText = iNode.SelectSingleNode("QueryText").InnerText
            pIsQueryView = CBool(iNode.SelectSingleNode("IsQueryView").InnerText)
            pInfoCube = iNode.SelectSingleNode("InfoCube").InnerText
            pDataProvider = iNode.SelectSingleNode("DataProvider").InnerText
            pResultPositionTop = CBool(iNode.SelectSingleNode("ResultPositionTop").InnerText)
            pUnivHierActive = CBool(iNode.SelectSingleNode("UnivHierActive").InnerText)

            RDReportCommon.addToQueryCollection(Me)
            Log.Debug.Assert(CStr(pQueryID) = iNode.SelectSingleNode("QueryID").InnerText, _
                             "Query ID changed on load: " & pQueryName, "")

            ' each dimension registers itself through addDimension
            Dim lDimension As RDDimension
            For Each lDimensionNode As XmlElement In iNode.SelectNodes("Dimensions/Dimension")
                lDimension = New RDDimension(lDimensionNode, Me)
            Next
            pReadingSlicers = True
            Try
                For Each lDimensionNode As XmlElement In iNode.SelectNodes("SlicerDimensions/Dimension")
                    lDimension = New RDDimension(lDimensionNode, Me)
                Next
            Finally
                pReadingSlicers = False
            End Try

            For Each lVariableNode As XmlElement In iNode.SelectNodes("Variables/Variable")
                pVariables.Add(NewVariable(lVariableNode.GetAttribute("TechName"), lVariableNode.GetAttribute("Text"), _
                                           lVariableNode.GetAttribute("Type"), lVariableNode.GetAttribute("isStateVariable")))
            Next
        Catch ex As Exception
            Log.Debug.Exception(ex, "Deserialize Query " & pQueryName)
        End Try
    End Sub

#End Region

End Class
