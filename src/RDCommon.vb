Imports System.IO
Imports System.Xml
Imports System.Configuration
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.Communication
Imports Syncfusion.Windows.Forms.Tools.XPMenus

''' <summary>
''' Settings, texts, dialogs and types shared by the whole designer. Every member is Shared; the
''' project imports this class, so its members and nested types are also used bare.
''' </summary>
Public Class RDCommon

#Region "Types"

    ''' <summary>
    ''' What has to be redrawn after a change. RDControl.OnElementChanged and
    ''' RDReportCommon.OnElementChanged test the flags Grid, Formats, Page, NoProperties,
    ''' NoTreeSelection, ReportStructureTree, ComponentsTree, RowHeightChanged, ClearOtherGrids,
    ''' BackgroundThread, BlockingThread, OnlySelectionChanged and PasteEventDoNotClearClipboard;
    ''' these and Properties have a bit of their own. Callers also add the detail flags Cells ...
    ''' Redraw with "+" to such a flag, so they have bits of their own too (no view reacts to them
    ''' alone; any flag but None and OnlySelectionChanged marks the report modified). All other
    ''' names are combinations of the bits their callers mean: All = every view (grid, format
    ''' catalog, properties, both trees, not Page, which also resets the scroll position), the
    ''' grid-like names = Grid, the format-like names = Grid + Formats, structure changes = Grid +
    ''' ReportStructureTree, Reset = Grid without marking the report modified.
    ''' </summary>
    <Flags()> Public Enum RedrawMode As Integer
        None = 0
        Grid = &H1
        Formats = &H2
        Page = &H4
        Properties = &H8
        NoProperties = &H10
        NoTreeSelection = &H20
        ReportStructureTree = &H40
        ComponentsTree = &H80
        RowHeightChanged = &H100
        ClearOtherGrids = &H200
        BackgroundThread = &H400
        BlockingThread = &H800
        OnlySelectionChanged = &H1000
        PasteEventDoNotClearClipboard = &H2000
        Cells = &H4000
        Outline = &H8000
        FlushCellStyle = &H10000
        FlushFonts = &H20000
        CacheHeaderWidth = &H40000
        CacheHeaderHeight = &H80000
        RecalcAllCols = &H100000
        RedrawHeaders = &H200000
        Recalc = &H400000
        GridRowSizeChanged = &H800000
        Redraw = &H1000000

        AllTrees = ReportStructureTree Or ComponentsTree
        All = Grid Or Formats Or Properties Or AllTrees
        CommandExecute = All
        EndToEnd = All
        ReportLoad = All

        CellWithComponents = Grid
        doDataToScreen = Grid
        doLayout = Grid
        FillData = Grid
        GridAll = Grid
        GridControlAndRuler = Grid
        GridLength = Grid
        Layout = Grid
        rdmColumnWidthChange = Grid
        RedrawAllContent = Grid
        RedrawRows = Grid
        RedrawSection = Grid
        RepaintAndNewSize = Grid
        ResizeColHeader = Grid
        ResizeRowHeader = Grid
        SelectedElement = Grid
        StandardView = Grid
        TextChanged = Grid
        HEIGHT_REDRAW = Grid Or RowHeightChanged

        AllFormatingBack = Grid Or Formats
        CellFormat = Grid Or Formats
        ComponentFormat = Grid Or Formats
        doFormattingCRGeneration = Grid Or Formats
        Formatting = Grid Or Formats
        Formatting_DrawColorCells_DrawUserDefinedText_FinishLoadReplacementWSF = Grid Or Formats
        Style = Grid Or Formats
        PreviewView = Formats

        BlockOrRowpattern = Grid Or ReportStructureTree
        completeReportAndTree = Grid Or ReportStructureTree
        completeReportTreeAndSelection = Grid Or ReportStructureTree
        OnDeleteColumn = Grid Or ReportStructureTree
        OnDeleteRow = Grid Or ReportStructureTree
        OnInsertRow = Grid Or ReportStructureTree
        rdmElementChange = Grid Or ReportStructureTree
        RemodelAndRedraw = Grid Or ReportStructureTree
        Report = Grid Or ReportStructureTree
        ROWDELETED_REDRAW = Grid Or ReportStructureTree

        ' Selecting a cell passes these: the cell keeps its editing bar, so they redraw no grid.
        FieldList = ComponentsTree
        Fields = ComponentsTree
        FormsAdaption = Properties
        Modus = Properties
        UpdateBExViewProperty = Properties
        SelectElement = OnlySelectionChanged
        Reset = Grid Or OnlySelectionChanged
    End Enum

    ''' <summary>A rectangle of grid cells; 0 in Top or Left means the column or row header.</summary>
    Public Structure GridCordinates
        Public Top As Integer
        Public Left As Integer
        Public Bottom As Integer
        Public Right As Integer
    End Structure

    ''' <summary>Kind of a header or footer row pattern. The names are written to the report XML.</summary>
    Public Enum eHeaderFooterType
        NotSet = 0
        PageHeader
        PageFooter
        ReportHeader
        ReportFooter
    End Enum

    Public Enum eToggleVisibility
        PropertyDlg
        Ruler
        ReportStructure
        GroupLevel
        FormatCatalog
        FieldCatalog
    End Enum

    Public Enum eBExTool
        Broadcaster
        WebAnalyzer
        QueryDesigner
        OpenSave
        ExportPDF
    End Enum

    Public Enum eMessageClass
        Information
        Warning
        [Error]
    End Enum

#End Region

#Region "Settings"

    ''' <summary>Text program of the designer's own texts in the backend text pool.</summary>
    Private Const cTextProgram As String = "RSRD_TEXTS"
    ''' <summary>Program of the designer's message texts in the backend text pool.</summary>
    Private Const cMessageProgram As String = "RSRD_MESSAGES"

    Private Shared pTempPath As String
    Private Shared pDebugMode As Object
    Private Shared pFallbacks As Hashtable = Hashtable.Synchronized(New Hashtable)

    Public Shared Property SuppressEvents() As Boolean
    Public Shared Property Offline() As Boolean
    Public Shared Property GlobalImageList() As ImageList
    Public Shared Property RulerVisible() As Boolean = True

    ''' <summary>
    ''' Folder of the offline files, always ending in "\": the app setting TEMP_PATH, else the
    ''' folder SampleData next to the program.
    ''' </summary>
    Public Shared Property TempPath() As String
        Get
            If pTempPath Is Nothing Then
                Dim lPath As String = ConfigurationManager.AppSettings("TEMP_PATH")
                If String.IsNullOrEmpty(lPath) Then
                    lPath = Path.Combine(Path.GetDirectoryName(GetType(RDCommon).Assembly.Location), "SampleData")
                End If
                SetTempPath(lPath)
            End If
            Return pTempPath
        End Get
        Set(ByVal value As String)
            SetTempPath(value)
        End Set
    End Property

    Private Shared Sub SetTempPath(ByVal iPath As String)
        If Not iPath.EndsWith("\") Then iPath &= "\"
        pTempPath = iPath
    End Sub

    ''' <summary>The app setting DEBUG_MODE (True, X or 1 switches it on).</summary>
    Public Shared ReadOnly Property DebugMode() As Boolean
        Get
            If pDebugMode Is Nothing Then
                Dim lValue As String = UCase(Trim(ConfigurationManager.AppSettings("DEBUG_MODE")))
                pDebugMode = (lValue = "TRUE" OrElse lValue = "X" OrElse lValue = "1")
            End If
            Return CBool(pDebugMode)
        End Get
    End Property

    ''' <summary>Appended to the generator comments of the XML files, e.g. ", Revision 1234".</summary>
    Public Shared ReadOnly Property RDAssemblyVersion() As String
        Get
            Return ", Revision " & Info.Frontend.Revision().ToString
        End Get
    End Property

#End Region

#Region "Texts and backend"

    ''' <summary>
    ''' A text of the designer in the logon language. Online it comes from the backend text pool;
    ''' otherwise, or when the pool has none, the English fallback is used. A call without fallback
    ''' uses the fallback an earlier call gave for the same key, else the key. &amp;1..&amp;4 are
    ''' replaced by the values.
    ''' </summary>
    Public Shared Function GetTextFromBW(ByVal iKey As String, Optional ByVal iDefault As String = "", _
                                         Optional ByVal iValue1 As String = "", Optional ByVal iValue2 As String = "", _
                                         Optional ByVal iValue3 As String = "", Optional ByVal iValue4 As String = "") As String
        Return GetText(cTextProgram, iKey, iDefault, New String() {iValue1, iValue2, iValue3, iValue4})
    End Function

    ''' <summary>A message text of the designer, looked up like GetTextFromBW.</summary>
    Public Shared Function GetMessageFromBW(ByVal iKey As String, Optional ByVal iDefault As String = "") As String
        Return GetText(cMessageProgram, iKey, iDefault, New String() {"", "", "", ""})
    End Function

    Private Shared Function GetText(ByVal iProgram As String, ByVal iKey As String, ByVal iDefault As String, ByVal iValues() As String) As String
        Dim lText As String = iDefault
        If String.IsNullOrEmpty(lText) Then
            lText = CStr(pFallbacks(iProgram & iKey))
            If lText Is Nothing Then lText = iKey
        Else
            pFallbacks(iProgram & iKey) = lText
        End If
        Try
            If CommunicationFactory.Connected Then
                lText = BExTextPool.BWTextReport(iProgram, iKey, lText, iValues)
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, "Text " & iKey)
        End Try
        For i As Integer = 0 To 3
            If iValues(i) IsNot Nothing Then lText = lText.Replace("&" & (i + 1).ToString, iValues(i))
        Next
        Return lText
    End Function

    ''' <summary>Logs on to the backend unless connected; True when connected afterwards.</summary>
    Public Shared Function Logon() As Boolean
        Try
            If Not CommunicationFactory.Connected Then
                CommunicationFactory.LogOn()
            End If
            Return CommunicationFactory.Connected
        Catch ex As Exception
            Log.Debug.Exception(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs the message string an RFC returned. True when there is one, so that the caller shows
    ''' the backend messages; False means the caller shows its own text.
    ''' </summary>
    Public Shared Function ProcessRFCMessages(ByVal iMsg As String) As Boolean
        If iMsg Is Nothing OrElse iMsg.Trim = "" Then Return False
        Log.Push(Log.Level.Warning, "RFC: " & iMsg.Trim)
        Return True
    End Function

#End Region

#Region "Dialogs and helpers"

    Public Shared Function StartColorDialogCellBackground(ByRef ioColor As Color) As Boolean
        Return StartColorDialog(ioColor)
    End Function

    Public Shared Function StartColorDialogTextColor(ByRef ioColor As Color) As Boolean
        Return StartColorDialog(ioColor)
    End Function

    Public Shared Function StartColorDialogTextBackgroundColor(ByRef ioColor As Color) As Boolean
        Return StartColorDialog(ioColor)
    End Function

    ''' <summary>
    ''' Lets the user pick a colour, starting from ioColor; False on cancel. In unit-test mode the
    ''' colour is read from InputString (a name or #RRGGBB) and an empty input cancels. A recorded
    ''' trace gets the chosen colour.
    ''' </summary>
    Private Shared Function StartColorDialog(ByRef ioColor As Color) As Boolean
        Dim lColor As Color
        If Log.Trace.UnitTestsMode Then
            If String.IsNullOrEmpty(Log.Trace.Unit.InputString) Then Return False
            lColor = ColorTranslator.FromHtml(Log.Trace.Unit.InputString)
        Else
            Using lDialog As New ColorDialog
                lDialog.Color = ioColor
                lDialog.FullOpen = True
                If lDialog.ShowDialog() <> DialogResult.OK Then Return False
                lColor = lDialog.Color
            End Using
        End If
        If Trace.Recorder.RecordTrace Then Trace.Recorder.AddTraceInfo(ColorTranslator.ToHtml(lColor))
        ioColor = lColor
        Return True
    End Function

    ''' <summary>
    ''' Excel-like name of a cell range: "B3" for one cell, "A1:C4" for a rectangle; a header
    ''' coordinate (0) leaves out the row or column part.
    ''' </summary>
    Public Shared Function TranslateSelection(ByVal iCoordinates As GridCordinates) As String
        Dim lFrom As String = ColumnName(iCoordinates.Left) & RowName(iCoordinates.Top)
        Dim lTo As String = ColumnName(iCoordinates.Right) & RowName(iCoordinates.Bottom)
        If lFrom = lTo Then Return lFrom
        Return lFrom & ":" & lTo
    End Function

    Private Shared Function ColumnName(ByVal iColumn As Integer) As String
        Dim lName As String = ""
        Do While iColumn > 0
            iColumn -= 1
            lName = Chr(65 + iColumn Mod 26) & lName
            iColumn \= 26
        Loop
        Return lName
    End Function

    Private Shared Function RowName(ByVal iRow As Integer) As String
        If iRow <= 0 Then Return ""
        Return iRow.ToString
    End Function

#End Region

#Region "Trace"

    ''' <summary>
    ''' Recording of context-menu commands and their replay. A trace lives in a folder
    ''' TempPath\Traces\&lt;name&gt;\ with &lt;name&gt;.trc (the steps), INITIAL_REPORT.xml (the report
    ''' when recording started), REFERENCES\REPORT.xml (the report when it stopped) and, after a
    ''' replay, OUTPUT\REPORT.xml and DIFF.txt.
    ''' </summary>
    Public Class Trace

        ''' <summary>The report, normalized so that runs can be compared (generated GUIDs and names removed).</summary>
        Friend Shared Function ReportOutput() As String
            If RDReportCommon.Controller Is Nothing OrElse RDReportCommon.Report Is Nothing Then Return ""
            Dim lDocument As XmlDocument = RDReportCommon.Controller.SerializeReport
            RDReportCommon.Controller.ZZZRemoveChildren(lDocument)
            RDReportCommon.Controller.ZZZRemoveGeneratedChildren(lDocument)
            Dim lText As New System.Text.StringBuilder
            Using lWriter As XmlWriter = XmlWriter.Create(lText, New XmlWriterSettings With {.Indent = True, .OmitXmlDeclaration = True})
                lDocument.Save(lWriter)
            End Using
            Return lText.ToString
        End Function

        ''' <summary>
        ''' Records every click on the items of the context menus built while recording: the kind
        ''' and coordinates of the element, the texts of the item (and its submenus), and the
        ''' dialog answers given during the click (AddTraceInfo).
        ''' </summary>
        Public Class Recorder
            Private Shared mRecord As Boolean
            Private Shared mTrace As XmlDocument
            Private Shared mInitialReport As String
            Private Shared mInfos As New ArrayList
            ' menu item -> {kind, block, row, col, item texts...}
            Private Shared mItems As New Hashtable

            ''' <summary>Switching it on starts a new trace from the current report.</summary>
            Public Shared Property RecordTrace() As Boolean
                Get
                    Return mRecord
                End Get
                Set(ByVal value As Boolean)
                    If value AndAlso Not mRecord Then
                        mTrace = New XmlDocument
                        mTrace.AppendChild(mTrace.CreateElement("TRACE"))
                        mItems.Clear()
                        mInfos.Clear()
                        mInitialReport = Nothing
                        If RDReportCommon.Report IsNot Nothing Then
                            mTrace.DocumentElement.SetAttribute("report", RDReportCommon.Report.TechName)
                            mInitialReport = RDReportCommon.Controller.SerializeReport.OuterXml
                        End If
                    End If
                    mRecord = value
                End Set
            End Property

            ''' <summary>A dialog answer; it goes with the menu click that is being handled.</summary>
            Public Shared Sub AddTraceInfo(ByVal iInfo As String)
                If mRecord Then mInfos.Add(iInfo)
            End Sub

            ''' <summary>Records the clicks on the items of iMenu for the element given by kind and coordinates.</summary>
            Public Shared Sub AddTraceListener(ByVal iMenu As PopupMenu, ByVal iKind As String, ByVal iBlock As String, ByVal iRow As String, ByVal iCol As String)
                If Not mRecord OrElse iMenu Is Nothing OrElse iMenu.ParentBarItem Is Nothing Then Exit Sub
                Listen(iMenu.ParentBarItem, New String() {iKind, iBlock, iRow, iCol})
            End Sub

            Private Shared Sub Listen(ByVal iParent As ParentBarItem, ByVal iPath() As String)
                For Each lItem As BarItem In iParent.Items
                    If lItem.Text = "-" Then Continue For
                    Dim lPath(iPath.Length) As String
                    iPath.CopyTo(lPath, 0)
                    lPath(iPath.Length) = lItem.Text
                    If TypeOf lItem Is ParentBarItem Then
                        Listen(CType(lItem, ParentBarItem), lPath)
                    Else
                        ' A menu built again for the same items only gets the new coordinates.
                        If Not mItems.ContainsKey(lItem) Then AddHandler lItem.Click, AddressOf ItemClicked
                        mItems(lItem) = lPath
                    End If
                Next
            End Sub

            ' Runs after the item's own handler, so the answers of its dialogs are already there.
            Private Shared Sub ItemClicked(ByVal sender As Object, ByVal e As EventArgs)
                Dim lPath() As String = CType(mItems(sender), String())
                If Not mRecord OrElse lPath Is Nothing Then Exit Sub
                Dim lStep As XmlElement = mTrace.CreateElement("STEP")
                lStep.SetAttribute("kind", lPath(0))
                lStep.SetAttribute("block", lPath(1))
                lStep.SetAttribute("row", lPath(2))
                lStep.SetAttribute("col", lPath(3))
                For i As Integer = 4 To lPath.Length - 1
                    lStep.AppendChild(mTrace.CreateElement("ITEM")).InnerText = lPath(i)
                Next
                For Each lInfo As String In mInfos
                    lStep.AppendChild(mTrace.CreateElement("INFO")).InnerText = lInfo
                Next
                mInfos.Clear()
                mTrace.DocumentElement.AppendChild(lStep)
            End Sub

            ''' <summary>Writes the recorded trace to a new folder TempPath\Traces\TRACE_&lt;time&gt;\.</summary>
            Public Shared Sub DumpToFile()
                If mTrace Is Nothing Then Exit Sub
                Dim lName As String = "TRACE_" & Now.ToString("yyyyMMdd_HHmmss")
                Dim lFolder As String = Path.Combine(Path.Combine(TempPath, "Traces"), lName)
                Directory.CreateDirectory(Path.Combine(lFolder, "REFERENCES"))
                If mInitialReport IsNot Nothing Then File.WriteAllText(Path.Combine(lFolder, "INITIAL_REPORT.xml"), mInitialReport)
                File.WriteAllText(Path.Combine(lFolder, "REFERENCES", "REPORT.xml"), ReportOutput())
                mTrace.Save(Path.Combine(lFolder, lName & ".trc"))
                Log.Push(Log.Level.Info, "Trace written: " & lFolder)
                mTrace = Nothing
                mItems.Clear()
                mInfos.Clear()
            End Sub
        End Class

        ''' <summary>
        ''' Replays a recorded trace: loads its initial report, clicks the recorded menu items of
        ''' the recorded elements in unit-test mode (each step's first answer is the InputString of
        ''' its dialogs) and compares the resulting report with the reference.
        ''' </summary>
        Public Class Runner
            Private Shared mRunning As Boolean

            Public Shared ReadOnly Property TraceIsRunning() As Boolean
                Get
                    Return mRunning
                End Get
            End Property

            ''' <summary>Asks for a trace file (in unit-test mode: InputString), replays it and shows the result.</summary>
            Public Shared Sub LoadExecuteTrace()
                Dim lFile As String
                Dim lTestMode As Boolean = Log.Trace.UnitTestsMode
                If lTestMode Then
                    lFile = Log.Trace.Unit.InputString
                Else
                    Using lDialog As New OpenFileDialog
                        lDialog.InitialDirectory = TempPath & "Traces\"
                        lDialog.Filter = "Trace (*.trc)|*.trc"
                        If lDialog.ShowDialog() <> DialogResult.OK Then Exit Sub
                        lFile = lDialog.FileName
                    End Using
                End If
                Dim lTrace As New XmlDocument
                lTrace.Load(lFile)

                Dim lFolder As String = Path.GetDirectoryName(lFile)
                Dim lDiffFile As String = Path.Combine(lFolder, "DIFF.txt")
                Dim lInitial As String = Path.Combine(lFolder, "INITIAL_REPORT.xml")
                ' The current report is closed as on opening another one (asking to save it).
                If File.Exists(lInitial) AndAlso RDReportCommon.Report IsNot Nothing Then
                    If lTestMode Then
                        RDReportCommon.Controller.CloseReport()
                    ElseIf Not RDReportCommon.Controller.CloseReportWithSaveCheck() Then
                        Exit Sub
                    End If
                End If
                Dim lCalls As New ArrayList
                Dim lResult As Boolean = True
                Dim lInput As String = Log.Trace.Unit.InputString
                mRunning = True
                Log.Trace.UnitTestsMode = True
                Try
                    If File.Exists(lInitial) Then
                        RDReportCommon.Controller.Deserialize_Report(lInitial, lTrace.DocumentElement.GetAttribute("report"))
                        RDReportCommon.Controller.RDControl.UpdateReportModelTree()
                    End If
                    For Each lStep As XmlElement In lTrace.DocumentElement.SelectNodes("STEP")
                        Dim lInfo As XmlNode = lStep.SelectSingleNode("INFO")
                        Log.Trace.Unit.InputString = If(lInfo Is Nothing, "", lInfo.InnerText)
                        Log.Trace.Unit.SomethingToSay = ""
                        Dim lDescription As String = ""
                        Dim lOk As Boolean = ExecuteStep(lStep, lDescription)
                        lCalls.Add(New Object() {(lCalls.Count + 1).ToString, lDescription, lOk})
                        lResult = lResult And lOk
                        System.Windows.Forms.Application.DoEvents()
                    Next
                    Dim lOutput As String = ReportOutput()
                    Directory.CreateDirectory(Path.Combine(lFolder, "OUTPUT"))
                    File.WriteAllText(Path.Combine(lFolder, "OUTPUT", "REPORT.xml"), lOutput)
                    lResult = lResult And WriteDiff(Path.Combine(lFolder, "REFERENCES", "REPORT.xml"), lOutput, lDiffFile)
                Catch ex As Exception
                    Log.Trace.Exception(ex)
                    lResult = False
                Finally
                    mRunning = False
                    Log.Trace.UnitTestsMode = lTestMode
                    Log.Trace.Unit.InputString = lInput
                End Try

                If lTestMode Then Log.Trace.Unit.SomethingToSay = "TRACE " & If(lResult, "OK", "NOT OK") & ": " & lFile
                Try
                    Using lForm As New frmTraceReport
                        For Each lCall As Object() In lCalls
                            lForm.AddCall(CStr(lCall(0)), CStr(lCall(1)), CBool(lCall(2)))
                        Next
                        lForm.FinalizeTest(lFolder, Path.GetFileNameWithoutExtension(lFile), lDiffFile, lResult)
                        If Not lTestMode Then lForm.ShowDialog()
                    End Using
                Catch ex As Exception
                    Log.Debug.Exception(ex)
                End Try
            End Sub

            ''' <summary>Clicks the recorded item of one step; False when the element or item is missing or the click fails.</summary>
            Private Shared Function ExecuteStep(ByVal iStep As XmlElement, ByRef oDescription As String) As Boolean
                Dim lItems As New ArrayList
                For Each lNode As XmlNode In iStep.SelectNodes("ITEM")
                    lItems.Add(lNode.InnerText)
                Next
                Dim lKind As String = iStep.GetAttribute("kind")
                oDescription = lKind & " " & iStep.GetAttribute("block") & "/" & iStep.GetAttribute("row") & "/" & _
                               iStep.GetAttribute("col") & ": " & String.Join(" > ", CType(lItems.ToArray(GetType(String)), String()))
                Try
                    Dim lMenu As PopupMenu = FindMenu(lKind, iStep.GetAttribute("block"), iStep.GetAttribute("row"), iStep.GetAttribute("col"))
                    If lMenu Is Nothing OrElse lMenu.ParentBarItem Is Nothing Then
                        oDescription &= " - element not found"
                        Return False
                    End If
                    Dim lItem As BarItem = FindItem(lMenu.ParentBarItem, lItems, 0)
                    If lItem Is Nothing OrElse Not lItem.Enabled Then
                        oDescription &= " - menu item not found"
                        Return False
                    End If
                    lItem.PerformClick()
                    If Log.Trace.Unit.SomethingToSay <> "" Then oDescription &= " - " & Log.Trace.Unit.SomethingToSay
                    Return True
                Catch ex As Exception
                    Log.Debug.Exception(ex)
                    oDescription &= " - " & ex.Message
                    Return False
                End Try
            End Function

            ''' <summary>Builds the context menu of the recorded element the way the designer does.</summary>
            Private Shared Function FindMenu(ByVal iKind As String, ByVal iBlock As String, ByVal iRow As String, ByVal iCol As String) As PopupMenu
                Dim lControl As RDControl = RDReportCommon.Controller.RDControl
                Dim lBlock As RDBlock = Nothing
                For Each lCandidate As RDBlock In RDReportCommon.Report.Blocks.Values
                    If lCandidate.PositionInCollection.ToString = iBlock Then lBlock = lCandidate
                Next
                Select Case iKind
                    Case "PAGE"
                        lControl.MainDocument.MainPage.CreateContextMenu()
                        Return lControl.GetXPContextMenu(lControl.MainDocument.MainPage)
                    Case "GRID"
                        Dim lGrid As RDGrid = FindGrid(lControl.MainDocument.MainPage, lBlock)
                        If lGrid Is Nothing Then Return Nothing
                        Return lControl.GetXPContextMenu(lGrid)
                    Case "COLUMN"
                        Return New RDColumn(lBlock.GetRows, CInt(iRow)).getContextMenu
                    Case "RANGE"
                        Return New RDRange(ToCoordinates(iCol), lBlock).getContextMenu
                    Case "SELECTION"
                        Dim lSelection As New RDSelection(ToCoordinates(iCol), lBlock.GetRows)
                        lControl.MainDocument.CurrentSelection = lSelection
                        Return lSelection.getContextMenu
                End Select
                Dim lFound As RDbElement = Nothing
                Dim lKey As String = iBlock & "|" & iRow & "|" & iCol
                For Each lElement As RDbElement In RDReportCommon.Elements.Values
                    If Signature(iKind, lElement) = lKey Then
                        lFound = lElement
                        Exit For
                    End If
                Next
                If lFound Is Nothing Then Return Nothing
                Return lFound.getContextMenu
            End Function

            ''' <summary>Block, row and column as the element's own context menu records them.</summary>
            Private Shared Function Signature(ByVal iKind As String, ByVal iElement As RDbElement) As String
                Try
                    Select Case iKind
                        Case "BLOCK"
                            If TypeOf iElement Is RDBlock Then Return iElement.PositionInCollection.ToString & "|X|X"
                        Case "ROW", "ROWPATTERN", "GROUP", "SECTION"
                            If (iKind = "ROW" AndAlso TypeOf iElement Is RDRow) OrElse (iKind = "ROWPATTERN" AndAlso TypeOf iElement Is RDRowpattern) OrElse _
                               (iKind = "GROUP" AndAlso TypeOf iElement Is RDGroup) OrElse (iKind = "SECTION" AndAlso TypeOf iElement Is RDSection) Then
                                Return iElement.GetCorrespondingBlock.PositionInCollection.ToString & "|" & iElement.GetCoordinates.Top.ToString & "|X"
                            End If
                        Case "COMPONENT"
                            If TypeOf iElement Is RDCellComponent Then
                                Dim lComponent As RDCellComponent = CType(iElement, RDCellComponent)
                                Return lComponent.GetCorrespondingBlock.PositionInCollection.ToString & "|" & lComponent.Parent.GetCoordinates.Top.ToString & "|" & _
                                       lComponent.Parent.GetCoordinates.Left.ToString & "\" & lComponent.PositionInCollection.ToString
                            End If
                    End Select
                Catch ex As Exception
                    ' elements outside a block (catalog fields) have no signature
                End Try
                Return Nothing
            End Function

            Private Shared Function FindGrid(ByVal iParent As Control, ByVal iBlock As RDBlock) As RDGrid
                Dim lFirst As RDGrid = Nothing
                For Each lChild As Control In iParent.Controls
                    Dim lGrid As RDGrid = TryCast(lChild, RDGrid)
                    If lGrid Is Nothing Then lGrid = FindGrid(lChild, iBlock)
                    If lGrid IsNot Nothing Then
                        If lGrid.Block Is iBlock Then Return lGrid
                        If lFirst Is Nothing Then lFirst = lGrid
                    End If
                Next
                Return lFirst
            End Function

            Private Shared Function FindItem(ByVal iParent As ParentBarItem, ByVal iTexts As ArrayList, ByVal iLevel As Integer) As BarItem
                For Each lItem As BarItem In iParent.Items
                    If lItem.Text = CStr(iTexts(iLevel)) Then
                        If iLevel = iTexts.Count - 1 Then Return lItem
                        If TypeOf lItem Is ParentBarItem Then
                            Dim lFound As BarItem = FindItem(CType(lItem, ParentBarItem), iTexts, iLevel + 1)
                            If lFound IsNot Nothing Then Return lFound
                        End If
                    End If
                Next
                Return Nothing
            End Function

            ''' <summary>"top-left-bottom-right" as recorded for ranges and selections.</summary>
            Private Shared Function ToCoordinates(ByVal iText As String) As GridCordinates
                Dim lParts() As String = iText.Split("-"c)
                Return New GridCordinates With {.Top = CInt(lParts(0)), .Left = CInt(lParts(1)), .Bottom = CInt(lParts(2)), .Right = CInt(lParts(3))}
            End Function

            ''' <summary>Writes the lines in which output and reference differ; True when they are equal.</summary>
            Private Shared Function WriteDiff(ByVal iReferenceFile As String, ByVal iOutput As String, ByVal iDiffFile As String) As Boolean
                Dim lReference As String = ""
                If File.Exists(iReferenceFile) Then lReference = File.ReadAllText(iReferenceFile)
                Dim lRefLines() As String = lReference.Replace(vbCr, "").Split(CChar(vbLf))
                Dim lOutLines() As String = iOutput.Replace(vbCr, "").Split(CChar(vbLf))
                Dim lDiff As New System.Text.StringBuilder
                For i As Integer = 0 To Math.Max(lRefLines.Length, lOutLines.Length) - 1
                    Dim lRef As String = If(i < lRefLines.Length, lRefLines(i), "")
                    Dim lOut As String = If(i < lOutLines.Length, lOutLines(i), "")
                    If lRef <> lOut Then
                        lDiff.AppendLine("line " & (i + 1).ToString & ":").AppendLine("- " & lRef).AppendLine("+ " & lOut)
                    End If
                Next
                If lDiff.Length = 0 Then lDiff.AppendLine("OUTPUT\REPORT.xml equals REFERENCES\REPORT.xml")
                File.WriteAllText(iDiffFile, lDiff.ToString)
                Return lReference.Replace(vbCr, "") = iOutput.Replace(vbCr, "")
            End Function
        End Class

    End Class

#End Region

End Class
