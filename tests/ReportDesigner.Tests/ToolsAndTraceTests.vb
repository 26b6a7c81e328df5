Imports System.IO
Imports System.Xml
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.common.appl
Imports Syncfusion.Windows.Forms.Tools.XPMenus

''' <summary>Launched tools, trace record/replay and the unit-test channel.</summary>
<TestFixture>
Public Class ToolsAndTraceTests

    ''' <summary>
    ''' Store folder of the running test, set from NewStore by the tests that read the store back.
    ''' Launched, RecordTwoSteps and the trace assertions build their paths from it, so a test that
    ''' leaves it unset must not call them.
    ''' </summary>
    Private mStore As String

    ''' <summary>Saves the new report as iName through Report > Save (answering the stand-in's save-as dialog).</summary>
    Private Shared Sub SaveAs(ByVal f As RDfMain, ByVal iName As String)
        ' Fills the technical name and the text (name plus " text"), then presses OK.
        ' Controls.Find searches nested containers, and indexing (0) throws if the dialog lacks a
        ' control of that name. PublishIntoRoleAddsAFavourite relies on the " text" suffix.
        Dim lAnswer As EventHandler = Sub(s, e)
                                          Dim lForm As Form = CType(s, Form)
                                          lForm.Controls.Find("txtTechName", True)(0).Text = iName
                                          lForm.Controls.Find("txtText", True)(0).Text = iName & " text"
                                          CType(lForm.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                      End Sub
        ' Attached only for the save, because Click(f.cmdSave) returns only after the modal dialog
        ' is answered and closed.
        AddHandler StandInDialogs.DialogShown, lAnswer
        Try
            Click(f.cmdSave)
        Finally
            ' Removed even when the save throws, so a later dialog in the same test is not filled
            ' with this report's name.
            RemoveHandler StandInDialogs.DialogShown, lAnswer
        End Try
    End Sub

    ''' <summary>The launches the backend stand-in recorded (the part after user and time).</summary>
    Private Function Launched() As String()
        ' Each launch adds one line to this log in the store's Backend folder; a missing file
        ' means nothing was launched yet.
        Dim lFile As String = Path.Combine(mStore, "Backend", "launched.log")
        If Not File.Exists(lFile) Then Return New String() {}
        ' Each line is split on tabs and field index 2 is kept, so every line needs at least three
        ' tab-separated fields. A line "user<TAB>time<TAB>/bw/launch?..." gives "/bw/launch?...".
        Return Array.ConvertAll(File.ReadAllLines(lFile), Function(l) l.Split(ControlChars.Tab)(2))
    End Function

    ''' <summary>The item of a context menu reached through the given texts.</summary>
    Private Shared Function Item(ByVal iMenu As PopupMenu, ParamArray iTexts() As String) As BarItem
        ' The search starts at the top level of the menu and steps one submenu deeper for each
        ' text that names a ParentBarItem.
        Dim lItems As BarItems = iMenu.ParentBarItem.Items
        Dim lFound As BarItem = Nothing
        For Each lText As String In iTexts
            ' Reset per text, so a text missing at its level leaves Nothing. The last item with an
            ' equal text wins, since the inner loop does not stop at the first match.
            lFound = Nothing
            For Each lItem As BarItem In lItems
                If lItem.Text = lText Then lFound = lItem
            Next
            ' A found plain item leaves lItems unchanged, so a following text is searched at the
            ' same level again.
            If TypeOf lFound Is ParentBarItem Then lItems = CType(lFound, ParentBarItem).Items
        Next
        ' The item for the last text, or Nothing when that text matched no item at the level
        ' reached.
        Return lFound
    End Function

    ''' <summary>The element of the given type at the given row (and column) of the first section.</summary>
    Private Shared Function Element(Of T As RDbElement)(ByVal iTop As Integer, Optional ByVal iLeft As Integer = 0) As T
        ' Walks all registered elements and returns the first that matches in the collection's own
        ' order. Nothing when none matches.
        For Each lElement As Object In RDReportCommon.Elements.Values
            If TypeOf lElement Is T Then
                Dim lTyped As T = CType(lElement, T)
                ' PositionInCollection = 1 restricts to the first section. iLeft = 0 accepts any
                ' column, so Element(Of RDRow)(2) takes the row at top 2 and Element(Of RDCell)(2,
                ' 1) also needs left 1.
                If lTyped.GetCorrespondingBlock IsNot Nothing AndAlso lTyped.GetCorrespondingBlock.PositionInCollection = 1 AndAlso
                   lTyped.GetCoordinates.Top = iTop AndAlso (iLeft = 0 OrElse lTyped.GetCoordinates.Left = iLeft) Then Return lTyped
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function RowCount() As Integer
        ' Counts the rows of the dynamic block that getDynamicBlocks holds at 1, the section the
        ' insert and delete steps change.
        Return RDReportCommon.cRDBlock(RDReportCommon.Report.getDynamicBlocks.Item(1)).GetRows.Count
    End Function

    ' An unsaved report is refused (error 934); once saved, its URL goes to the browser.
    <Test>
    Public Sub ExecuteLaunchesTheSavedReport()
        ' Online, because the launches go through the backend and are read back from its log.
        mStore = NewStore(True)
        Dim lSay As String = ""
        RunDesigner(Sub(d) d.Run(), Sub(f)
                                        ' Answers the question that the execute of the unsaved
                                        ' report raises. With NO nothing is saved, so the Launched
                                        ' check that follows still sees no launch.
                                        Log.Trace.Unit.InputString = "NO"
                                        Click(f.cmdExecute)
                                        ' Read at once, because SaveAs and the later clicks may
                                        ' overwrite what the channel says.
                                        lSay = Log.Trace.Unit.SomethingToSay
                                        Assert.AreEqual(0, Launched.Length)
                                        SaveAs(f, "RD_TOOLS1")
                                        ' Two executes of the same saved report. The last
                                        ' assertion requires their two log lines to differ.
                                        Click(f.cmdExecute)
                                        Click(f.cmdExecute)
                                    End Sub)
        StringAssert.Contains("not yet been saved", lSay)
        Assert.AreEqual(2, Launched.Length)
        StringAssert.Contains("/bw/launch?type=BiReport3&object=RD_TOOLS1&VARIABLE_SCREEN=X&DUMMY=", Launched(0))
        Assert.AreNotEqual(Launched(0), Launched(1))
    End Sub

    ' The print version is the PDF export of the saved report, landscape when the page is.
    <Test>
    Public Sub PrintVersionExportsPdf()
        ' Online, so both previews reach the backend as launches.
        mStore = NewStore(True)
        RunDesigner(Sub(d) d.Run(), Sub(f)
                                        SaveAs(f, "RD_TOOLS2")
                                        Click(f.cmdPrintPreview)
                                        ' Set on the model directly between the two previews. Only
                                        ' the second launch may carry the landscape orientation,
                                        ' as the two checks below assert.
                                        RDReportCommon.Report.PageSetup.PageOrientation = RDReportCommon.eOrientation.Landscape
                                        Click(f.cmdPrintPreview)
                                    End Sub)
        StringAssert.Contains("object=RD_TOOLS2&BI_COMMAND_1-BI_COMMAND_TYPE=EXPORT&", Launched(0))
        StringAssert.DoesNotContain("LANDSCAPE", Launched(0))
        StringAssert.Contains("&BI_COMMAND_1-PAPER_ORIENTATION=LANDSCAPE", Launched(1))
    End Sub

    ' Publishing "into role" puts the report into the user's favourites.
    <Test>
    Public Sub PublishIntoRoleAddsAFavourite()
        mStore = NewStore(True)
        ' The favourites file is written only after the saved report is published into the role.
        RunDesigner(Sub(d) d.Run(), Sub(f)
                                        SaveAs(f, "RD_TOOLS3")
                                        Click(f.cmdPublishToRole)
                                    End Sub)
        Dim lDoc As New XmlDocument
        lDoc.Load(Path.Combine(mStore, "Backend", "Favorites.xml"))
        ' SelectSingleNode returns Nothing when no entry has this name, and the GetAttribute call
        ' below would then throw instead of failing the assertion.
        Dim lEntry As XmlElement = CType(lDoc.SelectSingleNode("//ENTRY[@name='RD_TOOLS3']"), XmlElement)
        Assert.AreEqual("MyFavorites", lEntry.GetAttribute("folder"))
        Assert.AreEqual("RD_TOOLS3 text", lEntry.GetAttribute("text"))
    End Sub

    ' The portal export starts the broadcaster's wizard; the broadcaster itself starts plain.
    <Test>
    Public Sub PublishIntoPortalAndBroadcasterLaunchTheBroadcaster()
        mStore = NewStore(True)
        RunDesigner(Sub(d) d.Run(), Sub(f)
                                        SaveAs(f, "RD_TOOLS4")
                                        ' The portal export is logged first with the wizard
                                        ' parameters. The plain broadcaster launch is the second
                                        ' line.
                                        Click(f.cmdPublishToPCD)
                                        Click(f.cmdLaunchBroadcaster)
                                    End Sub)
        StringAssert.Contains("/bw/broadcaster?type=BiReport3&object=RD_TOOLS4&START_WIZARD=X&DISTRIBUTION_TYPE=PCD_EXPORT&", Launched(0))
        StringAssert.Contains("/bw/broadcaster?type=BiReport3&object=RD_TOOLS4&language=", Launched(1))
    End Sub

    ' The query designer opens the query of the report's data provider; where it is not
    ' installed, error 602 says so.
    <Test>
    Public Sub QueryDesignerOpensTheQuery()
        mStore = NewStore(True)
        Dim lSay As String = ""
        RunDesigner(Sub(d) d.Run("RD_SALES_HIER", "RDSALES"), Sub(f)
                                                                  ' First click, with the default folder: the query
                                                                  ' designer is found and launched.
                                                                  Click(f.cmdLaunchQueryDesigner)
                                                                  ' Points the lookup at a folder that NewStore never
                                                                  ' creates, so the second click finds no query
                                                                  ' designer.
                                                                  Environment.SetEnvironmentVariable("RD_QUERY_DESIGNER_DIR", Path.Combine(mStore, "none"))
                                                                  Try
                                                                      Click(f.cmdLaunchQueryDesigner)
                                                                  Finally
                                                                      ' Cleared in Finally so the variable does not leak
                                                                      ' into later tests in the same process.
                                                                      Environment.SetEnvironmentVariable("RD_QUERY_DESIGNER_DIR", Nothing)
                                                                  End Try
                                                                  lSay = Log.Trace.Unit.SomethingToSay
                                                              End Sub)
        ' Exactly one launch: the failed second click adds no line to the log.
        Assert.AreEqual(New String() {"QUERY_DESIGNER query=RD_SALES_HIER"}, Launched)
        StringAssert.Contains("not installed", lSay)
    End Sub

    ' The web analyzer gets the query view as a query view.
    <Test>
    Public Sub WebAnalyzerOpensTheQueryView()
        mStore = NewStore(True)
        ' Started with a query view name only; the launch carries type QueryView, not the report
        ' type.
        RunDesigner(Sub(d) d.Run("RD_SALES_VIEW"), Sub(f) Click(f.cmdLaunchWebAnalyzer))
        StringAssert.Contains("/bw/launch?type=QueryView&object=RD_SALES_VIEW&", Launched(0))
    End Sub

    ' Help opens the documentation URL through the launcher; offline there is none (error 723).
    <Test>
    Public Sub OnlineHelpOpensTheDocumentation()
        mStore = NewStore(True)
        ' Online, so the documentation request appears as a launch in the backend log.
        RunDesigner(Sub(d) d.Run(), Sub(f) Click(f.cmdShowDocumentation))
        StringAssert.Contains("/bw/docu?topic=RD_ReportDesigner", Launched(0))
    End Sub

    ' The about box names the front end's version and the backend's release.
    <Test>
    Public Sub AboutBoxShowsBothVersions()
        mStore = NewStore(True)
        Dim lSay As String = ""
        RunDesigner(Sub(d) d.Run(), Sub(f)
                                        Click(f.cmdShowAboutBox)
                                        lSay = Log.Trace.Unit.SomethingToSay
                                    End Sub)
        ' The expected version is read from the designer assembly's file version, so this check
        ' follows whatever build is tested.
        StringAssert.Contains("Version " & FileVersionInfo.GetVersionInfo(GetType(RDbReportDesigner).Assembly.Location).FileVersion, lSay)
        StringAssert.Contains("Backend release 70118", lSay)
    End Sub

    ' Clicks on context menus while recording go to the trace file with their dialog answers.
    <Test>
    Public Sub RecordWritesTheTrace()
        ' Offline store: the trace and its reference report are written under the store's Traces
        ' folder.
        mStore = NewStore()
        Dim lRows As Integer
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Click(f.cmdStartTrace)
                                            ' the page's menu was built before the recording started
                                            Item(f.RDControl.GetXPContextMenu(f.RDControl.MainDocument.MainPage), "Insert Report Section").PerformClick()
                                            ' Two rows below row 2. This exact string is expected
                                            ' back as the step's INFO below.
                                            Log.Trace.Unit.InputString = "2\below"
                                            Item(Element(Of RDRow)(2).getContextMenu, "Insert Rows...").PerformClick()
                                            Click(f.cmdStopTrace)
                                            ' Counted inside the body because RowCount reads the
                                            ' live report model, which is gone once the window
                                            ' closes.
                                            lRows = RowCount()
                                        End Sub)
        ' The store is fresh, so its Traces folder holds only the trace of this recording, in its
        ' own subfolder.
        Dim lTrace As String = Directory.GetFiles(Path.Combine(mStore, "Traces"), "*.trc", SearchOption.AllDirectories)(0)
        ' Steps are read in recorded order: the section insert first, then the row insert.
        Dim lSteps As XmlNodeList = New XmlDocument With {.InnerXml = File.ReadAllText(lTrace)}.SelectNodes("TRACE/STEP")
        Assert.AreEqual("PAGE", CType(lSteps(0), XmlElement).GetAttribute("kind"))
        Dim lStep As XmlElement = CType(lSteps(1), XmlElement)
        ' The three attributes are joined with "|" into one string so a single assertion checks
        ' kind, block and row together.
        Assert.AreEqual("ROW|1|2", lStep.GetAttribute("kind") & "|" & lStep.GetAttribute("block") & "|" & lStep.GetAttribute("row"))
        Assert.AreEqual("Insert Rows...", lStep("ITEM").InnerText)
        Assert.AreEqual("2\below", lStep("INFO").InnerText)
        ' The trace folder keeps a REFERENCES copy of the report as it stood after recording,
        ' which a replay compares against.
        StringAssert.Contains("<Row", File.ReadAllText(Path.Combine(Path.GetDirectoryName(lTrace), "REFERENCES", "REPORT.xml")))
        Assert.Greater(lRows, 2)
    End Sub

    ''' <summary>Records inserting two rows below row 2 and emptying cell (2,1); returns the trace file.</summary>
    Private Function RecordTwoSteps(ByVal f As RDfMain) As String
        ' Everything up to the stop click is recorded. Each InputString is set before its click,
        ' so the trace stores the answer with the step.
        Click(f.cmdStartTrace)
        Log.Trace.Unit.InputString = "2\below"
        Item(Element(Of RDRow)(2).getContextMenu, "Insert Rows...").PerformClick()
        ' Confirms the delete question, so the cell really is emptied.
        Log.Trace.Unit.InputString = "YES"
        Item(Element(Of RDCell)(2, 1).getContextMenu, "Delete Contents...").PerformClick()
        Click(f.cmdStopTrace)
        ' Only one trace exists in a fresh store, so the first .trc file found is this recording.
        Return Directory.GetFiles(Path.Combine(mStore, "Traces"), "*.trc", SearchOption.AllDirectories)(0)
    End Function

    ' The replay starts from the recorded report, repeats the steps and gets the same report.
    <Test>
    Public Sub ReplayGivesTheRecordedReport()
        mStore = NewStore()
        Dim lSay As String = ""
        ' Index 0 is the row count after recording, index 1 the count after the replay.
        Dim lRows(1) As Integer
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Dim lTrace As String = RecordTwoSteps(f)
                                            lRows(0) = RowCount()
                                            ' The replay reads the trace file's path from the
                                            ' input channel.
                                            Log.Trace.Unit.InputString = lTrace
                                            Click(f.cmdRunTrace)
                                            lSay = Log.Trace.Unit.SomethingToSay
                                            lRows(1) = RowCount()
                                        End Sub)
        StringAssert.StartsWith("TRACE OK", lSay)
        ' Equal counts show that the replay restarted from the recorded report rather than
        ' inserting on top of the current one.
        Assert.AreEqual(lRows(0), lRows(1))
        Dim lFolder As String = Directory.GetDirectories(Path.Combine(mStore, "Traces"))(0)
        ' The replay writes its report to OUTPUT next to REFERENCES; identical text means the same
        ' report.
        Assert.AreEqual(File.ReadAllText(Path.Combine(lFolder, "REFERENCES", "REPORT.xml")), File.ReadAllText(Path.Combine(lFolder, "OUTPUT", "REPORT.xml")))
    End Sub

    ' R74 with D17 online: a recorded data provider is added again with its own text, not its name.
    <Test>
    Public Sub ReplayAddsTheRecordedDataProviderOnline()
        mStore = NewStore(True)
        Dim lSay As String = ""
        Dim lText As String = ""
        RunDesigner(Sub(d) d.Run(), Sub(f)
                                        Click(f.cmdStartTrace)
                                        Dim lAnswer As EventHandler = Sub(s, e)
                                                                          ' Answers the data provider dialog with the
                                                                          ' technical name only; the replay must find the text
                                                                          ' itself.
                                                                          CType(s, Form).Controls.Find("txtTechName", True)(0).Text = "RD_SALES_STRUCT"
                                                                          CType(CType(s, Form).Controls.Find("btnOK", True)(0), Button).PerformClick()
                                                                      End Sub
                                        AddHandler StandInDialogs.DialogShown, lAnswer
                                        Try
                                            ' Inserted from the page's context menu while
                                            ' recording, so the step lands in the trace.
                                            Item(f.RDControl.GetXPContextMenu(f.RDControl.MainDocument.MainPage), "Insert Dataprovider").PerformClick()
                                        Finally
                                            RemoveHandler StandInDialogs.DialogShown, lAnswer
                                        End Try
                                        Click(f.cmdStopTrace)
                                        Log.Trace.Unit.InputString = Directory.GetFiles(Path.Combine(mStore, "Traces"), "*.trc", SearchOption.AllDirectories)(0)
                                        Click(f.cmdRunTrace)
                                        lSay = Log.Trace.Unit.SomethingToSay
                                        ' Query 1 is the provider added again by the replay; its
                                        ' text, not its technical name, is compared below.
                                        lText = RDReportCommon.getFromQueryCollection(1).QueryText
                                        ' Left at NO so that any yes/no question raised after the
                                        ' body, as the window closes, is declined.
                                        Log.Trace.Unit.InputString = "NO"
                                    End Sub)
        StringAssert.StartsWith("TRACE OK", lSay)
        Assert.AreEqual("Sales Structure", lText)
    End Sub

    ' A replay that differs from the reference is reported with its differences; the trace
    ' report's "Update References" then takes the new output as reference.
    <Test>
    Public Sub ReplayReportsDifferencesAndUpdatesReferences()
        mStore = NewStore()
        Dim lSay As String = ""
        Dim lFolder As String = ""
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Dim lTrace As String = RecordTwoSteps(f)
                                            lFolder = Path.GetDirectoryName(lTrace)
                                            Dim lDoc As New XmlDocument
                                            lDoc.Load(lTrace)
                                            ' The first STEP is the row insert recorded as
                                            ' "2\below". With "1\below" the replay inserts one row
                                            ' instead of two, so its output differs from the
                                            ' reference.
                                            lDoc.SelectSingleNode("TRACE/STEP/INFO").InnerText = "1\below"
                                            lDoc.Save(lTrace)
                                            Log.Trace.Unit.InputString = lTrace
                                            Click(f.cmdRunTrace)
                                            lSay = Log.Trace.Unit.SomethingToSay
                                        End Sub)
        StringAssert.StartsWith("TRACE NOT OK", lSay)
        ' DIFF.txt lists the differences line by line, each starting with "line ".
        StringAssert.StartsWith("line ", File.ReadAllText(Path.Combine(lFolder, "DIFF.txt")))
        ' an output that holds an exception, whatever its case, is no reference
        File.WriteAllText(Path.Combine(lFolder, "OUTPUT", "ERROR.txt"), "System.NullReferenceException")
        Using lForm As New frmTraceReport
            ' FinalizeTest prepares the report form for this trace folder and its DIFF.txt without
            ' showing it.
            lForm.FinalizeTest(lFolder, Path.GetFileName(lFolder), Path.Combine(lFolder, "DIFF.txt"), False)
            ' The private link handler is called through reflection with null sender and
            ' arguments, as a click on "Update References" would call it.
            GetType(frmTraceReport).GetMethod("lblUpdaterefs_LinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lForm, New Object() {Nothing, Nothing})
        End Using
        ' The references now equal the replay output.
        Assert.AreEqual(File.ReadAllText(Path.Combine(lFolder, "OUTPUT", "REPORT.xml")), File.ReadAllText(Path.Combine(lFolder, "REFERENCES", "REPORT.xml")))
        ' ERROR.txt is not copied to the references.
        Assert.IsFalse(File.Exists(Path.Combine(lFolder, "REFERENCES", "ERROR.txt")))
    End Sub

    ' R75: in unit-test mode the dialogs take their answers from the input channel and say their
    ' messages on it: "count\direction" for the insert dialog (a malformed one inserts nothing),
    ' "NO" for a question.
    <Test>
    Public Sub UnitTestChannelAnswersTheDialogs()
        ' Offline store; this test reads nothing back from the store folder.
        NewStore()
        Dim lRows(2) As Integer
        Dim lSay As String = ""
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            lRows(0) = RowCount()
                                            ' Three rows above row 2, so the count rises by
                                            ' exactly 3.
                                            Log.Trace.Unit.InputString = "3\above"
                                            Item(Element(Of RDRow)(2).getContextMenu, "Insert Rows...").PerformClick()
                                            lRows(1) = RowCount()
                                            ' A count with no direction is malformed: the dialog
                                            ' inserts nothing and the count stays the same.
                                            Log.Trace.Unit.InputString = "3"
                                            Item(Element(Of RDRow)(2).getContextMenu, "Insert Rows...").PerformClick()
                                            lRows(2) = RowCount()
                                            ' NO declines the delete question. The question itself
                                            ' is said on the channel with its QUESTION-YES-NO
                                            ' prefix.
                                            Log.Trace.Unit.InputString = "NO"
                                            Item(Element(Of RDCell)(2, 1).getContextMenu, "Delete Contents...").PerformClick()
                                            lSay = Log.Trace.Unit.SomethingToSay
                                        End Sub)
        Assert.AreEqual(lRows(0) + 3, lRows(1))
        Assert.AreEqual(lRows(1), lRows(2))
        StringAssert.StartsWith("QUESTION-YES-NO: ", lSay)
    End Sub
End Class
