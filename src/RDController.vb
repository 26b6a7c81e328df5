' Manages the lifecycle of enterprise reports: it creates, opens, saves, deletes and closes them,
' and adds query data providers to them. The current RDReport is kept in mReport, and its change
' and undo events are forwarded to the controller's listeners. Much of the state lives in the
' shared RDReportCommon: the query collection, formats, default styles, format version and
' serialization document. So InitReport must run before a report or query is built, and
' RDCommon.SuppressEvents is switched on around bulk work and restored afterwards. Online, loading
' and saving use backend RFC calls with an authorization check, an enqueue lock and a later
' dequeue in ReleaseLock; offline, XML files under TempPath take the backend's place. Saving
' writes the report at the lowest format version its features need, as chosen by DetermineVersion,
' and the ZZZ routines mask generated identifiers so saved XML files can be compared.
Option Strict On
Option Explicit On

Imports System.Xml
Imports System.XML.Serialization
Imports System.IO
Imports System.Collections
Imports System.Threading
Imports System.Windows.Forms

Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.BExOpenSaveServices
Imports dramevel.bi.et.common.BExTheme
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.Communication.RS_BEX_REPORT
Imports dramevel.bi.et.Communication.BExSAPConnection
Imports dramevel.bi.et.BExOpenSaveServices.OSServicesFactory
Imports dramevel.bi.et.common.BExObjects
Imports dramevel.bi.et.common.BExMsg
Imports dramevel.bi.et.common.BExMsg.BExMessageGlobal
Imports dramevel.bi.et.common.BExXMLServices
Imports dramevel.bi.et.ReportDesigner.RDCommon

Public Class RDController


