Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Configuration
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.common.appl
Imports DataSource = WAD.hosted.IMultiDataProviderHostedForm.DataSource

''' <summary>The host interface of the designer.</summary>
<TestFixture>
Public Class HostApiTests

    <Test>
    Public Sub RunStartsAnEmptyReportOnline()
        NewStore(True)
        ' Both locals start at values the asserts reject, False and -1, so the test only passes if
        ' the body really ran and overwrote them.
        Dim lIsNew As Boolean = False
        Dim lSections As Integer = -1
        ' The setup action starts the designer and the body runs on its main form; results are
        ' copied into locals because the asserts run only after RunDesigner returns.
        Dim lDesigner As RDbReportDesigner = RunDesigner(Sub(d) d.Run(), Sub(f)
                                                                              lIsNew = f.RDControl.Controller.Report.IsNew
                                                                              lSections = RDReportCommon.QueryCollection.Count
                                                                              Log.Trace.Unit.InputString = "NO"
                                                                          End Sub)
        Assert.IsTrue(lIsNew)
        Assert.AreEqual(0, lSections)
        ' After a new, unsaved report the host reads the literal name "%NV%" back from ReportName.
        Assert.AreEqual("%NV%", lDesigner.ReportName)
    End Sub

    <Test>
    Public Sub EveryStartListsEachThemeOnce()
        NewStore()
        Dim lThemes As New List(Of String)
        Dim lDefault As String = ""
        ' Two starts, with the body replacing lThemes each time, so the list compared is the one
        ' from the second start; a theme list that grew on every start would fail here.
        For i As Integer = 1 To 2
            RunDesigner(Sub(d) d.Run(True), Sub(f)
                                                lThemes = f.cmdThemes.ChoiceList.Cast(Of String).ToList
                                                lDefault = f.cmdThemes.TextBoxValue
                                            End Sub)
        Next
        ' Content and order must equal BExThemes.Themes exactly, and AllItemsAreUnique also fails
        ' on repeats even if Themes itself held some.
        CollectionAssert.AreEqual(dramevel.bi.et.common.BExThemes.Themes, lThemes)
        CollectionAssert.AllItemsAreUnique(lThemes)
        Assert.AreEqual(dramevel.bi.et.common.BExThemes.DefaultTheme, lDefault)
    End Sub

    <Test>
    Public Sub ReportNameOpensTheSavedReportAndHandsBackItsData()
        NewStore(True)
        SaveReport("HOSTREP", "Host report", "RD_SALES_STRUCT")
        Dim lQuery As String = ""
        Dim lHeight, lWidth As Integer
        Dim lDesigner As RDbReportDesigner = RunDesigner(Sub(d)
                                                             ' The report was saved as "HOSTREP" but is asked for
                                                             ' in lower case, so the test needs the lookup to
                                                             ' ignore case and ReportName to come back as
                                                             ' "HOSTREP".
                                                             d.ReportName = "hostrep"
                                                             d.Run()
                                                         End Sub, Sub(f)
                                                                      lQuery = RDReportCommon.getFromQueryCollection(1).QueryName
                                                                      ' The page size is read before the orientation
                                                                      ' toggling and later compared with the host's
                                                                      ' ReportHeight and ReportWidth; height greater than
                                                                      ' width means portrait.
                                                                      lHeight = RDReportCommon.Report.PageSetup.HeightPixel
                                                                      lWidth = RDReportCommon.Report.PageSetup.WidthPixel
                                                                      ' The freshly opened report must not count as
                                                                      ' modified before the page setup changes below.
                                                                      Assert.IsFalse(RDReportCommon.Report.IsModified)
                                                                      ' turned to landscape and back: the host reads the portrait page
                                                                      For Each lBox As String In {"cbLandscape", "cbPortrait"}
                                                                          ' OnModal is armed before the click so that its
                                                                          ' timer is already running when the page setup
                                                                          ' dialog appears.
                                                                          OnModal(lBox)
                                                                          Click(f.cmdPageSetup)
                                                                      Next
                                                                      Log.Trace.Unit.InputString = "NO"
                                                                  End Sub)
        ' These host properties are read after the designer window has closed, so they show what
        ' the designer handed back.
        Assert.AreEqual("RD_SALES_STRUCT", lQuery)
        Assert.AreEqual("HOSTREP", lDesigner.ReportName)
        Assert.AreEqual("Host report", lDesigner.ReportText)
        Assert.AreEqual(lHeight, lDesigner.ReportHeight)
        Assert.AreEqual(lWidth, lDesigner.ReportWidth)
        Assert.Greater(lHeight, lWidth)
    End Sub

    <Test>
    Public Sub RunStartsFromAQueryOrAQueryView()
        NewStore(True)
        Dim lQueries As New List(Of String)
        ' One designer object serves both runs; the d passed to the setup action is ignored, so
        ' RunDesigner's own instance is not the one started.
        Dim lDesigner As New RDbReportDesigner
        Dim lBody As Action(Of RDfMain) = Sub(f)
                                              Dim lQuery As RDQuery = RDReportCommon.getFromQueryCollection(1)
                                              lQueries.Add(lQuery.QueryName & If(lQuery.IsQueryView, " view", ""))
                                              Log.Trace.Unit.InputString = "NO"
                                          End Sub
        ' One host object, as a host keeps it, started twice: the query view does not carry over.
        RunDesigner(Sub(d) lDesigner.Run("RD_SALES_VIEW"), lBody)
        ' The second run gives the query name in lower case and expects "RD_SALES_STRUCT" without
        ' " view", so IsQueryView must not stay set from the first run.
        RunDesigner(Sub(d) lDesigner.Run("rd_sales_struct", "RDSALES"), lBody)
        CollectionAssert.AreEqual({"RD_SALES_VIEW view", "RD_SALES_STRUCT"}, lQueries)
    End Sub

    <Test>
    Public Sub RunOfflineShowsTheDefaultDataProvider()
        NewStore()
        Dim lQueries As New List(Of String)
        ' The first query's name is followed by the query count, e.g. "RD_SALES_STRUCT" with 1
        ' query gives "RD_SALES_STRUCT1", so each expected entry also requires exactly one query.
        Dim lBody As Action(Of RDfMain) = Sub(f) lQueries.Add(RDReportCommon.getFromQueryCollection(1).QueryName & RDReportCommon.QueryCollection.Count)
        Dim lDesigner As RDbReportDesigner = RunDesigner(Sub(d) d.Run(True), lBody)
        ' The first offline run, without this setting, shows KM_ENTERPRISEREPORTING; the setting
        ' switches the second run to RD_SALES_STRUCT.
        SetAppSetting("OFFLINE_QUERY", "RD_SALES_STRUCT")
        Try
            RunDesigner(Sub(d) d.Run(True), lBody)
        Finally
            ' Removed in Finally so that a failing run does not leave the setting in the cached
            ' configuration for later tests.
            SetAppSetting("OFFLINE_QUERY", Nothing)
        End Try
        CollectionAssert.AreEqual({"KM_ENTERPRISEREPORTING1", "RD_SALES_STRUCT1"}, lQueries)
        Assert.AreEqual("%NV%", lDesigner.ReportName)
    End Sub

    <Test>
    Public Sub RunFromWadPassesTheCookiesInAndOut()
        NewStore(True)
        SaveReport("WADREP", "WAD report", "RD_SALES_STRUCT")
        Dim lCookie As Object = Nothing
        Dim lCaption As String = ""
        Dim lDesigner As RDbReportDesigner = RunDesigner(Sub(d)
                                                             d.ReportName = "WADREP"
                                                             ' One QUERY data source carrying the cookie
                                                             ' "cookie1" is handed in; the test expects it on the
                                                             ' report's first query and unchanged in the mapping
                                                             ' read back afterwards.
                                                             d.DATA_SOURCES_MAPPING = {New DataSource With {.DPType = DataSource.EnumDPType.QUERY, .TechName = "RD_SALES_STRUCT", .Cookie = "cookie1"}}
                                                             d.RunFromWAD()
                                                         End Sub, Sub(f)
                                                                      lCookie = RDReportCommon.getFromQueryCollection(1).WADCookie
                                                                      lCaption = f.cmdExit.Text
                                                                      Log.Trace.Unit.InputString = "NO"
                                                                  End Sub)
        Assert.AreEqual("cookie1", lCookie)
        ' Started from WAD, the exit button's caption is "Transfer to WAD".
        Assert.AreEqual("Transfer to WAD", lCaption)
        Dim lOut() As DataSource = CType(lDesigner.DATA_SOURCES_MAPPING, DataSource())
        Assert.AreEqual(1, lOut.Length)
        ' The output entry also gains Text "Sales Structure", which was not passed in; the four
        ' fields are compared as one array.
        Assert.AreEqual({"QUERY", "RD_SALES_STRUCT", "Sales Structure", "cookie1"}, {lOut(0).DPType.ToString, lOut(0).TechName, lOut(0).Text, lOut(0).Cookie})
    End Sub

    <Test>
    Public Sub InitializedIsRaisedOnceAndDisposeClosesTheWindow()
        NewStore()
        Dim lRaised As Integer = 0
        Dim lWindow As RDfMain = Nothing
        RunDesigner(Sub(d)
                        AddHandler d.Initialized, Sub(s, e)
                                                      lRaised += 1
                                                      ' The handler throws on purpose: RunDesigner must
                                                      ' still return for the asserts to be reached, so the
                                                      ' exception may not escape the run, and Initialized
                                                      ' must have fired only once.
                                                      Throw New InvalidOperationException("a failing host handler")
                                                  End Sub
                        d.Run(True)
                    End Sub, Sub(f) lWindow = f)
        Assert.AreEqual(1, lRaised)
        Assert.IsTrue(lWindow.IsDisposed)
    End Sub

    <Test>
    Public Sub RevisionIsTheLastPartOfTheFileVersion()
        Dim lVersion As String = GetType(RDbReportDesigner).Assembly.GetCustomAttribute(Of AssemblyFileVersionAttribute)().Version
        Assert.AreEqual(CInt(lVersion.Split("."c)(3)), Info.Frontend.Revision())
    End Sub

    ''' <summary>Starts the designer on iQuery and saves the report under iName through Save As.</summary>
    Private Sub SaveReport(ByVal iName As String, ByVal iText As String, ByVal iQuery As String)
        Dim lAnswer As EventHandler = Sub(s, e)
                                          Dim lForm As Form = CType(s, Form)
                                          ' Find with True searches nested controls too, and (0)
                                          ' throws if no control of that name exists.
                                          lForm.Controls.Find("txtTechName", True)(0).Text = iName
                                          lForm.Controls.Find("txtText", True)(0).Text = iText
                                          CType(lForm.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                      End Sub
        ' The answer is attached only for this run and removed in Finally so that dialogs in later
        ' tests are not filled in by it.
        AddHandler StandInDialogs.DialogShown, lAnswer
        Try
            RunDesigner(Sub(d) d.Run(iQuery, "RDSALES"), Sub(f) Click(f.cmdSaveAs))
        Finally
            RemoveHandler StandInDialogs.DialogShown, lAnswer
        End Try
    End Sub

    ''' <summary>Once the page setup dialog shows, checks its orientation box iBox and clicks OK.</summary>
    Private Sub OnModal(ByVal iBox As String)
        ' A Windows Forms timer ticks on the UI thread, so it keeps firing inside the message loop
        ' of the modal dialog and can reach that dialog from there.
        Dim lTimer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler lTimer.Tick, Sub()
                                    For Each lForm As Form In System.Windows.Forms.Application.OpenForms
                                        If TypeOf lForm Is RDfPageSetup AndAlso lForm.Visible Then
                                            ' The timer is disposed first so that the tick cannot
                                            ' fire again and press OK on a later page setup
                                            ' dialog; until a visible one is open, the tick just
                                            ' polls every 100 ms.
                                            lTimer.Dispose()
                                            CType(lForm.Controls.Find(iBox, True)(0), CheckBox).Checked = True
                                            CType(lForm, RDfPageSetup).btnOK.PerformClick()
                                            Exit For
                                        End If
                                    Next
                                End Sub
        lTimer.Start()
    End Sub

    ''' <summary>Sets (or, with Nothing, removes) an app setting of the running program. Mono reads the
    ''' app settings once and does not refresh them, so its cached configuration is changed.</summary>
    Private Sub SetAppSetting(ByVal iName As String, ByVal iValue As String)
        ' Reads ConfigurationManager's private static configSystem field and its non-public
        ' Configuration property; if these members are absent on the runtime, GetField or
        ' GetProperty returns Nothing and the next call throws.
        Dim lSystem As Object = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim lConfig As Configuration = CType(lSystem.GetType.GetProperty("Configuration", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(lSystem), Configuration)
        ' Removing first leaves only the new value under the name; with Nothing the name simply
        ' stays removed.
        lConfig.AppSettings.Settings.Remove(iName)
        If iValue IsNot Nothing Then lConfig.AppSettings.Settings.Add(iName, iValue)
    End Sub
End Class
