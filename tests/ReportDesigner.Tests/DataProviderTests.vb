Imports System.IO
Imports System.Reflection
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.Communication
Imports Syncfusion.Windows.Forms.Tools

''' <summary>Jobs D17-D21: data providers, the field catalogue and the hierarchy formatting basis.</summary>
<TestFixture>
Public Class DataProviderTests

    ''' <summary>A Friend member (control, bar item) of the program's forms.</summary>
    Private Shared Function Friendly(ByVal iObject As Object, ByVal iName As String) As Object
        Dim lFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim lProperty As PropertyInfo = iObject.GetType.GetProperty(iName, lFlags)
        If lProperty IsNot Nothing Then Return lProperty.GetValue(iObject, Nothing)
        Return iObject.GetType.GetField(iName, lFlags).GetValue(iObject)
    End Function

    ''' <summary>Answers the next stand-in dialog: types iName as technical name and presses OK, or Cancel.</summary>
    Private Shared Sub AnswerDialog(ByVal iName As String)
        Dim lHandler As EventHandler = Nothing
        lHandler = Sub(s, e)
                       RemoveHandler StandInDialogs.DialogShown, lHandler
                       Dim lForm As Form = CType(s, Form)
                       If iName Is Nothing Then
                           CType(lForm.Controls.Find("btnCancel", True)(0), Button).PerformClick()
                       Else
                           lForm.Controls.Find("txtTechName", True)(0).Text = iName
                           CType(lForm.Controls.Find("btnOK", True)(0), Button).PerformClick()
                       End If
                   End Sub
        AddHandler StandInDialogs.DialogShown, lHandler
    End Sub

    Private Shared ReadOnly Property Control() As RDControl
        Get
            Return RDReportCommon.Controller.RDControl
        End Get
    End Property

    ''' <summary>The node texts below a root category of the field catalogue, one level (or two) deep.</summary>
    Private Shared Function Catalog(ByVal iCategory As Integer, Optional ByVal iQuery As Integer = -1) As String
        Dim lTree As RDTree = Friendly(Control, "trvwFieldCatalog")
        Dim lNode As TreeNodeAdv = lTree.Nodes(iCategory)
        If iQuery >= 0 Then lNode = lNode.Nodes(iQuery)
        Dim lTexts As New List(Of String)
        For Each lChild As TreeNodeAdv In lNode.Nodes
            lTexts.Add(lChild.Text)
        Next
        Return String.Join(",", lTexts)
    End Function

    Private Shared Function CatalogNode(ByVal iCategory As Integer, ByVal iQuery As Integer) As TreeNodeAdv
        Return CType(Friendly(Control, "trvwFieldCatalog"), RDTree).Nodes(iCategory).Nodes(iQuery)
    End Function

    Private Shared Function LastBlock() As RDBlock
        Return CType(RDReportCommon.Report.Blocks.GetByIndex(RDReportCommon.Report.Blocks.Count - 1), RDBlock)
    End Function

    ''' <summary>A report-structure or catalogue node as "text(child,child(...))", expanded to the given depth.</summary>
    Private Shared Function Outline(ByVal iNode As TreeNodeAdv, ByVal iDepth As Integer) As String
        Dim lTexts As New List(Of String)
        If iDepth > 0 Then
            For Each lChild As TreeNodeAdv In iNode.Nodes
                lTexts.Add(Outline(lChild, iDepth - 1))
            Next
        End If
        Return iNode.Text & If(lTexts.Count = 0, "", "(" & String.Join(",", lTexts) & ")")
    End Function

    Private Shared Function ReportTree(ByVal iIndex As Integer, ByVal iDepth As Integer) As String
        Return Outline(CType(Friendly(Control, "trvwReport"), RDTreeEnhanced).Nodes(iIndex), iDepth)
    End Function

    <Test>
    Public Sub AddDataProviderOfflineBuildsASectionFromTheDefinition()
        NewStore()
        RunDesigner(Sub(d) d.Run(True), Sub(f)
                                            Log.Trace.Unit.InputString = "RD_SALES_STRUCT"
                                            Click(Friendly(f, "cmdInsertSectionQuery"))
                                            Assert.AreEqual(2, RDReportCommon.Report.Blocks.Count)
                                            Assert.AreEqual(RDQuery.eQueryType.Static, LastBlock.Query.QueryType)
                                            ' a structure on the rows: one detail row pattern per member, its result hidden
                                            Assert.AreEqual("RD_SALES_STRUCT(Group Level 0(Group Header 0(Headers(Row 1)),Group Level 1: Markets(Detail Area(Domestic,Export,Total))))", ReportTree(1, 4))
                                            Assert.AreEqual("Sales Structure [RD_SALES_STRUCT]", CatalogNode(1, 1).Text)
                                            StringAssert.StartsWith("Markets.Text,Revenue,Quantity,Costs,Domestic,Revenue", Catalog(1, 1))
                                        End Sub)
    End Sub

    <Test>
    Public Sub AddQueryViewOnlineFromThePageMenu()
        NewStore(True)
        RunDesigner(Sub(d) d.Run(), Sub(f)
                                        AnswerDialog("RD_SALES_VIEW")
                                        Dim lMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu = Control.GetXPContextMenu(Control.MainDocument.MainPage)
                                        Click(lMenu.ParentBarItem.Items(0))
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
                                        AnswerDialog("RD_NO_SUCH")
                                        Click(Friendly(f, "cmdInsertSectionQuery"))
                                        StringAssert.Contains("RD_NO_SUCH", Log.Trace.Unit.SomethingToSay)
                                        AnswerDialog(Nothing)
                                        Click(Friendly(f, "cmdInsertSectionQuery"))
                                        Assert.AreEqual(0, RDReportCommon.Report.Blocks.Count)
                                        Assert.AreEqual(0, RDReportCommon.QueryCollection.Count)
                                        Assert.AreEqual("", Catalog(1))
                                    End Sub)
    End Sub

    <Test>
    Public Sub CheckDataproviderBacksUpTheReportAndTakesNewMembers()
        Dim lStore As String = NewStore(True)
        RunDesigner(Sub(d) d.Run("RD_SALES_STRUCT", "RDSALES"),
                    Sub(f)
                        AnswerDialog("RD_DP_CHECK")
                        Click(Friendly(f, "cmdSave"))
                        Dim lDefinition As String = Path.Combine(lStore, "Queries", "BICS_RD_SALES_STRUCT.xml")
                        File.WriteAllText(lDefinition, File.ReadAllText(lDefinition).Replace("<MEMBER type=""MEMBER"" name=""TOTAL""", "<MEMBER type=""MEMBER"" name=""OTHER"" text=""Other"" /><MEMBER type=""MEMBER"" name=""TOTAL"""))
                        Control.MainDocument.MainPage.SelectElement(LastBlock)
                        Settle()
                        Log.Trace.Unit.InputString = "RD_SALES_STRUCT\YES"
                        Click(Friendly(f, "cmdCheckDataprovider"))
                        Assert.AreEqual(2, Directory.GetFiles(Path.Combine(lStore, "Backend", "Reports"), "*.xml").Length, "the backup copy")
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
                                            File.Copy(Path.Combine(lStore, "Queries", "BICS_RD_SALES_HIER.xml"), Path.Combine(lStore, "Queries", "BICS_RD_CHANGED.xml"))
                                            CType(Friendly(Control, "trvwFieldCatalog"), RDTree).SelectedNode = CatalogNode(1, 1)
                                            Log.Trace.Unit.InputString = "RD_CHANGED\YES"
                                            Click(Control.GetXPContextMenu(Friendly(Control, "trvwFieldCatalog")).ParentBarItem.Items(0))
                                            StringAssert.Contains("not compatible", Log.Trace.Unit.SomethingToSay)
                                            Assert.AreEqual(2, RDReportCommon.QueryCollection.Count)
                                            Assert.AreSame(lQuery, LastBlock.Query)
                                        End Sub)
    End Sub
End Class
