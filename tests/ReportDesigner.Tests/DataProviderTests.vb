Imports System.IO
Imports System.Reflection
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.Communication
Imports Syncfusion.Windows.Forms.Tools

''' <summary>Data providers, the field catalogue and the hierarchy formatting basis.</summary>
<TestFixture>
Public Class DataProviderTests

    ''' <summary>A Friend member (control, bar item) of the program's forms.</summary>
    Private Shared Function Friendly(ByVal iObject As Object, ByVal iName As String) As Object
        ' Instance members of either visibility are searched, so the Friend controls and bar items
        ' that the forms declare can be reached from the tests.
        Dim lFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim lProperty As PropertyInfo = iObject.GetType.GetProperty(iName, lFlags)
        ' A property is tried first and a field of the same name second; if neither exists,
        ' GetField returns Nothing and the GetValue call throws, so a misspelt name fails the test
        ' at the lookup.
        If lProperty IsNot Nothing Then Return lProperty.GetValue(iObject, Nothing)
        Return iObject.GetType.GetField(iName, lFlags).GetValue(iObject)
    End Function

    ''' <summary>Answers the next stand-in dialog: types iName as technical name and presses OK, or Cancel.</summary>
    Private Shared Sub AnswerDialog(ByVal iName As String)
        ' The variable is declared before the lambda is assigned so that the lambda can refer to
        ' itself and unsubscribe.
        Dim lHandler As EventHandler = Nothing
        lHandler = Sub(s, e)
                       ' The handler removes itself on its first call, so each AnswerDialog
                       ' answers exactly one dialog; it must be registered before the click that
                       ' shows the dialog, and each further dialog needs another call.
                       RemoveHandler StandInDialogs.DialogShown, lHandler
                       Dim lForm As Form = CType(s, Form)
                       ' Nothing means Cancel; any other string, including an empty one, is typed
                       ' as the technical name before OK is pressed.
                       If iName Is Nothing Then
                           ' Controls.Find with True also searches nested containers, and the (0)
                           ' index throws if the dialog has no control of that name.
                           CType(lForm.Controls.Find("btnCancel", True)(0), Button).PerformClick()
                       Else
                           lForm.Controls.Find("txtTechName", True)(0).Text = iName
                           CType(lForm.Controls.Find("btnOK", True)(0), Button).PerformClick()
                       End If
                   End Sub
        AddHandler StandInDialogs.DialogShown, lHandler
    End Sub

    ''' <summary>
    ''' The controller's RDControl owns the field catalogue and report structure trees that the
    ''' helpers below read through Friendly.
    ''' </summary>
    Private Shared ReadOnly Property Control() As RDControl
        Get
            Return RDReportCommon.Controller.RDControl
        End Get
    End Property

    ''' <summary>The node texts below a root category of the field catalogue, one level (or two) deep.</summary>
    Private Shared Function Catalog(ByVal iCategory As Integer, Optional ByVal iQuery As Integer = -1) As String
        ' The root order asserted in FieldCatalogListsEachDataProviderWithTipsAndMenus fixes
        ' iCategory: 0 Custom Fields, 1 Query Fields, 2 Text Elements, 3 Filters, 4 Variables, 5
        ' Report Fields; iQuery then picks a data provider below it.
        Dim lTree As RDTree = Friendly(Control, "trvwFieldCatalog")
        Dim lNode As TreeNodeAdv = lTree.Nodes(iCategory)
        ' With the default -1 the category's own children are listed, e.g. Catalog(5) gives "<
        ' Page Number >,< Total Page Count >"; a node with no children gives "".
        If iQuery >= 0 Then lNode = lNode.Nodes(iQuery)
        Dim lTexts As New List(Of String)
        For Each lChild As TreeNodeAdv In lNode.Nodes
            lTexts.Add(lChild.Text)
        Next
        Return String.Join(",", lTexts)
    End Function

    Private Shared Function CatalogNode(ByVal iCategory As Integer, ByVal iQuery As Integer) As TreeNodeAdv
        ' Both indexes are required here, and the node itself is returned so that tests can read
        ' its Text, Tag or children or select it.
        Return CType(Friendly(Control, "trvwFieldCatalog"), RDTree).Nodes(iCategory).Nodes(iQuery)
    End Function

    Private Shared Function LastBlock() As RDBlock
        ' Blocks is indexed from zero, so Count - 1 is the most recently added section; with no
        ' blocks the index is -1.
        Return CType(RDReportCommon.Report.Blocks.GetByIndex(RDReportCommon.Report.Blocks.Count - 1), RDBlock)
    End Function

    ''' <summary>A report-structure or catalogue node as "text(child,child(...))", expanded to the given depth.</summary>
    Private Shared Function Outline(ByVal iNode As TreeNodeAdv, ByVal iDepth As Integer) As String
        ' Each recursive call lowers the depth by one, and at depth 0 only the text is kept; for a
        ' node A with children B and C, depth 1 gives "A(B,C)" and depth 0 gives "A".
        Dim lTexts As New List(Of String)
        If iDepth > 0 Then
            For Each lChild As TreeNodeAdv In iNode.Nodes
                lTexts.Add(Outline(lChild, iDepth - 1))
            Next
        End If
        ' A node without children, or one reached at depth 0, gets no parentheses, so leaves read
        ' as plain text.
        Return iNode.Text & If(lTexts.Count = 0, "", "(" & String.Join(",", lTexts) & ")")
    End Function

    Private Shared Function ReportTree(ByVal iIndex As Integer, ByVal iDepth As Integer) As String
        ' iIndex selects a root of the report structure tree, one per section; the first test
        ' reads index 1 because the offline report already holds a section at index 0.
        Return Outline(CType(Friendly(Control, "trvwReport"), RDTreeEnhanced).Nodes(iIndex), iDepth)
    End Function

    <Test>
    Public Sub AddDataProviderOfflineBuildsASectionFromTheDefinition()
        ' NewStore() together with d.Run(True) starts offline, while the online tests use
        ' NewStore(True) and d.Run(...).
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' Offline, the query name is supplied through
                                            ' Log.Trace.Unit.InputString instead of being typed
                                            ' into a dialog.
                                            Log.Trace.Unit.InputString = "RD_SALES_STRUCT"
                                            Click(Friendly(f, "cmdInsertSectionQuery"))
                                            ' The offline report already has one block, so the
                                            ' inserted section is the second one and LastBlock
                                            ' returns it.
                                            Assert.AreEqual(2, RDReportCommon.Report.Blocks.Count)
                                            Assert.AreEqual(RDQuery.eQueryType.Static, LastBlock.Query.QueryType)
                                            ' a structure on the rows: one detail row pattern per member, its result hidden
                                            Assert.AreEqual("RD_SALES_STRUCT(Group Level 0(Group Header 0(Headers(Row 1)),Group Level 1: Markets(Detail Area(Domestic,Export,Total))))", ReportTree(1, 4))
                                            ' Index 0 under Query Fields is the data provider of
                                            ' the starting report, so the inserted structure is at
                                            ' index 1.
                                            Assert.AreEqual("Sales Structure [RD_SALES_STRUCT]", CatalogNode(1, 1).Text)
                                            ' StartsWith is used because the list goes on with
                                            ' further members and key figures after those shown.
                                            StringAssert.StartsWith("Markets.Text,Revenue,Quantity,Costs,Domestic,Revenue", Catalog(1, 1))
                                        End Sub)
    End Sub

    <Test>
    Public Sub AddQueryViewOnlineFromThePageMenu()
        ' Online the report starts empty; the query name is given through the dialog answered by
        ' AnswerDialog, which is registered before the menu click.
        NewStore(True)
        RunDesigner(Sub(d) d.Run(), Sub(f)
                                        AnswerDialog("RD_SALES_VIEW")
                                        ' The context menu of the main page is fetched from the
                                        ' control, and its first item is clicked.
                                        Dim lMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu = Control.GetXPContextMenu(Control.MainDocument.MainPage)
                                        Click(lMenu.ParentBarItem.Items(0))
                                        ' The online report had no block before, so this query
                                        ' view is the only section and the first catalogue
                                        ' provider.
                                        Assert.AreEqual(1, RDReportCommon.Report.Blocks.Count)
                                        Assert.IsTrue(LastBlock.Query.IsQueryView)
                                        ' two row dimensions: country groups with header and result, material details
                                        Assert.AreEqual("RD_SALES_VIEW(Group Level 0(Group Header 0(Headers(Row 1)),Group Level 1: Country(Group Header 1(0COUNTRY),Group Level 2: Material(Detail Area),Group Footer 1(Result)),Group Footer 0(Total(Row 1))))", ReportTree(0, 4))
                                        Assert.AreEqual("Sales View [RD_SALES_VIEW]", CatalogNode(1, 0).Text)
                                    End Sub)
    End Sub

    <Test>
    Public Sub AMissingQueryOrACancelledDialogAddsNothing()
        NewStore(True)
        RunDesigner(Sub(d) d.Run(), Sub(f)
                                        ' The first attempt names an unknown query, and the
                                        ' designer's message, which contains that name, is read
                                        ' from SomethingToSay.
                                        AnswerDialog("RD_NO_SUCH")
                                        Click(Friendly(f, "cmdInsertSectionQuery"))
                                        StringAssert.Contains("RD_NO_SUCH", Log.Trace.Unit.SomethingToSay)
                                        ' The second attempt cancels the dialog; neither attempt
                                        ' may leave a block, a query or a catalogue entry behind.
                                        AnswerDialog(Nothing)
                                        Click(Friendly(f, "cmdInsertSectionQuery"))
                                        Assert.AreEqual(0, RDReportCommon.Report.Blocks.Count)
                                        Assert.AreEqual(0, RDReportCommon.QueryCollection.Count)
                                        Assert.AreEqual("", Catalog(1))
                                    End Sub)
    End Sub

    <Test>
    Public Sub CheckDataproviderBacksUpTheReportAndTakesNewMembers()
        ' The store path is kept for editing the query definition and for counting the files in
        ' the backend's report folder.
        Dim lStore As String = NewStore(True)
        ' The designer opens on RD_SALES_STRUCT, so the report starts with one data provider and
        ' one section.
        RunDesigner(Sub(d) d.Run("RD_SALES_STRUCT", "RDSALES"),
                    Sub(f)
                        ' Saving asks for a technical name; RD_DP_CHECK is answered, so the store
                        ' holds one report file before the check runs.
                        AnswerDialog("RD_DP_CHECK")
                        Click(Friendly(f, "cmdSave"))
                        Dim lDefinition As String = Path.Combine(lStore, "Queries", "BICS_RD_SALES_STRUCT.xml")
                        ' An OTHER member is inserted just before TOTAL in the saved definition,
                        ' so the check finds one member that the report does not yet have.
                        File.WriteAllText(lDefinition, File.ReadAllText(lDefinition).Replace("<MEMBER type=""MEMBER"" name=""TOTAL""", "<MEMBER type=""MEMBER"" name=""OTHER"" text=""Other"" /><MEMBER type=""MEMBER"" name=""TOTAL"""))
                        ' The check acts on the selected section, and Settle lets the selection
                        ' events run before the command is clicked.
                        Control.MainDocument.MainPage.SelectElement(LastBlock)
                        Settle()
                        ' The input holds two answers separated by a backslash: the query name and
                        ' YES.
                        Log.Trace.Unit.InputString = "RD_SALES_STRUCT\YES"
                        Click(Friendly(f, "cmdCheckDataprovider"))
                        ' The saved report plus the copy made by the check give two XML files.
                        Assert.AreEqual(2, Directory.GetFiles(Path.Combine(lStore, "Backend", "Reports"), "*.xml").Length, "the backup copy")
                        ' The provider is updated in place, so the collection still holds one
                        ' query and its catalogue node now lists the new member.
                        Assert.AreEqual(1, RDReportCommon.QueryCollection.Count)
                        StringAssert.Contains(",Other,", Catalog(1, 0))
                    End Sub)
    End Sub

    <Test>
    Public Sub CheckDataproviderFromTheCatalogRefusesADynamicDefinition()
        Dim lStore As String = NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Log.Trace.Unit.InputString = "RD_SALES_STRUCT"
                                            Click(Friendly(f, "cmdInsertSectionQuery"))
                                            Dim lQuery As RDQuery = LastBlock.Query
                                            ' The hierarchy definition is copied under the new
                                            ' name RD_CHANGED, so the structure provider is
                                            ' checked against a definition of another shape.
                                            File.Copy(Path.Combine(lStore, "Queries", "BICS_RD_SALES_HIER.xml"), Path.Combine(lStore, "Queries", "BICS_RD_CHANGED.xml"))
                                            ' The catalogue's check command acts on the selected
                                            ' node, here the structure provider inserted above.
                                            CType(Friendly(Control, "trvwFieldCatalog"), RDTree).SelectedNode = CatalogNode(1, 1)
                                            Log.Trace.Unit.InputString = "RD_CHANGED\YES"
                                            ' Item 0 of the catalogue menu is the check command,
                                            ' the same one that
                                            ' FieldCatalogListsEachDataProviderWithTipsAndMenus
                                            ' finds disabled for a dynamic provider.
                                            Click(Control.GetXPContextMenu(Friendly(Control, "trvwFieldCatalog")).ParentBarItem.Items(0))
                                            StringAssert.Contains("not compatible", Log.Trace.Unit.SomethingToSay)
                                            ' After the refusal both providers remain, and AreSame
                                            ' checks that the section still holds the very same
                                            ' RDQuery object.
                                            Assert.AreEqual(2, RDReportCommon.QueryCollection.Count)
                                            Assert.AreSame(lQuery, LastBlock.Query)
                                        End Sub)
    End Sub

    <Test>
    Public Sub FieldCatalogListsEachDataProviderWithTipsAndMenus()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Log.Trace.Unit.InputString = "RD_SALES_STRUCT"
                                            Click(Friendly(f, "cmdInsertSectionQuery"))
                                            Dim lTree As RDTree = Friendly(Control, "trvwFieldCatalog")
                                            ' This root order is what the category indexes of
                                            ' Catalog and CatalogNode rely on.
                                            Assert.AreEqual("Custom Fields,Query Fields,Text Elements,Filters,Variables,Report Fields", String.Join(",", (From lNode As TreeNodeAdv In lTree.Nodes Select lNode.Text)))
                                            ' The count is taken under Text Elements for the
                                            ' second provider, the inserted structure.
                                            Assert.AreEqual(10, CatalogNode(2, 1).Nodes.Count, "text elements")
                                            ' a filter per characteristic, none for a structure
                                            Assert.AreEqual("< Material >,< Country >,< Calendar Year >", Catalog(3, 0))
                                            ' The structure provider gets only the Calendar Year
                                            ' filter, and the same index pattern holds for
                                            ' Variables, where the structure has none.
                                            Assert.AreEqual("< Calendar Year >", Catalog(3, 1))
                                            Assert.AreEqual("< Calendar Year >", Catalog(4, 0))
                                            Assert.AreEqual("", Catalog(4, 1))
                                            Assert.AreEqual("< Page Number >,< Total Page Count >", Catalog(5))
                                            ' the catalogue fields are bound to their data provider
                                            Assert.AreEqual(2, CType(CatalogNode(3, 1).Nodes(0).Tag, RDCellComponent).CellContext.QueryID)
                                            lTree.SelectedNode = CatalogNode(1, 0)
                                            ' The tooltip joins the provider's description and its
                                            ' InfoProvider on two lines.
                                            Assert.AreEqual("Enterprise Reporting Sample [KM_ENTERPRISEREPORTING]" & vbNewLine & "InfoProvider: RDSALES", lTree.ToolTipControl.Text)
                                            ' Item 0 is enabled only for the static provider at
                                            ' index 1, not for the dynamic one at index 0.
                                            Assert.IsFalse(Control.GetXPContextMenu(lTree).ParentBarItem.Items(0).Enabled, "no check of a dynamic data provider")
                                            lTree.SelectedNode = CatalogNode(1, 1)
                                            Assert.IsTrue(Control.GetXPContextMenu(lTree).ParentBarItem.Items(0).Enabled)
                                            ' Node 4 below the structure provider is a member
                                            ' field; it has a tooltip but GetXPContextMenu returns
                                            ' Nothing for it.
                                            lTree.SelectedNode = CatalogNode(1, 1).Nodes(4)
                                            Assert.AreEqual("Domestic", lTree.ToolTipControl.Text)
                                            Assert.IsNull(Control.GetXPContextMenu(lTree), "a BW field has no menu")
                                        End Sub)
    End Sub

    <Test>
    Public Sub ChartGetsItsOwnDataProviderAndCanBeReassigned()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' cmdInsertSection adds a second block; the chart goes
                                            ' into the first cell of that block's first row.
                                            Click(Friendly(f, "cmdInsertSection"))
                                            Dim lCell As RDCell = CType(CType(LastBlock.GetRows.GetByIndex(0), RDRow).getCells.GetByIndex(0), RDCell)
                                            Control.MainDocument.MainPage.SelectElement(lCell)
                                            Settle()
                                            Click(Friendly(f, "cmdInsertChart"))
                                            Dim lChart As RDCellComponent = CType(lCell.Components.GetByIndex(0), RDCellComponent)
                                            ' Raising ComponentClicked selects the chart the way a
                                            ' click would, so the property panel shows the chart's
                                            ' controls.
                                            RDGridGlobals.RaiseEventComponentClicked(lChart)
                                            Settle()
                                            ' pPropertyControl is read through two Friendly
                                            ' lookups; it is fetched again after the provider
                                            ' change before its combo box is used.
                                            Dim lPanel As Object = Friendly(Friendly(Control, "RdPropertyContainer"), "pPropertyControl")
                                            Log.Trace.Unit.InputString = "RD_SALES_HIER"
                                            CType(Friendly(lPanel, "cmdChangeDataProvider"), Button).PerformClick()
                                            Settle()
                                            ' The chart's query is added as the second query with
                                            ' ID 2, but no section is created for it.
                                            Assert.AreEqual(2, RDReportCommon.QueryCollection.Count)
                                            Assert.AreEqual(2, lChart.CellContext.QueryID)
                                            Assert.AreEqual(2, RDReportCommon.Report.Blocks.Count, "no section for the chart's data provider")
                                            lPanel = Friendly(Friendly(Control, "RdPropertyContainer"), "pPropertyControl")
                                            ' Choosing entry 0 in the combo box rebinds the chart
                                            ' to the first query, ID 1.
                                            CType(Friendly(lPanel, "cmbDataProvider"), ComboBox).SelectedIndex = 0
                                            Assert.AreEqual(1, lChart.CellContext.QueryID)
                                        End Sub)
    End Sub

    <Test>
    Public Sub HierarchyFormattingChoiceDecidesTheRowPatterns()
        NewStore(True)
        RunDesigner(Sub(d) d.Run(), Sub(f)
                                        ' unit-test mode shows no dialog: formatting by node types
                                        AnswerDialog("RD_SALES_HIER")
                                        Click(Friendly(f, "cmdInsertSectionQuery"))
                                        ' Without the dialog the detail rows follow the node
                                        ' types: 0COUNTRY, 0HIER_NODE, REGIONS_Leaf, REGIONS_Rest.
                                        Assert.AreEqual("RD_SALES_HIER(Group Level 0(Group Header 0(Headers(Row 1),Total(Row 1)),Group Level 1: Country(Detail Area(0COUNTRY,0HIER_NODE,REGIONS_Leaf,REGIONS_Rest))))", ReportTree(0, 4))
                                        ' the user chooses the levels of the hierarchy
                                        Dim lTimer As New System.Windows.Forms.Timer With {.Interval = 100}
                                        ' The timer polls every 100 ms on the UI message loop,
                                        ' because the click below blocks while
                                        ' RDfHierarchyFormatting is open.
                                        AddHandler lTimer.Tick, Sub()
                                                                    For Each lForm As Form In System.Windows.Forms.Application.OpenForms
                                                                        If TypeOf lForm Is RDfHierarchyFormatting AndAlso lForm.Visible Then
                                                                            ' The timer is stopped before acting, so later ticks
                                                                            ' do not touch another form.
                                                                            lTimer.Stop()
                                                                            CType(Friendly(lForm, "rdbHierLevel"), RadioButton).Checked = True
                                                                            CType(Friendly(lForm, "btnOK"), Button).PerformClick()
                                                                            Exit For
                                                                        End If
                                                                    Next
                                                                End Sub
                                        lTimer.Start()
                                        AnswerDialog("RD_SALES_HIER")
                                        ' Turning unit-test mode off makes the designer show the
                                        ' formatting dialog; the Finally block restores the mode
                                        ' and disposes the timer even if the click throws.
                                        Log.Trace.UnitTestsMode = False
                                        Try
                                            Click(Friendly(f, "cmdInsertSectionQuery"))
                                        Finally
                                            Log.Trace.UnitTestsMode = True
                                            lTimer.Dispose()
                                        End Try
                                        ' The second row dimension of the new section records the
                                        ' level choice.
                                        Assert.IsTrue(CType(LastBlock.Query.RowDimensions(1), RDDimension).Hierarchy.UserOptionIsLevel)
                                        ' The tree is read at index 1 because the first insertion
                                        ' already added section 0, and the hierarchy node rows are
                                        ' now named by level.
                                        Assert.AreEqual("RD_SALES_HIER(Group Level 0(Group Header 0(Headers(Row 1),Total(Row 1)),Group Level 1: Country(Detail Area(Level_1,Level_2,REGIONS_Leaf,REGIONS_Rest))))", ReportTree(1, 4))
                                    End Sub)
    End Sub

    <Test>
    Public Sub ADefinitionTheLayoutCannotUseIsRefused()
        Dim lStore As String = NewStore()
        ' Both refused definitions are built from the sample query's XML, so they differ from it
        ' only in the edited part.
        Dim lDefinition As String = File.ReadAllText(Path.Combine(lStore, "Queries", "BICS_KM_ENTERPRISEREPORTING.xml"))
        ' a characteristic next to the key figures on the columns
        File.WriteAllText(Path.Combine(lStore, "Queries", "BICS_RD_TWO_COLUMNS.xml"), lDefinition.Replace("<COLUMNS>", "<COLUMNS><DIMENSION name=""0CALYEAR"" text=""Calendar Year""><IS_STRUCTURE>false</IS_STRUCTURE><PRESENTATIONS><PRESENTATION text=""Key"">DISPLAY_KEY</PRESENTATION></PRESENTATIONS><RESULT_SET><PRESENTATIONS><PRESENTATION>DISPLAY_KEY</PRESENTATION></PRESENTATIONS></RESULT_SET></DIMENSION>"))
        ' no row dimension at all
        File.WriteAllText(Path.Combine(lStore, "Queries", "BICS_RD_NO_ROWS.xml"), System.Text.RegularExpressions.Regex.Replace(lDefinition, "<ROWS>.*</ROWS>", "<ROWS />", System.Text.RegularExpressions.RegexOptions.Singleline))
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Log.Trace.Unit.InputString = "RD_TWO_COLUMNS"
                                            Click(Friendly(f, "cmdInsertSectionQuery"))
                                            StringAssert.Contains("Exactly 1 structure", Log.Trace.Unit.SomethingToSay)
                                            Log.Trace.Unit.InputString = "RD_NO_ROWS"
                                            Click(Friendly(f, "cmdInsertSectionQuery"))
                                            StringAssert.Contains("characteristic or keyfigure", Log.Trace.Unit.SomethingToSay)
                                            ' Both refusals leave only the offline report's own
                                            ' section and query.
                                            Assert.AreEqual(1, RDReportCommon.Report.Blocks.Count)
                                            Assert.AreEqual(1, RDReportCommon.QueryCollection.Count)
                                        End Sub)
    End Sub

    <Test>
    Public Sub LoadQueryStartsAReportFromTheQuery()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            ' Settle lets the load finish before the report, its
                                            ' query and the catalogue are checked.
                                            RDReportCommon.Controller.LoadQuery("RD_SALES_VIEW", True, True)
                                            Settle()
                                            ' The new report takes the query's technical name, and
                                            ' its first block is bound to that query.
                                            Assert.AreEqual("RD_SALES_VIEW", RDReportCommon.Report.TechName)
                                            Assert.AreEqual(1, RDReportCommon.QueryCollection.Count)
                                            Assert.AreEqual("RD_SALES_VIEW", CType(RDReportCommon.Report.Blocks.GetByIndex(0), RDBlock).Query.QueryName)
                                            Assert.AreEqual("Sales View [RD_SALES_VIEW]", CatalogNode(1, 0).Text)
                                        End Sub)
    End Sub
End Class
