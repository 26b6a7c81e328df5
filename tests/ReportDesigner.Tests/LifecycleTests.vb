Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Xml
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.Communication

''' <summary>New, open, save, save to file, delete, description, exit and page setup of a
''' report, and the rules they rest on (format versions, text lines, query cross-references, units).</summary>
<TestFixture>
Public Class LifecycleTests

    ''' <summary>Answers for the stand-in's dialogs, in the order they show; an unanswered one is cancelled.</summary>
    Private ReadOnly mDialogs As New Queue(Of Action(Of Form))
    ''' <summary>What the stand-in's dialogs showed: title, message and list lines.</summary>
    Private mShown As String

    ''' <summary>
    ''' Runs before each test. It empties the answer queue and the record of shown dialogs, so
    ''' nothing queued or recorded in one test can reach the next. It then subscribes OnDialog to
    ''' the shared StandInDialogs.DialogShown event.
    ''' </summary>
    <SetUp>
    Public Sub Listen()
        mDialogs.Clear()
        mShown = ""
        ' DialogShown is a shared event, so the subscription outlives this test unless
        ' StopListening removes it.
        AddHandler StandInDialogs.DialogShown, AddressOf OnDialog
    End Sub

    ''' <summary>
    ''' Removes the handler added in Listen. AddressOf on the same instance method gives an equal
    ''' delegate, so RemoveHandler finds it; otherwise dialogs shown in later tests would still
    ''' reach this instance.
    ''' </summary>
    <TearDown>
    Public Sub StopListening()
        RemoveHandler StandInDialogs.DialogShown, AddressOf OnDialog
    End Sub

    ''' <summary>
    ''' Handles each dialog from StandInDialogs. It appends the title, the message and the last
    ''' column of each list row to mShown, then answers the dialog with the oldest queued action or,
    ''' if the queue is empty, presses btnCancel. The form must contain controls named lblMessage
    ''' and lvItems, because Find(...)(0) throws when nothing matches.
    ''' </summary>
    Private Sub OnDialog(ByVal sender As Object, ByVal e As EventArgs)
        Dim lForm As Form = CType(sender, Form)
        ' Successive dialogs are appended with no separator between them, so the tests only check
        ' mShown with substring assertions.
        mShown &= lForm.Text & "|" & lForm.Controls.Find("lblMessage", True)(0).Text
        For Each lItem As ListViewItem In CType(lForm.Controls.Find("lvItems", True)(0), ListView).Items
            ' Only the rightmost subitem of each row is recorded; for a one-column list that is
            ' the item text itself.
            mShown &= "|" & lItem.SubItems(lItem.SubItems.Count - 1).Text
        Next
        ' Answers are used first in, first out, one per dialog. A test must therefore queue one
        ' Answer before each command whose dialog should be confirmed.
        If mDialogs.Count = 0 Then Press(lForm, "btnCancel") Else mDialogs.Dequeue()(lForm)
    End Sub

    ''' <summary>Types a technical name (and description) into the next open or save-as dialog and confirms.</summary>
    Private Sub Answer(ByVal iName As String, Optional ByVal iText As String = Nothing)
        ' The lambda captures iName and iText and runs later, when OnDialog dequeues it. When
        ' iText is Nothing the description box is left as the dialog filled it, whereas an empty
        ' string would clear it.
        mDialogs.Enqueue(Sub(f)
                             f.Controls.Find("txtTechName", True)(0).Text = iName
                             If iText IsNot Nothing Then f.Controls.Find("txtText", True)(0).Text = iText
                             Press(f, "btnOK")
                         End Sub)
    End Sub

    ''' <summary>
    ''' Find with True searches nested containers too, so the button may sit inside a panel of the
    ''' form.
    ''' </summary>
    Private Shared Sub Press(ByVal iForm As Form, ByVal iButton As String)
        CType(iForm.Controls.Find(iButton, True)(0), Button).PerformClick()
    End Sub

    ''' <summary>Runs iAction on the next modal window of the program (a file dialog, the page setup) once it shows.</summary>
    Private Shared Sub OnModal(ByVal iAction As Action(Of Form))
        ' A Windows Forms timer ticks on the UI thread's message loop, and that loop keeps pumping
        ' while a modal dialog is open. The caller's next Click blocks until the dialog closes, so
        ' OnModal must be called before that Click.
        Dim lTimer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler lTimer.Tick, Sub()
                                    For Each lForm As Form In System.Windows.Forms.Application.OpenForms
                                        ' The main window is excluded and only visible windows
                                        ' shown modally count, so the check picks up the dialog
                                        ' opened by the click.
                                        If Not TypeOf lForm Is RDfMain AndAlso lForm.Visible AndAlso lForm.Modal Then
                                            ' The timer is disposed before the action runs, so
                                            ' each OnModal call handles exactly one window, even
                                            ' if the action itself opens another modal window.
                                            lTimer.Dispose()
                                            iAction(lForm)
                                            ' The action usually closes the dialog, which changes
                                            ' OpenForms, so the loop stops instead of going on
                                            ' over the changed collection.
                                            Exit For
                                        End If
                                    Next
                                End Sub
        lTimer.Start()
    End Sub

    ''' <summary>Picks a file in the next file dialog: the path goes into the file name box, then Open or Save.</summary>
    Private Shared Sub PickFile(ByVal iPath As String)
        ' Works on the dialog's direct children only. The last control whose exact type is
        ' ComboBox becomes the file name box; if there is none, lName stays Nothing and setting
        ' its Text throws. Every direct child button captioned exactly Open or Save is then
        ' clicked.
        OnModal(Sub(f)
                    Dim lName As Control = Nothing
                    For Each lControl As Control In f.Controls
                        ' GetType Is compares exact types, so controls derived from ComboBox are
                        ' skipped, and a later match overwrites an earlier one.
                        If lControl.GetType Is GetType(ComboBox) Then lName = lControl
                    Next
                    lName.Text = iPath
                    For Each lControl As Control In f.Controls
                        If TypeOf lControl Is Button AndAlso (lControl.Text = "Open" OrElse lControl.Text = "Save") Then CType(lControl, Button).PerformClick()
                    Next
                End Sub)
    End Sub

    ''' <summary>Calls a protected event raiser of a control (OnKeyDown, OnClick), as the user's key or click does.</summary>
    Private Shared Sub Raise(ByVal iControl As Control, ByVal iMethod As String, ByVal iArgs As EventArgs)
        ' GetMethod looks up Control's own non-public method. Invoking it on a derived control
        ' dispatches to that control's override, as a real key press or click would. OnKeyDown,
        ' OnClick and OnLeave each have a single overload, so the lookup by name is unambiguous.
        GetType(Control).GetMethod(iMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(iControl, New Object() {iArgs})
    End Sub

    ''' <summary>The stored report in the backend stand-in, or Nothing.</summary>
    Private Shared Function Stored(ByVal iStore As String, ByVal iName As String) As XmlElement
        ' Reports live as <store>\Backend\Reports\<name>.xml. The returned element belongs to a
        ' freshly loaded document, so edits to it reach the disk only if the caller saves its
        ' OwnerDocument.
        Dim lFile As String = Path.Combine(iStore, "Backend", "Reports", iName & ".xml")
        If Not File.Exists(lFile) Then Return Nothing
        Dim lDoc As New XmlDocument
        lDoc.Load(lFile)
        Return lDoc.DocumentElement
    End Function

    ''' <summary>
    ''' Locks.xml must exist, or Load throws. The name is placed unescaped inside the XPath string
    ''' literal, so it must not contain an apostrophe. A missing LOCK element gives "", which the
    ''' tests read as "not locked".
    ''' </summary>
    Private Shared Function LockOwner(ByVal iStore As String, ByVal iName As String) As String
        Dim lDoc As New XmlDocument
        lDoc.Load(Path.Combine(iStore, "Backend", "Locks.xml"))
        Dim lLock As XmlElement = CType(lDoc.SelectSingleNode("//LOCK[@objid='" & iName & "']"), XmlElement)
        Return If(lLock Is Nothing, "", lLock.GetAttribute("user"))
    End Function

    ''' <summary>
    ''' Names are joined with commas in the collection's enumeration order; a report with no query
    ''' gives "".
    ''' </summary>
    Private Shared Function QueryNames() As String
        Dim lNames As New List(Of String)
        For Each lQuery As RDQuery In RDReportCommon.QueryCollection.Values
            lNames.Add(lQuery.QueryName)
        Next
        Return String.Join(",", lNames)
    End Function

    ''' <summary>Puts a language-dependent report text into the first cell, as the text properties do.</summary>
    Private Shared Function AddReportText(ByVal iKey As String, ByVal iText As String) As RDCellComponent
        ' Only the first RDCell in the Elements enumeration receives the text; Nothing is returned
        ' when the report has no cell. The field is created, inserted into the cell, then typed as
        ' report text and given its language text under iKey.
        For Each lElement As Object In RDReportCommon.Elements.Values
            If TypeOf lElement Is RDCell Then
                Dim lText As New RDCellComponent(CType(lElement, RDCell))
                lText.CreateTextField()
                CType(lElement, RDCell).InsertField(lText)
                lText.CustomTextType = RDCellComponent.eCustomTextType.ReportText
                ' The multi-line test looks this field up again through RDReportCommon.ReportTexts
                ' under the same key.
                lText.SetLanguageText(iKey, iText)
                Return lText
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The text colours that the fields in the sum rows of the first section show.</summary>
    Private Shared Function ResultColours() As String
        ' Keeps the components whose block is the first dynamic block (getDynamicBlocks is indexed
        ' from 1) and whose row pattern is a conditional sum. Distinct makes the result
        ' independent of how many fields share a colour and keeps the order of first occurrence.
        Dim lColours As New List(Of String)
        For Each lElement As Object In RDReportCommon.Elements.Values
            Dim lField As RDCellComponent = TryCast(lElement, RDCellComponent)
            If lField IsNot Nothing AndAlso lField.GetCorrespondingBlock Is RDReportCommon.Report.getDynamicBlocks.Item(1) AndAlso lField.GetRowPattern.IsConditionalSum Then
                lColours.Add(lField.VisibleFormat.TextStyle.TextColor.Name)
            End If
        Next
        Return String.Join(",", lColours.Distinct())
    End Function

    ''' <summary>The number of formats the format catalogue lists (defaults and specific ones).</summary>
    Private Shared Function CatalogueCount(ByVal f As RDfMain) As Integer
        ' Reads the private field mHashtableForMergedFormats of RDControl by reflection. If that
        ' field is renamed, GetField returns Nothing and this line throws a
        ' NullReferenceException.
        Return CType(GetType(RDControl).GetField("mHashtableForMergedFormats", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f.RDControl), SortedList).Count
    End Function

    ''' <summary>Switches the stand-in's user (another user's session) for iBody, then back.</summary>
    Private Shared Sub AsUser(ByVal iUser As String, ByVal iBody As Action)
        ' Remembers the current user, logs on as iUser and runs iBody. Finally logs the original
        ' user back on even when an assertion in iBody fails, so later lock checks compare against
        ' that user.
        Dim lUser As String = CommunicationFactory.SAPConnection.User
        CommunicationFactory.LogOn(iUser, True)
        Try
            iBody()
        Finally
            CommunicationFactory.LogOn(lUser, True)
        End Try
    End Sub

    ' ---- the jobs ------------------------------------------------------------------------------

    <Test>
    Public Sub NewAndCloseReplaceTheReportAfterTheSavePrompt()
        NewStore(True)
        RunDesigner(Sub(d) d.Run("RD_SALES_HIER", "RDSALES"),
                    Sub(f)
                        ' The answer to the designer's save prompt; CANCEL aborts the close, so
                        ' the report and its query stay.
                        Log.Trace.Unit.InputString = "CANCEL"
                        Click(f.cmdClose)
                        Assert.AreEqual("RD_SALES_HIER", QueryNames())
                        ' NO declines saving, so New discards the report and starts one with no
                        ' query.
                        Log.Trace.Unit.InputString = "NO"
                        Click(f.cmdNew)
                        Assert.AreEqual("", QueryNames())
                        Assert.IsTrue(RDReportCommon.Report.IsNew)
                        ' The title ends with "description [technical name]"; a new report is
                        ' NEW_REPORT described as New Report.
                        StringAssert.EndsWith("New Report [NEW_REPORT]", f.Text)
                    End Sub)
    End Sub

    <Test>
    Public Sub OpenLoadsAStoredReportAndLocksIt()
        Dim lStore As String = NewStore(True)
        Dim lSay As String = ""
        RunDesigner(Sub(d) d.Run("RD_SALES_HIER", "RDSALES"),
                    Sub(f)
                        ' Taken before the save so the colours of the sum-row fields can be
                        ' compared after the save and reopen.
                        Dim lColours As String = ResultColours()
                        Answer("RPT_HIER")
                        Click(f.cmdSave)
                        Click(f.cmdNew)
                        ' A second report with another query and description, so the later open
                        ' can be shown to replace everything.
                        f.RDControl.InsertDPFromBExTool("KM_ENTERPRISEREPORTING", False)
                        Answer("RPT_KM", "Materials")
                        Click(f.cmdSave)
                        Answer("RPT_HIER")
                        ' Opening RPT_HIER while RPT_KM is open moves the lock, as the two
                        ' LockOwner checks show: RPT_HIER gets the current user and RPT_KM is
                        ' released.
                        Click(f.cmdOpen)
                        StringAssert.EndsWith("Sales by Region (Hierarchy) [RPT_HIER]", f.Text)
                        Assert.AreEqual("RD_SALES_HIER", QueryNames())
                        ' One block means nothing of RPT_KM's report is left.
                        Assert.AreEqual(1, RDReportCommon.Report.Blocks.Count)
                        ' the result row on top keeps the footer's text format
                        Assert.AreEqual(lColours, ResultColours())
                        Assert.AreEqual(CommunicationFactory.SAPConnection.User, LockOwner(lStore, "RPT_HIER"))
                        Assert.AreEqual("", LockOwner(lStore, "RPT_KM"))
                        ' An empty technical name is refused with a message, and the report
                        ' already open stays, as the title check shows.
                        Answer("")
                        Click(f.cmdOpen)
                        lSay = Log.Trace.Unit.SomethingToSay
                        StringAssert.EndsWith("[RPT_HIER]", f.Text)
                    End Sub)
        StringAssert.Contains("No technical name", lSay)
    End Sub

    <Test>
    Public Sub OpenOfflineReadsAReportFileUnderTheTempPath()
        Dim lStore As String = NewStore()
        Dim lSay As String = ""
        RunDesigner(Sub(d) d.Run(True),
                    Sub(f)
                        ' a cell's own format is listed in the format catalogue, after New no more, after open again
                        For Each lElement As Object In RDReportCommon.Elements.Values
                            If TypeOf lElement Is RDCell AndAlso CType(lElement, RDCell).Components.Count > 0 Then
                                CType(lElement, RDCell).Format.BackgroundColor = Color.Red
                                Exit For
                            End If
                        Next
                        ' Raising a formats change makes the catalogue include that cell format: 4
                        ' entries here, 3 after New, 4 again after opening.
                        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Formats)
                        Assert.AreEqual(4, CatalogueCount(f))
                        ' PickFile comes before the click because its timer waits for the dialog
                        ' that the click opens.
                        PickFile(Path.Combine(lStore, "Reports", "ONE.xml"))
                        Click(f.cmdSaveToFile)
                        Click(f.cmdNew)
                        Assert.AreEqual(3, CatalogueCount(f))
                        ' Saving to ONE.xml wrote ONE_RD.xml (see
                        ' SaveToFileWritesTheDesignAndTheItemXml), and that design file is what
                        ' Open loads.
                        PickFile(Path.Combine(lStore, "Reports", "ONE_RD.xml"))
                        Click(f.cmdOpen)
                        Assert.AreEqual(4, CatalogueCount(f))
                        StringAssert.EndsWith("[ONE_RD]", f.Text)
                        Assert.AreEqual("KM_ENTERPRISEREPORTING", QueryNames())
                        Assert.IsFalse(RDReportCommon.Report.IsNew)
                        ' A file that is not a report design makes the open fail with the load
                        ' error asserted after the run.
                        PickFile(Path.Combine(lStore, "BExThemes.xml"))
                        Click(f.cmdOpen)
                        lSay = Log.Trace.Unit.SomethingToSay
                    End Sub)
        StringAssert.Contains("Error when loading Report XML", lSay)
    End Sub

    <Test>
    Public Sub SaveAndSaveAsStoreTheReportAndKeepItLocked()
        Dim lStore As String = NewStore(True)
        Dim lSay As String = ""
        RunDesigner(Sub(d) d.Run("RD_SALES_HIER", "RDSALES"),
                    Sub(f)
                        Answer("RPT_ONE", "Regions")
                        Click(f.cmdSave)
                        StringAssert.EndsWith("Regions [RPT_ONE]", f.Text)
                        ' Save As stores the copy under RPT_TWO and moves the lock there; RPT_ONE
                        ' is unlocked.
                        Answer("RPT_TWO", "Regions copy")
                        Click(f.cmdSaveAs)
                        StringAssert.EndsWith("Regions copy [RPT_TWO]", f.Text)
                        Assert.AreEqual("", LockOwner(lStore, "RPT_ONE"))
                        Assert.AreEqual(CommunicationFactory.SAPConnection.User, LockOwner(lStore, "RPT_TWO"))
                        f.RDControl.InsertDPFromBExTool("KM_ENTERPRISEREPORTING", False)
                        ' Another user saving RPT_TWO while the first user holds its lock fails
                        ' with a message, and the report stays modified.
                        AsUser("OTHER", Sub() Click(f.cmdSave))
                        lSay = Log.Trace.Unit.SomethingToSay
                        Assert.IsTrue(RDReportCommon.Report.IsModified)
                        ' Answers the save prompt at exit with NO, so the added query is never
                        ' written and RPT_TWO keeps a single XREF.
                        Log.Trace.Unit.InputString = "NO"
                    End Sub)
        ' Save As leaves the first report's stored description unchanged.
        Assert.AreEqual("Regions", Stored(lStore, "RPT_ONE").GetAttribute("text"))
        Dim lRefs As XmlNodeList = Stored(lStore, "RPT_TWO").SelectNodes("XREF")
        Assert.AreEqual(1, lRefs.Count)
        Assert.AreEqual("RD_SALES_HIER", CType(lRefs(0), XmlElement).GetAttribute("objnm"))
        StringAssert.Contains("Error when saving report", lSay)
        ' The lock refusal also appears in a StandInDialogs window, whose text OnDialog collected
        ' into mShown.
        StringAssert.Contains("locked by user", mShown)
    End Sub

    <Test>
    Public Sub SaveToFileWritesTheDesignAndTheItemXml()
        Dim lStore As String = NewStore()
        RunDesigner(Sub(d) d.Run(True),
                    Sub(f)
                        ' From the chosen SALES.xml, save-to-file derives SALES_RD.xml (design),
                        ' SALES_RI.xml (items) and a _CUT file for each.
                        PickFile(Path.Combine(lStore, "Reports", "SALES.xml"))
                        Click(f.cmdSaveToFile)
                    End Sub)
        Dim lDesign As New XmlDocument, lItems As New XmlDocument
        lDesign.Load(Path.Combine(lStore, "Reports", "SALES_RD.xml"))
        lItems.Load(Path.Combine(lStore, "Reports", "SALES_RI.xml"))
        Assert.AreEqual("Formatted_Report", lDesign.DocumentElement.Name)
        StringAssert.Contains("KM_ENTERPRISEREPORTING", lDesign.OuterXml)
        Assert.AreEqual("report", lItems.DocumentElement.LocalName)
        Assert.AreEqual("794", CType(lItems.GetElementsByTagName("custom")(0), XmlElement).GetAttribute("width"))
        For Each lCut As String In New String() {"SALES_RD_CUT.xml", "SALES_RI_CUT.xml"}
            Assert.IsTrue(File.Exists(Path.Combine(lStore, "Reports", lCut)), lCut)
        Next
    End Sub

    <Test>
    Public Sub DeleteAsksChecksTheLockAndRemovesTheReport()
        Dim lStore As String = NewStore(True)
        RunDesigner(Sub(d) d.Run("RD_SALES_HIER", "RDSALES"),
                    Sub(f)
                        Answer("RPT_ONE")
                        Click(f.cmdSave)
                        ' NO at the confirmation keeps the report.
                        Log.Trace.Unit.InputString = "NO"
                        Click(f.cmdDeleteReport)
                        Log.Trace.Unit.InputString = "YES"
                        ' YES as OTHER is still refused, because the current user holds the lock;
                        ' the report file stays.
                        AsUser("OTHER", Sub() Click(f.cmdDeleteReport))
                        Assert.IsNotNull(Stored(lStore, "RPT_ONE"))
                        ' The owner's delete removes the file and the lock and leaves a new report
                        ' open.
                        Click(f.cmdDeleteReport)
                        StringAssert.EndsWith("[NEW_REPORT]", f.Text)
                    End Sub)
        ' The refusal names the user who held the lock, the one logged on before AsUser switched.
        StringAssert.Contains("RPT_ONE is locked by user " & CommunicationFactory.SAPConnection.User, mShown)
        Assert.IsNull(Stored(lStore, "RPT_ONE"))
        Assert.AreEqual("", LockOwner(lStore, "RPT_ONE"))
    End Sub

    <Test>
    Public Sub DescriptionIsEditedInTheReportProperties()
        NewStore()
        RunDesigner(Sub(d) d.Run(True),
                    Sub(f)
                        ' Shows the report properties; the technical name there cannot be edited.
                        Click(f.cmdEditDescription)
                        Dim lProperties As RDPropertyReport = CType(f.RDControl.RdPropertyContainer.Controls(0), RDPropertyReport)
                        Assert.IsTrue(lProperties.txtName.ReadOnly)
                        lProperties.txtDescription.Text = "Sales overview"
                        ' Enter in the description box commits the text, which the title then
                        ' shows.
                        Raise(lProperties.txtDescription, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                        Click(f.cmdEditDescription)
                        StringAssert.EndsWith("Sales overview [NEW_REPORT]", f.Text)
                        ' A click on the empty page area shows the report properties as well.
                        f.RDControl.RdPropertyContainer.Controls.Clear()
                        Raise(f.RDControl.MainDocument.MainPage.Panel1, "OnClick", EventArgs.Empty)
                        Settle()
                        lProperties = CType(f.RDControl.RdPropertyContainer.Controls(0), RDPropertyReport)
                        lProperties.txtDescription.Text = ""
                        ' Leaving the box empty falls back to the technical name as the
                        ' description.
                        Raise(lProperties.txtDescription, "OnLeave", EventArgs.Empty)
                        Assert.AreEqual("NEW_REPORT", RDReportCommon.Report.Description)
                    End Sub)
    End Sub

    <Test>
    Public Sub ExitAsksToSaveUnlocksAndHandsTheReportToTheHost()
        Dim lStore As String = NewStore(True)
        Dim lDesigner As RDbReportDesigner =
            RunDesigner(Sub(d) d.Run("RD_SALES_HIER", "RDSALES"),
                        Sub(f)
                            Answer("RPT_ONE", "Regions")
                            Click(f.cmdSave)
                            f.RDControl.InsertDPFromBExTool("KM_ENTERPRISEREPORTING", False)
                            ' while the threads are suspended for the prompt, a queued change waits for Restore
                            Dim lQueue As ArrayList = CType(GetType(RDThreadController).GetField("mElementInformationStack", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(RDThreadController.Instance), ArrayList)
                            RDThreadController.Instance.Suspend()
                            ' While suspended, the change waits in the queue (count 1); Restore
                            ' processes it (count 0).
                            RDThreadController.Instance.SetElementInformation(RDCommon.RedrawMode.None, Nothing, Nothing)
                            Settle(300)
                            Assert.AreEqual(1, lQueue.Count)
                            RDThreadController.Instance.Restore()
                            Settle(300)
                            Assert.AreEqual(0, lQueue.Count)
                            Log.Trace.Unit.InputString = "CANCEL"
                            ' CANCEL at the save prompt stops the close: the window stays visible
                            ' and the lock is kept.
                            f.Close()
                            Settle()
                            Assert.IsTrue(f.Visible)
                            Assert.AreEqual(CommunicationFactory.SAPConnection.User, LockOwner(lStore, "RPT_ONE"))
                            ' YES at the exit prompt saves the report with both queries (two
                            ' XREFs), releases the lock and hands the name and description back to
                            ' the designer object.
                            Log.Trace.Unit.InputString = "YES"
                        End Sub)
        Assert.AreEqual("RPT_ONE", lDesigner.ReportName)
        Assert.AreEqual("Regions", lDesigner.ReportText)
        Assert.AreEqual(2, Stored(lStore, "RPT_ONE").SelectNodes("XREF").Count)
        Assert.AreEqual("", LockOwner(lStore, "RPT_ONE"))
    End Sub

    <Test>
    Public Sub PageSetupSetsPaperOrientationMarginsAndUnit()
        NewStore()
        RunDesigner(Sub(d) d.Run(True),
                    Sub(f)
                        OnModal(Sub(p)
                                    Dim lDialog As RDfPageSetup = CType(p, RDfPageSetup)
                                    lDialog.cmbPaperSize.SelectedItem = RDReportCommon.PageLetter
                                    lDialog.cbLandscape.Checked = True
                                    lDialog.CurrentUnit = RDReportCommon.eUnit.points
                                    ' the margin is typed, then OK is clicked
                                    lDialog.numLeft.Text = "36"
                                    lDialog.btnOK.Focus()
                                    lDialog.btnOK.PerformClick()
                                End Sub)
                        Click(f.cmdPageSetup)
                        Dim lPage As RDReportCommon.RDPageSetup = RDReportCommon.Report.PageSetup
                        Assert.AreEqual("Letter", lPage.Name)
                        Assert.AreEqual(RDReportCommon.eOrientation.Landscape, lPage.PageOrientation)
                        ' Letter is 8.5 by 11 inches, so landscape at 96 px per inch is 1056 by
                        ' 816. The left margin of 36 points converts as 36 × 96 / 72 = 48 px.
                        Assert.AreEqual({1056, 816, 48, 76}, {lPage.Width, lPage.Height, lPage.MarginLeft, lPage.MarginRight})
                        Assert.AreEqual(RDReportCommon.eUnit.points, RDReportCommon.Report.DesignUnit)
                        Assert.AreEqual(RDRulerControl.enumScaleMode.Points, f.RDControl.MainDocument.RulerUnit)
                        Assert.AreEqual(1056, f.RDControl.MainDocument.MainPage.Panel2.Width)
                        ' OK without a change leaves the report unmodified; a page narrower than its
                        ' margins has the margins cut back.
                        RDReportCommon.Report.IsModified = False
                        OnModal(Sub(p) CType(p, RDfPageSetup).btnOK.PerformClick())
                        Click(f.cmdPageSetup)
                        Assert.IsFalse(RDReportCommon.Report.IsModified)
                        OnModal(Sub(p)
                                    Dim lDialog As RDfPageSetup = CType(p, RDfPageSetup)
                                    ' Width 72 points is 96 px, less than margins of 48 + 76 =
                                    ' 124. The left margin is cut to 96 − 76 = 20, the right one
                                    ' stays 76, and the page name turns to Custom.
                                    lDialog.numWidth.Value = 72
                                    lDialog.btnOK.PerformClick()
                                End Sub)
                        Click(f.cmdPageSetup)
                        lPage = RDReportCommon.Report.PageSetup
                        Assert.AreEqual({96, 20, 76}, {lPage.Width, lPage.MarginLeft, lPage.MarginRight})
                        Assert.AreEqual("Custom", lPage.Name)
                    End Sub)
    End Sub

    ' ---- the rules -----------------------------------------------------------------------------

    <Test>
    Public Sub VersionsOutsideOneTo31AreRefusedAndUnlocked()
        Dim lStore As String = NewStore(True)
        Dim lSays As New List(Of String)
        RunDesigner(Sub(d) d.Run("RD_SALES_HIER", "RDSALES"),
                    Sub(f)
                        Answer("RPT_ONE")
                        Click(f.cmdSave)
                        Dim lFile As String = Path.Combine(lStore, "Backend", "Reports", "RPT_ONE.xml")
                        ' 32 is above the accepted range, abc is not a number, and 28.0 is read as
                        ' a valid version.
                        For Each lVersion As String In New String() {"32", "abc", "28.0"}
                            ' New before each open; after the refused opens the report in place is
                            ' still NEW_REPORT.
                            Click(f.cmdNew)
                            Dim lDoc As New XmlDocument
                            lDoc.Load(lFile)
                            lDoc.DocumentElement.SetAttribute("version", lVersion)
                            lDoc.Save(lFile)
                            ' Cleared so each entry records only that round's message.
                            Log.Trace.Unit.SomethingToSay = ""
                            Answer("RPT_ONE")
                            Click(f.cmdOpen)
                            lSays.Add(Log.Trace.Unit.SomethingToSay & "|" & RDReportCommon.Report.TechName & "|" & LockOwner(lStore, "RPT_ONE"))
                        Next
                    End Sub)
        Dim lUser As String = CommunicationFactory.SAPConnection.User
        StringAssert.Contains("more recent version", lSays(0))
        StringAssert.EndsWith("|NEW_REPORT|", lSays(0))
        StringAssert.Contains("Report Version is not valid", lSays(1))
        ' The valid version opens with no message and takes the lock; the refused ones left no
        ' lock.
        Assert.AreEqual("|RPT_ONE|" & lUser, lSays(2))
    End Sub

    <Test>
    Public Sub MultiLineTextsAreStoredAsLinesAndJoinedWhenOpened()
        Dim lStore As String = NewStore(True)
        Dim lTexts As New List(Of String)
        RunDesigner(Sub(d) d.Run("RD_SALES_HIER", "RDSALES"),
                    Sub(f)
                        ' A text with a line break is stored as one TEXT row per line, numbered by
                        ' ordnumc from 0: ZT1/0/Sales and ZT1/1/Total.
                        AddReportText("ZT1", "Sales" & vbNewLine & "Total")
                        Answer("RPT_ONE")
                        Click(f.cmdSave)
                        Dim lRows As New List(Of String)
                        For Each lRow As XmlElement In Stored(lStore, "RPT_ONE").SelectNodes("TEXT")
                            lRows.Add(lRow.GetAttribute("key") & lRow.GetAttribute("ordnumc") & lRow.InnerText)
                        Next
                        Assert.AreEqual({"ZT10Sales", "ZT11Total"}, lRows.ToArray)
                        For Each lTranslated As Boolean In New Boolean() {True, False}
                            If Not lTranslated Then
                                ' Removes every TEXT row and saves the document back to the
                                ' report's file, so the second open finds no text for ZT1.
                                Dim lDoc As XmlDocument = Stored(lStore, "RPT_ONE").OwnerDocument
                                For Each lRow As XmlNode In lDoc.SelectNodes("//TEXT")
                                    lRow.ParentNode.RemoveChild(lRow)
                                Next
                                lDoc.Save(Path.Combine(lStore, "Backend", "Reports", "RPT_ONE.xml"))
                            End If
                            Click(f.cmdNew)
                            Answer("RPT_ONE")
                            Click(f.cmdOpen)
                            ' Without a stored text the field shows its key in brackets, [ZT1].
                            lTexts.Add(CType(RDReportCommon.ReportTexts("ZT1"), RDCellComponent).LangTextLocal.Text)
                        Next
                    End Sub)
        Assert.AreEqual({"Sales" & vbNewLine & "Total", "[ZT1]"}, lTexts.ToArray)
    End Sub

    <Test>
    Public Sub QueryCrossReferencesMarkTheQueryViews()
        Dim lStore As String = NewStore(True)
        Dim lViews As String = ""
        RunDesigner(Sub(d) d.Run("RD_SALES_HIER", "RDSALES"),
                    Sub(f)
                        ' The True argument adds the query as a query view; after save and reopen
                        ' IsQueryView is True only for that query.
                        f.RDControl.InsertDPFromBExTool("RD_SALES_VIEW", True)
                        Answer("RPT_ONE")
                        Click(f.cmdSave)
                        Click(f.cmdNew)
                        Answer("RPT_ONE")
                        Click(f.cmdOpen)
                        For Each lQuery As RDQuery In RDReportCommon.QueryCollection.Values
                            lViews &= lQuery.QueryName & "=" & lQuery.IsQueryView & ";"
                        Next
                    End Sub)
        Dim lRefs As New List(Of String)
        For Each lRef As XmlElement In Stored(lStore, "RPT_ONE").SelectNodes("XREF")
            lRefs.Add(lRef.GetAttribute("counter") & lRef.GetAttribute("objnm") & lRef.GetAttribute("tlogo"))
        Next
        ' XREF rows are numbered from 1 in query order; the plain query is typed ELEM and the
        ' query view QVIW.
        Assert.AreEqual({"1RD_SALES_HIERELEM", "2RD_SALES_VIEWQVIW"}, lRefs.ToArray)
        Assert.AreEqual("RD_SALES_HIER=False;RD_SALES_VIEW=True;", lViews)
    End Sub

    <Test>
    Public Sub PageUnitsConvertThroughInches()
        ' Conversions go through inches: 1 inch is 2.54 cm and 72 points, so cm to points is 72 /
        ' 2.54; inch to pixel is 96.
        Assert.AreEqual(72 / 2.54, RDfPageSetup.GetRatio(RDReportCommon.eUnit.cm, RDReportCommon.eUnit.points), 0.000001)
        Assert.AreEqual(96, RDfPageSetup.GetRatio(RDReportCommon.eUnit.inch, RDReportCommon.eUnit.pixel), 0.000001)
        Assert.AreEqual(1, RDfPageSetup.GetRatio(RDReportCommon.eUnit.points, RDReportCommon.eUnit.points))
    End Sub
End Class
