Option Explicit On

Imports System.Xml
Imports System.Collections.Generic '#1668186
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl

''' <summary>
''' The Report Common class contains classes and procedures that are used by all different 
''' views and controls of the BEx Web Report Designer. It is a central instance for different
''' objects within the Web Report Designer.
''' </summary>
''' <remarks></remarks>
Public Class RDReportCommon
#Region "Declarations"
    ''' <summary>
    ''' Versions are stored as whole numbers, 100 for 1.0 and 200 for 2.0.
    ''' </summary>
    Public Enum RIVersion
        V1_0 = 100
        V2_0 = 200
    End Enum

    Public Enum InsertDirection
        Left = 0
        Right = 1
        Above = 2
        Below = 3
    End Enum

    Public Structure RDCommandParams
        Public UndoParams As SortedList
        Public RedoParams As SortedList
    End Structure

    ' keeps the version of the loaded report 
    Private Shared pVersion As Integer

    ' keeps the reference to the current report object
    Private Shared pReport As RDReport

    ' used to store a collection of all elements available in the report
    Private Shared pElements As New Hashtable

    ' keep instance of the reports XML document
    Private Shared pXMLDoc As New XmlDocument

    Private Shared pSerXMLDoc As New XmlDocument

    'Central Collection of all Custom Texts/Report Texts/Text Elements/InfoField Elements/Filter Elements
    '#1406754  Report Text is changed automatically
    Private Shared pCustomFields As New RDCellComponents
    Private Shared pReportTexts As New RDCellComponents
    Private Shared pTextElements As New RDCellComponents
    Private Shared pReportFields As New RDCellComponents

    '#1730514: Do not use Sortedlist with customized "binary compare" here
    Private Shared pQueries As New SortedList

    ' indication whether a flat list needs to be generated
    Private Shared pFlatlist As Boolean

#Region "Formats"

    Private Shared pFormats As New RDFormats

    ''' <summary>
    ''' Fixed at 96 dpi and read-only. Nothing in this class changes it.
    ''' </summary>
    Private Shared pScreenResolution As Integer = 96
 
    Private Shared pHeadCellStyle As RDCellStyle
    Private Shared pDetailCellStyle As RDCellStyle
    Private Shared pFootCellStyle As RDCellStyle

    Private Shared pHeadTextStyle As RDTextStyle
    Private Shared pDetailTextStyle As RDTextStyle
    Private Shared pFootTextStyle As RDTextStyle
#End Region
    '#Formats End#


    ' reference to the pageheader
    Private Shared pPageheader As RDRowpattern

    ' reference to the pagefooter
    Private Shared pPageFooter As RDRowpattern

    Private Shared pWindowHandle As IWin32Window

    ' keep a reference to the object dragged through drag/drop
    Private Shared pDragObject As IRD_DragableObject

    ' keeps the source of the current drag and drop operation
    Private Shared pDragSource As eDragSource = eDragSource.Grid

    ' keeps the indentations for group levels during drop down
    Private Shared pGrouplevelIndent As Integer

    Private Shared pController As RDController

    ' User selected theme
    Private Shared pUserSelectedTheme As BExTheme

    '#1590225 drilldown origin
    Private Shared pStdWebTemplate As String
#End Region

#Region "EVENTS"

    Public Shared Event ElementChanged(ByVal RedrawNecessary As RDCommon.RedrawMode, ByVal iElement As IRD_Element, ByVal iCommand As RDCommandObject)
    Public Shared Event CellSelected()
    Public Shared Event UndoStackChanged()
    Public Shared Event CurrentOperationChanged(ByVal iStatusText As String, ByVal ImageIndex As Integer)
    Public Shared Event startProcessing()
    Public Shared Event stopProcessing()
    Public Shared Event HeadersCreated()
    Public Shared Event ClearSelection()
    Public Shared Event ReportCreated(ByVal iReport As RDReport)
    Public Shared Event ComponentInserted(ByVal iCell As RDCell)
    Public Shared Event SaveAsReusableElement(ByVal iElement As RDbElement)
    Public Shared Event OpenReusableElement(ByVal iElement As RDbElement)

    Public Shared Event TraceStep(ByVal iMessageClass As RDCommon.eMessageClass, ByVal iLevel As Integer, ByVal iMessage As String)

#End Region

#Region "I18n"
    'Report Designer is same form in the same window for all locales
    Public Shared ReadOnly Property BExRD() As String
        Get
            Return RDCommon.GetTextFromBW("001", "BEx Report Designer", "", "", "", "")
        End Get
    End Property


#End Region


#Region "Configuration Properties"
    '#1590225
    Public Shared Property StdWebTemplate() As String
        Get
            Return pStdWebTemplate
        End Get
        Set(ByVal Value As String)
            pStdWebTemplate = Value
        End Set
    End Property

    'keeps the reference to the current report object 
    Public Shared Property Report() As RDReport
        Get
            Return pReport
        End Get
        Set(ByVal value As RDReport)
            pReport = value
        End Set
    End Property

    'Kepps a reference to the current report controller
    Public Shared Property Controller() As RDController
        Get
            Return pController
        End Get
        Set(ByVal Value As RDController)

            pController = Value

        End Set
    End Property

    'Adds a query dictionary element to the Query Collection
    Public Shared Sub addToQueryCollection(ByVal iQuery As RDQuery)
        ' Query IDs are 1-based and contiguous: a new query is keyed Count + 1 and its QueryID is
        ' set to the new Count, so key and QueryID always match. Example: with 2 queries, the next
        ' one gets key 3 and QueryID 3. DeleteFromQueryCollection renumbers to keep the keys
        ' gapless, and this Add relies on that.
        pQueries.Add(pQueries.Count + 1, iQuery)
        iQuery.QueryID = pQueries.Count
    End Sub

    'Returns a query dictionary element for a given Query ID
    Public Shared Function getFromQueryCollection(ByVal iKey As Integer) As RDQuery
        Return DirectCast(pQueries(iKey), RDQuery)
    End Function

    'Deletes a Query Dictionary Element form the Query Collection for a given Query ID.
    'The Element with thetnext higher Key will now assume the Key of the deleted element, if any higher element
    'was available.
    Public Shared Sub DeleteFromQueryCollection(ByVal iQueryID As Integer)

        pQueries.Remove(iQueryID)


        ' Runs from the first key above the deleted one up to the old highest key, because Count
        ' has already dropped by one. Example: keys 1 to 4, delete 2, Count is 3, so x goes 3 to
        ' 4. Query 3 becomes 2 and query 4 becomes 3. Each query is added under x - 1 before x is
        ' removed; that key is free because it was just deleted or just vacated. When the deleted
        ' key was the highest, the range is empty and nothing is renumbered. iQueryID is expected
        ' to be an existing key.
        For x As Integer = iQueryID + 1 To pQueries.Count + 1
            'Sync the Query-ID
            Dim iRDQuery As RDQuery = getFromQueryCollection(x)
            iRDQuery.QueryID = x - 1
            pQueries.Add(x - 1, iRDQuery)
            pQueries.Remove(x)
        Next x

    End Sub

    ' keeps a reference to the draggable object used in Drag and Drop situations
    Public Shared Property DragObject() As IRD_DragableObject
        Get
            Return pDragObject
        End Get
        Set(ByVal value As IRD_DragableObject)
            pDragObject = value
        End Set
    End Property

    'PageHeader, around in time report still has both page header and page footer, right now we only use 'page header' for both 
    Public Shared Property PageHeader() As RDRowpattern
        Get
            Return pPageheader
        End Get
        Set(ByVal Value As RDRowpattern)
            pPageheader = Value
        End Set
    End Property

    'PageFoot
    Public Shared Property PageFooter() As RDRowpattern
        Get
            Return pPageFooter
        End Get
        Set(ByVal Value As RDRowpattern)
            pPageFooter = Value
        End Set
    End Property