#Region "Declarations"

    ''' <summary>
    ''' Raised after a report is created, loaded or deserialized, and only once events have been
    ''' switched back on, so listeners rebuild their view a single time for the new report.
    ''' </summary>
    Public Event NewReport()
    ''' <summary>
    ''' Re-raised from mReport's own ElementChanged by mReport_ElementChanged, so listeners can
    ''' subscribe to the controller without tracking which RDReport object is current at the moment.
    ''' </summary>
    Public Event ElementChanged(ByVal iRedrawmode As RDCommon.RedrawMode, ByVal iModifiedObject As IRD_Element)
    Public Event UndoStackChanged()
    Public Event Trace(ByVal iMessageClass As RDCommon.eMessageClass, ByVal iLevel As Integer, ByVal iMessage As String)
    ''' <summary>
    ''' Raised by CloseReport before any unlock or clearing takes place, carrying the technical name
    ''' of the report being closed, so listeners still find the report's content in place when they
    ''' handle it.
    ''' </summary>
    Public Event BeforeReportClose(ByVal iReportName As String)

    ''' <summary>This variable gets the value of @REPORT_ID</summary>
    Private mGrid As String

    ''' <summary>This variable gets the real RDControl which the user sees in Excel</summary>
    Private pRDControl As RDControl

    ''' <summary>the loaded report (Enterprise Report)</summary>
    Private WithEvents mReport As RDReport

    Private pAsyncThread As Thread = Nothing

    Private Const pAsnyc As Boolean = False

    ''' <summary>
    ''' Shared reference to the most recently constructed controller; each constructor call
    ''' overwrites it, so only the latest instance is reachable through it.
    ''' </summary>
    Private Shared pInstance As RDController

    ''' <summary>
    ''' Format version chosen by DetermineVersion during the last SerializeReport read. The save
    ''' paths copy it into Report.LoadVersion and pass it to the save RFC, so it only holds a
    ''' meaningful value after SerializeReport has run.
    ''' </summary>
    Private pSaveVersion As Integer

#End Region

#Region "Init Report Methods"

    ''' <summary> Constructor </summary>
    Public Sub New(Optional ByVal iGrid As String = Nothing)
        mGrid = iGrid
        pInstance = Me
    End Sub

    ''' <summary>
    ''' Handler for the WithEvents mReport that re-raises the report's change as the controller's
    ''' ElementChanged. If a listener throws, the exception is logged and swallowed here, so it does
    ''' not travel back into the RDReport operation that raised the change.
    ''' </summary>
    Public Sub mReport_ElementChanged(iRedrawmode As RDCommon.RedrawMode, iModifiedObject As IRD_Element) Handles mReport.ElementChanged
        Try
            RaiseEvent ElementChanged(iRedrawmode, iModifiedObject)
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards undo-stack changes in the same way; exceptions from listeners are only logged, not
    ''' passed back into RDReport.
    ''' </summary>
    Private Sub mReport_UndoStackChanged() Handles mReport.UndoStackChanged
        Try
            RaiseEvent UndoStackChanged()
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set by the hosting control. Dialogs in this class use it as their owner window through
    ''' FindForm, it is refreshed after dialogs close, and it is asked to update its model tree
    ''' after a report is loaded.
    ''' </summary>
    Public Property RDControl() As RDControl
        Get
            Return pRDControl
        End Get
        Set(ByVal Value As RDControl)
            pRDControl = Value
        End Set
    End Property

    ''' <summary> Property Report.
    '''           Normally this Property should be used to access to data of a report. 
    ''' </summary>
    ''' <value>The current report</value>
    ''' <returns>returns the mReport property</returns>
    Public ReadOnly Property Report() As RDReport
        Get
            Return mReport
        End Get
    End Property

    ''' <summary> Property RI_XML_V1_0.
    '''           Creates a Report Item XML document for the current report  (version 1.0).
    ''' </summary>
    ''' <returns>returns an XML Document  which in turn represents a Report Item for the BLD</returns>
    Public ReadOnly Property RI_XML_V1_0() As XmlDocument
        Get
            ' Builds a new document from the current mReport on every read instead of caching one,
            ' so each access reflects the report as it is now; SaveToBackendInt uses this version
            ' only when the backend is below isMinimumSP10.
            Return mReport.GenerateRIXML_V1_0
        End Get
    End Property

    ''' <summary> Property RI_XML_V2_0.
    '''           Creates a Report Item XML document for the current report  (version 2.0).
    ''' </summary>
    ''' <returns>returns an XML Document  which in turn represents a Report Item for the BLD</returns>
    Public ReadOnly Property RI_XML_V2_0() As XmlDocument
        Get
            ' Also rebuilt on every read. SaveToBackendInt sends this version when
            ' Info.Backend.isMinimumSP10 holds, and SaveReportOffline and SaveToFile write it to
            ' disk.
            Return mReport.GenerateRIXML_V2_0
        End Get
    End Property

    ''' <summary>initialize an empty Report</summary>
    Public Sub InitReport()
        Log.Push(Log.Level.Trace, "Init Report")
        ' Resets the shared report state, then rebuilds the defaults in a fixed order. initStyles
        ' reads RDReportCommon.userSelectedTheme, so it must follow initThemes; the shared format
        ' version is reset to the newest before anything is created.
        RDReportCommon.ClearCommon()
        ' New, empty state carries the newest format version; only SerializeReport and
        ' DeserializeInt switch it temporarily to another version, and both set it back to
        ' gcMaxSaveVersion afterwards.
        RDReportCommon.Version = RDConstants.gcMaxSaveVersion
        RDGridRepository.Clear()
        PageSetup()
        ' Theme loading may log on to the backend or read a file, so InitReport can show a logon
        ' prompt or an error message even when it is only resetting state.
        initThemes()
        initStyles()
        CreateTextElements()
        ' One ElementChanged with RedrawMode.Formats is raised after everything has been rebuilt,
        ' so listeners redraw once for the new defaults rather than once for each step.
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Formats, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Replaces the three page setups in RDReportCommon with new objects, so any edit to the
    ''' previous setups is discarded by every InitReport. All three start in portrait orientation
    ''' with margins of 76 on every side; A4 and Letter differ in size and unit.
    ''' </summary>
    Public Sub PageSetup()
        RDReportCommon.PageDinA4 = New RDReportCommon.RDPageSetup()
        With RDReportCommon.PageDinA4
            .Name = "A4"
            .PageOrientation = RDReportCommon.eOrientation.Portrait
            .Width = 794
            .Height = 1122
            .Unit = RDReportCommon.eUnit.cm
            .MarginLeft = 76    '2cm
            .MarginRight = 76
            .MarginTop = 76
            .MarginBottom = 76
        End With

        Dim aDefaultPageSetup As New RDReportCommon.RDPageSetup

        RDReportCommon.PageLetter = New RDReportCommon.RDPageSetup()
        With RDReportCommon.PageLetter
            .Name = "Letter"
            .PageOrientation = RDReportCommon.eOrientation.Portrait
            .Width = 816
            .Height = 1056
            .Unit = RDReportCommon.eUnit.inch
            .MarginLeft = 76    '2cm
            .MarginRight = 76
            .MarginTop = 76
            .MarginBottom = 76
        End With

        RDReportCommon.PageCustom = New RDReportCommon.RDPageSetup()
        With RDReportCommon.PageCustom
            .Name = "Custom"
            .PageOrientation = RDReportCommon.eOrientation.Portrait
            .Width = 250    '25cm
            .Height = 350   '35cm
            .Unit = RDReportCommon.eUnit.cm
            .MarginLeft = 76    '2cm
            .MarginRight = 76
            .MarginTop = 76
            .MarginBottom = 76
        End With
    End Sub

    ''' <summary>Load default themes and user-specific theme.
    '''          further the user selected theme is loaded initially
    ''' </summary>
    Public Sub initThemes()

        ' Offline, themes come only from the file under TempPath. If that load fails, an error
        ' naming the path is shown and the method returns without loading anything else.
        If Offline Then
            If Not BExThemes.LoadFromFile(TempPath) Then
                Message.Error("", GetTextFromBW("zzz", _
                                                "BExThemes not persisted in: ") + TempPath)
                Exit Sub
            End If
        Else
            ' Online, themes are read from the backend only after a successful Logon; if logon
            ' fails, no themes are loaded and no message is shown here. In DebugMode the loaded
            ' themes are also written to TempPath, the same place the offline branch reads from.
            If Logon() Then
                BExThemes.LoadFromBackend()
                If DebugMode Then
                    BExThemes.SaveToFile(TempPath)
                End If
            End If
        End If

    End Sub

    ''' <summary>just initialize empty text and cell style. Cell and Text Style is assigned to "Head", "Foot" and "Detail"
    '''          Header, Footer and Detail of RowPattern</summary>
    Public Sub initStyles()
        Dim lCellStyle As RDCellStyle
        Dim lTextStyle As RDTextStyle

        '1. check current theme for consistency
        Dim lThemeData As Boolean = Not (RDReportCommon.userSelectedTheme Is Nothing)
        ' All three semantic styles must name a font. OrElse stops at the first failing style, so
        ' CheckThemeConsistency shows at most one error, and a single failure turns the theme off
        ' for the head, foot and detail styles alike.
        If lThemeData AndAlso _
        (Not CheckThemeConsistency(RDReportCommon.userSelectedTheme.Styles(BExStyle.sbxHeaderRow)) _
        OrElse Not CheckThemeConsistency(RDReportCommon.userSelectedTheme.Styles(BExStyle.sbxFooterRow)) _
        OrElse Not CheckThemeConsistency(RDReportCommon.userSelectedTheme.Styles(BExStyle.Input))) _
        Then
            lThemeData = False
        End If

        '2. different theme for basic cell style with Theme "HEADER ROW" 
        lCellStyle = New RDCellStyle(True, RDbFormat.eStyleContext.Head, "DefaultHeadCell")    'create Head CellStyle
        lTextStyle = New RDTextStyle(True, RDbFormat.eStyleContext.Head, "DefaultHeadText")    'create Head TextStyle
        ' Each style first gets a fixed default color and is switched to the theme only when
        ' lThemeData holds. A missing or inconsistent theme therefore leaves gray head, yellow
        ' foot and blue detail cells, all with black text.
        lCellStyle.BackgroundColor = Color.LightGray
        lTextStyle.TextColor = Color.Black
        If lThemeData Then
            lCellStyle.SwitchTheme(Nothing, RDReportCommon.userSelectedTheme.Styles(BExStyle.sbxHeaderRow))
            lTextStyle.SwitchTheme(Nothing, RDReportCommon.userSelectedTheme.Styles(BExStyle.sbxHeaderRow))
        End If
        ' The style is stored as the shared default and also added to RDFormats. SerializeReport
        ' asserts that every non-empty DefaultStyle reference in its XML is a key of RDFormats and
        ' is written under Formats, so a default that was not registered would fail those checks.
        RDReportCommon.DefaultHeadCellStyle = lCellStyle                                                    'set as default
        RDReportCommon.RDFormats.AddFormat(RDReportCommon.DefaultHeadCellStyle)                             'add to global format
        RDReportCommon.DefaultHeadTextStyle = lTextStyle
        RDReportCommon.RDFormats.AddFormat(RDReportCommon.DefaultHeadTextStyle)

        '3. different theme for basic cell style with Theme "FOOTER ROW"
        lCellStyle = New RDCellStyle(True, RDbFormat.eStyleContext.Foot, "DefaultFootCell")    'create Foot CellStyle
        lTextStyle = New RDTextStyle(True, RDbFormat.eStyleContext.Foot, "DefaultFootText")    'create Foot TextStyle
        lCellStyle.BackgroundColor = Color.LightYellow
        lTextStyle.TextColor = Color.Black
        If lThemeData Then
            lCellStyle.SwitchTheme(Nothing, RDReportCommon.userSelectedTheme.Styles(BExStyle.sbxFooterRow))
            lTextStyle.SwitchTheme(Nothing, RDReportCommon.userSelectedTheme.Styles(BExStyle.sbxFooterRow))
        End If
        RDReportCommon.DefaultFootCellStyle = lCellStyle                                                    'set as default
        RDReportCommon.RDFormats.AddFormat(RDReportCommon.DefaultFootCellStyle)                             'add to global format
        RDReportCommon.DefaultFootTextStyle = lTextStyle
        RDReportCommon.RDFormats.AddFormat(RDReportCommon.DefaultFootTextStyle)

        '4. different theme for basic cell style with Theme "INPUT"
        lCellStyle = New RDCellStyle(True, RDbFormat.eStyleContext.Detail, "DefaultDetailCell")    'create Detail CellStyle
        lTextStyle = New RDTextStyle(True, RDbFormat.eStyleContext.Detail, "DefaultDetailText")    'create Detail TextStyle
        lCellStyle.BackgroundColor = Color.LightBlue
        lTextStyle.TextColor = Color.Black
        If lThemeData Then
            ' Detail styles take the theme's Input style rather than a row style; the consistency
            ' check above tested this same style.
            lCellStyle.SwitchTheme(Nothing, RDReportCommon.userSelectedTheme.Styles(BExStyle.Input))
            lTextStyle.SwitchTheme(Nothing, RDReportCommon.userSelectedTheme.Styles(BExStyle.Input))
        End If
        RDReportCommon.DefaultDetailCellStyle = lCellStyle                                                  'set as default
        RDReportCommon.RDFormats.AddFormat(RDReportCommon.DefaultDetailCellStyle)                           'add to global format
        RDReportCommon.DefaultDetailTextStyle = lTextStyle
        RDReportCommon.RDFormats.AddFormat(RDReportCommon.DefaultDetailTextStyle)

    End Sub


    ''' <summary>
    ''' Checks only that the semantic style names a font. On failure it shows an error that includes
    ''' RDReportCommon.userSelectedTheme.Name, so it may only be called while a theme is selected,
    ''' as initStyles ensures before calling it.
    ''' </summary>
    Private Function CheckThemeConsistency(ByVal iBExStyle As BExSemanticStyle) As Boolean
        If iBExStyle.Font.FontName Is Nothing Then
            Message.Error("Initialization Error", _
                                 "Font is not defined for Theme: " + RDReportCommon.userSelectedTheme.Name + vbNewLine + "Adjust Theme in BEx Analyzer")
            Return False
        End If
        Return True
    End Function

    Private Sub CreateTextElements()
        ' The caller's SuppressEvents value is saved and restored at the end, so the ten text
        ' elements are created without raising change events, and a caller that had already
        ' suppressed events keeps its own setting.
        Dim lSuppressedEvents As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True
        Dim lTmpElement As RDCellComponent

        'init all text elements
        lTmpElement = New RDCellComponent(Nothing)
        ' Each text element is created on a new RDCellComponent that has no parent. The local
        ' variable is replaced on the next line, so nothing here keeps a reference to the previous
        ' component.
        lTmpElement.CreateTextElement(RDCellComponent.eTextElementType.querytechnicalname)
        lTmpElement = New RDCellComponent(Nothing)
        lTmpElement.CreateTextElement(RDCellComponent.eTextElementType.queryname)
        lTmpElement = New RDCellComponent(Nothing)
        lTmpElement.CreateTextElement(RDCellComponent.eTextElementType.infocube)
        lTmpElement = New RDCellComponent(Nothing)
        lTmpElement.CreateTextElement(RDCellComponent.eTextElementType.duedatetime)
        lTmpElement = New RDCellComponent(Nothing)
        lTmpElement.CreateTextElement(RDCellComponent.eTextElementType.author)
        lTmpElement = New RDCellComponent(Nothing)
        lTmpElement.CreateTextElement(RDCellComponent.eTextElementType.lastchangesdatetime)
        lTmpElement = New RDCellComponent(Nothing)
        lTmpElement.CreateTextElement(RDCellComponent.eTextElementType.lastchangesby)
        lTmpElement = New RDCellComponent(Nothing)
        lTmpElement.CreateTextElement(RDCellComponent.eTextElementType.requestby)
        lTmpElement = New RDCellComponent(Nothing)
        lTmpElement.CreateTextElement(RDCellComponent.eTextElementType.requestdatetime)
        lTmpElement = New RDCellComponent(Nothing)
        lTmpElement.CreateTextElement(RDCellComponent.eTextElementType.rollupdatetime)
        RDCommon.SuppressEvents = lSuppressedEvents
    End Sub

#End Region

#Region "Insert Query"

    ''' <summary>
    ''' Adds a query together with a section for it. When iQuery is Nothing the user picks one in a
    ''' dialog, and the ByRef call hands the chosen query back in iQuery. With no report open,
    ''' LoadQuery builds a complete new report from the query's name; otherwise the query gets a new
    ''' block in the current report. Returns False on cancel or for a query that is not valid for
    ''' formatting.
    ''' </summary>
    Public Function InsertSectionWithDataProvider(Optional ByVal iQuery As RDQuery = Nothing) As Boolean

        'Query Dependent Data
        Dim lLoadOK As Boolean = LoadQueryAndAddToCollectionIfQuerySupported(iQuery)

        If lLoadOK Then
            Log.Trace.Assert(iQuery IsNot Nothing, _
                             "No information provided")
            If Report Is Nothing Then
                LoadQuery(iQuery.QueryName, Offline, iQuery.IsQueryView)
            Else
                Report.InsertQueryBlock(iQuery)
            End If
        End If

        Return lLoadOK
    End Function

    ''' <summary>
    ''' Uses the same selection and validation, but only generates the block, field catalog and
    ''' filter elements for the query and inserts no section. Returns Nothing when the query was not
    ''' accepted.
    ''' </summary>
    Public Function InsertDataProviderWithoutSection(Optional ByVal iQuery As RDQuery = Nothing) As RDQuery
        If LoadQueryAndAddToCollectionIfQuerySupported(iQuery) Then
            Log.Trace.Assert(iQuery IsNot Nothing, _
                             "No information provided")
            RDReportCommon.CreateBlockAndGenerateCatalogBWFieldsAndFilterElementsForQuery(iQuery, False)
            Return iQuery ' return query with ID set
        Else
            Return Nothing
        End If
    End Function

    ''' <summary> checks if a new or old Query can be loaded and addeds it to the collection. </summary>
    ''' <param name="eQuery">Query to check. Insert in case of new Query.</param>
    Private Function LoadQueryAndAddToCollectionIfQuerySupported(ByRef eQuery As RDQuery) As Boolean

        'Query Dependent Data
        If eQuery Is Nothing Then
            ' A Nothing query means the caller wants the user to choose. LoadQueryView with an
            ' empty name opens the selection dialog, and it can still return Nothing on cancel or
            ' error.
            eQuery = LoadQueryView("", False)
        End If

        ' Three cases return False without touching the query collection: no query, an empty name
        ' (from a cancel or a load error), or a query that is not valid for formatting. Only an
        ' accepted query is added, which gives it the ID used later to find it.
        If eQuery Is Nothing Then
            'cancel from dialog or error
            Return False
        ElseIf eQuery.QueryName = "" Then
            'cancel from dialog or error
            Return False
        ElseIf Not eQuery.IsQueryValidForFormatting Then
            Return False
        Else
            'New Query successfully created
            RDReportCommon.addToQueryCollection(eQuery)
            Return True
        End If

    End Function

#End Region

#Region "Open Query"

    ''' <summary>
    ''' Builds a new report from a single query. Shared state is reset, the query is loaded by name,
    ''' and a report is created only if the query is valid for formatting. Events are suppressed
    ''' throughout and then set to False rather than restored to the caller's value. If the query
    ''' cannot be loaded, the method returns early without raising NewReport or OnReportCreated.
    ''' </summary>
    Public Sub LoadQuery(ByVal iQueryName As String, Optional ByVal iOffline As Boolean = False, Optional ByVal iIsQueryView As Boolean = False)
        RDCommon.SuppressEvents = True

        RDReportCommon.OnCurrentOperationChanged(GetTextFromBW("603", "Loading Query metadata..."))

        Log.Push(Log.Level.Trace, "LoadQuery Start: Query: " & iQueryName)

        ' Shared state is reset before the query is loaded, so it is reset even when the load then
        ' fails and no report is created.
        InitReport()
        Dim lQuery As RDQuery = LoadQueryView(iQueryName, iIsQueryView)

        If lQuery Is Nothing Then
            RDCommon.SuppressEvents = False
            Exit Sub
        End If

        If lQuery.IsQueryValidForFormatting Then
            ' CreateReport runs with its default iAskForSave True. When mReport already holds a
            ' report, the user is asked about unsaved changes and may cancel, which leaves the old
            ' report in place while NewReport is still raised below.
            CreateReport(lQuery)
        End If

        RDCommon.SuppressEvents = False
        RaiseEvent NewReport()

        RDReportCommon.OnReportCreated(mReport)

        Log.Push(Log.Level.Trace, "LoadQuery finished: Query: " & iQueryName)
        RDReportCommon.OnCurrentOperationChanged(GetTextFromBW("640", "Query Defintion was loaded."))
    End Sub

    ''' <summary> Asks the user to select a query, if name is not given. Does not create a query block. </summary>
    ''' <param name="iQueryName">Technical name of Query or Query View, empty to ask the user.</param>
    ''' <param name="iQueryType">Optional, set true for Queryview and omit or set to false for query.</param>
    ''' <returns>RDQuery object initialised with the given technical name and the type (optional, default query).
    ''' Or Nothing if the name was not provided and no query was selected.</returns>
    Private Function LoadQueryView(ByVal iQueryName As String, _
                                   Optional ByVal iQueryType As Boolean = False) As RDQuery
        Try
            'Query Dependent Data
            Dim lQueryName As String = ""
            Dim lQueryText As String = ""

            Dim lQuery As RDQuery

            ' An empty name means the user is asked, and the dialog's answer also decides between
            ' query and query view, overriding iQueryType. A given name is used as it is, with
            ' empty text and the caller's type.
            If iQueryName = "" Then
                'AQP dialogue to ask the user for a Query Name
                Dim lIsQueryView As Boolean
                If Not SelectDataprovider(lQueryName, lQueryText, lIsQueryView) Then
                    Return Nothing
                Else
                    RDCommon.Trace.Recorder.AddTraceInfo(lQueryName)
                    lQuery = New RDQuery(lQueryName, lQueryText, lIsQueryView)
                End If
            Else
                lQuery = New RDQuery(iQueryName, lQueryText, iQueryType)
            End If

            ' An RDQuery whose name came back empty counts as a failed load and becomes Nothing.
            ' Queries with other problems are still returned, and callers check
            ' IsQueryValidForFormatting themselves.
            If lQuery.QueryName = "" Then
                'load error?
                lQuery = Nothing
            End If

            ' set result also if query but with errors
            Return lQuery

        Catch ex As Exception
            ' Any exception during selection or construction is logged and reaches the caller as
            ' Nothing, the same result as a cancelled dialog.
            Log.Trace.Exception(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lets the user pick a query or query view and returns its name, text and kind through the
    ''' ByRef arguments. Returns False on cancel, on error, or when the selection has no technical
    ''' name. Offline it delegates to a file dialog that sets only the name. The mouse cursor is set
    ''' busy on entry and reset on every exit path.
    ''' </summary>
    Public Function SelectDataprovider(ByRef eQueryName As String, ByRef eQueryText As String, ByRef eIsQueryView As Boolean) As Boolean


        If Offline Then
            Return SelectDPOffline(eQueryName)
        End If

        Try
            RDReportCommon.SetMouseCursor(True)

            ' The B4HANA flag below is read from the connection, so a logon is attempted first
            ' when no connection exists yet.
            If Not CommunicationFactory.Connected Then
                CommunicationFactory.LogOn()
            End If

            Dim lOpenSaveServices As IOSServicesProvider = GetOpenSaveServicesProvider(OSDataProvType.Backend)
            lOpenSaveServices.B4HANA = CommunicationFactory.SAPConnection.B4HanaMode <> 0
            Dim lResult As OSOpenResult

            ' During a trace run the recorded input replaces the dialog. It gives the name; the
            ' text comes from the query's definition.
            If Not RDCommon.Trace.Runner.TraceIsRunning Then
                ' load Query
                ' use the common Open/Save Services 
                ' for Queries use ITypes QUERY and QUERYCOMPID (for Query and QueryView)

                Try
                    ' The dialog offers both queries and query views. An exception from the dialog
                    ' is logged and treated like a cancel, with the cursor reset.
                    lResult = lOpenSaveServices.OpenObject(BExObjectType.Query, _
                                                           New BExObjectType() {BExObjectType.Query, _
                                                                                BExObjectType.QueryView}, _
                                                           RDControl.FindForm, _
                                                           GetTextFromBW("211", _
                                                                         "Select Dataprovider"))
                Catch ex As Exception
                    Log.Trace.Exception(ex, "Open Save Services Failure")
                    RDReportCommon.SetMouseCursor(False)
                    Return False
                End Try


                RDReportCommon.Controller.RDControl.Refresh()


                ' A Nothing result means the dialog was cancelled. A result without a technical
                ' name is shown to the user as an error. Both cases return False with the cursor
                ' reset, and the ByRef outputs are left unchanged.
                If Not lResult Is Nothing Then
                    If lResult.SelectedObjectInfo.ObjTechName = "" Then
                        Message.Error(GetTextFromBW("211", "Insert Dataprovider"), _
                                      GetTextFromBW("704", "Technical name missing."))
                        RDReportCommon.SetMouseCursor(False)
                        Return False
                    End If
                    eQueryName = lResult.SelectedObjectInfo.ObjTechName
                    eQueryText = lResult.SelectedObjectInfo.ObjText
                Else
                    RDReportCommon.SetMouseCursor(False)
                    Return False
                End If
                ' Web templates are treated like query views. Any other object type only triggers
                ' a trace failure: the method still returns True, and eIsQueryView keeps the value
                ' it came in with.
                If lResult.SelectedObjectInfo.ObjType = BExObjectType.Query Then
                    eIsQueryView = False
                ElseIf lResult.SelectedObjectInfo.ObjType = BExObjectType.QueryView Or _
                       lResult.SelectedObjectInfo.ObjType = BExObjectType.WebTemplate Then
                    eIsQueryView = True
                Else
                    Log.Trace.Fail("not supported")
                End If
            Else
                ' During a trace run the recorded input string becomes the name and eIsQueryView
                ' is not set. LoadQueryView starts its variable at False, so replayed selections
                ' are loaded as plain queries.
                eQueryName = Log.Trace.Unit.InputString
                eQueryText = ""
            End If

            RDReportCommon.SetMouseCursor(False)

            Return True

        Catch ex As Exception
            Log.Debug.Exception(ex)
            RDReportCommon.SetMouseCursor(False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Offline, a query is chosen as an XML file under TempPath\Queries. The name is whatever
    ''' follows "Queries\" plus a five-character "BICS_" prefix, without the ".xml" ending; for
    ''' example ...\Queries\BICS_ZQ1.xml gives ZQ1. In unit-test mode the recorded input is used and
    ''' no dialog opens.
    ''' </summary>
    Private Function SelectDPOffline(ByRef eQueryName As String) As Boolean
        Dim lOpenFileDialog As OpenFileDialog = New OpenFileDialog()

        If Log.Trace.UnitTestsMode Then
            eQueryName = Log.Trace.Unit.InputString
            Return True
        End If

        lOpenFileDialog.InitialDirectory = RDCommon.TempPath & "Queries\"
        lOpenFileDialog.Filter = "XML Doucments (*.xml)|*.xml|All Files (*.*)|*.*"

        If lOpenFileDialog.ShowDialog(RDReportCommon.Controller.RDControl) = DialogResult.OK Then
            RDReportCommon.Controller.RDControl.Refresh()
            Dim i As Integer
            ' Forward slashes are turned into backslashes first, so the search for "Queries\" also
            ' matches paths written with "/".
            Dim lFileName As String = lOpenFileDialog.FileName.Replace("/", "\")
            i = InStr(lFileName, "Queries\")
            eQueryName = Mid(lFileName, i + Len("Queries\") + Len("BICS_"))
            eQueryName = Left(eQueryName, Len(eQueryName) - Len(".xml"))
            Return True
        Else
            Return False
        End If
    End Function

    ''' <param name="iOldDataprovider">nur fuer Statische Dataprovider</param>
    Public Sub UpdateStaticQueryFields(Optional ByVal iOldDataprovider As RDQuery = Nothing)
        Dim lNewDataprovider As RDQuery = Nothing
        Try
            ' An existing report is first saved as a backup copy under a timestamped name and
            ' without a lock, before the query is reloaded. A new report is not backed up, since
            ' it has not been stored yet.
            If Not Report.IsNew Then
                SaveToBackendInt(True) ' backup report
            End If


            ' In unit-test mode the recorded input has the form <query>\<answer>. The first part
            ' renames the old query, and the second part stays in InputString for the next
            ' recorded input; for example "ZQ\YES" renames it to ZQ and leaves "YES". Any other
            ' number of parts throws, and the outer Catch logs it.
            If Log.Trace.UnitTestsMode Then
                Dim aQueryParts As String() = Log.Trace.Unit.InputString.Split("\"c)
                If aQueryParts.Length = 2 Then
                    ' the menu passes no query: the selected block's, as LoadNewQuery takes it
                    If iOldDataprovider Is Nothing Then iOldDataprovider = RDControl.MainDocument.CurrentSelection.GetCorrespondingBlock.Query
                    iOldDataprovider.QueryName = aQueryParts(0)
                    Log.Trace.Unit.InputString = aQueryParts(1)
                Else
                    Throw (New Exception("Wrong argumentsexception. Should be: <query_name>\<YES or NO>"))
                End If
            End If

            ' LoadNewQuery takes iOldDataprovider ByRef, so when it was Nothing it is filled here
            ' from the current selection's block, and the code below relies on that. The new query
            ' is already in QueryCollection, so every path that does not adopt it removes it
            ' again.
            lNewDataprovider = LoadNewQuery(iOldDataprovider) ' includes mode Static or masterdata 

            Log.Debug.Assert(lNewDataprovider IsNot Nothing, _
                             "DP Check: Query is not set!")
            If lNewDataprovider Is Nothing Then
                Message.Error(GetTextFromBW("900", "Check Dataprovider..."), GetTextFromBW("708", "Error when loading Query Metadata"))
                Exit Sub
            End If

            Dim lMessageQueryChanged As String = GetTextFromBW("901", _
                                                               "Query Definition of &1 has changed.", _
                                                               iOldDataprovider.QueryName)
            Dim lMessageQueryNotCompatible As String = GetTextFromBW("903", "Dataprovider is not compatible with current report design.")
            Dim lMessageNewStructureElements As String = lNewDataprovider.QueryName & ":" + vbNewLine + GetTextFromBW("909", "New structure elements will be added to the field catalog")

            ' Only a reloaded query that is still static is accepted. Otherwise a warning is
            ' shown, the new copy is removed, and the report is left unchanged.
            If lNewDataprovider.QueryType <> RDQuery.eQueryType.Static Then
                Message.Warning(lMessageQueryChanged, _
                                lMessageQueryNotCompatible)
                RDReportCommon.QueryCollection.Remove(lNewDataprovider.QueryID)
                Exit Sub
            End If

            ' A key figure structure on a different axis than before also makes the query
            ' incompatible with the current design, and it is handled in the same way.
            If lNewDataprovider.KeyFigDimension.Axis <> iOldDataprovider.KeyFigDimension.Axis Then
                Message.Warning(GetTextFromBW("901", "Query Definition of &1 has changed.", iOldDataprovider.QueryName), _
                                GetTextFromBW("903", "Dataprovider is not compatible with current report design."))

                RDReportCommon.QueryCollection.Remove(lNewDataprovider.QueryID)
                Exit Sub
            End If
            If Message.QuestionYesNo(GetTextFromBW("960", "Update Query?"), _
                                      lMessageNewStructureElements) = MsgBoxResult.Yes Then

                ' On Yes, the catalog is built for the new query while it still has its own ID.
                ' Then its entry is removed, it takes over the old ID, and it replaces the old
                ' entry, so anything referring to the old ID now finds the new definition. Fields
                ' no longer in the provider are deleted and the field list is redrawn.
                RDReportCommon.CreateBlockAndGenerateCatalogBWFieldsAndFilterElementsForQuery(lNewDataprovider, False)
                'replace query, possible that one component was moved
                RDReportCommon.QueryCollection.Remove(lNewDataprovider.QueryID)
                lNewDataprovider.QueryID = iOldDataprovider.QueryID
                RDReportCommon.QueryCollection.Remove(iOldDataprovider.QueryID)
                RDReportCommon.QueryCollection.Add(lNewDataprovider.QueryID, lNewDataprovider)
                Report.IsModified = True
                'Delete all BWFields which were removed from InfoProvider
                RDReportCommon.Report.DeleteFieldsRemovedFromDP(lNewDataprovider)

                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.FieldList, Nothing, Nothing)

            Else
                RDReportCommon.QueryCollection.Remove(lNewDataprovider.QueryID) 'unless it stays the same dataobject
            End If

        Catch ex As Exception
            ' On any failure the temporary new query is removed, so the collection keeps only the
            ' old entry. The backup made at the start stays in the backend.
            If lNewDataprovider IsNot Nothing Then
                RDReportCommon.QueryCollection.Remove(lNewDataprovider.QueryID)
            End If
            Log.Trace.Exception(ex, "Error in UpdateStaticQueryFields")
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads a query's metadata by building a new RDQuery from the old query's name, text and
    ''' kind. If no old query is given, the current selection's block supplies one, and because the
    ''' parameter is ByRef the caller sees that query too. Returns Nothing when there is no old
    ''' query or the new query has an empty name.
    ''' </summary>
    Private Function LoadNewQuery(ByRef eOldQuery As RDQuery) As RDQuery
        Dim lNewQuery As RDQuery
        Dim lCurrentSel As RDbElement = RDControl.MainDocument.CurrentSelection


        If eOldQuery Is Nothing Then
            If lCurrentSel IsNot Nothing _
            AndAlso lCurrentSel.GetCorrespondingBlock IsNot Nothing Then ' determines if sub level dynamic block
                eOldQuery = lCurrentSel.GetCorrespondingBlock.Query
            End If
        End If

        If eOldQuery Is Nothing Then
            Return Nothing
        End If


        Dim lQueryName As String = eOldQuery.QueryName
        Dim lQueryText As String = eOldQuery.QueryText
        Dim lIsQueryview As Boolean = eOldQuery.IsQueryView

        'Query Dependent Data
        lNewQuery = New RDQuery(lQueryName, lQueryText, lIsQueryview)
        If lNewQuery.QueryName = "" Then
            'load error?
            lNewQuery = Nothing
        Else
            RDReportCommon.addToQueryCollection(lNewQuery) '!! Leads to name extension is running query name (extended), therefore new query has to be considered
        End If
        Return lNewQuery
    End Function


#End Region

#Region "Open Report"

    ''' <summary>In case of Online Mode lets the user select a report in the backend and returns its technical name</summary>
    Private Function SelectReport(ByRef eReportName As String) As Boolean
        'search for form with open save dialog 
        RDReportCommon.SetMouseCursor(True)

        ' Works like SelectDataprovider but offers only enterprise reports. The cursor is reset
        ' right after the dialog, before the result is checked, so the error message for a missing
        ' technical name appears with the normal cursor.
        If Not CommunicationFactory.Connected Then
            CommunicationFactory.LogOn()
        End If

        Dim lResult As OSOpenResult

        Dim lOpenSaveServices As IOSServicesProvider = GetOpenSaveServicesProvider(OSDataProvType.Backend)
        lOpenSaveServices.B4HANA = CommunicationFactory.SAPConnection.B4HanaMode <> 0

        Try
            Log.Push(Log.Level.Trace, "Start Open Save Services")
            lResult = lOpenSaveServices.OpenObject( _
                BExObjectType.enterprisereport, , _
                RDControl.FindForm(), _
                GetTextFromBW("021", "Open Report"))

        Catch ex As Exception
            Log.Trace.Exception(ex, "Open Save Services Failure")
            RDReportCommon.SetMouseCursor(False)

            Return False
        End Try

        RDControl.Refresh()

        Log.Push(Log.Level.Trace, "Open Save Services Return")

        RDReportCommon.SetMouseCursor(False)

        ' Cancel returns False without a message. An object without a technical name shows an
        ' error and also returns False. In both cases eReportName keeps the value it came in with.
        If Not lResult Is Nothing Then
            If lResult.SelectedObjectInfo.ObjTechName = "" Then
                Message.Error(GetTextFromBW("203", "Load ..."), _
                              GetTextFromBW("704", "No technical name specified"))
                Return False
            End If
            eReportName = lResult.SelectedObjectInfo.ObjTechName
        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' creates new report:
    '''     populate Report properties in report table
    ''' method may invoke save report function depending on flag iAskForSave to ask for last report if user
    ''' has done some changes.
    ''' </summary>
    Public Sub CreateReport(Optional ByVal iQuery As RDQuery = Nothing, Optional ByVal iAskForSave As Boolean = True)
        ' Replaces the current report with a new one, restoring the caller's SuppressEvents value
        ' on both exits. With an existing report and iAskForSave True, the user may save or
        ' cancel, and cancel keeps the old report. With iAskForSave False the old report is
        ' replaced without being closed or unlocked. InitReport runs here only when no report
        ' exists yet.
        Dim lSupressEventsTemp As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True

        RDReportCommon.OnCurrentOperationChanged(GetTextFromBW("033", "Loading report..."))
        If Not mReport Is Nothing Then
            If iAskForSave Then
                If Not CloseReportWithSaveCheck() Then
                    RDCommon.SuppressEvents = lSupressEventsTemp
                    Exit Sub
                End If
            End If

        Else
            'nur wenn kein Report geladen ist und User Report geschlossen hat soll neuer aufgemacht werden
            InitReport()
        End If
        If Not iQuery Is Nothing Then
            ' the report's section finds its query in the collection by QueryID
            RDReportCommon.addToQueryCollection(iQuery)
            mReport = New RDReport(Me, iQuery)
            mReport.TechName = iQuery.QueryName
            mReport.Description = iQuery.QueryText ' Query Text

        Else
            ' A report without a query gets localized default names. SaveToBackend later
            ' recognizes the default description "New Report" and replaces it with the first
            ' query's text or a generated name.
            mReport = New RDReport(Me, GetTextFromBW("415", "NEW_REPORT"), GetTextFromBW("414", "New Report"))
        End If

        RDReportCommon.OnCurrentOperationChanged(GetTextFromBW("034", "Loading report finished"))
        RDCommon.SuppressEvents = lSupressEventsTemp
        RaiseEvent NewReport()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' closing report wrt lock handling and freeing memory
    ''' </summary>
    Public Sub CloseReport()
        ' Needs a loaded report: Report.TechName is read for the event before any other step.
        Log.Push(Log.Level.Trace, "Close Report")

        ' The host's results are captured on every path, offline and when the unlock fails too.
        RaiseEvent BeforeReportClose(Report.TechName)

        ' Online, the backend lock is released first; a new report holds none. When the unlock
        ' fails, the report stays open.
        If Not Offline Then
            Dim lUnlocked As Boolean
            If Report.IsNew Then
                lUnlocked = True
            ElseIf ReleaseLock(Report.TechName) Then
                lUnlocked = True
            Else
                Log.Push(Log.Level.Warning, "Could not unlock report: " & Report.TechName)
                lUnlocked = False
            End If

            If lUnlocked Then
                ' Report.Clear followed by InitReport empties the same report object and rebuilds
                ' the shared defaults. mReport is not set to Nothing, so callers such as
                ' CreateReport and DeleteReport can still read Report afterwards.
                Report.Clear()
                InitReport()
            Else
                Log.Push(Log.Level.Warning, "Could not unlock report: " & Report.TechName)
            End If
        Else
            Report.Clear()
            InitReport()
        End If
    End Sub

    Public Sub LoadReportFromLib()
    End Sub

#End Region

#Region "Save Queries"

    ''' <summary>
    ''' Builds the full designer XML: a Formatted_Report root with an optional tool comment, the
    ''' chosen format Version, the Formats node, the shared metadata node and the report node.
    ''' Reading it has side effects: it replaces RDReportCommon.SerializeXMLDocument, sets
    ''' pSaveVersion, and switches RDReportCommon.Version to that version while the nodes are
    ''' written, then back to gcMaxSaveVersion.
    ''' </summary>
    Public ReadOnly Property SerializeReport() As XmlDocument
        Get
            RDReportCommon.SerializeXMLDocument = New XmlDocument

            Dim lElmFormattedReport As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Formatted_Report")

            Dim lComment As XmlComment
            ' In unit-test mode no comment is written, so the output does not depend on the
            ' assembly version string.
            If Not Log.Trace.UnitTestsMode Then
                lComment = RDReportCommon.SerializeXMLDocument.CreateComment("BEx Report Designer" + RDCommon.RDAssemblyVersion)

                lElmFormattedReport.AppendChild(lComment)
            End If


            ' The version is set before any node is written, so every GetSerializedNode call below
            ' runs under the chosen version, and the Version element records the same value.
            pSaveVersion = DetermineVersion()
            RDReportCommon.Version = pSaveVersion
            Dim lVersion As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Version")
            lVersion.InnerText = pSaveVersion.ToString
            lElmFormattedReport.AppendChild(lVersion)

            ' DeserializeInt finds these children by their names rather than their position, and
            ' it processes Formats first, then the shared metadata, then the report.
            lElmFormattedReport.AppendChild(RDReportCommon.RDFormats.GetSerializedNode)
            lElmFormattedReport.AppendChild(RDReportCommon.GetSerializedNode)

            'Description: NOT relevant for backend export
            lElmFormattedReport.AppendChild(mReport.GetSerializedNode)
            RDReportCommon.SerializeXMLDocument.AppendChild(lElmFormattedReport)

            ' Debug-only consistency checks. Each non-empty DefaultStyle reference of a cell or
            ' text style must be 25 characters long, must be a key in RDFormats, and must appear
            ' as a Guid under Formats in the new XML. Empty references are skipped.
            Dim lList As XmlNodeList = RDReportCommon.SerializeXMLDocument.SelectNodes(".//CellStyle/DefaultStyle")
            For Each lNode As XmlNode In lList
                If lNode.InnerText <> String.Empty Then
                    Log.Debug.Assert(lNode.InnerText.Length = 25, "Must be guid")
                    Log.Debug.Assert(RDReportCommon.RDFormats.ContainsKey(lNode.InnerText), "No information provided")
                    Log.Debug.Assert(lElmFormattedReport.SelectSingleNode("./Formats/CellStyle/Guid[contains(.,'" + lNode.InnerText + "')]") IsNot Nothing, "Node must be saved in XML")
                End If
            Next

            Dim lList2 As XmlNodeList = RDReportCommon.SerializeXMLDocument.SelectNodes(".//TextStyle/DefaultStyle")
            For Each lNode As XmlNode In lList2
                If lNode.InnerText <> String.Empty Then
                    Log.Debug.Assert(lNode.InnerText.Length = 25, "Must be guid")
                    Log.Debug.Assert(RDReportCommon.RDFormats.ContainsKey(lNode.InnerText), "No information provided")
                    Log.Debug.Assert(lElmFormattedReport.SelectSingleNode("./Formats/TextStyle/Guid[contains(.,'" + lNode.InnerText + "')]") IsNot Nothing, "Node must be saved in XML")
                End If
            Next

            RDReportCommon.Version = RDConstants.gcMaxSaveVersion ' needs to be reset to default value to in order to serialize the latest version

            Return RDReportCommon.SerializeXMLDocument

        End Get

    End Property

    ''' <summary>
    ''' Serializes one element and appends the complete formats node to it, so the fragment carries
    ''' every registered format, not only the ones the element uses.
    ''' </summary>
    Public Function SerializeElement(ByVal iElement As RDbElement) As XmlElement
        Dim lResult As XmlElement = iElement.GetSerializedNode
        lResult.AppendChild(RDReportCommon.RDFormats.GetSerializedNode)
        Return lResult
    End Function

    Public Sub Deserialize_Report(ByVal lFileName As String)
        ' The report name is the part after the last backslash, minus the four characters of
        ' ".xml"; for example ...\Reports\ZREP.xml gives ZREP.
        Dim lReportName As String = Right(lFileName, Len(lFileName) - InStrRev(lFileName, "\"))
        lReportName = Mid(lReportName, 1, Len(lReportName) - Len(".xml"))
        Deserialize_Report(lFileName, lReportName)
    End Sub

    Public Sub Deserialize_Report(ByVal lFileName As String, ByVal lReportName As String)
        ' A new RDReport is assigned to the WithEvents mReport before the file is read, so
        ' DeserializeInt fills this new object. The whole file is read into memory before
        ' deserializing.
        mReport = New RDReport(Me, lReportName, "deserialized Report")
        Dim lContents As String
        Using SR As StreamReader = File.OpenText(lFileName)
            lContents = SR.ReadToEnd
        End Using
        DeSerialize(lContents)
    End Sub

    Private Function DeSerialize(ByVal iXMLString As String) As Boolean
        Try
            ' Decodes the stored string where needed, then deserializes. Any exception from
            ' parsing or model building is logged, shown as a load error and returned as False,
            ' which makes LoadReport unlock the report and open a blank one.
            Dim lXMLString As String = BExCAServices.StringUCEntityDecodeIfNecessary(iXMLString)
            Return DeserializeInt(lXMLString)
        Catch ex As Exception
            Log.Debug.Exception(ex)
            Message.Error(GetTextFromBW("203", "Load ..."), _
                           GetTextFromBW("701", "Error when loading Report XML"))
            Return False
        End Try
    End Function

    ''' <summary>takes XML string, deserialize it and updated al reportcomponents with data.</summary>
    ''' <param name="iXMLstring"></param>
    Private Function DeserializeInt(ByVal iXMLstring As String) As Boolean
        'read entire text stream as string variable
        Log.Push(Log.Level.Trace, "Load XML")
        RDReportCommon.SerializeXMLDocument.LoadXml(iXMLstring)
        Log.Push(Log.Level.Trace, "Deserialize Report")


        '______________________________
        '--Debug-Code---
        If DebugMode AndAlso Not Offline Then
            RDReportCommon.SerializeXMLDocument.Save(RDCommon.TempPath & "Reports\" & Report.TechName & ".xml")
        End If


        'must be the first sub node, but not necessarily the next sub node (comment tags possible in between)
        Dim lRTE As XmlNode = RDReportCommon.SerializeXMLDocument.SelectSingleNode("Formatted_Report")
        ' Formatted_Report is looked up as the document element by name, so comments before it do
        ' not matter. Without it the load fails with a message and returns False.
        If lRTE Is Nothing Then
            Message.Error("", GetTextFromBW("701", "Error when loading Report XML."))
            Return False
        End If

        ' Online, the version comes from the header table and is already in Report.LoadVersion,
        ' because LoadReport sets it before calling DeSerialize; the XML value is only compared in
        ' an assertion. Offline or during trace replay the XML version becomes the load version.
        ' Without a Version node LoadVersion is kept as it is.
        Dim lVersion As XmlNode = lRTE.SelectSingleNode("Version")
        If Not lVersion Is Nothing Then
            If Offline Or RDCommon.Trace.Runner.TraceIsRunning Then
                Report.LoadVersion = GetVersionNumberFromString(lVersion.InnerText)
            End If
            If Not Log.Trace.UnitTestsMode Then
                Log.Trace.Assert(Report.LoadVersion = GetVersionNumberFromString(lVersion.InnerText), _
                          "Report Version inside XML not the same as in Header Table")
            End If
        End If


        ' Every deserializer below runs under the report's stored format version. The version is
        ' reset to gcMaxSaveVersion afterwards, and also on failure, so later serialization uses
        ' the newest format.
        RDReportCommon.Version = Report.LoadVersion

        Dim lSuppressEvents As Boolean = RDCommon.SuppressEvents
        ' Events are suppressed while the whole model is rebuilt. The caller's setting is restored
        ' on success and before the exception is rethrown.
        RDCommon.SuppressEvents = True

        Try
            ' The order matters: formats first, shared query metadata next, the report last, so
            ' the report's elements are read after the formats and queries they may refer to.
            ' Texts are only updated after all three have been read.
            RDReportCommon.RDFormats.Deserialize(lRTE.SelectSingleNode("Formats"))
            RDReportCommon.Deserialize(DirectCast(lRTE.SelectSingleNode("QueryMetaData"), XmlElement))
            'TEXTS MUST ALWAYS be deserialized last

            Log.Push(Log.Level.Trace, "Deserialize Report Start")
            mReport.Deserialize(DirectCast(lRTE.SelectSingleNode("Report"), XmlElement))
            Log.Push(Log.Level.Trace, "Deserialize Report End")

            ' The shared document is released once its content has been read into the model.
            RDReportCommon.SerializeXMLDocument = Nothing

            'Deserialization has to be independent of content or old data

            RDReportCommon.Version = RDConstants.gcMaxSaveVersion

            ' Texts are handled last: after UpdateReportTexts, SetReportTexts applies the backend
            ' texts that LoadReport stored in pErptTexts before calling DeSerialize. For offline
            ' loads pErptTexts still holds whatever an earlier online load left there, or an empty
            ' table.
            RDReportCommon.UpdateReportTexts()
            SetReportTexts(pErptTexts) ' set backend values
        Catch
            RDReportCommon.Version = RDConstants.gcMaxSaveVersion
            RDCommon.SuppressEvents = lSuppressEvents
            Throw
        End Try

        RDCommon.SuppressEvents = lSuppressEvents
        RaiseEvent NewReport()
        Return True
    End Function

#End Region

#Region "Report Functions"

    ''' <summary>
    ''' select and initalize report
    ''' </summary>
    Public Sub LoadReport()

        ' Online, the user picks a report first, so a cancelled dialog leaves the open report
        ' untouched. Only then is the old report closed with a save check, and cancelling that
        ' check aborts the load. Offline, a file dialog is used instead.
        Dim lReportName As String = ""

        Log.Push(Log.Level.Trace, "Load Report")

        If Not Offline Then

            If SelectReport(lReportName) Then                    'open common open save dialog
                If Not mReport Is Nothing Then                   ' close old report
                    Log.Push(Log.Level.Trace, "Close old Report")
                    If Not CloseReportWithSaveCheck() Then        'close report tests for IsModified and IsNew in Open Save Dialogue and closes report
                        Exit Sub
                    End If
                Else
                    'will only be called once when RD opens
                    InitReport()
                End If

                Log.Push(Log.Level.Trace, "Load Report : " & lReportName)

                LoadReport(lReportName)

            End If
        Else
            LoadReportOffline()
        End If
    End Sub

    ''' <summary>
    ''' loads the assigned report and all data providers
    ''' </summary>
    Public Sub LoadReport(ByVal iReport As String)

        ' Loads a stored report with two backend calls: the first only checks authorization, and
        ' the second reads the content and sets an enqueue lock. Every failure shows a message and
        ' falls back to CreateReport(), which opens a blank report. On success the header, text
        ' and version are copied into the report and the content XML is deserialized.
        Dim lHeader As New RSER_X_HEADER
        Dim lText As New RSER_X_TEXT
        Dim lTexts_OUT As New RSER_X_ERPTTEXTSTable  ' will be initialized as result table
        Dim lDataProv As New RSER_X_ERPTXREFTable  ' will be initialized as result table
        Dim lREPID_OUT As String = ""
        Dim lOBJVERS_OUT As String = ""
        Dim lVERSION_OUT As String = ""
        Dim lIPAR_Load As New RSER_IPAR_OBJGET
        Dim lEPAR_Load As New RSER_EPAR_OBJGET
        Dim lBICS_PROV_T_MESSAGE As New BICS_PROV_T_MESSAGE
        Dim lMSG_STRING As String = ""
        Dim lSubrc As Integer

        RDReportCommon.SetMouseCursor(True)

        Log.Push(Log.Level.Info, "Info: Loading Report: '" & iReport & "'")

        'delete old report
        If Not mReport Is Nothing Then
            mReport.Clear()
            mReport = Nothing
        End If

        'init base formats, fonts, style...
        InitReport()

        ' A placeholder report is created from header and text structures that have not been
        ' filled yet, so Report is never Nothing during the calls below. Its name, description and
        ' version are filled in after the load succeeds.
        mReport = New RDReport(Me, lHeader.REPORT_ID, lText.TEXT)

        ' core functions of BExAnalyzer
        Try

            ' Check -------- run RS_BEX_REPORT_LOAD_RFC first just to check authorization
            lIPAR_Load.OBJID = iReport
            ' CHECK_AUTH_ONLY "X" makes this first call a check only. The same parameter object is
            ' reused for the real load below once its flags have been changed.
            lIPAR_Load.CHECK_AUTH_ONLY = "X"
            CommunicationFactory.RS_BEX_REPORT_RFC.RS_BEX_REPORT_LOAD_RFC(lIPAR_Load, lOBJVERS_OUT, lREPID_OUT, _
                                                                          lHeader, lText, _
                                                                          lVERSION_OUT, lTexts_OUT, _
                                                                          lDataProv, _
                                                                          lSubrc, _
                                                                          lEPAR_Load, _
                                                                          lBICS_PROV_T_MESSAGE, _
                                                                          lMSG_STRING)
            If lSubrc <> 0 Then
                Log.Push(Log.Level.Warning, "Berechtigungsprüfung nicht erfolgreich subrc = " & lSubrc)
                ' When ProcessRFCMessages returns True, the message table returned by the call is
                ' shown in a detailed message box; otherwise a generic error with the title
                ' "Authority Check" appears.
                If RDCommon.ProcessRFCMessages(lMSG_STRING) Then
                    BExMessageGlobal.BExMsgBox(New BExMessages(lBICS_PROV_T_MESSAGE, lSubrc = 0), _
                                               GetTextFromBW("701", "Error when loading report"), _
                                               RDReportCommon.BExRD, Nothing, False, "", False)
                Else
                    Message.Error("Authority Check", GetTextFromBW("701", "Error when loading report"))
                End If
                ' CreateReport() with its default iAskForSave True first runs
                ' CloseReportWithSaveCheck on the placeholder, then opens a blank report.
                CreateReport()  'open new report
                RDReportCommon.SetMouseCursor(False)
                Exit Sub
            Else
                ' A successful check is not enough: the returned flags must grant both Display and
                ' Change, or a blank report is opened instead.
                If lEPAR_Load.DISPLAY_AUTH <> "X" Then
                    Message.Error("Error", GetTextFromBW("705", "No 'Display' Authorization for Report:") & " " & iReport)
                    CreateReport()  'open new report
                    RDReportCommon.SetMouseCursor(False)
                    Exit Sub
                End If
                If lEPAR_Load.CHANGE_AUTH <> "X" Then

                    Message.Error("Error", GetTextFromBW("706", "No 'Change' Authorization for Report:") & " " & iReport)
                    CreateReport()  'open new report
                    RDReportCommon.SetMouseCursor(False)
                    Exit Sub
                End If
            End If

            ' Enqueue 
            lIPAR_Load.CHECK_AUTH_ONLY = " "
            ' The second call turns off check-only mode and asks for the lock. The content XML
            ' that DeSerialize later reads arrives in lOBJVERS_OUT, and the format version arrives
            ' in lVERSION_OUT.
            lIPAR_Load.ENQUEUE_MODE = "X"
            CommunicationFactory.RS_BEX_REPORT_RFC.RS_BEX_REPORT_LOAD_RFC(lIPAR_Load, lOBJVERS_OUT, lREPID_OUT, _
                                                                          lHeader, lText, _
                                                                          lVERSION_OUT, lTexts_OUT, _
                                                                          lDataProv, _
                                                                          lSubrc, _
                                                                          lEPAR_Load, _
                                                                          lBICS_PROV_T_MESSAGE, _
                                                                          lMSG_STRING)

            If lSubrc <> 0 Then
                Log.Push(Log.Level.Warning, "Laden nicht erfolgreich subrc = " & lSubrc)
                If RDCommon.ProcessRFCMessages(lMSG_STRING) Then
                    BExMessageGlobal.BExMsgBox(New BExMessages(lBICS_PROV_T_MESSAGE, lSubrc = 0), _
                                               GetTextFromBW("701", "Error when loading report"), _
                                               RDReportCommon.BExRD, Nothing, False, "", False)
                Else
                    Message.Error("Error", GetTextFromBW("701", "Error when loading report"))
                End If

                CreateReport()  'open new report
                Exit Sub
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex, "Error occured while loading Report via RFC!")
            Message.Error("Error", GetTextFromBW("701", "Error when loading report"))
            Report.IsNew = False ' do not try to remove the lock afterwards
            ReleaseLock(iReport)
            CreateReport()  'open new report
            Exit Sub
        End Try

        '+++NOTE 0: content (XML) to be deserialized into RDReport
        '+++NOTE 1: format version (number) to be stored in RDReport and in repository: VERSION
        If Not CheckVersion(lVERSION_OUT) Then
            ' Reached when the stored format version is below 1 or above gcMaxSaveVersion.
            ' CheckVersion has already shown the reason, and here the report is unlocked and
            ' replaced by a blank one.
            Report.IsNew = False
            ReleaseLock(iReport)
            CreateReport()  'open new report
            Exit Sub
        End If

        'Master data of report
        Report.TechName = lHeader.REPORT_ID
        Report.Description = lText.TEXT
        ' LoadVersion must be set before DeSerialize, because DeserializeInt compares it with the
        ' XML's Version and uses it as RDReportCommon.Version while reading.
        Report.LoadVersion = GetVersionNumberFromString(lVERSION_OUT)
        ' The shared RDReportCommon.Report now points at this report, and SaveToBackendInt and the
        ' version checks read the report through it.
        RDReportCommon.Report = Report
        Report.IsNew = False

        ' DeserializeInt ends by passing pErptTexts to SetReportTexts, so the backend texts must
        ' be stored before DeSerialize is called.
        pErptTexts = lTexts_OUT 'TEXTS MUST ALWAYS be deserialized last

        'Report Design
        If DeSerialize(lOBJVERS_OUT) Then
            'set query view indicator in all
            SetQueryViewFlag(lDataProv)
        Else
            Report.IsNew = False
            ReleaseLock(iReport)
            CreateReport()  'open new report
        End If

        pRDControl.UpdateReportModelTree()

        Log.Push(Log.Level.Info, "Info: Report Loaded Successfully: '" & Report.TechName & "'")
        RDReportCommon.SetMouseCursor(False)
    End Sub

    ''' <summary>
    ''' Marks each data provider as a query or a query view from the backend cross-reference table.
    ''' TLOGO "ELEM" means a plain query and any other value means a view, matching the "ELEM" and
    ''' "QVIW" codes that SaveToBackendInt writes. COUNTER is converted to an integer and used as
    ''' the index into QueryCollection.
    ''' </summary>
    Private Sub SetQueryViewFlag(ByVal iDataProvXref As RSER_X_ERPTXREFTable)
        For Each lRow As RSER_X_ERPTXREF In iDataProvXref
            If lRow.TLOGO = "ELEM" Then
                DirectCast(RDReportCommon.QueryCollection.Item(CInt(lRow.COUNTER)), RDQuery).IsQueryView = False
            Else
                DirectCast(RDReportCommon.QueryCollection.Item(CInt(lRow.COUNTER)), RDQuery).IsQueryView = True
            End If
        Next
    End Sub

    ''' <summary>Set the text items in the report comparing the language dependent part
    '''          of the content XML with the translated texts from the backend</summary>
    ''' <param name="iReportTexts">texts from backend</param>
    ''' <remarks>Note that the texts from backend did not contain any text characters
    '''          which had to be escaped</remarks>
    Private Sub SetReportTexts(ByVal iReportTexts As RSER_X_ERPTTEXTSTable)
        Dim lText As RDCellComponent
        Dim lTexts As Hashtable
        Dim lBExText As String = ""

        Try

            ' retrieve text lines and concatenate text lines because of escaping
            lTexts = GetTextsByLines(iReportTexts)

            ' A difference in count is only traced; texts missing in the logon language fall back
            ' to FormatUntranslatedText below.
            If RDReportCommon.ReportTexts.Count <> lTexts.Count Then
                Log.Push(Log.Level.Trace, "No. of Texts retrieved from Server (" & RDReportCommon.ReportTexts.Count & _
                         ") differs from no. of texts in Report (" & lTexts.Count & _
                         "). This may happen if not all texts are translated.")
            End If

            ' retrieve translated texts for texts stored in report
            For Each lText In RDReportCommon.ReportTexts.Values
                ' The lookup uses the text's local key. The hashtable holds one joined entry per
                ' key, built by GetTextsByLines from the multi-line rows.
                If lTexts.Contains(lText.LangTextLocal.Key) Then
                    'replace InnerText with corresponding value from server, works as key of hash is unique
                    lText.SetLanguageText(lText.LangTextLocal.Key, CStr(lTexts.Item(lText.LangTextLocal.Key)))
                Else
                    lText.SetLanguageText(lText.LangTextLocal.Key, lText.FormatUntranslatedText(lText.LangTextLocal.Key))
                End If
            Next

            ' retrieve translated texts for program texts and BEx texts 
            For Each lText In RDReportCommon.CommonComponents.Values

                ' Common components get their texts elsewhere. Program texts come from the text
                ' pool by report name and key, with the untranslated form as fallback. BEx texts
                ' come from GetBExTextFromTable, and the value then in lBExText is applied. Other
                ' custom text types are left unchanged.
                Select Case lText.CustomTextType
                    'texts from different programs are possible but BW standard only uses one program text
                    Case RDCellComponent.eCustomTextType.ProgramText

                        lBExText = Communication.BExTextPool.BWTextReport(lText.LangTextABAPReport.ReportName, lText.LangTextABAPReport.Key, lText.FormatUntranslatedText(lText.LangTextABAPReport.Key))
                        lText.SetLanguageText(lText.LangTextABAPReport.Key, lBExText, lText.LangTextABAPReport.ReportName)
                    Case RDCellComponent.eCustomTextType.BExText
                        lText.GetBExTextFromTable(lText.LangTextCentral.Key, lBExText)
                        lText.SetLanguageText(lText.LangTextCentral.Key, lBExText)
                End Select
            Next
        Catch ex As Exception
            ' Any failure is only logged, so the report still opens, and texts not yet processed
            ' keep their current values.
            Log.Debug.Exception(ex, "Error when retrieving lang. dep. texts according to logon language")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds multi-line texts from backend rows, which SaveToBackendInt writes one per line with
    ''' TEXT_ORDNUMC 0, 1, 2 and so on. A row whose order is not greater than the previous row's
    ''' starts a new key, and a higher order appends to the current text after a line break. For
    ''' example, rows (A,0,x), (A,1,y), (B,0,z) give A = x, newline, y and B = z.
    ''' </summary>
    Private Function GetTextsByLines(ByVal iReportTexts As RSER_X_ERPTTEXTSTable) As Hashtable
        Dim lResult As New Hashtable
        Dim lTextRow As RSER_X_ERPTTEXTS
        Dim lLine As String = ""
        Dim lTextKey As String = ""
        Dim lOrder As Integer
        Dim lLastOrder As Integer = 1000
        Try

            For Each lTextRow In iReportTexts
                lOrder = CInt(lTextRow.TEXT_ORDNUMC)
                If lLastOrder >= lOrder Then
                    If lTextKey <> "" Then
                        ' A key that appears twice makes Hashtable.Add throw, as does a
                        ' non-numeric order in CInt. The exception is logged, and only the texts
                        ' collected up to that point are returned.
                        lResult.Add(lTextKey, lLine)
                    End If
                    lTextKey = lTextRow.TEXT_KEY
                    lLine = lTextRow.TEXT
                Else
                    'text has multiple lines
                    lLine = lLine & vbNewLine & lTextRow.TEXT
                End If
                lLastOrder = lOrder
            Next
            ' The last text has no following row to close it, so it is added after the loop; an
            ' empty input table gives an empty hashtable.
            If lTextKey <> "" Then
                lResult.Add(lTextKey, lLine)
            End If

        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
        Return lResult
    End Function

    ''' <summary>Simulates a loaded report by loading the report from a file on the disk</summary>
    Private Sub LoadReportOffline()

        Dim lOpenFileDialog As OpenFileDialog = New OpenFileDialog()
        Dim lReportName As String
        Dim lXMLDoc As New XmlDocument


        lOpenFileDialog.InitialDirectory = RDCommon.TempPath & "Reports\"
        lOpenFileDialog.Filter = "XML Doucments (*.xml)|*.xml|All Files (*.*)|*.*"
        ' Nothing changes when the dialog is cancelled. Otherwise the old report's event handlers
        ' are removed before it is dropped, shared state is reset, and the report name is the file
        ' name without its folder and without ".xml".
        If lOpenFileDialog.ShowDialog(RDReportCommon.Controller.RDControl) = DialogResult.OK Then
            If mReport IsNot Nothing Then
                mReport.RemoveEventHandlers()
                mReport = Nothing
            End If
            InitReport()
            lReportName = lOpenFileDialog.FileName.Replace("/", "\")
            lReportName = Right(lReportName, Len(lReportName) - InStrRev(lReportName, "\"))
            lReportName = Mid(lReportName, 1, Len(lReportName) - Len(".xml"))
            Deserialize_Report(lOpenFileDialog.FileName, lReportName)
            pRDControl.UpdateReportModelTree()
            ' so one could go at it right away, otherwise he would have to save first
            Report.IsNew = False
            ' otherwise it will prompt after opening to save it
        End If


    End Sub

    ''' <summary>Simulates saving a report onto the backend by writing the XML documents to disk in files named like the report technical name</summary>
    Public Sub SaveReportOffline()
        ' Writes three files named after the report's technical name, each in its own folder under
        ' TempPath: the Report Item XML in versions 1.0 and 2.0, and the designer XML.
        ' SerializeReport is read while the third call's arguments are evaluated, so pSaveVersion
        ' already holds the version just written when it becomes the load version.
        Dim lFileName As String

        lFileName = RDCommon.TempPath & "Reports_RI_V1_0\" & Report.TechName & ".xml"
        Write_RI_XML_To_File(lFileName, RI_XML_V1_0, False)

        lFileName = RDCommon.TempPath & "Reports_RI_V2_0\" & Report.TechName & ".xml"
        Write_RI_XML_To_File(lFileName, RI_XML_V2_0, False)

        lFileName = RDCommon.TempPath & "Reports\" & Report.TechName & ".xml"
        Write_RD_XML_ToFile(lFileName, SerializeReport, False)

        Report.LoadVersion = pSaveVersion
    End Sub

    ''' <summary>saves the given XML content into the given file. The file may reside in a directory which does not exist yet.</summary>
    ''' <param name="iFileName">Full name of file to be written</param>
    ''' <param name="iXMLDoc">XML document to be saved</param>
    ''' <param name="iCutGenerated">true, if all generated nodes shall be removed from the node before writing it into the file. looses .</param>
    ''' <remarks>if iCutGenerated is true, empty nodes with "{GENERATED} in the name attribute are deleted. This has an impact on later file comparison tests</remarks>
    Private Sub Write_RI_XML_To_File(ByVal iFileName As String, _
                                  ByVal iXMLDoc As XmlDocument, _
                                  ByVal iCutGenerated As Boolean)

        ' The folder is created first because it may not exist yet. Only the masking and saving
        ' steps are inside the try, where failures are logged.
        BExFileServices.CreatePathFN(iFileName.Substring(0, iFileName.LastIndexOf("\")))

        Try
            ' With iCutGenerated, both masking routines change the document in place before it is
            ' saved, so the caller's document object is changed too.
            If iCutGenerated Then
                ZZZRemoveChildren(iXMLDoc) ' necessary for bld testing
                ZZZRemoveGeneratedChildren(iXMLDoc)
            End If
            iXMLDoc.Save(iFileName)
        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try

    End Sub

    ''' <summary>saves the given XML content into the given file. The file may reside in a directory which does not exist yet.</summary>
    ''' <param name="iFilename">Full name of file to be written</param>
    ''' <param name="iXMLDoc">XML document to be saved</param>
    ''' <param name="iCutGenerated">true, if all generated nodes shall be removed from the node before writing it into the file. looses .</param>
    ''' <remarks>if iCutGenerated is true, empty nodes with "{GENERATED} in the name attribute are deleted. This has an impact on later file comparison tests</remarks>
    ' NOTE: this code will go away, when Reports deserialization gets removed. Otherwise there is a redundant dup of
    ' the above function Write_RI_XML_To_File
    Private Sub Write_RD_XML_ToFile(ByVal iFilename As String, _
                                     ByVal iXMLDoc As XmlDocument, _
                                     ByVal iCutGenerated As Boolean)
        ' Behaves like Write_RI_XML_To_File except that the target folder must already exist; a
        ' failure is logged as a warning with the file name.
        Try
            If iCutGenerated Then
                ZZZRemoveChildren(iXMLDoc) ' necessary for bld testing IsCustom attribute is removed
                ZZZRemoveGeneratedChildren(iXMLDoc)
            End If
            iXMLDoc.Save(iFilename)
        Catch ex As Exception
            Dim lMessage As String = ex.Message + vbNewLine + ex.StackTrace
            Log.Push(Log.Level.Warning, "Cannot write to file: " & iFilename)
            Log.Debug.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes four files from one chosen name: the designer XML, the masked designer XML, the
    ''' Report Item XML 2.0 and its masked form, as _RD, _RD_CUT, _RI and _RI_CUT. The prefix is
    ''' everything before the last ".xml", so ...\rep.xml gives ...\rep_RD.xml and so on. A name
    ''' without ".xml" makes Substring throw, which is logged. Each masked file is saved after its
    ''' unmasked one because masking changes the document in place.
    ''' </summary>
    Public Sub SaveToFile()
        Try
            'File Dialog
            Dim lSaveFileDialog As SaveFileDialog = New SaveFileDialog()
            Dim lSerializeXMLDocument As XmlDocument = New XmlDocument
            Dim lFileName As String
            Dim lFileNamePrefix As String
            lSaveFileDialog.InitialDirectory = RDCommon.TempPath & "Reports\"
            lSaveFileDialog.Filter = "XML Doucments (*.xml)|*.xml|All Files (*.*)|*.*"
            If lSaveFileDialog.ShowDialog(RDReportCommon.Controller.RDControl) = DialogResult.OK Then
                lFileName = lSaveFileDialog.FileName
                lFileNamePrefix = lFileName.Substring(0, lFileName.LastIndexOf(".xml"))


                lSerializeXMLDocument = SerializeReport
                lSerializeXMLDocument.Save(lFileNamePrefix & "_RD.xml")
                Me.RDControl.Controller.ZZZRemoveChildren(lSerializeXMLDocument)
                Me.RDControl.Controller.ZZZRemoveGeneratedChildren(lSerializeXMLDocument)


                lSerializeXMLDocument.Save(lFileNamePrefix & "_RD_CUT.xml")


                lSerializeXMLDocument = RI_XML_V2_0
                lSerializeXMLDocument.Save(lFileNamePrefix & "_RI.xml")
                Me.RDControl.Controller.ZZZRemoveChildren(lSerializeXMLDocument)
                Me.RDControl.Controller.ZZZRemoveGeneratedChildren(lSerializeXMLDocument)
                lSerializeXMLDocument.Save(lFileNamePrefix + "_RI_CUT.xml")
            End If

        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' starts recording trace command
    ''' </summary>
    Public Sub StartTrace()
        Try

            RDCommon.Trace.Recorder.RecordTrace = True
        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try
    End Sub


    ''' <summary>
    ''' stops recording trace command
    ''' </summary>
    Public Sub StopTrace()
        ' speichern verlängert die Zeit dass das letzte Kommando duchgeführt wird, dass Hourglass zu spät aufgehoben wird
        RDCommon.Trace.Recorder.RecordTrace = False ' stop now to not record the recording and saving of the trace which will cause a stop 
        Try
            RDCommon.Trace.Recorder.DumpToFile()
        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the RDTrace
    ''' </summary>
    Public Sub RunTrace()
        Try
            'Inside the following Method Trace needs to be intiated as it reads from an existing table and
            'only in case of success Runner.TraceIsRunning is true.
            RDCommon.Trace.Runner.LoadExecuteTrace()
        Catch ex As Exception
            Log.Trace.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' save report header data and all data providers to table RSER_R_HEADER and RSER_X_REPT
    ''' </summary>
    Public Function SaveToBackend(ByVal iSaveAs As Boolean) As Boolean

        ' Saves the report to the backend, asking for a name and description when the report is
        ' new or when Save As is used. Returns True only after a successful save. A cancelled
        ' dialog, an empty name or text, or a failed save returns False. After Save As, the lock
        ' on the old name is released.
        Dim lMessage As String

        ' IsNew is captured before the dialog can change it, so a failed Save As can restore it.
        Dim lIsNew As Boolean = Report.IsNew
        Dim lOverwrittenExisting As Boolean = False
        Dim lResult As OSSaveAsNewResult = Nothing

        If Not CommunicationFactory.Connected Then
            CommunicationFactory.LogOn()
        End If

        Dim lOldName As String = Report.TechName
        Dim lOldDescription As String = Report.Description

        Dim lOpenSaveServices As IOSServicesProvider = GetOpenSaveServicesProvider(OSDataProvType.Backend)
        lOpenSaveServices.B4HANA = CommunicationFactory.SAPConnection.B4HanaMode <> 0

        If Report.IsNew Or iSaveAs Then

            If iSaveAs Then
                lMessage = GetTextFromBW("206", "Save as ...")
            Else
                lMessage = GetTextFromBW("023", "Save Report")
            End If

            Dim lTechName As String = Report.TechName
            Dim lText As String = Report.Description
            ' A new report saved without Save As gets a proposed name from
            ' UniqueNameWithDate("EREP"), which is EREP_ followed by a 15-character timestamp, 20
            ' characters in all. If its description is still the default new-report text, the
            ' first query's text is offered, or the proposed name when there are no queries.
            If Report.IsNew And Not iSaveAs Then
                lTechName = UniqueNameWithDate("EREP")
                If lText = GetTextFromBW("414", "New Report") Then
                    If RDReportCommon.QueryCollection.Count > 0 Then
                        lText = (RDReportCommon.cRDQuery(RDReportCommon.QueryCollection.Item(1))).QueryText
                    Else
                        lText = lTechName
                    End If
                End If
            End If
            ' access error intermittent, if one clicks fast, otherwise corrsponding to visibility problem 
            lResult = lOpenSaveServices.SaveObjectAsNew( _
                                        BExObjectType.enterprisereport, _
                                        lTechName, _
                                        lText, _
                                        pRDControl.FindForm, _
                                        lMessage)
            RDControl.Refresh()
            ' A result with an empty technical name or text leaves the function with the default
            ' return value False, and the report keeps its old name and description.
            If Not lResult Is Nothing Then

                lTechName = lResult.ObjectInfo.ObjTechName
                If lTechName = "" Then
                    Exit Function
                Else
                    lText = lResult.ObjectInfo.ObjText
                    If lText = "" Then
                        Exit Function
                    End If
                End If

                Report.TechName = lTechName
                Report.Description = lText
                ' Records whether the user picked an existing object to overwrite. This decides
                ' IsNew below, which the save call passes on as IS_NEW.
                lOverwrittenExisting = lResult.ObjectSelectedForOverwrite

            Else
                Exit Function 'user pressed cancel 
            End If
        End If

        ' Save As into a new name marks the report as new so the backend creates it, while
        ' overwriting an existing object marks it as not new. A plain save of a new report also
        ' becomes not new when an existing object was overwritten.
        If iSaveAs Then
            If lOverwrittenExisting Then
                Report.IsNew = False
            Else
                Report.IsNew = True
                'Report verändert unter neuem Namen
                'Report neu unter neuem namen
                'Report unverändert unter neuem Namen
            End If
        Else
            If lOverwrittenExisting Then
                Report.IsNew = False
                'Report neu und unter existierenden Namen überschrieben
            End If
        End If

        ' The real save runs with a lock. On failure only Save As restores the previous identity;
        ' a plain save keeps the name chosen in the dialog.
        If Not SaveToBackendInt(False) Then
            'fehler always report is new
            If iSaveAs Then
                ' On failure, Save As restores the previous name, description and IsNew so the
                ' report keeps its old identity.
                Report.IsNew = lIsNew
                Report.TechName = lOldName
                Report.Description = lOldDescription
            End If

            lResult = Nothing
            Message.Error(GetTextFromBW("205", "Save") _
                          , GetTextFromBW("732", "Error when saving report") & vbNewLine & "Please record a backend trace (transaction code RSTT)")

            Return False
        Else

            ' A newly created object is passed to PostProcessSaveAsNew with the dialog result,
            ' while an existing one only gets its history entry updated. IsNew is read here before
            ' it is cleared below.
            If Report.IsNew Then
                lOpenSaveServices.PostProcessSaveAsNew(lResult)
            Else
                lOpenSaveServices.UpdateHistoryEntry(BExObjectType.enterprisereport, Report.TechName)
            End If

            ' pSaveVersion was set by SerializeReport inside SaveToBackendInt, so the report now
            ' records the format version it was stored with.
            Report.LoadVersion = pSaveVersion
            Report.IsNew = False
            Report.IsModified = False

            If iSaveAs Then
                ' After Save As the lock on the old name is released; the save call requested a
                ' lock for the new name through ENQUEUE_MODE.
                ReleaseLock(lOldName)
            End If

            'new in 7.0 SP10, re-open report
            'It is only possible to go into normal mode when OPQUERY is released.
            'document tables must be rebuild
            If Not CommunicationFactory.SAPConnection.CheckServerVersion("70008") Then
                ' Reached when CheckServerVersion("70008") returns False: the report is closed and
                ' loaded again from the backend under its current technical name.
                CloseReport()
                InitReport()
                LoadReport(Report.TechName)
            End If

            RDReportCommon.OnCurrentOperationChanged(GetTextFromBW("651", "Report was saved."))
            'update text in pane
            RDReportCommon.Report.Description = Report.Description
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, Nothing, Nothing)

            Return True
        End If

    End Function

    ''' <summary>
    ''' Call Function RS_BEX_REPORT_SAVE_RFC to save it in R3
    ''' </summary>
    ''' <param name="iBackup"></param>
    Private Function SaveToBackendInt(ByVal iBackup As Boolean) As Boolean
        ' Collects everything the save RFC needs and sends it in one call: header, text, data
        ' provider cross-references, language texts and both XML documents. In backup mode the
        ' report is stored under a timestamped copy of its name without a lock; otherwise it is
        ' stored under its own name with a lock. Returns False when the RFC reports an error or
        ' throws.
        Dim lDataProvider As RDQuery

        Dim lQueryXRef As RSER_X_ERPTXREF

        Dim lTechName As String
        Dim lLock As String


        Dim lTexts As New RSER_X_ERPTTEXTSTable
        Dim lTextRow As RSER_X_ERPTTEXTS

        Dim lQueryXRefTable As New RSER_X_ERPTXREFTable

        Dim lRFC_MSG As New BICS_PROV_T_MESSAGE
        Dim lMSG_STRING As String = ""

        Dim i As Integer
        Dim lSubrc As Integer

        Dim lXMLReport As String
        Dim lXMLRI As String
        Dim lMessage As String

        'GUI messages
        If iBackup Then
            ' UniqueNameWithDate keeps the whole result at 30 characters, so a technical name
            ' longer than 14 characters is cut before the underscore and the timestamp are added.
            lTechName = UniqueNameWithDate(Report.TechName)
            lMessage = GetTextFromBW("961", "Backing up Report ...")
            lLock = "" 'do not lock report
        Else
            lTechName = Report.TechName
            lMessage = GetTextFromBW("023", "Save Report") & " ..."
            lLock = "X"
        End If

        'HEADERdata
        Dim lHeader As New RSER_X_HEADER
        lHeader.REPORT_ID = lTechName
        lHeader.OBJVERS = "A"

        Dim lText2 As New RSER_X_TEXT
        lText2.REPORT_ID = lTechName
        lText2.TEXT = Report.Description

        Dim lIPAR_SAVE As New RSER_IPAR_OBJSET
        ' IS_NEW is "X" for a report that has not been stored yet; SaveToBackend sets IsNew
        ' beforehand according to Save As and overwrite.
        lIPAR_SAVE.IS_NEW = CStr(IIf( _
            Report.IsNew, _
            "X", _
            ""))
        lIPAR_SAVE.ENQUEUE_MODE = lLock

        'Table to contain the DP - could be replaced by: WRKBOOK_ID
        For i = 1 To RDReportCommon.QueryCollection.Count
            ' Each query in QueryCollection becomes one cross-reference row coded "QVIW" for views
            ' and "ELEM" for queries; SetQueryViewFlag reads the same codes back after a load.
            lDataProvider = DirectCast(RDReportCommon.QueryCollection.Item(i), RDQuery)
            lQueryXRef = New RSER_X_ERPTXREF
            With lQueryXRef
                .OBJNM = lDataProvider.QueryName
                If lDataProvider.IsQueryView Then
                    .TLOGO = "QVIW"
                Else
                    .TLOGO = "ELEM"
                End If
            End With
            lQueryXRefTable.Add(lQueryXRef)
        Next

        ' Texts are refreshed before they are collected, so the rows reflect the report's current
        ' texts.
        RDReportCommon.UpdateReportTexts()

        'Table to contain all text_symbols and texts to save
        For Each lRDCellComponent As RDCellComponent In RDReportCommon.ReportTexts.Values
            ' Each text is split at line breaks and stored as one row per line, numbered from 0 in
            ' TEXT_ORDNUMC, all in the connection's language, and GetTextsByLines joins the lines
            ' again on load. For example, a two-line text gives rows 0 and 1 under the same key.
            Dim country() As String = Split(lRDCellComponent.LangTextLocal.Text, vbNewLine)
            For i = 0 To country.Length - 1
                lTextRow = New RSER_X_ERPTTEXTS
                lTextRow.REPORT_ID = lTechName
                lTextRow.OBJVERS = "A"
                lTextRow.LANGU = CommunicationFactory.SAPConnection.BWLanguage
                lTextRow.TEXT_KEY = lRDCellComponent.LangTextLocal.Key
                lTextRow.TEXT_ORDNUMC = i.ToString
                lTextRow.TEXT = country(i)
                lTexts.Add(lTextRow)
            Next
        Next

        'change structure of dynamic block in static query: all rows are static
        For Each lblock As RDBlock In RDReportCommon.Report.getDynamicBlocks().Values
            Log.Trace.Assert(Not lblock.Query Is Nothing, "Dynamic Block has no Query")
            ' This repair must run before SerializeReport below, so the repaired row patterns are
            ' what gets stored.
            If lblock.Query.QueryType = RDQuery.eQueryType.Static Then
                RDReportCommon.Report.RepairCondRowpatterns(lblock)
            End If
        Next

        'Get XML and replace encoding with UTF-16
        lXMLReport = BExXMLShared.IndentString(SerializeReport)
        ' SerializeReport, read on the previous line, also sets pSaveVersion, which the RFC call
        ' below passes as the version, so the serialization must stay ahead of the call.
        lXMLReport = BExCAServices.StringUCEntityEncodeIfNecessary(lXMLReport)

        'Get Report Item XML and replace encoding with UTF-16
        If Info.Backend.isMinimumSP10 Then
            ' The backend level decides which Report Item XML version is sent, using the same
            ' isMinimumSP10 test as DetermineVersion.
            lXMLRI = BExXMLShared.IndentString(RI_XML_V2_0)
        Else
            lXMLRI = BExXMLShared.IndentString(RI_XML_V1_0)
        End If
        lXMLRI = BExCAServices.StringUCEntityEncodeIfNecessary(lXMLRI)

        'RFC Call
        RDReportCommon.OnCurrentOperationChanged(lMessage)
        RDReportCommon.SetMouseCursor(True)
        Try

            CommunicationFactory.RS_BEX_REPORT_RFC.RS_BEX_REPORT_SAVE_RFC(lXMLReport, _
                                                                          lXMLRI, _
                                                                          lHeader, lText2, lTexts, _
                                                                          lIPAR_SAVE, _
                                                                          pSaveVersion.ToString, _
                                                                          lSubrc, _
                                                                          lMSG_STRING, _
                                                                          lRFC_MSG, _
                                                                          lQueryXRefTable)

            RDReportCommon.SetMouseCursor(False)

            ' A non-zero return code is shown with the returned messages when ProcessRFCMessages
            ' allows it, otherwise as a plain error; Exit Function then returns False.
            If lSubrc <> 0 Then
                Dim lErrorMessage As String = GetTextFromBW("732", "Error when saving Report.")
                Log.Push(Log.Level.Error, lErrorMessage & " eSubrc :" & lSubrc)
                If RDCommon.ProcessRFCMessages(lMSG_STRING) Then
                    BExMessageGlobal.BExMsgBox(New BExMessages(lRFC_MSG, lSubrc = 0), _
                                               lErrorMessage, _
                                               RDReportCommon.BExRD, Nothing, False, "", False)
                Else
                    Message.Error("Error", lErrorMessage)
                End If

                Exit Function

            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, "Error when saving report")
            Return False
        End Try

        Log.Push(Log.Level.Info, "Info: Report Saved Successfully: '" & lTechName & "'")
        Return True
        'hier braucht nicht mehr sub destroy enqueue da im fehlerfall rollback und master beim commit geschrieben werden
    End Function

#End Region

#Region "Delete Query"

    ''' <summary>delete report</summary>
    Public Sub DeleteReport() ' Delete EREP has no effect on DP

        ' Deletes the current report in the backend after the user confirms; offline nothing
        ' happens. After a successful deletion the report is closed and a blank one is opened
        ' without a save prompt.
        If Not Offline Then
            'RFC message if subrc not 0
            Dim lTitle As String = GetTextFromBW("733", "Error when deleting Report.")
            Dim lMessage As String
            Dim lMessages As BExMessages = Nothing

            'GUI message
            lMessage = GetTextFromBW("607", "Do you really want to delete the report?")

            'Execute action?
            If Message.QuestionYesNo(RDReportCommon.BExRD, lMessage) _
            = MsgBoxResult.Yes Then
                Dim lDeleteResult As OSDeleteResult
                Dim lOpenSaveServices As IOSServicesProvider = GetOpenSaveServicesProvider(OSDataProvType.Backend)
                lOpenSaveServices.B4HANA = CommunicationFactory.SAPConnection.B4HanaMode <> 0
                Try
                    lDeleteResult = lOpenSaveServices.DeleteObject(BExObjectType.enterprisereport, Report.TechName, , , True, , RDReportCommon.BExRD, lMessages)
                    ' When nothing was deleted, an assertion is raised only if the check result
                    ' shows none of the known blockers: missing authorization, where-used entries,
                    ' or a lock by the user. In every such case the method stops and the report
                    ' stays open.
                    If Not lDeleteResult.Deleted Then
                        '1. Infobroker Rechte und Objekt gelockt schreiben wir hier nicht raus!
                        If lDeleteResult.CheckResult.Authorized _
                        AndAlso lDeleteResult.CheckResult.WhereUsedList.Count <= 0 _
                        AndAlso Not lDeleteResult.CheckResult.ObjLockedByUser Then
                            Log.Debug.Fail(lTitle)
                        End If
                        Exit Sub
                    Else
                        ' The report was deleted but the overall check was not OK: the returned
                        ' messages are shown, or an assertion is raised when there are none, and
                        ' the method stops without closing the report.
                        If Not lDeleteResult.CheckResult.OverallOK Then
                            If Not (lMessages Is Nothing) Then
                                BExMessageGlobal.BExMsgBox(New BExMessages(lMessages, lDeleteResult.Deleted), _
                                                           lTitle, _
                                                           RDReportCommon.BExRD, Nothing, False, "", False)
                            Else
                                Log.Debug.Fail(lTitle)
                            End If
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception
                    lDeleteResult = Nothing
                    Log.Debug.Exception(ex, "Error when deleting report")
                    Message.Error(GetTextFromBW("207", "Delete"), lTitle & vbNewLine & "Please record a backend trace (transaction code RSTT)")
                    Exit Sub
                End Try

                CloseReport()

                ' iAskForSave False skips the save prompt, so no save is offered for the report
                ' that was just deleted.
                CreateReport(, False)

                RDReportCommon.OnCurrentOperationChanged(GetTextFromBW("652", "Deleted report."))
            End If
        End If
    End Sub

#End Region

#Region "HELPER FUNCTIONS"


    ''' <summary>unlock report</summary>
    Public Function ReleaseLock(ByVal iReport As String) As Boolean

        ' Releases the backend lock on a report and returns True when the dequeue succeeded or
        ' returned a code of less than error severity. Offline, and for a new report with the
        ' given name, it returns False without calling the backend, since such a report holds no
        ' lock.
        Dim lSubrc As Integer
        Dim lErrorSeverityError As Boolean

        If Not Offline Then
            'check necessity
            If Report.TechName = iReport _
            AndAlso Report.IsNew Then
                Return False
            End If

            Dim lDEQUEUETable As RZX2.RSZW_IPAR_OBJDEQUEUETable = Nothing
            Dim lDEQUEUE As RZX2.RSZW_IPAR_OBJDEQUEUE
            Dim lErrText As String = Nothing

            RDReportCommon.OnCurrentOperationChanged(GetTextFromBW("653", "Unlocking Report..."))

            CommunicationFactory.RZX2.RZX2_OBJECT_DEQUEUE_CreateTables(lDEQUEUETable)
            If lSubrc <> 0 Then
                CommunicationFactory.HandleSubRc(lSubrc, lErrText, lErrorSeverityError)
                If lErrorSeverityError Then
                    Return False
                End If
            End If

            lDEQUEUE = New RZX2.RSZW_IPAR_OBJDEQUEUE()
            lDEQUEUE.OBJID = iReport
            lDEQUEUE.OBJTYPE = "ERPT"
            lDEQUEUE.DEQUEUE_MODE = "X"

            lDEQUEUETable.Add(lDEQUEUE)

            CommunicationFactory.RZX2.RZX2_OBJECT_DEQUEUE(lSubrc, lDEQUEUETable)
            ' HandleSubRc classifies the return code; only error severity makes the unlock fail,
            ' and any other code still counts as unlocked.
            If lSubrc <> 0 Then
                CommunicationFactory.HandleSubRc(lSubrc, lErrText, lErrorSeverityError)
                If lErrorSeverityError Then
                    Return False
                End If
            End If

            RDReportCommon.OnCurrentOperationChanged(GetTextFromBW("654", "Report unlocked."))
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Asks to save a modified report and closes it
    ''' </summary>
    Public Function CloseReportWithSaveCheck() As Boolean
        ' Yes (saved, or nothing to save) and No (discard) both close the report. Cancel, which
        ' includes a failed save, keeps the report open and returns False, which callers use to
        ' abort their operation.
        Dim lRet As MsgBoxResult = SaveModifiedReport()
        If lRet = MsgBoxResult.Yes Or lRet = MsgBoxResult.No Then
            CloseReport()
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Saves only modified Report
    ''' </summary>
    Public Function SaveModifiedReport() As MsgBoxResult

        ' Offline, with no report, or with an unmodified report it returns Yes without asking. For
        ' a modified report the user is asked; Yes saves, and a failed save becomes Cancel.
        Log.Push(Log.Level.Trace, "Save Modified Report")
        If Offline Then
            Return MsgBoxResult.Yes
        End If

        If Report Is Nothing Then

            Return MsgBoxResult.Yes

        Else
            If Report.IsModified Then
                Select Case Message.QuestionWithCancel("", _
                                                GetTextFromBW("601", "Do you want to save changes?"))
                    Case MsgBoxResult.Yes
                        If SaveToBackend(False) Then
                            Return MsgBoxResult.Yes
                        Else
                            Return MsgBoxResult.Cancel
                        End If
                    Case MsgBoxResult.No
                        Return MsgBoxResult.No
                    Case MsgBoxResult.Cancel
                        Return MsgBoxResult.Cancel
                    Case Else
                        Log.Debug.Fail("Case Else")
                End Select
            Else
                Return MsgBoxResult.Yes
            End If
        End If
    End Function


    ''' <summary>
    ''' Differs from SaveModifiedReport in two cases: with no report it returns Cancel, and a new
    ''' report is offered for saving even when it is not modified.
    ''' </summary>
    Public Function SaveReport() As MsgBoxResult

        Log.Push(Log.Level.Trace, "Save Report")

        If Offline Then
            Return MsgBoxResult.Yes
        End If

        If Report Is Nothing Then
            Return MsgBoxResult.Cancel
        End If

        If Report.IsModified Or Report.IsNew Then
            Select Case Message.QuestionWithCancel("", _
                                            GetTextFromBW("601", "Do you want to save changes?"))
                Case MsgBoxResult.Yes
                    If SaveToBackend(False) Then
                        Return MsgBoxResult.Yes
                    Else
                        Return MsgBoxResult.Cancel
                    End If
                Case MsgBoxResult.No
                    Return MsgBoxResult.No
                    'close anyway
                Case MsgBoxResult.Cancel
                    Return MsgBoxResult.Cancel
                Case Else
                    Log.Debug.Fail("Case Else")
            End Select
        Else
            Return MsgBoxResult.Yes
        End If
    End Function

    ''' <summary>
    ''' For example, "3.0" parses to 3 and passes when gcMaxSaveVersion is at least 3; a non-numeric
    ''' string parses to 0 and fails as below 1.
    ''' </summary>
    Private Function CheckVersion(ByVal iVersionString As String) As Boolean
        Dim lVersion As Integer = GetVersionNumberFromString(iVersionString)
        Log.Push(Log.Level.Trace, "Report Version: " & lVersion)
        If lVersion < 1 Then
            Message.Error("", GetTextFromBW("728", "Report Version is not valid:") & " """ & lVersion & """")
            Return False
        ElseIf lVersion > RDConstants.gcMaxSaveVersion Then
            Message.Error("", _
                          GetTextFromBW("729", "This Enterprise Report was edited with a more recent version of Report Designer.") & _
                          vbNewLine & GetTextFromBW("730", "Please upgrade BEx Frontend/Report Designer in order to open this Enterprise Report."))
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Keeps the part before the first dot and parses it, so "12.1" gives 12 and "7" gives 7. A
    ''' non-numeric part sets the Integer result to Nothing, which is 0.
    ''' </summary>
    Private Function GetVersionNumberFromString(ByVal iVersionString As String) As Integer
        Dim lVersion As String
        Dim lResult As Integer
        Dim lDot As Integer = InStr(iVersionString, ".")
        If lDot > 0 Then
            lVersion = Left(iVersionString, lDot - 1)
        Else
            lVersion = iVersionString
        End If

        If Not IsNumeric(lVersion) Then
            lResult = Nothing
        Else
            lResult = CInt(lVersion)
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Returns the Report Item XML version for the backend level. The newest level is tested first
    ''' and the first match wins: 2.5, then 2.4, 2.3 and 2.2, with 2.1 as the fallback.
    ''' </summary>
    Friend Function Determine_RI_Version() As String
        Dim lResult As String
        If Info.Backend.isEHPMinSP("70118") Then
            lResult = "2.5"
        ElseIf Info.Backend.isMinimumSP15 Then
            lResult = "2.4"
        ElseIf Info.Backend.isMinimumSP12 Then
            lResult = "2.3"
        ElseIf Info.Backend.isMinimumSP10 Then
            lResult = "2.2"
        Else
            lResult = "2.1"
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Determines the lowest format version which contains all features used in the report
    ''' </summary>
    Private Function DetermineVersion() As Integer
        ' Feature checks run from the newest format downward and return at the first hit, so the
        ' result is the version of the newest feature in use, and never lower than the starting
        ' value. For example, a report with merged cells and none of the newer features gets 25,
        ' or gcMinSaveVersion if that is higher.
        Dim lVersion As Integer
        If Info.Backend.isMinimumSP10 Then
            lVersion = RDConstants.gcMinSaveVersion
            If Info.Backend.isEHPMinSP("70118") Then
                ' Versions 31 and 30 are only possible when isEHPMinSP("70118") holds. There,
                ' language texts including the BExText type lead to 31, and charts flagged
                ' GrpLvlChart lead to 30.
                If CheckForLangDepTexts(True) Then
                    If lVersion < 31 Then lVersion = 31
                    Return lVersion
                End If
                If CheckForContextsensitiveCharts() Then
                    If lVersion < 30 Then lVersion = 30
                    Return lVersion
                End If
            End If
            If CheckForHierLevelFormatting() Then
                If lVersion < 29 Then lVersion = 29
                Return lVersion
            End If
            If CheckForConditionalSums_Or_ResultPosition() Then
                If lVersion < 28 Then lVersion = 28
                Return lVersion
            End If
            If CheckForElement(RDCellComponent.eComponentType.ReportField) Then
                If lVersion < 27 Then lVersion = 27
                Return lVersion
            End If
            If CheckForCustomPresentationAndChoice() Then
                If lVersion < 26 Then lVersion = 26
                Return lVersion
            End If
            If CheckForMerges() Then
                If lVersion < 25 Then lVersion = 25
                Return lVersion
            End If
            If CheckForExtendedPresentations() Then
                If lVersion < 24 Then lVersion = 24
                Return lVersion
            End If
            ' The plain text check, which counts only report and program texts, and any BWChart
            ' both lead to 23. When none of the listed features is used, the starting
            ' gcMinSaveVersion is returned.
            If CheckForLangDepTexts(False) Or CheckForElement(RDCellComponent.eComponentType.BWChart) Then
                If lVersion < 23 Then lVersion = 23
                Return lVersion
            End If
        Else
            ' Older backends start at 9. Variable elements lead to 11 and return at once, while
            ' filter elements raise the version to 10 and fall through to the final return.
            lVersion = 9
            If CheckForElement(RDCellComponent.eComponentType.VariableElement) Then
                If lVersion < 11 Then lVersion = 11
                Return lVersion
            End If
            If CheckForElement(RDCellComponent.eComponentType.FilterElement) Then
                If lVersion < 10 Then lVersion = 10
            End If
        End If
        Return lVersion
    End Function

    ''' <summary>
    ''' Check for ComponentTypes
    ''' </summary>
    ''' <param name="iType"></param>
    Private Function CheckForElement(ByVal iType As RDCellComponent.eComponentType) As Boolean
        ' Scans the rows, cells and components of the report and returns at the first component of
        ' the given type; an empty report gives False.
        For Each lvRow As RDRow In Report.GetRows.Values
            For Each lvCell As RDCell In lvRow.getCells.Values
                For Each lvComp As RDCellComponent In lvCell.Components.Values
                    If lvComp.Type = iType Then Return True
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Check for Merges
    ''' </summary>
    Private Function CheckForMerges() As Boolean
        For Each lvRow As RDRow In Report.GetRows.Values
            For Each lvCell As RDCell In lvRow.getCells.Values
                If lvCell.isMerged Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Check for language dependent texts
    ''' </summary>
    Private Function CheckForLangDepTexts(Optional ByVal iExtended As Boolean = False) As Boolean
        For Each lvRow As RDRow In Report.GetRows.Values
            For Each lvCell As RDCell In lvRow.getCells.Values
                For Each lvComp As RDCellComponent In lvCell.Components.Values
                    If lvComp.Type = RDCellComponent.eComponentType.CustomText Then
                        ' Report texts and program texts always count; BExText texts only with iExtended.
                        If lvComp.CustomTextType = RDCellComponent.eCustomTextType.ReportText Or _
                        lvComp.CustomTextType = RDCellComponent.eCustomTextType.ProgramText Then    'only 7.0 SP10
                            Return True
                        End If
                        If iExtended Then
                            If lvComp.CustomTextType = RDCellComponent.eCustomTextType.BExText Then     'must become 7.0 SP12 (or 7.0 2007)
                                Return True
                            End If
                        End If
                    End If

                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Check for extended presentations of BW fields
    ''' </summary>
    Private Function CheckForExtendedPresentations() As Boolean
        For Each lvRow As RDRow In Report.GetRows.Values
            For Each lvCell As RDCell In lvRow.getCells.Values
                For Each lvComp As RDCellComponent In lvCell.Components.Values
                    If lvComp.Type = RDCellComponent.eComponentType.BWField Then
                        ' Key and text presentations do not count. Every other listed type,
                        ' including CUSTOM, returns True. An unknown type only reaches a debug
                        ' stop, and the scan continues.
                        Select Case lvComp.CellContext.Presentation.Type
                            Case RDPresentation.ePresentation.DISPLAY_KEY
                            Case RDPresentation.ePresentation.TEXT
                            Case RDPresentation.ePresentation.DISPLAY_KEY_MIXED_COMPOUNDMENT, _
                                 RDPresentation.ePresentation.DISPLAY_KEY_NOT_COMPOUND, _
                                 RDPresentation.ePresentation.SHORT_TEXT, _
                                 RDPresentation.ePresentation.MIDDLE_TEXT, _
                                 RDPresentation.ePresentation.LONG_TEXT
                                Return True
                            Case RDPresentation.ePresentation.CUSTOM
                                Return True
                            Case Else
                                Log.Debug.StopHere("unknown Presentation")
                        End Select
                    End If
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Check for custom presentations and presentation choices
    ''' </summary>
    Private Function CheckForCustomPresentationAndChoice() As Boolean
        For Each lvQuery As RDQuery In RDReportCommon.QueryCollection.Values
            If CheckDimPresentations(lvQuery.RowDimensions) Then Return True
            If CheckDimPresentations(lvQuery.ColDimensions) Then Return True
            If CheckDimPresentations(lvQuery.SlicerDimensions) Then Return True
        Next
        Return False
    End Function

    Private Function CheckDimPresentations(ByVal iDimensions As SortedList) As Boolean
        ' A dimension counts when it offers any presentation choice, has more than two
        ' presentations, or has a CUSTOM one. For example, exactly two non-custom presentations
        ' without choices do not count.
        For Each lvDimensionNode As RDDimension In iDimensions.Values
            If lvDimensionNode.PresentationsChoice.Count > 0 Then Return True
            If lvDimensionNode.Presentations.Count > 2 Then Return True
            For Each lvDimension As RDPresentation In lvDimensionNode.Presentations
                If lvDimension.Type = RDPresentation.ePresentation.CUSTOM Then Return True
            Next
        Next
        Return False
    End Function


    Private Function CheckForConditionalSums_Or_ResultPosition() As Boolean
        ' Check Aggregates
        For Each lvAgg As RDBlock In RDReportCommon.Report.getDynamicBlocks.Values
            ' Conditional sums in any row pattern of a dynamic block, or any query that shows
            ' results at the top, lead to the same format version.
            For Each lvRowp As RDRowpattern In lvAgg.RowPatterns.Values
                If lvRowp.IsConditionalSum Then Return True
            Next
        Next
        For Each lvPos As RDQuery In RDReportCommon.QueryCollection.Values
            If lvPos.Result_Position_Top Then Return True
        Next
        Return False
    End Function

    Private Function CheckForHierLevelFormatting() As Boolean
        ' Check if DO Formatting has been done for a hier level
        For Each lvAgg As RDBlock In RDReportCommon.Report.getDynamicBlocks.Values
            For Each lvRowp As RDRowpattern In lvAgg.RowPatterns.Values
                ' A row pattern for a hierarchy node counts only when its level is 0 or higher.
                If lvRowp.isHierNode AndAlso lvRowp.HierNode.Level >= 0 Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    Private Function CheckForContextsensitiveCharts() As Boolean

        For Each lvRow As RDRow In Report.GetRows.Values
            For Each lvCell As RDCell In lvRow.getCells.Values
                For Each lvComp As RDCellComponent In lvCell.Components.Values
                    ' Only charts flagged GrpLvlChart count here; plain charts are caught by the
                    ' later check in DetermineVersion.
                    If lvComp.Type = RDCellComponent.eComponentType.BWChart _
                    AndAlso lvComp.GrpLvlChart Then
                        Return True
                    End If
                Next
            Next
        Next

        Return False

    End Function

    ''' <summary>
    ''' Backend language texts from the last LoadReport, which DeserializeInt hands to
    ''' SetReportTexts. The field starts as an empty table and is not reset by offline loads.
    ''' </summary>
    Private pErptTexts As New RSER_X_ERPTTEXTSTable

    ''' <summary>
    ''' Builds prefix_timestamp from UTC time with one-second resolution and at most 30 characters.
    ''' Successive calls on the same instance always get different timestamps.
    ''' </summary>
    Private Function UniqueNameWithDate(ByVal iPrefix As String) As String
        ' Static, so the last time used is kept between calls on this controller instance.
        Static sLastSaveTime As Date
        Dim lResult As String
        Dim lLength As Integer
        Dim lDate As Date
        lDate = DateTime.UtcNow
        ' A clock that went backwards is held at the last time used, and any time within one
        ' second of it is moved one second later. Results are therefore at least one second apart,
        ' and two calls within the same second still get different names.
        If lDate < sLastSaveTime Then lDate = sLastSaveTime ' in case of time switch backwards
        If lDate < sLastSaveTime.AddSeconds(1) Then
            lDate = lDate.AddSeconds(1)
        End If
        sLastSaveTime = lDate
        lResult = lDate.ToString("yyyyMMdd_HHmmss")

        ' The timestamp has 15 characters, so the prefix is cut to 30 - 15 - 1 = 14 characters.
        ' "EREP" stays whole, while a 20-character name loses its last 6.
        lLength = 30 - Len(lResult) - 1
        Return Left(iPrefix, lLength) & "_" & lResult
    End Function

#End Region

#Region "Framework for headless development"


    Public Sub InsertStaticSection()
        pRDControl.InsertSection("static")
    End Sub

    ''' <summary>
    ''' deletes the current block
    ''' </summary>
    Public Sub DeleteBlock(Optional ByVal iAskForDelete As Boolean = True)
        pRDControl.DeleteSection(iAskForDelete)
    End Sub
#End Region

#Region "Zzz-Account for Traces and Regressions"

    ''' <summary>
    ''' Masks values that differ between otherwise equal documents so that saved XML can be
    ''' compared. Non-empty Parent values of static, page header and page footer row patterns become
    ''' PARENT_REMOVED. The Guid of each component named "Field: Expander" and every static block
    ''' Guid become GENERATED, as do non-empty name attributes of expander and staticsection
    ''' elements. The document is changed in place.
    ''' </summary>
    Public Sub ZZZRemoveChildren(ByRef lDocument As XmlDocument, _
                             Optional ByVal iMode As String = "")

        Dim lnodes As XmlNodeList

        lnodes = lDocument.SelectNodes("//staticBlock/RowPattern/Parent")
        For Each lnode As XmlNode In lnodes
            If lnode.InnerText <> String.Empty Then
                lnode.InnerText = "PARENT_REMOVED"
            End If
        Next

        lnodes = lDocument.SelectNodes("//PageHeader/RowPattern/Parent")
        For Each lnode As XmlNode In lnodes
            If lnode.InnerText <> String.Empty Then
                lnode.InnerText = "PARENT_REMOVED"
            End If
        Next
        lnodes = lDocument.SelectNodes("//PageFooter/RowPattern/Parent")
        For Each lnode As XmlNode In lnodes
            If lnode.InnerText <> String.Empty Then
                lnode.InnerText = "PARENT_REMOVED"
            End If
        Next

        lnodes = lDocument.SelectNodes("//Component")
        For Each lnode As XmlNode In lnodes
            If lnode.SelectSingleNode("./Name").InnerText = "Field: Expander" Then
                lnode.SelectSingleNode("./Guid").InnerText = "GENERATED"
            End If
        Next

        lnodes = lDocument.SelectNodes("//staticBlock/Guid")
        For Each lnode As XmlNode In lnodes
            lnode.InnerText = "GENERATED"

        Next

        'Report Texts are deserialized in a sorted List but in deserialization the rest of the data is in the order of creation and not sort order
        ' so a report will alway be different to the original report because of list order changes


        'Static Section Names (reports and query based)

        Dim lListK As XmlNodeList = lDocument.SelectNodes("//expander")
        For Each lNode As XmlNode In lListK
            If lNode.Attributes.Count > 0 Then
                Dim lNodeAttributeNAME As XmlNode = lNode.Attributes.GetNamedItem("name")
                If Not lNodeAttributeNAME Is Nothing Then
                    If lNodeAttributeNAME.Value <> String.Empty Then
                        lNodeAttributeNAME.Value = "GENERATED"
                    End If
                End If
            End If
        Next

        'Cut Node Box: Cut Generated Static Section names 
        'all static sections get same name GENERATED
        Dim lListS As XmlNodeList = lDocument.SelectNodes("//staticsection")
        For Each lNode As XmlNode In lListS
            If lNode.Attributes.Count > 0 Then
                Dim lNodeAttributeNAME As XmlNode = lNode.Attributes.GetNamedItem("name")
                If Not lNodeAttributeNAME Is Nothing Then
                    If lNodeAttributeNAME.Value <> String.Empty Then
                        lNodeAttributeNAME.Value = "GENERATED"
                    End If
                End If
            End If
        Next

    End Sub

    ' Reduce all differences resulting from GUID names, generated Scroll Areas

    Public Sub ZZZRemoveChildren(ByRef lDocument As XmlDocument, _
                                 ByVal iNodes() As String)

        ' Masks the text of every node that each given XPath matches with NODE_REMOVED; empty
        ' nodes stay empty, so whether a value was present still shows when files are compared.
        For Each lNamenNode As String In iNodes
            Dim lnodes As XmlNodeList = lDocument.SelectNodes(lNamenNode)
            For Each lnode As XmlNode In lnodes
                If lnode.InnerText <> String.Empty Then
                    lnode.InnerText = "NODE_REMOVED"
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Entfernen von Formatversionen (Master Guid) für Formate, sodass Vergleich gegen alte Versionen sind
    ''' </summary>
    ''' <param name="lDocument"></param>
    Public Sub ZZZRemoveGeneratedChildren(ByRef lDocument As XmlDocument, _
                                          Optional ByVal iOnlyChangableEntries As Boolean = False)


        ' Removes the generator comments from the top level and from the root element, then masks
        ' generated identifiers. Each removal loop stops after its first hit, so it does not go on
        ' over a child list it has just changed, and at most one marker of each kind is removed
        ' per level. With iOnlyChangableEntries True, only Guid, Format and staticsection names
        ' are masked.
        Dim lnodes As XmlNodeList

        For Each lNode As XmlNode In lDocument.ChildNodes
            If lNode.InnerText.IndexOf("Report Designer, Revision") > -1 Then
                lDocument.RemoveChild(lNode)
                Exit For
            End If
        Next

        For Each lNode As XmlNode In lDocument.ChildNodes
            If lNode.InnerText.IndexOf("Report Item XML generated by SAP BEx Report Designer") > -1 Then
                lDocument.RemoveChild(lNode)
                Exit For
            End If
        Next

        ' The same markers are also searched among the root element's children, because
        ' SerializeReport appends its comment inside Formatted_Report rather than at document
        ' level.
        For Each lNode As XmlNode In lDocument.FirstChild.ChildNodes
            If lNode.InnerText.IndexOf("Report Designer, Revision") > -1 Then
                lDocument.FirstChild.RemoveChild(lNode)
                Exit For
            End If
        Next

        For Each lNode As XmlNode In lDocument.FirstChild.ChildNodes
            If lNode.InnerText.IndexOf("Report Item XML generated by SAP BEx Report Designer") > -1 Then
                lDocument.FirstChild.RemoveChild(lNode)
                Exit For
            End If
        Next

        If Not iOnlyChangableEntries Then


            ' Unlike ZZZRemoveChildren, every non-empty Parent element anywhere in the document is
            ' masked, and as GENERATED rather than PARENT_REMOVED.
            lnodes = lDocument.SelectNodes("//Parent") ' contains a Guid value
            For Each lnode As XmlNode In lnodes
                If lnode.InnerText <> String.Empty Then
                    lnode.InnerText = "GENERATED"
                End If
            Next


            lnodes = lDocument.SelectNodes("//DefSt")
            For Each lnode As XmlNode In lnodes
                If Not lnode.InnerText = String.Empty Then
                    lnode.InnerText = "GENERATED"
                End If
            Next


            lnodes = lDocument.SelectNodes("//DefaultStyle")
            For Each lnode As XmlNode In lnodes
                If lnode.InnerText <> String.Empty Then
                    lnode.InnerText = "GENERATED"
                End If
            Next

            Dim lListText As XmlNodeList = lDocument.SelectNodes("//text")
            For Each lNode As XmlNode In lListText
                If lNode.Attributes.Count > 0 Then
                    Dim lNodeAttributeNAME As XmlNode = lNode.Attributes.GetNamedItem("name")
                    If Not lNodeAttributeNAME Is Nothing Then
                        If lNodeAttributeNAME.Value <> String.Empty Then
                            lNodeAttributeNAME.Value = "GENERATED"
                        End If
                    End If
                End If
            Next

            Dim lListRowpattern As XmlNodeList = lDocument.SelectNodes("//rowpattern")
            For Each lNode As XmlNode In lListRowpattern
                If lNode.Attributes.Count > 0 Then
                    Dim lNodeAttributeNAME As XmlNode = lNode.Attributes.GetNamedItem("name")
                    If Not lNodeAttributeNAME Is Nothing Then
                        If lNodeAttributeNAME.Value <> String.Empty Then
                            lNodeAttributeNAME.Value = "GENERATED"
                        End If
                    End If
                End If
            Next

            Dim lListChart As XmlNodeList = lDocument.SelectNodes("//chart")
            For Each lNode As XmlNode In lListChart
                If lNode.Attributes.Count > 0 Then
                    Dim lNodeAttributeNAME As XmlNode = lNode.Attributes.GetNamedItem("name")
                    If Not lNodeAttributeNAME Is Nothing Then
                        If lNodeAttributeNAME.Value <> String.Empty Then
                            lNodeAttributeNAME.Value = "GENERATED"
                        End If
                    End If
                End If
            Next

            Dim lListImage As XmlNodeList = lDocument.SelectNodes("//image")
            For Each lNode As XmlNode In lListImage
                If lNode.Attributes.Count > 0 Then
                    Dim lNodeAttributeNAME As XmlNode = lNode.Attributes.GetNamedItem("name")
                    If Not lNodeAttributeNAME Is Nothing Then
                        If lNodeAttributeNAME.Value <> String.Empty Then
                            lNodeAttributeNAME.Value = "GENERATED"
                        End If
                    End If
                End If
            Next

            Dim lListGrid As XmlNodeList = lDocument.SelectNodes("//grid")
            For Each lNode As XmlNode In lListGrid
                If lNode.Attributes.Count > 0 Then
                    Dim lNodeAttributeNAME As XmlNode = lNode.Attributes.GetNamedItem("name")
                    If Not lNodeAttributeNAME Is Nothing Then
                        If lNodeAttributeNAME.Value <> String.Empty Then
                            lNodeAttributeNAME.Value = "GENERATED"
                        End If
                    End If
                End If
            Next

            Dim lListExpander As XmlNodeList = lDocument.SelectNodes("//expander")
            For Each lNode As XmlNode In lListExpander
                If lNode.Attributes.Count > 0 Then
                    Dim lNodeAttributeNAME As XmlNode = lNode.Attributes.GetNamedItem("name")
                    If Not lNodeAttributeNAME Is Nothing Then
                        If lNodeAttributeNAME.Value <> String.Empty Then
                            lNodeAttributeNAME.Value = "GENERATED"
                        End If
                    End If
                End If
            Next


            ' The six default style elements are masked even when they are empty, unlike the other
            ' nodes here.
            lListExpander = lDocument.SelectNodes("//DefaultHeadCellStyle")
            For Each lNode As XmlNode In lListExpander
                lNode.InnerText = "GENERATED"
            Next
            lListExpander = lDocument.SelectNodes("//DefaultFootCellStyle")
            For Each lNode As XmlNode In lListExpander
                lNode.InnerText = "GENERATED"
            Next
            lListExpander = lDocument.SelectNodes("//DefaultDetailCellStyle")
            For Each lNode As XmlNode In lListExpander
                lNode.InnerText = "GENERATED"
            Next

            lListExpander = lDocument.SelectNodes("//DefaultHeadTextStyle")
            For Each lNode As XmlNode In lListExpander
                lNode.InnerText = "GENERATED"
            Next
            lListExpander = lDocument.SelectNodes("//DefaultFootTextStyle")
            For Each lNode As XmlNode In lListExpander
                lNode.InnerText = "GENERATED"
            Next
            lListExpander = lDocument.SelectNodes("//DefaultDetailTextStyle")
            For Each lNode As XmlNode In lListExpander
                lNode.InnerText = "GENERATED"
            Next


        End If

        ' Guid and Format values are masked in both modes, so comparisons never depend on
        ' generated identifiers or format references.
        lnodes = lDocument.SelectNodes("//Guid") ' contains a Guid value
        For Each lnode As XmlNode In lnodes
            If lnode.InnerText <> String.Empty Then
                lnode.InnerText = "GENERATED"
            End If
        Next


        lnodes = lDocument.SelectNodes("//Format") ' contains a Page Format or Comp Format value
        For Each lnode As XmlNode In lnodes
            If lnode.InnerText <> String.Empty Then
                lnode.InnerText = "GENERATED"
            End If
        Next


        Dim lListS As XmlNodeList = lDocument.SelectNodes("//staticsection")
        For Each lNode As XmlNode In lListS
            If lNode.Attributes.Count > 0 Then
                Dim lAttribute As XmlNode = lNode.Attributes.GetNamedItem("name")
                If Not lAttribute Is Nothing Then
                    If lAttribute.Value <> String.Empty Then
                        lAttribute.Value = "GENERATED"
                    End If
                End If
            End If
        Next


    End Sub

#End Region

End Class