#Region "Default Styles"

    Public Shared Property DefaultHeadCellStyle() As RDCellStyle
        Get 
            Return pHeadCellStyle
        End Get
        Set(ByVal value As RDCellStyle)
            pHeadCellStyle = value
        End Set
    End Property
    Public Shared Property DefaultFootCellStyle() As RDCellStyle
        Get 
            Return pFootCellStyle
        End Get
        Set(ByVal value As RDCellStyle)
            pFootCellStyle = value
        End Set
    End Property
    Public Shared Property DefaultDetailCellStyle() As RDCellStyle
        Get 
            Return pDetailCellStyle
        End Get
        Set(ByVal value As RDCellStyle)
            pDetailCellStyle = value
        End Set
    End Property


    Public Shared Property DefaultHeadTextStyle() As RDTextStyle
        Get 
            Return pHeadTextStyle
        End Get
        Set(ByVal value As RDTextStyle)
            pHeadTextStyle = value
        End Set
    End Property

    Public Shared Property DefaultFootTextStyle() As RDTextStyle
        Get 
            Return pFootTextStyle
        End Get
        Set(ByVal value As RDTextStyle)
            pFootTextStyle = value
        End Set
    End Property

    Public Shared Property DefaultDetailTextStyle() As RDTextStyle
        Get 
            Return pDetailTextStyle
        End Get
        Set(ByVal value As RDTextStyle)
            pDetailTextStyle = value
        End Set
    End Property

    ''' <summary>
    ''' True while any of the six default styles is missing. ClearCommon sets all six back to
    ''' Nothing.
    ''' </summary>
    Public Shared ReadOnly Property StylesNotInitialized() As Boolean
        Get
            If pHeadCellStyle Is Nothing Then Return True
            If pHeadTextStyle Is Nothing Then Return True
            If pFootCellStyle Is Nothing Then Return True
            If pFootTextStyle Is Nothing Then Return True
            If pDetailCellStyle Is Nothing Then Return True
            If pDetailTextStyle Is Nothing Then Return True
            Return False
        End Get
    End Property

#End Region

    'TRUE if the Query contains Hierarchies that are defined as Variables
    Public Shared Property UnivHierActive(ByVal iQueryID As Integer) As Boolean
        Get
            Return DirectCast(RDReportCommon.pQueries(iQueryID), RDQuery).UnivHierActive
        End Get
        Set(ByVal iValue As Boolean)
            DirectCast(RDReportCommon.pQueries(iQueryID), RDQuery).UnivHierActive = iValue
        End Set
    End Property

    'List of dimensions that have been displayed in the filter area (for Versions <=  1.5)
    Friend Shared ReadOnly Property SlicerDimensions(ByVal iQueryID As Integer) As SortedList
        Get
            Return DirectCast(RDReportCommon.pQueries(iQueryID), RDQuery).SlicerDimensions
        End Get
    End Property

    'list of dimensions that have been displayed in the row header area
    Friend Shared ReadOnly Property RowDimensions(ByVal iQueryID As Integer) As SortedList
        Get
            Return DirectCast(RDReportCommon.pQueries(iQueryID), RDQuery).RowDimensions
        End Get
    End Property

    'list of dimensions that have been displayed in the column header area
    Friend Shared ReadOnly Property ColDimensions(ByVal iQuerID As Integer) As SortedList
        Get
            Return DirectCast(RDReportCommon.pQueries(iQuerID), RDQuery).ColDimensions
        End Get
    End Property

    'Reference to the keyfigures dimension
    Friend Shared Property KeyFigDimension(ByVal iQuerID As Integer) As RDDimension
        Get
            Return DirectCast(RDReportCommon.pQueries(iQuerID), RDQuery).KeyFigDimension
        End Get
        Set(ByVal iValue As RDDimension)
            DirectCast(RDReportCommon.pQueries(iQuerID), RDQuery).KeyFigDimension = iValue
        End Set
    End Property

    ' Indicates if the Report is set to show a flat list instead of pivot
    Public Shared Property Flatlist() As Boolean
        Get
            Return pFlatlist
        End Get
        Set(ByVal value As Boolean)
            pFlatlist = value
        End Set
    End Property

    'Returns a collection of all Cells in the Text Area
    Public Shared ReadOnly Property TextElements() As RDCellComponents
        Get
            Return pTextElements
        End Get
    End Property

    'Add a text element
    Public Shared Sub TextElements_Add(ByVal lValue As IRD_Element)
        pTextElements.Add(lValue)
    End Sub

    ' Returns a collection of all common component in the report
    Public Shared ReadOnly Property CommonComponents() As RDCellComponents
        Get
            Return pCustomFields
        End Get
    End Property

    ' interface to central store  
    Public Shared Sub CommonComponents_Add(ByVal lKey As Object, ByVal lValue As Object)
        pCustomFields.Add(lKey, lValue)
    End Sub

    ''' <summary>
    ''' The key is expected to be present. The assert reports it before Remove runs.
    ''' </summary>
    Public Shared Sub CommonComponents_Remove(ByVal lKey As Object)
        Log.Debug.Assert((pCustomFields.ContainsKey(lKey)), "Key not in the list!", "")
        pCustomFields.Remove(lKey)
    End Sub

    ' Returns a collection of all Elements that are reportTexts
    Public Shared ReadOnly Property ReportTexts() As RDCellComponents
        Get
            Return pReportTexts
        End Get
    End Property

    Public Shared ReadOnly Property MaxReportTextKey() As Integer
        Get
            If pReportTexts.Count > 0 Then
                ' Takes the entry at the last index, which is the last one in the collection's
                ' sort order. Returns 0 when there are no report texts.
                Return CInt(cRDCellComponent(pReportTexts.GetByIndex(pReportTexts.Count - 1)).LangTextLocal.Key)
            Else
                Return 0
            End If
        End Get
    End Property

    ' Returns a collection of all report fields
    Public Shared ReadOnly Property ReportFields() As RDCellComponents
        Get
            Return pReportFields
        End Get
    End Property

#Region "XML PROPERTIES"

    ' return the reports XML document
    Public Shared Property RIXMLDocument() As XmlDocument
        Get
            Return pXMLDoc
        End Get
        Set(ByVal value As XmlDocument)
            pXMLDoc = value
        End Set
    End Property

    ' Returns the XML Document used at the serialization phase
    Public Shared Property SerializeXMLDocument() As XmlDocument
        Get
            Return pSerXMLDoc
        End Get
        Set(ByVal value As XmlDocument)
            pSerXMLDoc = value
        End Set
    End Property

#End Region

    'Returns Collection of all Report Elements in the Report
    Public Shared ReadOnly Property Elements() As Hashtable
        Get
            Return pElements
        End Get
    End Property

    ' Add a report element    
    Public Shared Sub Elements_Add(ByVal lKey As Object, ByVal lValue As Object)

        '#1340650, just in case funny exception, giving contextual info
        Log.Push(Log.Level.MethodParameter, "Element Add: " & lKey.ToString, Nothing)
        ' Element keys are expected to be 25-character strings. A duplicate key makes
        ' Hashtable.Add throw. The Log.Push above puts the key into the log before that can
        ' happen.
        Log.Debug.Assert((TypeOf lKey Is String), "Key should be string", "")
        Log.Debug.Assert((CStr(lKey).Length = 25), "Key length should be 25", "")
        Log.Debug.Assert(Not (Elements.ContainsKey(lKey)), "Key already there?", "")
        Elements.Add(lKey, lValue)

    End Sub

    Public Shared Sub Elements_Remove(ByVal lKey As Object)
        Log.Debug.Assert((Elements.ContainsKey(lKey)), "Key not in the list!", "")
        Elements.Remove(lKey)
    End Sub

    ' Returns Serialized Nodes of all queries in the report
    Public Shared ReadOnly Property GetSerializedNode() As System.Xml.XmlElement
        Get
            Dim xmlnode As System.Xml.XmlElement
            Dim Query As RDQuery
            xmlnode = SerializeXMLDocument.CreateElement("QueryMetaData")

            ' Queries are serialized in ascending ID order. Each query appends its own child nodes
            ' to xmlnode. The element is created in SerializeXMLDocument but is not attached to
            ' it.
            For Each Query In QueryCollection.Values
                Query.GetSerializedNode(xmlnode)
            Next

            Return xmlnode
        End Get
    End Property

#Region "Drag and Drop"
    ''' <summary>Image indexes of the report-structure nodes of blocks (see RDfMain.3 and RDSection).</summary>
    Public Enum eImageNames
        Query = 461
        PageHeader = 466
        PageFooter = 465
        StaticSection = 458
    End Enum

    Public Enum eDragSource
        Grid = 1
        GroupLevelTree = 2
        FieldTree = 3
        FormatTree = 4
    End Enum

    'Keeps reference to the current drag source
    Public Shared Property DragSource() As eDragSource
        Get
            Return pDragSource
        End Get
        Set(ByVal value As eDragSource)
            pDragSource = value
        End Set
    End Property

#End Region

#Region "PROPERTIES"

    ' Returns a collection of all Queries that are in the report
    Public Shared ReadOnly Property QueryCollection() As SortedList
        Get
            Return pQueries
        End Get
    End Property

    'determines how much the indentation of group levels changes from level to level
    Public Shared Property GroupLevelIndent() As Integer
        Get
            Return pGrouplevelIndent
        End Get
        Set(ByVal value As Integer)
            pGrouplevelIndent = value
        End Set
    End Property

    ' Returns a the currently selected theme.
    Public Shared Property userSelectedTheme() As BExTheme
        Get
            ' The default theme is resolved lazily. If it is unavailable, the warning is shown and
            ' Nothing is returned, and this repeats on every read until a theme is set.
            If pUserSelectedTheme Is Nothing Then
                Log.Trace.Assert(BExThemes.DefaultTheme IsNot Nothing, "Default Theme not set")
                If BExThemes.Theme(BExThemes.DefaultTheme) IsNot Nothing Then
                    pUserSelectedTheme = BExThemes.Theme(BExThemes.DefaultTheme)
                Else
                    Message.Warning("Default Theme not available", "Activate Default Theme: " & BExThemes.DefaultTheme & vbNewLine & "See note 1071338")
                End If
            End If
            Return pUserSelectedTheme
        End Get
        Set(ByVal value As BExTheme)
            pUserSelectedTheme = value
        End Set
    End Property

#End Region


    '###############
    '#Framework Formats 

    ' RD02 - 
    ' Prpoerty pointing to the formats class
    Public Shared ReadOnly Property RDFormats() As RDFormats
        Get
            Return pFormats
        End Get
    End Property


    Public Shared ReadOnly Property ScreenResolution() As Integer
        Get
            Return pScreenResolution
        End Get
    End Property

    Public Shared ReadOnly Property UseMergedFormating() As Boolean
        Get
            ' Always False.
            Return False
        End Get
    End Property

    Public Shared ReadOnly Property UseExcelLikeNumbering() As Boolean
        Get
            ' Always False.
            Return False
        End Get
    End Property

    Public Shared Property Version() As Integer
        Get
            Return pVersion
        End Get
        Set(ByVal Value As Integer)
            pVersion = Value
        End Set
    End Property


    Public Sub New()
    End Sub

#End Region

#Region "Eventing"

    Public Shared Sub OnElementChanged(ByVal iRedrawNeccessary As RDCommon.RedrawMode, Optional ByVal iElement As IRD_Element = Nothing, Optional ByVal iCommand As RDCommandObject = Nothing)
        RDUndoFrameWork.AddCommand(iCommand)
        If RDCommon.SuppressEvents = True Then
            Exit Sub 'avoid that recursive calls to the same event handlers get executed 
        End If

        ' Controller must already be set. Its RDControl is read here before the Report check, even
        ' when no report is loaded.
        If Controller.RDControl.Disposing Then
            Exit Sub
        End If

        ' Detects re-entrant calls. The counter is above zero only while an earlier call is still
        ' running. Every exit path below must decrement it again, or every later call reports a
        ' failure.
        If mSecurityCounterForEvents > 0 Then
            Log.Debug.Fail("SecurityCounter in Eventing", "")
        End If

        mSecurityCounterForEvents = mSecurityCounterForEvents + 1

        ' Without a report, only a Formats redraw is supported. In unit test mode the formats are
        ' updated synchronously. Otherwise the thread controller is flagged to do it.
        If Report Is Nothing Then
            If (iRedrawNeccessary = RDCommon.RedrawMode.Formats) Then
                If (Log.Trace.UnitTestsMode) Then
                    Controller.RDControl.UpdateFormats()
                Else
                    RDThreadController.Instance.GoOnFormats = True
                End If
            Else
                Log.Debug.Fail("not supported in other cases: " & iRedrawNeccessary.ToString, "")
            End If
            mSecurityCounterForEvents = mSecurityCounterForEvents - 1
            Exit Sub
        End If

        ' RedrawMode is tested as bit flags. None and anything carrying OnlySelectionChanged leave
        ' the report unmodified and the clipboard intact. A Grid redraw resets the clipboard
        ' unless PasteEventDoNotClearClipboard is also set; this happens before the views and
        ' commands are updated, so Paste shows the emptied clipboard.
        If (iRedrawNeccessary <> RDCommon.RedrawMode.None) AndAlso Not ((iRedrawNeccessary And RDCommon.RedrawMode.OnlySelectionChanged) = RDCommon.RedrawMode.OnlySelectionChanged) Then
            If (iRedrawNeccessary And RDCommon.RedrawMode.Grid) = RDCommon.RedrawMode.Grid And Not ((iRedrawNeccessary And RDCommon.RedrawMode.PasteEventDoNotClearClipboard) = RDCommon.RedrawMode.PasteEventDoNotClearClipboard) Then 'Allow CrossCopy #1308340
                RDClipBoard.Reset()
            End If
            Report.IsModified = True
        End If

        'this is a high frequency event, therefor don't remove the handler in Dispose 
        'but use default access to it ()
        RaiseEvent ElementChanged(iRedrawNeccessary, iElement, iCommand)

        mSecurityCounterForEvents = mSecurityCounterForEvents - 1
    End Sub

    Public Shared Sub OnUndoStackChanged()
        RaiseEvent UndoStackChanged()
    End Sub

    'Eventing for Trace Messages against the WebreportDesigner 
    Public Shared Sub OnCurrentOperationChanged(ByVal iString As String, Optional ByVal iImageindex As Integer = -1)
        Log.Push(Log.Level.MethodParameter, "Current Operation changed Operation: " & iString, Nothing)

        RaiseEvent CurrentOperationChanged(iString, iImageindex)
    End Sub

    'Eventing for displaying the process in process dialog while external activities are running
    Public Shared Sub OnStartProcessing()
        RaiseEvent startProcessing()
    End Sub

    Public Shared Sub OnStopProcessing()
        RaiseEvent stopProcessing()
    End Sub

    Public Shared Sub OnHeaderCreated()
        RaiseEvent HeadersCreated()
    End Sub

    Public Shared Sub OnClearSelection()
        RaiseEvent ClearSelection()
    End Sub

    Public Shared Sub OnComponentInserted(ByVal iCell As RDCell)
        RaiseEvent ComponentInserted(iCell)
    End Sub
    Public Shared Sub OnReportCreated(ByVal ireport As RDReport)
        RaiseEvent ReportCreated(ireport)

    End Sub
    Public Shared Sub OnSaveAsReusableElement(ByVal iElement As RDbElement)
        RaiseEvent SaveAsReusableElement(iElement)
    End Sub
    Public Shared Sub OnOpenReusableElement(ByVal iElement As RDbElement)
        RaiseEvent OpenReusableElement(iElement)
    End Sub
#End Region

    ' clears all variables that keep a connection to the report
    Public Shared Sub ClearCommon()

        ' Most collections are replaced with new instances rather than cleared, so references
        ' obtained before this call keep the old contents. The controller, theme, drag source,
        ' template and image cache are not reset here.
        pReport = Nothing
        pQueries = New SortedList

        pXMLDoc = New XmlDocument
        pSerXMLDoc = New XmlDocument

        ' #Formats  RD02 - 
        RDFormats.Clear()

        pElements = New Hashtable

        pHeadCellStyle = Nothing

        pFootCellStyle = Nothing

        pDetailCellStyle = Nothing

        pHeadTextStyle = Nothing

        pFootTextStyle = Nothing

        pDetailTextStyle = Nothing


        pPageFooter = Nothing
        pPageheader = Nothing

        pCustomFields = New RDCellComponents
        pReportTexts = New RDCellComponents
        pReportFields = New RDCellComponents
        pTextElements = New RDCellComponents

        pFlatlist = False

        pWindowHandle = Nothing
        pDragObject = Nothing

        pGrouplevelIndent = 0

        pVersion = 0
        'must reset the catalog cache! if not, RD does not work correctly w/o restart
        RDControl.pCatalogCellCache = New Hashtable
        ' The commands of the previous report cannot be undone in the next one.
        RDUndoFrameWork.Clear()

    End Sub

    ' Procedure to deserialize query elements 
    Public Shared Sub Deserialize(ByVal iNode As System.Xml.XmlElement)
        Dim xmlnodelist As XmlNodeList
        Dim xmlnode As XmlNode

        xmlnodelist = iNode.SelectNodes("Query")

        'process the BW Fields in each query
        For Each xmlnode In xmlnodelist
            'create the elements on the blocks according to the dimensions (except for filter dimension) expander etc    
            Dim LQuery As New RDQuery
            LQuery.Deserialize(xmlnode)
            'The conditional formula references might not been mapped, but they are already mapped in BLockColl 
            CreateBlockAndGenerateCatalogBWFieldsAndFilterElementsForQuery(LQuery, False)
        Next xmlnode
    End Sub


    ''' <summary>
    ''' CreateBlockAndGenerateCatalogBWFieldsAndFilterElementsForQuery #1366978 - composite method
    ''' 1. create and draw a Block representing the iQuery 2. add ElementExpander  to the RowDims 3. after first drawing of iQuery gives you the possible bwfields back, only does it when forced
    '''4. add FilterElement to possible BwFields in the iQuery
    ''' </summary>
    ''' <param name="iQuery">the query</param>
    ''' <param name="iKeepBlockInCollections">keep the block and its children in the collections, default= false </param>
    ''' <returns>the created Block</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateBlockAndGenerateCatalogBWFieldsAndFilterElementsForQuery(ByVal iQuery As RDQuery, ByVal iKeepBlockInCollections As Boolean) As RDBlock
        ' Restores the previous value rather than False, so a caller that had already
        ' suppressed events keeps them suppressed.
        Dim iOld As Boolean = RDCommon.SuppressEvents
        Try
            Dim LBlock As New RDBlock("dynamic")
            ' Suppressing events stops ElementChanged from firing for every element the temporary
            ' block creates.
            RDCommon.SuppressEvents = True

            ' contrary to  ct_VariablePopulated this Block is not inserted in gridControl and
            ' must be drawn manually 

            ' Create Block, Create Element, Populate Element
            LBlock.CreateFromQuery(iQuery)

            ' this call leads to an execution of _Scroll Event Handler !! 
            ' must draw to find the BW Fields which are not contained in the attached bw query
            LBlock.setCoordinates(1, 1)
            'picks up what you have filled 
            iQuery.CatalogBWFields = LBlock.GetBWFields

            ' Unless asked to keep it, the block's children, format and registration are removed.
            ' The caller keeps only the CatalogBWFields now stored on the query. Elements_Remove
            ' asserts the block's Guid was registered while it was being built.
            If iKeepBlockInCollections = False Then
                LBlock.Delete_Children()
                LBlock.OwnFormat = Nothing
                RDReportCommon.Elements_Remove(LBlock.Guid)
            End If
            RDCommon.SuppressEvents = iOld
            Return LBlock
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
            RDCommon.SuppressEvents = iOld
            ' Any exception yields Nothing instead of a block.
            Return Nothing
        End Try
    End Function

    ' returns the dimension for a given infoobject by looking through row and columndimensions on all QueryObjects
    Public Shared Function GetDimensionByName(ByVal iInfoObj As String, ByVal iQueryID As Integer) As RDDimension
        Dim LDimension As RDDimension

        ' Rows are searched before columns, and the key figure dimension last, so the first
        ' matching dimension wins. The query's KeyFigDimension must be set.
        For Each LDimension In DirectCast(pQueries(iQueryID), RDQuery).RowDimensions.Values
            If LDimension.InfoObject = iInfoObj Then
                Return LDimension
            End If
        Next

        For Each LDimension In DirectCast(pQueries(iQueryID), RDQuery).ColDimensions.Values
            If LDimension.InfoObject = iInfoObj Then
                Return LDimension
            End If
        Next

        If DirectCast(pQueries(iQueryID), RDQuery).KeyFigDimension.InfoObject = iInfoObj Then
            Return DirectCast(pQueries(iQueryID), RDQuery).KeyFigDimension
        End If

        Return Nothing
    End Function

#Region "castings "

    Public Shared Function cRDQuery(ByVal iObject As Object) As RDQuery
        Return DirectCast(iObject, RDQuery)
    End Function

    Public Shared Function cRDBlock(ByVal iObject As Object) As RDBlock
        Return DirectCast(iObject, RDBlock)
    End Function

    Public Shared Function cRDGroup(ByVal iObject As Object) As RDGroup
        Return DirectCast(iObject, RDGroup)
    End Function

    Public Shared Function cRDSection(ByVal iObject As Object) As RDSection
        Return DirectCast(iObject, RDSection)
    End Function

    Public Shared Function cRDRowPattern(ByVal iObject As Object) As RDRowpattern
        Return DirectCast(iObject, RDRowpattern)
    End Function

    Public Shared Function cRDRow(ByVal iObject As Object) As RDRow
        Return DirectCast(iObject, RDRow)
    End Function

    Public Shared Function cRDColumn(ByVal iObject As Object) As RDColumn
        Return DirectCast(iObject, RDColumn)
    End Function

    Public Shared Function cRDCell(ByVal iObject As Object) As RDCell
        Return DirectCast(iObject, RDCell)
    End Function

    Public Shared Function cRDCellComponent(ByVal iObject As Object) As RDCellComponent
        Return DirectCast(iObject, RDCellComponent)
    End Function


    Public Shared Function cRDbFormat(ByVal iObject As Object) As RDbFormat
        Return DirectCast(iObject, RDbFormat)
    End Function
    Public Shared Function cRDCellStyle(ByVal iObject As Object) As RDCellStyle
        Return DirectCast(iObject, RDCellStyle)
    End Function

    Public Shared Function cRDTextStyle(ByVal iObject As Object) As RDTextStyle
        Return DirectCast(iObject, RDTextStyle)
    End Function

    Public Shared Function cRDFormat(ByVal iObject As Object) As RDFormat
        Return DirectCast(iObject, RDFormat)
    End Function
    Public Shared Function cRDSelection(ByVal iObject As Object) As RDSelection
        Return DirectCast(iObject, RDSelection)
    End Function
    Public Shared Function cRDRange(ByVal iObject As Object) As RDRange
        Return DirectCast(iObject, RDRange)
    End Function

    Public Shared Function cRDbElement(ByVal iObject As Object) As RDbElement
        Return DirectCast(iObject, RDbElement)
    End Function

    Public Shared Function cRDPresentation(ByVal iObject As Object) As RDPresentation
        Return DirectCast(iObject, RDPresentation)
    End Function

#End Region
#Region "Color Handling"
    ''' <summary>
    ''' Named colors come back as their name instead of a hex value.
    ''' </summary>
    Public Shared Function ColorToHTML(ByVal iColor As System.Drawing.Color) As String
        Return System.Drawing.ColorTranslator.ToHtml(iColor)
    End Function

    Public Shared Function ColorFromHTML(ByVal iString As String) As System.Drawing.Color
        ' Accepts "#RRGGBB" and color names.
        Return System.Drawing.ColorTranslator.FromHtml(iString)
    End Function

    ' procedure to manage the mouse cursor to visualise system busy
    Public Shared Sub SetMouseCursor(ByVal iBusy As Boolean)
        If iBusy Then
            Cursor.Current = Cursors.WaitCursor
        Else
            Cursor.Current = Cursors.Default
        End If
    End Sub

    ' procedure to control the node image in a TreeListNode
    Public Shared Sub SetNodeImage(ByVal iNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv, ByVal iImgIndex As Integer _
                                   , Optional ByVal iOpenImg As Integer = 0, Optional ByVal iClosedImg As Integer = 0)
        iNode.NoChildrenImgIndex = iImgIndex
        ' 0 means "use iImgIndex". Image index 0 therefore cannot be chosen for the open or closed
        ' state when iImgIndex is something else.
        If iOpenImg = 0 Then
            iOpenImg = iImgIndex
        End If
        iNode.OpenImgIndex = iOpenImg
        If iClosedImg = 0 Then
            iClosedImg = iImgIndex
        End If
        iNode.ClosedImgIndex = iClosedImg
    End Sub

#End Region

#Region "XML Functions"
    Public Shared Function CreateXmlNode(ByVal iName As String, Optional ByVal iValue As String = "") As XmlElement

        Dim XMlElement As XmlElement
        ' The element belongs to pSerXMLDoc and is not appended anywhere. Another document must
        ' import it before use.
        XMlElement = pSerXMLDoc.CreateElement(iName)
        ' An empty value leaves the element without any text node.
        If iValue <> "" Then
            XMlElement.InnerText = iValue
        End If
        Return XMlElement
    End Function

    Public Shared Function CreateXmlAttribute(ByVal iName As String, Optional ByVal iValue As String = "") As XmlAttribute
        Dim XMlAttribute As XmlAttribute
        XMlAttribute = pSerXMLDoc.CreateAttribute(iName)
        If iValue <> "" Then
            XMlAttribute.Value = iValue
        End If
        Return XMlAttribute

    End Function
#End Region

    Public Shared Sub UpdateReportTexts()
        ' Cleared in place rather than replaced, so holders of the ReportTexts reference see the
        ' rebuilt contents. Only the first component found for each key is kept.
        CType(pReportTexts, SortedList).Clear()
        For Each Lcell As RDCellComponent In CommonComponents.Values
            If Lcell.CustomTextType = RDCellComponent.eCustomTextType.ReportText Then
                If Not pReportTexts.ContainsKey(Lcell.LangTextLocal.Key) Then
                    pReportTexts.Add(Lcell.LangTextLocal.Key, Lcell)
                End If
            End If
        Next
    End Sub

#Region "Deserialize Presentations for Element Sort and Element InfoField"


    ' Bug Fix : #1569549 - When backend sends Individual values Made this method exclusive  
    ' Charts in download mode was having problem while deserialising in RD control
    Public Shared Function DeserializePresentationsChoice(ByVal iSerializedNode As XmlNode) As Microsoft.VisualBasic.Collection
        Dim xmlPresentationChoices As XmlNode
        Dim xmlnodelist As XmlNodeList
        Dim xmlnode As XmlNode
        Dim PresentationChoices As New Microsoft.VisualBasic.Collection
        Dim tmpRDPresentation As RDPresentation
        xmlPresentationChoices = iSerializedNode.SelectSingleNode("Presentations/PresentationsChoice") 'Presentation
        ' Without a PresentationsChoice node the result is an empty collection, not Nothing.
        If xmlPresentationChoices IsNot Nothing Then
            xmlnodelist = xmlPresentationChoices.SelectNodes("Presentation") 'Presentation
            For Each xmlnode In xmlnodelist
                ' Each choice is created as TEXT before Deserialize reads its node.
                tmpRDPresentation = New RDPresentation(RDPresentation.ePresentation.TEXT)
                tmpRDPresentation.Deserialize(xmlnode)
                PresentationChoices.Add(tmpRDPresentation)
            Next
        End If
        Return PresentationChoices
    End Function

    'Read the presentation from the XML and set it for the element when
    'FOR VERSION <= 2.4, read from the XML and set it for the element
    'FOR VERSION >= 2.5, flags are used to define the visible caption set. They are managed through the v* properties the element class
    '                    and the elements are passed into the serialized XML structure through the "presentation" tag collection
    Public Shared Function DeserializePresentations_v24(ByVal iXMLPresentations As XmlNode) As Microsoft.VisualBasic.Collection
        Dim xmlnodelist As XmlNodeList
        Dim xmlnode As XmlNode
        Dim ActivePresentations As New Microsoft.VisualBasic.Collection
        If iXMLPresentations IsNot Nothing Then
            If iXMLPresentations.HasChildNodes Then
                xmlnodelist = iXMLPresentations.SelectNodes("Presentation")

                For Each xmlnode In xmlnodelist
                    ' Unknown names are skipped with a debug stop. A missing node gives an empty
                    ' collection.
                    Select Case xmlnode.InnerText

                        Case "TEXT"
                            ActivePresentations.Add(New RDPresentation(RDPresentation.ePresentation.TEXT))

                        Case "DISPLAY_KEY"
                            ActivePresentations.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))

                        Case "DISPLAY_KEY_MIXED_COMPOUNDMENT" 'invalid as of #1457412
                            ActivePresentations.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY_MIXED_COMPOUNDMENT))

                        Case "DISPLAY_KEY_NOT_COMPOUND"
                            ActivePresentations.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY_NOT_COMPOUND))

                        Case "SHORT_TEXT"
                            ActivePresentations.Add(New RDPresentation(RDPresentation.ePresentation.SHORT_TEXT))

                        Case "MIDDLE_TEXT"
                            ActivePresentations.Add(New RDPresentation(RDPresentation.ePresentation.MIDDLE_TEXT))

                        Case "LONG_TEXT"
                            ActivePresentations.Add(New RDPresentation(RDPresentation.ePresentation.LONG_TEXT))


                        Case Else
                            Log.Debug.StopHere("unknown presentation for report Version 24, 25")

                    End Select

                Next
            End If
        Else
            Log.Debug.StopHere("Version Inconsistency: Presentations are missing. Report Version 24, 25")
        End If

        Return ActivePresentations


    End Function

    'In reports serialized with the most recent design (2.5) , the active presentions are defined through flags in the elements and
    ' the flags are sent into the serialized XML through different tags in the presetations node. 
    '  The function reads the different tags and generates one element for every tag.
    ' For iQueries that are ObjectBased the function is asked to return only "Display" String presentations, therefore, i
    ' works slightly different (See iBICS parameter)
    Public Shared Function ExtractActivePresentations(ByVal iXmlPresentations As XmlNode, ByVal iPresChoices As Microsoft.VisualBasic.Collection, _
                                                      ByVal iBICS As Boolean) As Microsoft.VisualBasic.Collection

        Dim ActivePresentations As New Microsoft.VisualBasic.Collection
        Dim xmlnode As XmlNode
        Dim tmpPresentation As RDPresentation = Nothing

        Dim strXPath As String = "Presentations/Presentation"
        'For BICS (Versions > 2.4), the tag names in the serialized XML are in upper case for backwards compatibility reasons ...
        If iBICS Then strXPath = strXPath.ToUpper

        ' iXmlPresentations must not be Nothing.
        For Each xmlnode In iXmlPresentations.SelectNodes(strXPath)

            If iPresChoices.Count > 0 Then
                'Compare the names of the presentations choice collection with the names of the serialized presentations
                ' if there is a match take this choice object one generate a selected presentaion for it.
                '(This matching of names is done to ensure that only one selected presentation is generated against a choice object 
                ' of same presentation like Code of Display, Display. if direct match with Serialized name is not done here it will lead to
                'generation of multiple selected presentation against a single choice object to avoid this direct match is done here.
                'though choice objects has same name as serialized one still serialized one is used because it will represent
                'final state of presentation. )
                tmpPresentation = Nothing
                ' The first choice whose Name equals the node text exactly is used as the same
                ' object, not a copy. When no choice matches, nothing is added for this node.
                For Each PresentationChoice As RDPresentation In iPresChoices
                    If PresentationChoice.Name = xmlnode.InnerText Then
                        tmpPresentation = PresentationChoice
                        Exit For
                    End If
                Next
            Else
                'Use the names from serialized presentation string to create presentations. However in this function when
                ' the iBICS value is true it suppresses the presentations that has isDisplay value false.
                'Hence it misses out on non display presentation of key figures and filters.
                tmpPresentation = ExtractStandardPresentation(xmlnode)
            End If

            If tmpPresentation IsNot Nothing Then
                ' Only presentations with IsDisplay set are returned, whichever branch produced
                ' them.
                If tmpPresentation.IsDisplay Then
                    ActivePresentations.Add(tmpPresentation)
                End If

            Else
                ' A miss counts as a failure when there is exactly one choice. With several
                ' choices it is only a warning.
                If iPresChoices.Count = 1 Then
                    Log.Debug.Fail("BICS inconsistency. Presentation not contained in presentation choices or " & Chr(13) _
                                   & Chr(10) & "no standard presentation: " & xmlnode.InnerText, "")
                Else
                    Log.Push(Log.Level.Warning, "BICS inconsistency? Presentation not contained in presentation choices or " & Chr(13) _
                                   & Chr(10) & "no standard presentation: " & xmlnode.InnerText, Nothing)
                End If
            End If
        Next
        Return ActivePresentations
    End Function


    ' Generate standard presentation from XML child node (NOT QUITE CRerlear if/when the operation ahs to handle export)
    Public Shared Function ExtractStandardPresentation(ByVal iPresNode As System.Xml.XmlNode) As RDPresentation

        Dim tmpPresentation As RDPresentation = Nothing
        Select Case iPresNode.InnerText
            Case "TEXT"
                tmpPresentation = New RDPresentation(RDPresentation.ePresentation.TEXT)
            Case "DISPLAY_KEY"
                tmpPresentation = New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY)
            Case "DISPLAY_KEY_MIXED_COMPOUNDMENT"
                tmpPresentation = New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY_MIXED_COMPOUNDMENT)
            Case "DISPLAY_KEY_NOT_COMPOUND"
                tmpPresentation = New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY_NOT_COMPOUND)
            Case "SHORT_TEXT"
                tmpPresentation = New RDPresentation(RDPresentation.ePresentation.SHORT_TEXT)
            Case "MIDDLE_TEXT"
                tmpPresentation = New RDPresentation(RDPresentation.ePresentation.MIDDLE_TEXT)
            Case "LONG_TEXT"
                tmpPresentation = New RDPresentation(RDPresentation.ePresentation.LONG_TEXT)
            ' All key variants map to INTERNAL. An unknown name returns Nothing.
            Case "KEY", "KEY_MIXED_COMPOUNDMENT", "KEY_NOT_COMPOUND"
                tmpPresentation = New RDPresentation(RDPresentation.ePresentation.INTERNAL)
        End Select

        Return tmpPresentation


    End Function

#End Region

#Region "TabStuff"

    Public Shared Sub DisplayReportProperties()
        OnClearSelection()
        ' None raises ElementChanged without marking the report modified or touching the
        ' clipboard.
        OnElementChanged(RDCommon.RedrawMode.None, Nothing, Nothing)
    End Sub

#End Region

#Region "Report Designer Backgound rendering"

    Public Class Settings
        ''' <summary>
        ''' Pixel defaults for new rows and cells. The font size is in points.
        ''' </summary>
        Public Shared DefaultRowHeight As Integer = 18 'in Pixels
        Public Shared DefaultCellWidth As Integer = 130 'in Pixels

        Public Shared DefaultFontFamily As String = "Arial"
        Public Shared DefaultFontStyle As RDTextStyle.eFontStyle = RDTextStyle.eFontStyle.Normal
        Public Shared DefaultFontWeight As RDTextStyle.eFontWeight = RDTextStyle.eFontWeight.Normal
        Public Shared DefaultFontSize As Short = 8 'in points

        Public Shared DefaultWordWrapping As Boolean = True
        Public Shared DefaultCellWrapping As Boolean = True



    End Class


    ''' <summary>
    ''' ComponentInformation:
    ''' PREPARES THE CONTENTS OF ONE RDCELLCOMPONENTS
    ''' </summary>
    ''' <remarks></remarks>
    Private Class ComponentInformation
        Public mType As String
        Public mImage As Image
        Public mString As String
        Public mFont As Font
        Public mForeColor As Color
        Public mBackColor As Color
        ''' <summary>
        ''' mType must be TEXT or IMAGE. Any other value returns 0 after the debug failure. Text is
        ''' measured again on every call.
        ''' </summary>
        Public Function Width(ByVal g As Graphics) As Single
            Select Case mType
                Case "TEXT"
                    Return g.MeasureString(mString, mFont).Width
                Case "IMAGE"
                    Return mImage.Width
                Case Else
                    Log.Debug.Fail("not an option", "")
            End Select
        End Function
        Public Function Height(ByVal g As Graphics) As Single
            Select Case mType
                Case "TEXT"
                    Return g.MeasureString(mString, mFont).Height
                Case "IMAGE"
                    Return mImage.Height
                Case Else
                    Log.Debug.Fail("not an option", "")
            End Select
        End Function
    End Class


    ''' <summary>
    ''' RenderBorder:
    ''' RENDERS ONE BORDER OF A CELL
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="iBrush"></param>
    ''' <param name="iStyle"></param>
    ''' <param name="iBorderWidth"></param>
    ''' <param name="iOrientation"></param>
    ''' <param name="iLeft"></param>
    ''' <param name="iTop"></param>
    ''' <param name="iWidth"></param>
    ''' <param name="iHeight"></param>
    ''' <remarks></remarks>
    Private Shared Sub RenderBorder(ByVal g As Graphics, ByVal iBrush As Brush, ByVal iStyle As RDCellStyle.eBorderStyle, ByVal iBorderWidth As Integer, _
                                    ByVal iOrientation As leBorderOrient, ByVal iLeft As Integer, ByVal iTop As Integer, _
                                    ByVal iWidth As Integer, ByVal iHeight As Integer)

        If iStyle <> RDCellStyle.eBorderStyle.None Then
            If iStyle = RDCellStyle.eBorderStyle.Solid Then
                ' A solid border fills the whole strip given by the caller.
                g.FillRectangle(iBrush, iLeft, iTop, iWidth, iHeight)
            ElseIf iStyle = RDCellStyle.eBorderStyle.Dashed Then
                Select Case iOrientation
                    Case leBorderOrient.Horizontal
                        ' A dash is twice the border width, and the step adds one more width,
                        ' leaving a gap of one width. Example: width 2 draws 4 px dashes every 6
                        ' px. The loop end is compared as a coordinate; the callers start at 0.
                        ' iBorderWidth must be at least 1 here, or the Step is 0.
                        Dim BlockSize As Integer = 2 * iBorderWidth
                        Dim SpaceSize As Integer = iBorderWidth
                        For i As Integer = iLeft To iWidth Step BlockSize + iBorderWidth
                            g.FillRectangle(iBrush, i, iTop, BlockSize, SpaceSize)
                        Next
                    Case leBorderOrient.Vertical
                        Dim BlockSize As Integer = 2 * iBorderWidth
                        Dim SpaceSize As Integer = iBorderWidth
                        For i As Integer = iTop To iHeight Step BlockSize + iBorderWidth
                            g.FillRectangle(iBrush, iLeft, i, SpaceSize, BlockSize)
                        Next
                    Case Else
                        Log.Debug.Fail("unknown orientation", "")
                End Select
            ElseIf iStyle = RDCellStyle.eBorderStyle.Dotted Then
                Select Case iOrientation
                    Case leBorderOrient.Horizontal
                        ' Dots are one border width square and repeat every two widths. Up to 5 px
                        ' they are squares; above that, circles.
                        Dim BlockSize As Integer = iBorderWidth
                        Dim SpaceSize As Integer = iBorderWidth
                        For i As Integer = iLeft To iWidth Step BlockSize * 2
                            ' Changed Draw Ellipse to Draw Rectangle #1140777 and #1147138
                            If iBorderWidth <= 5 Then
                                g.FillRectangle(iBrush, i, iTop, BlockSize, SpaceSize)
                            Else
                                g.FillEllipse(iBrush, i, iTop, BlockSize, SpaceSize)
                            End If
                        Next
                    Case leBorderOrient.Vertical
                        Dim BlockSize As Integer = iBorderWidth
                        Dim SpaceSize As Integer = iBorderWidth
                        For i As Integer = iTop To iHeight Step BlockSize * 2
                            If iBorderWidth <= 5 Then
                                g.FillRectangle(iBrush, iLeft, i, SpaceSize, BlockSize)
                            Else
                                g.FillEllipse(iBrush, iLeft, i, SpaceSize, BlockSize)
                            End If
                        Next
                    Case Else
                        Log.Debug.Fail("unknown orientation", "")
                End Select
            Else
                Log.Debug.Fail("unknown style", "")
            End If
        End If
    End Sub

    'Image cache
    Private Shared mImageCache As New Hashtable
    ''' <summary>
    ''' Counts the active OnElementChanged calls. It is 0 when none is running.
    ''' </summary>
    Private Shared mSecurityCounterForEvents As Integer = 0


    'Renders BReportDesigner Cell on an iBitmap
    Public Shared Function RenderImageForCell(ByVal iCell As RDCell, Optional ByVal iRestrictBordersAndPadding As Boolean = False) As Image
        Try


            ' Cells with the same visualized string share one cached bitmap. A hit returns the
            ' same Bitmap instance every time, so callers must not dispose it or draw into it.
            Dim LKey = iCell.ToVisualizedString

            'Check if we already got a Bitmap for the current configuration
            If mImageCache.Contains(LKey) Then
                Return CType(mImageCache(LKey), Bitmap)
            End If

            Dim LFormat As RDFormat
            Dim LCellStyle As RDCellStyle

            LFormat = iCell.VisibleFormat
            Log.Debug.Assert(LFormat IsNot Nothing, "No information provided", "")
            LCellStyle = LFormat.CellStyle

            ' Caps each padding at 2 px and each border width at 4 px. Example: padding 5 and
            ' border 6 become 2 and 4.
            If iRestrictBordersAndPadding Then
                LCellStyle.PaddingLead = Math.Min(LCellStyle.PaddingLead, 2)
                LCellStyle.PaddingTrail = Math.Min(LCellStyle.PaddingTrail, 2)
                LCellStyle.PaddingTop = Math.Min(LCellStyle.PaddingTop, 2)
                LCellStyle.PaddingBottom = Math.Min(LCellStyle.PaddingBottom, 2)
                LCellStyle.BorderWidthLead = Math.Min(LCellStyle.BorderWidthLead, 4)
                LCellStyle.BorderWidthTrail = Math.Min(LCellStyle.BorderWidthTrail, 4)
                LCellStyle.BorderWidthTop = Math.Min(LCellStyle.BorderWidthTop, 4)
                LCellStyle.BorderWidthBottom = Math.Min(LCellStyle.BorderWidthBottom, 4)
            End If

            ' The bitmap is one pixel smaller than the merged cell in each direction. When borders
            ' are not drawn, their widths are also subtracted. Example: MergedWidth 130 with a 1
            ' px lead and trail border gives 127 without borders and 129 with them.
            Dim href As Integer = iCell.MergedWidth - 1
            Dim vref As Integer = iCell.MergedHeight - 1

            If Not pRenderBorders Then
                If LCellStyle.BorderStyleLead <> RDCellStyle.eBorderStyle.None Then href -= LCellStyle.BorderWidthLead
                If LCellStyle.BorderStyleTrail <> RDCellStyle.eBorderStyle.None Then href -= LCellStyle.BorderWidthTrail
                If LCellStyle.BorderStyleTop <> RDCellStyle.eBorderStyle.None Then vref -= LCellStyle.BorderWidthTop
                If LCellStyle.BorderStyleBottom <> RDCellStyle.eBorderStyle.None Then vref -= LCellStyle.BorderWidthBottom
            End If

            ' A Bitmap needs a positive width and height, so a cell that shrinks to zero or less
            ' is drawn 1 px wide or high.
            If (href <= 0) Then href = 1
            If (vref <= 0) Then vref = 1

            Dim Lbitmap As New Bitmap(href, vref)
            Dim G As Graphics = Graphics.FromImage(Lbitmap)

            Dim Brush As New SolidBrush(LCellStyle.BackgroundColor)
            G.FillRectangle(Brush, 0, 0, Lbitmap.Width, Lbitmap.Height)

            Dim ContentLeft As Integer = 0
            Dim BorderLeft As Integer = 0

            ' ContentLeft ends up as the lead border width (when drawn) plus the lead padding.
            ' BorderLeft marks the inner edge of the border. Example: border 1, padding 2 gives
            ' BorderLeft 1 and ContentLeft 3.
            If pRenderBorders AndAlso LCellStyle.BorderStyleLead <> RDCellStyle.eBorderStyle.None Then
                ContentLeft += LCellStyle.BorderWidthLead
                BorderLeft = ContentLeft
            End If

            ContentLeft += LCellStyle.PaddingLead

            Dim ContentRight As Integer = Lbitmap.Width
            Dim BorderRight As Integer = Lbitmap.Width

            ' Mirrors the left side from the right edge. Example: width 129, trail border 1,
            ' padding 2 gives BorderRight 128 and ContentRight 126.
            If pRenderBorders AndAlso LCellStyle.BorderStyleTrail <> RDCellStyle.eBorderStyle.None Then
                ContentRight -= LCellStyle.BorderWidthTrail
                BorderRight = ContentRight
            End If

            ContentRight -= LCellStyle.PaddingTrail

            Dim ContentTop As Integer = 0
            Dim BorderTop As Integer = 0

            If pRenderBorders AndAlso LCellStyle.BorderStyleTop <> RDCellStyle.eBorderStyle.None Then
                ContentTop += LCellStyle.BorderWidthTop
                BorderTop = ContentTop
            End If

            ContentTop += LCellStyle.PaddingTop

            Dim ContentBottom As Integer = Lbitmap.Height
            Dim BorderBottom As Integer = Lbitmap.Height
            If pRenderBorders AndAlso LCellStyle.BorderStyleBottom <> RDCellStyle.eBorderStyle.None Then
                ContentBottom -= LCellStyle.BorderWidthBottom
                BorderBottom = ContentBottom
            End If

            ContentBottom -= LCellStyle.PaddingBottom

            Log.Push(Log.Level.MethodParameter, "Size:  Horizontal= " & Lbitmap.Width & " Vertical= " & Lbitmap.Height, Nothing)
            Log.Push(Log.Level.MethodParameter, "Content Area: " _
                     & "Horizontal= " & ContentLeft & " x " & ContentRight _
                     & " ; Vertical= " & ContentTop & " x " & ContentBottom, Nothing)

            ' CInt rounds halves to even. Example: ContentLeft 3, ContentRight 126 gives (123 / 2)
            ' = 61.5, which rounds to 62, so HCenter is 65.
            Dim HCenter As Integer = CInt((ContentRight - ContentLeft) / 2) + ContentLeft
            Dim VCenter As Integer = CInt((ContentBottom - ContentTop) / 2) + ContentTop

            'create a sortedlist with all the information for all components that need to be rendered
            Dim allcomponents As New SortedList
            ' Integer keys keep the components in cell order in the SortedList. A hierarchy
            ' expander takes its own key just before its BWField text, so the text moves one key
            ' further.
            Dim counter As Integer = 1
            For Each LField As RDCellComponent In iCell.Components.Values
                Dim lTextStyle As RDTextStyle = LField.VisibleFormat.TextStyle
                If iRestrictBordersAndPadding Then
                    ' The original point size is appended before the font is capped. Example: a 14
                    ' pt field shows " (14 pt)" after its text and is drawn at 12 pt.
                    LField.DisplayString &= " (" & lTextStyle.FontSize.ToString() & " pt)"
                    lTextStyle.FontSize = CShort(Math.Min(lTextStyle.FontSize, 12))
                End If

                Select Case LField.Type
                    Case RDCellComponent.eComponentType.BWField
                        If LField.CellContext.HierNode IsNot Nothing AndAlso LField.CellContext.HierNode.HasExpander Then   '#1489766 do not need LField.CellContext.Dimension.HasExpander
                            allcomponents.Add(counter, ComponentInfoExpanderImage)
                            counter += 1
                        End If
                        allcomponents.Add(counter, ComponentInfoText(LField, lTextStyle))
                    Case RDCellComponent.eComponentType.CustomText, RDCellComponent.eComponentType.TextElement, _
                         RDCellComponent.eComponentType.FilterElement, RDCellComponent.eComponentType.VariableElement, _
                         RDCellComponent.eComponentType.ReportField
                        allcomponents.Add(counter, ComponentInfoText(LField, lTextStyle))
                    Case RDCellComponent.eComponentType.Image, RDCellComponent.eComponentType.BWChart
                        Dim LField2 As New ComponentInformation
                        LField2.mType = "IMAGE"
                        If LField.Image IsNot Nothing Then
                            ' The thumbnail is scaled to the component's ImageWidth by
                            ' ImageHeight. The asserts below check that size.
                            LField2.mImage = LField.Image.GetThumbnailImage(LField.ImageWidth, LField.ImageHeight, Nothing, IntPtr.Zero)
                        Else
                            Log.Debug.Fail("should not happend here. image must be initialized", "")
                            LField2.mImage = BExSharedImageList.Image(BExSharedImageList.BExImage.ImageNotAvailable).GetThumbnailImage(LField.ImageWidth, LField.ImageHeight, Nothing, IntPtr.Zero)
                        End If
                        Log.Debug.Assert(LField2.mImage.Width = LField.ImageWidth, "width mismatch", "")
                        Log.Debug.Assert(LField2.mImage.Height = LField.ImageHeight, "height mismatch", "")
                        allcomponents.Add(counter, LField2)
                    Case RDCellComponent.eComponentType.ExpanderImage
                        allcomponents.Add(counter, ComponentInfoExpanderImage)
                    Case Else
                        Log.Debug.Fail("What is it?", "")
                End Select
                counter += 1
            Next

            'Calculate the total width and find the starting point
            Dim LWidth As Integer

            For Each Local As ComponentInformation In allcomponents.Values
                LWidth += CInt(Local.Width(G))
            Next

            Dim Left As Integer = 0
            Select Case LFormat.CellStyle.HorizontalAlign
                Case RDCellStyle.eHAlignVal.BeginOfLine, RDCellStyle.eHAlignVal.Left
                    Left = ContentLeft
                Case RDCellStyle.eHAlignVal.Center
                    ' Centered content is clamped so it never starts left of the content area.
                    ' Right-aligned content is not clamped; content wider than the area starts
                    ' before ContentLeft.
                    Left = HCenter - CInt(LWidth / 2)
                    If Left < ContentLeft Then Left = ContentLeft
                Case RDCellStyle.eHAlignVal.EndOfLine, RDCellStyle.eHAlignVal.Right
                    Left = ContentRight - LWidth
                Case Else
                    Log.Debug.Fail("Case Else", "")
            End Select

            'Render the components
            For Each Local As ComponentInformation In allcomponents.Values
                Dim Top As Integer = 0

                ' Each component is aligned vertically on its own, so mixed heights in one cell do
                ' not share a baseline.
                Select Case LFormat.CellStyle.VerticalAlign
                    Case RDCellStyle.eVAlignVal.Top
                        Top = ContentTop
                    Case RDCellStyle.eVAlignVal.Middle
                        Top = VCenter - CInt(Local.Height(G) / 2)
                        If Top < ContentTop Then Top = ContentTop
                    Case RDCellStyle.eVAlignVal.Bottom
                        Top = ContentBottom - CInt(Local.Height(G))
                    Case Else
                        Log.Debug.Fail("Case Else", "")
                End Select

                Select Case Local.mType
                    Case "TEXT"
                        Brush.Color = Local.mBackColor
                        G.FillRectangle(Brush, CSng(Left), CSng(Top), Local.Width(G), Local.Height(G))
                        Brush.Color = Local.mForeColor
                        G.DrawString(Local.mString, Local.mFont, Brush, CSng(Left), CSng(Top))
                    Case "IMAGE"
                        G.DrawImage(Local.mImage, Left, Top, Local.mImage.Width, Local.mImage.Height)
                    Case Else
                        Log.Debug.Fail("not an option", "")
                End Select
                Left += CInt(Local.Width(G))
            Next

            'Render borders
            If pRenderBorders Then
                If LCellStyle.BorderStyleLead <> RDCellStyle.eBorderStyle.None Then
                    ' The border strip is painted white first, so the gaps of dashed and dotted
                    ' borders show white instead of the cell background.
                    Brush.Color = Color.White
                    G.FillRectangle(Brush, 0, 0, LCellStyle.BorderWidthLead, Lbitmap.Height)
                    Brush.Color = LCellStyle.BorderColorLead
                    RenderBorder(G, Brush, LCellStyle.BorderStyleLead, LCellStyle.BorderWidthLead, leBorderOrient.Vertical, 0, 0, LCellStyle.BorderWidthLead, Lbitmap.Height)
                End If

                If LCellStyle.BorderStyleTrail <> RDCellStyle.eBorderStyle.None Then
                    Brush.Color = Color.White
                    G.FillRectangle(Brush, BorderRight, 0, LCellStyle.BorderWidthTrail, Lbitmap.Height)
                    Brush.Color = LCellStyle.BorderColorTrail
                    RenderBorder(G, Brush, LCellStyle.BorderStyleTrail, LCellStyle.BorderWidthTrail, leBorderOrient.Vertical, BorderRight, 0, LCellStyle.BorderWidthTrail, Lbitmap.Height)
                End If

                ' Top and bottom borders are drawn after the lead and trail borders, so the
                ' corners take the horizontal border's style and color.
                If LCellStyle.BorderStyleTop <> RDCellStyle.eBorderStyle.None Then
                    Brush.Color = Color.White
                    G.FillRectangle(Brush, 0, 0, Lbitmap.Width, LCellStyle.BorderWidthTop)
                    Brush.Color = LCellStyle.BorderColorTop
                    RenderBorder(G, Brush, LCellStyle.BorderStyleTop, LCellStyle.BorderWidthTop, leBorderOrient.Horizontal, 0, 0, Lbitmap.Width, LCellStyle.BorderWidthTop)
                End If

                If LCellStyle.BorderStyleBottom <> RDCellStyle.eBorderStyle.None Then
                    Brush.Color = Color.White
                    G.FillRectangle(Brush, 0, BorderBottom, Lbitmap.Width, LCellStyle.BorderWidthBottom)
                    Brush.Color = LCellStyle.BorderColorBottom
                    RenderBorder(G, Brush, LCellStyle.BorderStyleBottom, LCellStyle.BorderWidthBottom, leBorderOrient.Horizontal, 0, BorderBottom, Lbitmap.Width, LCellStyle.BorderWidthBottom)
                End If
            End If

            'Render Paddings 
            Brush.Color = LCellStyle.BackgroundColor
            ' Paddings are repainted with the background after the components are drawn. This
            ' covers any content that overflowed into the padding, so it must stay after the
            ' component loop.
            G.FillRectangle(Brush, BorderLeft, BorderTop, BorderRight - BorderLeft, LCellStyle.PaddingTop)                                          'Top horizontal
            G.FillRectangle(Brush, BorderLeft, BorderTop, LCellStyle.PaddingLead, BorderBottom - BorderTop)                                         'Left vertical
            G.FillRectangle(Brush, ContentRight, BorderTop, LCellStyle.PaddingTrail, BorderBottom - BorderTop) 'Right vertical
            G.FillRectangle(Brush, BorderLeft, ContentBottom, BorderRight - BorderLeft, LCellStyle.PaddingBottom)                                'Bottom horizontal

            'Just for test
            If BExTrace.TrcApp.Level = TraceLevel.Verbose Then Lbitmap.Save(BExFileServices.GetTempPathFN() & "\bw\RD_canvas_" & iCell.GetCoordinates.Left & "x" & iCell.GetCoordinates.Top & ".png", Imaging.ImageFormat.Png)

            'Adapt size and put it into the cache
            If mImageCache.Count > 5000 Then
                Log.Debug.Fail("Clearing Format Catalog Cache", "")
                mImageCache.Clear()
            End If
            ' Guards the Add, because Hashtable.Add throws on a key that is already present.
            If Not mImageCache.Contains(LKey) Then
                mImageCache.Add(LKey, Lbitmap)
            End If
            Brush.Dispose()
            Return Lbitmap
        Catch ex As Exception
            ' Any failure during rendering returns Nothing, so callers must handle a missing
            ' image.
            Log.Debug.Exception(ex, Nothing)
            Return Nothing
        End Try
    End Function

    Private Shared Function ComponentInfoText(ByVal iField As RDCellComponent, ByVal iTextStyle As RDTextStyle) As ComponentInformation
        Dim Local As New ComponentInformation
        Local.mType = "TEXT"
        Local.mString = iField.DisplayString
        If iField.isValid Then
            Local.mBackColor = iTextStyle.BackgroundColor
        Else
            ' Invalid fields get a firebrick background so they stand out in the designer.
            Local.mBackColor = Color.Firebrick
        End If
        Local.mFont = iTextStyle.Font
        Local.mForeColor = iTextStyle.TextColor
        Return Local
    End Function

    Private Shared Function ComponentInfoExpanderImage() As ComponentInformation
        Dim Local As New ComponentInformation
        Local.mType = "IMAGE"
        ' Every expander shares the same 9x9 image from the shared image list.
        Local.mImage = BExSharedImageList.Image(BExSharedImageList.BExImage.ExpanderCollapse_9x9)
        Return Local
    End Function

    ''' <summary>
    ''' Starts True, and nothing in this class changes it.
    ''' </summary>
    Private Shared pRenderBorders As Boolean = True
    Public Enum eBorderOrientation
        None
        Left
        Right
        Top
        Bottom
        All
    End Enum
    Private Enum leBorderOrient
        Horizontal
        Vertical
    End Enum

    Public Enum eOrientation
        Portrait = 0
        Landscape = 1
    End Enum
    Public Enum eUnit
        cm = 0
        inch = 1
        pixel = 2
        points = 3
    End Enum

    Public Class RDPageSetup
        Public Name As String
        Public Unit As eUnit
        Public PageOrientation As eOrientation
        Public Width As Decimal
        Public Height As Decimal
        Public MarginLeft As Integer
        Public MarginRight As Integer
        Public MarginTop As Integer
        Public MarginBottom As Integer
        Public Overrides Function ToString() As String
            Return Name
        End Function
        Public ReadOnly Property WidthPixel() As Integer
            Get
                ' Rounds Width half to even with no unit conversion. Example: 210.5 gives 210. It
                ' is in pixels only when Unit is pixel.
                Return CType(Width, Integer)
            End Get
        End Property
        Public ReadOnly Property HeightPixel() As Integer
            Get
                Return CType(Height, Integer)
            End Get
        End Property
        Public Function Clone() As RDPageSetup
            ' Copies every field. A new field must be added here as well, or clones lose it.
            Dim PS As New RDPageSetup
            PS.Name = Name
            PS.Unit = Unit
            PS.PageOrientation = PageOrientation
            PS.Width = Width
            PS.Height = Height
            PS.MarginLeft = MarginLeft
            PS.MarginRight = MarginRight
            PS.MarginTop = MarginTop
            PS.MarginBottom = MarginBottom
            Return PS
        End Function

    End Class
    ''' <summary>
    ''' Shared page presets. They are not filled in this class.
    ''' </summary>
    Public Shared PageDinA4 As RDPageSetup
    Public Shared PageLetter As RDPageSetup
    Public Shared PageCustom As RDPageSetup

    Public Shared Function RenderFieldBackgroundImage(ByVal iLeftColor As Color, ByVal iFillColor As Color, ByVal iHorColor As Color, ByVal iSelectionWidth As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer, Optional ByVal iWithTopBottom As Boolean = True) As Image
        ' A Bitmap needs a positive size, so zero or negative sizes become 1.
        If iWidth <= 0 Then iWidth = 1
        If iHeight <= 0 Then iHeight = 1
        Dim Lbitmap As New Bitmap(iWidth, iHeight)
        Dim G As Graphics = Graphics.FromImage(Lbitmap)
        Dim Brush As New SolidBrush(iFillColor)
        G.FillRectangle(Brush, 0, 0, Lbitmap.Width, Lbitmap.Height)
        Brush = New SolidBrush(iLeftColor)
        G.FillRectangle(Brush, 0, 0, iSelectionWidth, Lbitmap.Height)
        ' Draws 2 px lines at the top, bottom and right edge. The right edge line is also drawn
        ' only when iWithTopBottom is True.
        If iWithTopBottom Then
            Brush = New SolidBrush(iHorColor)
            G.FillRectangle(Brush, 0, 0, Lbitmap.Width, 2)
            Brush = New SolidBrush(iHorColor)
            G.FillRectangle(Brush, 0, Lbitmap.Height - 2, Lbitmap.Width, 2)
            Brush = New SolidBrush(iHorColor)
            G.FillRectangle(Brush, Lbitmap.Width - 2, 0, 2, Lbitmap.Height)
            Brush.Dispose()
        End If
        Return Lbitmap
    End Function
#End Region

End Class
