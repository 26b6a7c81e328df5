Imports System.Reflection
Imports System.Text.RegularExpressions
Imports dramevel.bi.et.common.appl
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms.Tools.XPMenus

''' <summary>
''' Sections, rows and columns, merges, positions, conditional formatting and
''' hierarchy row patterns. The offline start shows KM_ENTERPRISEREPORTING: one section with a
''' header, a detail and a footer row of five 130 px cells on a page printing 642 px wide.
''' </summary>
<TestFixture>
Public Class SectionTests

#Region "Helpers"
    ''' <summary>
    ''' Shape of the offline start: three grids, one per row pattern (header, detail, footer), each
    ''' one row of five 130 px cells.
    ''' </summary>
    Private Const cStart As String = "130,130,130,130,130 ; 130,130,130,130,130 ; 130,130,130,130,130"

    ''' <summary>
    ''' Each call builds a new store and runs the designer offline with iBody.
    ''' </summary>
    Private Shared Sub Offline(ByVal iBody As Action(Of RDfMain))
        NewStore()
        RunDesigner(Sub(d) d.Run(True), iBody)
    End Sub

    ''' <summary>
    ''' Reads a non-public command property of the main form by name; an unknown name makes
    ''' GetProperty return Nothing and this line throw.
    ''' </summary>
    Private Shared Function Cmd(ByVal f As RDfMain, ByVal iName As String) As BarItem
        Return CType(GetType(RDfMain).GetProperty(iName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), BarItem)
    End Function

    Private Shared ReadOnly Property Ctl As RDControl
        Get
            Return RDReportCommon.Controller.RDControl
        End Get
    End Property

    ''' <summary>
    ''' Block positions count from 1, as BlockTypes' loop shows.
    ''' </summary>
    Private Shared Function Block(ByVal iPos As Integer) As RDBlock
        Return RDReportCommon.cRDBlock(RDReportCommon.Report.Blocks.Item(iPos))
    End Function

    ''' <summary>
    ''' Gives the block types in report order, e.g. "HeaderFooter dynamic HeaderFooter" once a page
    ''' header and footer exist.
    ''' </summary>
    Private Shared Function BlockTypes() As String
        Dim l As New List(Of String)
        For i As Integer = 1 To RDReportCommon.Report.Blocks.Count
            l.Add(Block(i).BlockType)
        Next
        Return String.Join(" ", l)
    End Function

    ''' <summary>
    ''' iRow counts over all rows of the block, so Pattern(1, 2) is the row pattern holding the
    ''' block's second row (the detail in the offline start).
    ''' </summary>
    Private Shared Function Pattern(ByVal iBlock As Integer, ByVal iRow As Integer) As RDRowpattern
        Return RDReportCommon.cRDRow(Block(iBlock).GetRows(iRow)).GetRowPattern
    End Function

    ''' <summary>
    ''' Depth-first search from the main page; the first grid whose Block is the same object as
    ''' iBlock wins, and Nothing means no grid shows that block.
    ''' </summary>
    Private Shared Function Grid(ByVal iBlock As RDBlock, Optional ByVal iParent As Control = Nothing) As RDGrid
        For Each lControl As Control In If(iParent, Ctl.MainDocument.MainPage).Controls
            If TypeOf lControl Is RDGrid AndAlso CType(lControl, RDGrid).Block Is iBlock Then Return CType(lControl, RDGrid)
            Dim lFound As RDGrid = Grid(iBlock, lControl)
            If lFound IsNot Nothing Then Return lFound
        Next
        Return Nothing
    End Function

    Private Shared Function Cells(ByVal iBlock As Integer) As GridControl
        Return Grid(Block(iBlock)).GridControl1
    End Function

    ''' <summary>Selects grid cells of a section as a click or drag does (row or column 0: the headers).</summary>
    Private Shared Sub SelectIn(ByVal iBlock As Integer, ByVal t As Integer, ByVal l As Integer, ByVal b As Integer, ByVal r As Integer)
        ' Clears the selection, moves the current cell without opening an editor, then selects the
        ' range. Row 0 or column 0 is the header, so (2,0,2,0) selects all of row 2 and (0,3,0,3)
        ' all of column 3. Settle lets the selection handlers update the commands.
        Dim lGrid As GridControl = Cells(iBlock)
        lGrid.Selections.Clear()
        lGrid.CurrentCell.SetCurrentCellNoActivate(t, l)
        lGrid.Selections.SelectRange(GridRangeInfo.Cells(t, l, b, r), True)
        Settle(100)
    End Sub

    ''' <summary>Clicks the item (in submenus too) of the control's context menu whose text starts with iText.</summary>
    Private Shared Sub MenuClick(ByVal iControl As Control, ByVal iText As String)
        ' Fails the test when no item matches, rather than clicking nothing.
        Dim lItem As BarItem = FindItem(Ctl.GetXPContextMenu(iControl).ParentBarItem, iText)
        Assert.IsNotNull(lItem, "menu item " & iText)
        lItem.PerformClick()
        Settle(100)
    End Sub

    Private Shared Function FindItem(ByVal iParent As ParentBarItem, ByVal iText As String) As BarItem
        For Each lItem As BarItem In iParent.Items
            ' Prefix matching, depth-first in menu order, so "Delete Row" also matches an item
            ' "Delete Row(s)" if that one comes first.
            If lItem.Text.StartsWith(iText) Then Return lItem
            If TypeOf lItem Is ParentBarItem Then
                Dim lFound As BarItem = FindItem(CType(lItem, ParentBarItem), iText)
                If lFound IsNot Nothing Then Return lFound
            End If
        Next
        Return Nothing
    End Function

    Private Shared Sub Answer(ParamArray iAnswers() As String)
        ' Answers for prompts shown one after another are joined with a backslash and closed by
        ' one, e.g. Answer("YES", "YES") gives "YES\YES\".
        Log.Trace.Unit.InputString = String.Join("\", iAnswers) & "\"
    End Sub

    ''' <summary>The first shown control of type T (a property panel, the property container).</summary>
    Private Shared Function Panel(Of T As Control)(Optional ByVal iParent As Control = Nothing) As T
        ' Searches from iParent, or from the design control when none is given. Only visible
        ' controls of type T match, and a child of a hidden container reports itself hidden.
        For Each lControl As Control In If(iParent, Ctl).Controls
            If TypeOf lControl Is T AndAlso lControl.Visible Then Return CType(lControl, T)
            Dim lFound As T = Panel(Of T)(lControl)
            If lFound IsNot Nothing Then Return lFound
        Next
        Return Nothing
    End Function

    Private Shared Sub SetValue(ByVal iPanel As Control, ByVal iName As String, ByVal iValue As Object)
        Dim lControl As Control = iPanel.Controls.Find(iName, True)(0)
        ' Only check boxes and numeric boxes are handled; any other control throws on the cast.
        ' Numbers are converted with CDec.
        If TypeOf lControl Is CheckBox Then CType(lControl, CheckBox).Checked = CBool(iValue) Else CType(lControl, NumericUpDown).Value = CDec(iValue)
        Settle(100)
    End Sub

    Private Shared Function TreeOf() As RDTreeEnhanced
        ' The report structure tree is a non-public property of RDControl, reached by reflection.
        Return CType(GetType(RDControl).GetProperty("trvwReport", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Ctl), RDTreeEnhanced)
    End Function

    ''' <summary>Clicks the element's node in the report structure tree (its context menu goes to the tree).</summary>
    Private Shared Sub TreeSelect(ByVal iElement As IRD_Element)
        ' Selecting the node makes the tree the target of the next context menu.
        TreeOf().SelectedNode = iElement.GetTreenode
        Settle(100)
    End Sub

    ''' <summary>
    ''' Shows the element's property panel as a click on its tree node does for a user. (In unit-test
    ''' mode the page passes the tree's selection on to the grid, which selects the element's cells.)
    ''' </summary>
    Private Shared Function ShowPanel(Of T As Control)(ByVal iElement As IRD_Element) As T
        ' Sets the page selection to the element, then lets the property container build the panel
        ' for it. The panel of type T is searched only after the wait, once it is visible.
        Ctl.MainDocument.CurrentSelection = New RDSelection(iElement)
        Panel(Of RdPropertyContainer)().Initialize(iElement)
        Settle(100)
        Return Panel(Of T)()
    End Function

    Private Shared Sub Mouse(ByVal iControl As Control, ByVal iEvent As String, ByVal iPoint As Point)
        ' Raises the protected mouse handler with one left-button click at the point, as Raise
        ' does for keys.
        GetType(Control).GetMethod("On" & iEvent, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(iControl, New Object() {New MouseEventArgs(MouseButtons.Left, 1, iPoint.X, iPoint.Y, 0)})
    End Sub

    ''' <summary>Drags the grid's header border after column (or row) iIndex by iDelta pixels.</summary>
    Private Shared Sub DragBorder(ByVal iGrid As GridControl, ByVal iRows As Boolean, ByVal iIndex As Integer, ByVal iDelta As Integer)
        ' Walks pixel by pixel along the column header (y = 4) or row header (x = 4) until the
        ' grid reports index iIndex + 1. That is the first pixel past the border after iIndex,
        ' where a drag by iDelta starts. If no pixel matches, nothing is dragged. E.g. (Cells(1),
        ' False, 2, 30) widens column 2 from 130 to 160.
        Dim r, c As Integer
        For lPos As Integer = 0 To If(iRows, iGrid.Height, iGrid.Width)
            Dim p As New Point(If(iRows, 4, lPos), If(iRows, lPos, 4))
            If iGrid.PointToRowCol(p, r, c) AndAlso If(iRows, r, c) = iIndex + 1 Then
                Dim lEnd As New Point(p.X + If(iRows, 0, iDelta), p.Y + If(iRows, iDelta, 0))
                Mouse(iGrid, "MouseDown", p)
                Mouse(iGrid, "MouseMove", lEnd)
                Mouse(iGrid, "MouseUp", lEnd)
                Settle(100)
                Exit Sub
            End If
        Next
    End Sub

    Private Shared Sub SetDebugMode(ByVal iOn As Boolean)
        ' Writes the private shared flag by reflection; it stays set for every later test until
        ' reset, hence the Finally in the debug test.
        GetType(RDCommon).GetField("pDebugMode", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, iOn)
    End Sub

    Private Shared Function RIXml() As String
        Return RDReportCommon.Controller.RI_XML_V2_0.OuterXml
    End Function

    ''' <summary>
    ''' The row pattern grids of the report XML, separated by " ; ": their rows ("/") with the cell
    ''' widths, a merged cell as width*colspan x rowspan.
    ''' </summary>
    Private Shared Function Shape() As String
        ' Describes the report XML's layout. A merged cell appears as width*colspan x rowspan and
        ' the cells it covers are left out. For a 2×2 merge of 130 px cells, the first row reads
        ' 130,260*2x2,130,130 and the second 130,130,130.
        Dim lGrids As New List(Of String)
        ' GetElementsByTagName returns descendants in document order, so grids, rows and cells
        ' come top to bottom and left to right.
        For Each lGrid As Xml.XmlElement In RDReportCommon.Controller.RI_XML_V2_0.GetElementsByTagName("grid")
            Dim lRows As New List(Of String)
            For Each lRow As Xml.XmlElement In lGrid.GetElementsByTagName("row")
                Dim lCells As New List(Of String)
                For Each lCell As Xml.XmlElement In lRow.GetElementsByTagName("cell")
                    Dim s As String = lCell.GetAttribute("width")
                    If lCell.HasAttribute("colspan") Then s &= "*" & lCell.GetAttribute("colspan") & "x" & lCell.GetAttribute("rowspan")
                    lCells.Add(s)
                Next
                lRows.Add(String.Join(",", lCells))
            Next
            lGrids.Add(String.Join("/", lRows))
        Next
        Return String.Join(" ; ", lGrids)
    End Function

    Private Shared Function Heights() As String
        Dim l As New List(Of String)
        For Each lRow As Xml.XmlElement In RDReportCommon.Controller.RI_XML_V2_0.GetElementsByTagName("row")
            ' Takes the height of each row's first child element, for all rows of all grids in
            ' document order.
            l.Add(CType(lRow.FirstChild, Xml.XmlElement).GetAttribute("height"))
        Next
        Return String.Join(",", l)
    End Function

    Private Shared Sub SetWidths(ByVal iBlock As Integer, ParamArray iWidths() As Integer)
        For i As Integer = 0 To iWidths.Length - 1
            ' Columns count from 1. Only as many columns as widths are given change, so
            ' SetWidths(1, 900) sets just the first.
            Dim lColumn As New RDColumn(Block(iBlock).GetRows, i + 1)
            lColumn.Width = iWidths(i)
        Next
    End Sub

    Private Shared Function ShapePart(ByVal iIndex As Integer) As String
        ' Grid parts count from 0 here, unlike blocks.
        Return Regex.Split(Shape(), " ; ")(iIndex)
    End Function

    Private Shared Function RowText(ByVal iBlock As Integer, ByVal iRow As Integer) As String
        ' Display strings of the row's cells in collection order, joined by "|".
        Return String.Join("|", RDReportCommon.cRDRow(Block(iBlock).GetRows(iRow)).getCells.Values.Cast(Of RDCell).Select(Function(c) c.DisplayString))
    End Function
#End Region

    <Test>
    Public Sub PageHeaderAndFooterAreInsertedOnceAndGoWithTheirLastRow()
        Offline(Sub(f)
            Click(Cmd(f, "cmdInsertPageHeader"))
            Click(Cmd(f, "cmdInsertPageFooter"))
            Assert.AreEqual("HeaderFooter dynamic HeaderFooter", BlockTypes())
            Assert.AreSame(Block(1), RDReportCommon.PageHeader.GetCorrespondingBlock)
            ' Once inserted, each insert command is disabled, so there is at most one page header
            ' and one page footer.
            Assert.IsFalse(Cmd(f, "cmdInsertPageHeader").Enabled Or Cmd(f, "cmdInsertPageFooter").Enabled)
            StringAssert.IsMatch("<pageheader>.*<sections>.*</sections><pagefooter>", RIXml())
            ' A new page header or footer is a grid with one 650 px cell.
            Assert.AreEqual("650 ; " & cStart & " ; 650", Shape())
            ' deleting the header's only row deletes the header
            SelectIn(1, 1, 0, 1, 0)
            Answer("YES")
            MenuClick(Cells(1), "Delete Row")
            Assert.AreEqual("dynamic HeaderFooter", BlockTypes())
            Assert.IsNull(RDReportCommon.PageHeader)
            Assert.IsTrue(Cmd(f, "cmdInsertPageHeader").Enabled)
            StringAssert.DoesNotContain("<pageheader>", RIXml())
        End Sub)
    End Sub

    <Test>
    Public Sub StaticSectionsGoInFrontOfThePageFooter()
        Offline(Sub(f)
            Click(Cmd(f, "cmdInsertPageFooter"))
            Click(Cmd(f, "cmdInsertSection"))
            ' The same insert from the page's and the grid's context menus; every static section
            ' goes before the page footer.
            MenuClick(Ctl.MainDocument.MainPage, "Insert Report Section")
            MenuClick(Grid(Block(1)), "Insert Report Section")
            Assert.AreEqual("dynamic static static static HeaderFooter", BlockTypes())
            Assert.AreEqual(cStart & " ; 650 ; 650 ; 650 ; 650", Shape())
            Assert.AreEqual(3, Regex.Matches(RIXml(), "<staticsection ").Count)
            StringAssert.Contains("Static Block", Ctl.ReportTreeToString())
        End Sub)
    End Sub

    <Test>
    Public Sub DeleteSectionAsksAndTakesAnUnusedQueryAlong()
        Offline(Sub(f)
            Click(Cmd(f, "cmdInsertSection"))
            Click(Cmd(f, "cmdInsertSection"))
            ' Puts a text into section 3, so deleting that section later also drops undo steps
            ' that refer to it.
            SelectIn(3, 1, 1, 1, 1)
            Click(Cmd(f, "cmdInsertText"))
            SelectIn(2, 1, 1, 1, 1)
            Answer("NO")
            ' NO at the prompt keeps section 2, so the three blocks remain.
            Click(Cmd(f, "cmdDeleteSection"))
            Assert.AreEqual("dynamic static static", BlockTypes())
            ' picked in the report structure: the menu, focusing the designer, keeps that section
            Dim lTree As RDTree = TreeOf().InternalTreeView
            lTree.Focus()
            Mouse(lTree, "MouseDown", Block(3).GetTreenode.Bounds.Location + New Size(5, 5))
            Mouse(lTree, "MouseUp", Block(3).GetTreenode.Bounds.Location + New Size(5, 5))
            ' Clearing the active control leaves the tree's selection of section 3 as the target
            ' of the delete.
            f.ActiveControl = Nothing
            Answer("YES")
            Click(Cmd(f, "cmdDeleteSection"))
            Assert.AreEqual("dynamic static", BlockTypes())
            ' the text inserted there cannot be undone or redone into the deleted section
            Assert.IsFalse(Cmd(f, "cmdUndo").Enabled)
            ' the grid's own menu asks, then Delete Section asks again
            SelectIn(1, 2, 2, 2, 2)
            ' Two answers, one for the grid menu's question and one for the Delete Section prompt.
            ' Deleting the only dynamic section also drops its query.
            Answer("YES", "YES")
            MenuClick(Grid(Block(1)), "Delete Section")
            Assert.AreEqual("static", BlockTypes())
            Assert.AreEqual(0, RDReportCommon.QueryCollection.Count)
            StringAssert.DoesNotContain("dynamicsection", RIXml())
            StringAssert.DoesNotContain("KM_ENTERPRISEREPORTING", Ctl.ReportTreeToString())
        End Sub)
    End Sub

    <Test>
    Public Sub InsertRowsBelowAboveAndAppended()
        Offline(Sub(f)
            Dim lDetail As RDRowpattern = Pattern(1, 2)
            SelectIn(1, 2, 0, 2, 0)
            ' Count, then where; two rows below the detail.
            Log.Trace.Unit.InputString = "2\below"
            MenuClick(Cells(1), "Insert Rows")
            SelectIn(1, 2, 0, 2, 0)
            Log.Trace.Unit.InputString = "1\above"
            MenuClick(Cells(1), "Insert Rows")
            TreeSelect(lDetail)
            MenuClick(TreeOf(), "Insert Row")
            ' the queried row, now the second of five, keeps its fields; the new rows are empty
            Assert.AreEqual(5, lDetail.GetRows.Count)
            For i As Integer = 1 To 5
                Assert.AreEqual(i = 2, RDReportCommon.cRDRow(lDetail.GetRows(i)).HasComponents, "row " & i)
            Next
            Assert.AreEqual("130,130,130,130,130 ; " & String.Join("/", Enumerable.Repeat("130,130,130,130,130", 5)) & " ; 130,130,130,130,130", Shape())
        End Sub)
    End Sub

    <Test>
    Public Sub DeleteRowsOneAtATimeAsARangeAndTheLastRowOfASection()
        Offline(Sub(f)
            Dim lDetail As RDRowpattern = Pattern(1, 2)
            SelectIn(1, 2, 0, 2, 0)
            ' Five rows below make six. Deleting row 3 by menu, then row 3 by command, leaves
            ' four, and deleting grid rows 3–5 leaves only the queried row.
            Log.Trace.Unit.InputString = "5\below"
            MenuClick(Cells(1), "Insert Rows")
            SelectIn(1, 3, 0, 3, 0)
            MenuClick(Cells(1), "Delete Row")
            SelectIn(1, 3, 0, 3, 0)
            ' With rows selected the generic delete command is captioned for rows.
            Assert.AreEqual("Delete Row(s)", Cmd(f, "cmdDelete").Text)
            Click(Cmd(f, "cmdDelete"))
            Assert.AreEqual(4, lDetail.GetRows.Count)
            SelectIn(1, 3, 0, 5, 0)
            MenuClick(Cells(1), "Delete Row(s)")
            Assert.AreEqual(1, lDetail.GetRows.Count)
            Assert.IsTrue(lDetail.HasComponents)
            Assert.AreEqual(cStart, Shape())
            ' the last row of a section: "no" keeps the section, "yes" deletes it
            Click(Cmd(f, "cmdInsertSection"))
            SelectIn(2, 1, 0, 1, 0)
            Answer("NO")
            MenuClick(Cells(2), "Delete Row")
            ' For the last row of a section the designer warns, then asks whether the section
            ' goes.
            StringAssert.Contains("last row", Log.Trace.Unit.SomethingToSay)
            Assert.AreEqual("dynamic static", BlockTypes())
            Answer("YES")
            MenuClick(Cells(2), "Delete Row")
            Assert.AreEqual("dynamic", BlockTypes())
        End Sub)
    End Sub

    <Test>
    Public Sub InsertColumnsTakeTheWidthOfTheirColumn()
        Offline(Sub(f)
            ' a row inserted and deleted first: undo would put back a row of the old columns
            SelectIn(1, 2, 0, 2, 0)
            Log.Trace.Unit.InputString = "1\below"
            MenuClick(Cells(1), "Insert Rows")
            SelectIn(1, 3, 0, 3, 0)
            MenuClick(Cells(1), "Delete Row")
            ' Widths chosen so the inserted columns show whose width they take.
            SetWidths(1, 100, 80, 120, 130, 130)
            SelectIn(1, 0, 2, 0, 2)
            Log.Trace.Unit.InputString = "2\left"
            ' Two columns left of column 2 copy its 80, giving 100,80,80,80,120,… Column 5 is then
            ' the old column 3 (120), and one column to its right copies 120.
            MenuClick(Cells(1), "Insert Columns")
            SelectIn(1, 0, 5, 0, 5)
            Log.Trace.Unit.InputString = "1\right"
            MenuClick(Cells(1), "Insert Columns")
            Dim lRow As String = "100,80,80,80,120,120,130,130"
            Assert.AreEqual(lRow & " ; " & lRow & " ; " & lRow, Shape())
            ' the detail's text field moved from column 2 to column 4
            Dim lCells As RDCells = RDReportCommon.cRDRow(Block(1).GetRows(2)).getCells
            Assert.IsFalse(RDReportCommon.cRDCell(lCells(2)).HasComponents)
            Assert.AreEqual("Material.Text", RDReportCommon.cRDCell(lCells(4)).DisplayString)
            ' After undo every row still has the eight widths.
            Click(Cmd(f, "cmdUndo"))
            Assert.AreEqual(lRow & " ; " & lRow & " ; " & lRow, Shape())
        End Sub)
    End Sub

    <Test>
    Public Sub DeleteColumnsOneAtATimeAsARangeAndTheLastOne()
        Offline(Sub(f)
            SetWidths(1, 101, 102, 103, 104, 105)
            SelectIn(1, 0, 2, 0, 2)
            ' Column 2 (102) goes, then the new column 2 (103), leaving 101,104,105; deleting grid
            ' columns 1–2 leaves 105.
            MenuClick(Cells(1), "Delete Column")
            SelectIn(1, 0, 2, 0, 2)
            Assert.AreEqual("Delete Column(s)", Cmd(f, "cmdDelete").Text)
            Click(Cmd(f, "cmdDelete"))
            Assert.AreEqual("101,104,105 ; 101,104,105 ; 101,104,105", Shape())
            SelectIn(1, 0, 1, 0, 2)
            MenuClick(Cells(1), "Delete Column(s)")
            Assert.AreEqual("105 ; 105 ; 105", Shape())
            ' the last column: asked twice whether the section goes
            SelectIn(1, 0, 1, 0, 1)
            ' Two YES answers for the two questions about the section; when it goes the report has
            ' no blocks.
            Answer("YES", "YES")
            MenuClick(Cells(1), "Delete Column")
            Assert.AreEqual(0, RDReportCommon.Report.Blocks.Count)
        End Sub)
    End Sub

    <Test>
    Public Sub ResizeByDraggingAndInThePropertyPanels()
        Offline(Sub(f)
            ' Column 2 from 130 to 160 and the row after row 2 from 18 to 28. The panels then set
            ' column 3 to 90 and row 3 to 40.
            DragBorder(Cells(1), False, 2, 30)
            DragBorder(Cells(1), True, 2, 10)
            SelectIn(1, 0, 3, 0, 3)
            SetValue(Panel(Of RDPropertyColumn)(), "numWidth", 90)
            SelectIn(1, 3, 0, 3, 0)
            SetValue(Panel(Of RDPropertyRow)(), "numHeight", 40)
            Dim lRow As String = "130,160,90,130,130"
            Assert.AreEqual(lRow & " ; " & lRow & " ; " & lRow, Shape())
            Assert.AreEqual("18,28,40", Heights())
            ' with the whole table selected every column takes the dragged width
            Mouse(Cells(1), "MouseDown", New Point(3, 3))
            Mouse(Cells(1), "MouseUp", New Point(3, 3))
            DragBorder(Cells(1), False, 1, -30)
            lRow = "100,100,100,100,100"
            Assert.AreEqual(lRow & " ; " & lRow & " ; " & lRow, Shape())
        End Sub)
    End Sub

    <Test>
    Public Sub FitWidthToPageFillsThePrintArea()
        Offline(Sub(f)
            Dim lPage As RDReportCommon.RDPageSetup = RDReportCommon.Report.PageSetup
            ' Page width minus both margins is the printable width that Fit Width to Page fills.
            Assert.AreEqual(642, lPage.WidthPixel - lPage.MarginLeft - lPage.MarginRight)
            ' the block: 642 / 5 = 128 each, the 2 left over go to the first column
            SelectIn(1, 0, 0, 0, 0)
            MenuClick(Cells(1), "Fit Width to Page")
            Assert.AreEqual("130,128,128,128,128", ShapePart(0).Split("/"c)(0))
            ' two columns share what the others leave: 642 - 130 - 200 - 128 = 184
            SetWidths(1, 130, 128, 128, 200, 128)
            ' Columns 2 and 3 split 642 − 130 − 200 − 128 = 184, i.e. 92 each.
            SelectIn(1, 0, 2, 0, 3)
            MenuClick(Cells(1), "Fit Width to Page")
            Assert.AreEqual("130,92,92,200,128", ShapePart(0).Split("/"c)(0))
            ' one column takes up the rest
            SetWidths(1, 100, 92, 92, 200, 128)
            ' Column 1 takes 642 − 92 − 92 − 200 − 128 = 130, making the block exactly 642 wide.
            SelectIn(1, 0, 1, 0, 1)
            MenuClick(Cells(1), "Fit Width to Page")
            Assert.AreEqual(642, Block(1).Width)
            ' a block wider than the page by more than the column stays as it is
            SetWidths(1, 900)
            SelectIn(1, 0, 2, 0, 2)
            MenuClick(Cells(1), "Fit Width to Page")
            Assert.AreEqual("900,92,92,200,128", ShapePart(0).Split("/"c)(0))
        End Sub)
    End Sub

    <Test>
    Public Sub AlignColumnsCopiesTheWidthsOfTheSelectedSection()
        Offline(Sub(f)
            ' Disabled while the report has only one section.
            Assert.IsFalse(Cmd(f, "cmdColumnAlign").Enabled)
            Click(Cmd(f, "cmdInsertSection"))
            Click(Cmd(f, "cmdInsertSection"))
            ' Adds a second column to the first static section, which then gets widths 300 and 50.
            SelectIn(2, 0, 1, 0, 1)
            Log.Trace.Unit.InputString = "1\right"
            MenuClick(Cells(2), "Insert Columns")
            SetWidths(2, 300, 50)
            SelectIn(1, 1, 1, 1, 1)
            ' With section 1 selected, the other sections copy its widths only for the columns
            ' they have: 130,130 and 130.
            Click(Cmd(f, "cmdColumnAlign"))
            Assert.AreEqual(cStart & " ; 130,130 ; 130", Shape())
            SetWidths(2, 300, 50)
            SelectIn(2, 1, 1, 1, 1)
            ' With section 2 selected, section 1's first two columns become 300,50 and the other
            ' static section's single column 300.
            Click(Cmd(f, "cmdColumnAlign"))
            Dim lRow As String = "300,50,130,130,130"
            Assert.AreEqual(lRow & " ; " & lRow & " ; " & lRow & " ; 300,50 ; 300", Shape())
        End Sub)
    End Sub

    <Test>
    Public Sub MergeAndUnmergeCells()
        Offline(Sub(f)
            SelectIn(1, 2, 0, 2, 0)
            Log.Trace.Unit.InputString = "1\below"
            MenuClick(Cells(1), "Insert Rows")
            ' Merges rows 2–3, columns 2–3: two rows of the detail pattern after the insert.
            SelectIn(1, 2, 2, 3, 3)
            Click(Cmd(f, "cmdMergeCells"))
            Assert.AreEqual("130,130,130,130,130 ; 130,260*2x2,130,130/130,130,130 ; 130,130,130,130,130", Shape())
            Assert.AreEqual("R2C2:R3C3", CType(Cells(1).CoveredRanges(0), GridRangeInfo).Info)
            ' The saved design holds one Merge entry per covered cell, master and followers alike:
            ' four for a 2×2 area.
            Assert.AreEqual(4, Regex.Matches(RDReportCommon.Controller.SerializeReport.OuterXml, "<Merge Type=""(Master|Follow)"" Top=""2"" Left=""2"" Bottom=""3"" Right=""3"" />").Count)
            ' across the merged area or across two row patterns nothing can be merged
            SelectIn(1, 2, 1, 2, 2)
            Assert.IsFalse(Cmd(f, "cmdMergeCells").Enabled)
            SelectIn(1, 1, 4, 2, 4)
            Assert.IsFalse(Cmd(f, "cmdMergeCells").Enabled)
            ' a whole row through its menu
            SelectIn(1, 1, 0, 1, 0)
            MenuClick(Cells(1), "Merge Cells")
            StringAssert.StartsWith("650*5x1 ; ", Shape())
            SelectIn(1, 2, 2, 2, 2)
            Assert.IsTrue(Cmd(f, "cmdUnmergeCells").Enabled)
            Click(Cmd(f, "cmdUnmergeCells"))
            ' Unmerging restores both detail rows to five plain 130 px cells.
            StringAssert.StartsWith("650*5x1 ; 130,130,130,130,130/130,130,130,130,130 ; ", Shape())
        End Sub)
    End Sub

    <Test>
    Public Sub MergesFollowInsertedAndDeletedRowsAndColumns()
        Offline(Sub(f)
            SelectIn(1, 2, 0, 2, 0)
            Log.Trace.Unit.InputString = "1\below"
            MenuClick(Cells(1), "Insert Rows")
            SelectIn(1, 2, 2, 3, 3)
            Click(Cmd(f, "cmdMergeCells"))
            ' a column inserted inside the merge joins it
            SelectIn(1, 0, 3, 0, 3)
            Log.Trace.Unit.InputString = "1\left"
            MenuClick(Cells(1), "Insert Columns")
            Assert.AreEqual("130,390*3x2,130,130/130,130,130", ShapePart(1))
            ' the master's row and column cannot go, a follower's row can
            SelectIn(1, 2, 0, 2, 0)
            MenuClick(Cells(1), "Delete Row")
            StringAssert.Contains("merged cells", Log.Trace.Unit.SomethingToSay)
            Log.Trace.Unit.SomethingToSay = ""
            SelectIn(1, 0, 2, 0, 2)
            MenuClick(Cells(1), "Delete Column")
            StringAssert.Contains("merged cells", Log.Trace.Unit.SomethingToSay)
            SelectIn(1, 3, 0, 3, 0)
            MenuClick(Cells(1), "Delete Row")
            ' Deleting the follower row leaves a 1-row merge; deleting a spanned column shrinks it
            ' to 260.
            Assert.AreEqual("130,390*3x1,130,130", ShapePart(1))
            SelectIn(1, 0, 3, 0, 3)
            MenuClick(Cells(1), "Delete Column")
            Assert.AreEqual("130,260*2x1,130,130", ShapePart(1))
        End Sub)
    End Sub

    <Test>
    Public Sub PositionsMoveColumnsRowsAndSections()
        Offline(Sub(f)
            SetWidths(1, 101, 102, 103, 104, 105)
            SelectIn(1, 0, 1, 0, 1)
            ' Position 3 moves column 1 (101) behind the next two.
            SetValue(Panel(Of RDPropertyColumn)(), "numPosition", 3)
            Assert.AreEqual("102,103,101,104,105", ShapePart(0).Split("/"c)(0))
            ' a move into merged cells is refused
            SelectIn(1, 1, 4, 1, 5)
            Click(Cmd(f, "cmdMergeCells"))
            SelectIn(1, 0, 1, 0, 1)
            ' Columns 4–5 of row 1 are merged (104 + 105 = 209), so a move to position 5 is
            ' refused.
            SetValue(Panel(Of RDPropertyColumn)(), "numPosition", 5)
            StringAssert.Contains("merged cells", Log.Trace.Unit.SomethingToSay)
            Assert.AreEqual("102,103,101,209*2x1", ShapePart(0).Split("/"c)(0))
            ' rows within their pattern
            SelectIn(1, 2, 0, 2, 0)
            Log.Trace.Unit.InputString = "2\below"
            MenuClick(Cells(1), "Insert Rows")
            SelectIn(1, 2, 1, 2, 1)
            SelectIn(1, 2, 0, 2, 0)
            ' The queried row moves from first to third place within its pattern's three rows.
            SetValue(Panel(Of RDPropertyRow)(), "numPosition", 3)
            Dim lDetail As RDRowpattern = Pattern(1, 2)
            Assert.IsTrue(RDReportCommon.cRDRow(lDetail.GetRows(3)).HasComponents)
            Assert.AreEqual(3, RDReportCommon.cRDRow(lDetail.GetRows(3)).PositionInCollection)
            ' sections: the last of three moves to the front
            Click(Cmd(f, "cmdInsertSection"))
            Click(Cmd(f, "cmdInsertSection"))
            Dim lLast As RDBlock = Block(3)
            SelectIn(3, 0, 0, 0, 0)
            ' Position 1 moves the third section in front of the dynamic one, and the XML sections
            ' follow.
            SetValue(Panel(Of RDPropertyRDbElement)(), "numPosition", 1)
            Assert.AreSame(lLast, Block(1))
            StringAssert.IsMatch("^<sections><staticsection .*</staticsection><dynamicsection ", RIXml().Substring(RIXml().IndexOf("<sections>")))
        End Sub)
    End Sub

    <Test>
    Public Sub MergesMoveWithThePatternsInBetween()
        Offline(Sub(f)
            SelectIn(1, 2, 2, 2, 2)
            ' In unit-test mode the rule's name and member are read from InputString.
            Log.Trace.Unit.InputString = "Helmet\M02"
            Click(Cmd(f, "cmdInsertRule"))
            SelectIn(1, 2, 2, 2, 2)
            Log.Trace.Unit.InputString = "Bike\M01"
            ' Bike is inserted on the Helmet row and becomes pattern 2, pushing Helmet to row 3,
            ' where its cells 2–3 are merged.
            Click(Cmd(f, "cmdInsertRule"))
            SelectIn(1, 3, 2, 3, 3)
            Click(Cmd(f, "cmdMergeCells"))
            ' Bike moves to the end, Helmet and its merged cells go up one row
            SetValue(ShowPanel(Of RDPropertyRowPattern)(Pattern(1, 2)), "numPosition", 3)
            ' With Bike at position 3, Helmet is row 2 and its merge moves up from R3 to R2.
            Assert.AreEqual("Helmet", Pattern(1, 2).Name)
            Assert.AreEqual("R2C2:R2C3", CType(Cells(1).CoveredRanges(0), GridRangeInfo).Info)
            Assert.AreEqual("130,260*2x1,130,130", ShapePart(1))
        End Sub)
    End Sub

    <Test>
    Public Sub DefaultRowPatternRefillsAnEmptySection()
        Offline(Sub(f)
            Dim lSection As RDSection = CType(Pattern(1, 2).Parent, RDSection)
            SelectIn(1, 2, 0, 2, 0)
            ' Deleting the detail's only row removes the pattern, leaving the header and footer
            ' grids.
            MenuClick(Cells(1), "Delete Row")
            Assert.AreEqual(0, lSection.RowPatterns.Count)
            Assert.AreEqual("130,130,130,130,130 ; 130,130,130,130,130", Shape())
            TreeSelect(lSection)
            MenuClick(TreeOf(), "Insert Row Pattern")
            Assert.AreEqual(1, lSection.RowPatterns.Count)
            Assert.AreEqual(cStart, Shape())
            Assert.AreEqual("Material.Key|Material.Text|Revenue|Quantity|Costs", RowText(1, 2))
            TreeSelect(lSection)
            ' Once the section has a row pattern again, the tree menu no longer offers the default
            ' one.
            Assert.IsNull(FindItem(Ctl.GetXPContextMenu(TreeOf()).ParentBarItem, "Insert Row Pattern"))
        End Sub)
    End Sub

    ''' <summary>Runs iAction as a user does; the stand-in's selector dialog is answered by picking the value iKey.</summary>
    Private Shared Sub WithSelectorPick(ByVal iKey As String, ByVal iAction As Action)
        ' Selects the list item whose trimmed text equals iKey, then presses OK.
        Dim lHandler As EventHandler = Sub(sender, e)
                                           Dim lForm As Form = CType(sender, Form)
                                           For Each lItem As ListViewItem In CType(lForm.Controls.Find("lvItems", True)(0), ListView).Items
                                               lItem.Selected = (lItem.Text.Trim = iKey)
                                           Next
                                           CType(lForm.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                       End Sub
        AddHandler dramevel.bi.et.Communication.StandInDialogs.DialogShown, lHandler
        ' With unit-test mode off for the action, the rule's member comes from the selector dialog
        ' this handler answers. Finally restores the mode and unsubscribes even on failure.
        Log.Trace.UnitTestsMode = False
        Try
            iAction()
        Finally
            Log.Trace.UnitTestsMode = True
            RemoveHandler dramevel.bi.et.Communication.StandInDialogs.DialogShown, lHandler
        End Try
    End Sub

    <Test>
    Public Sub ConditionalFormattingRulesFromTheMemberSelector()
        NewStore(True)
        RunDesigner(Sub(d) d.Run("KM_ENTERPRISEREPORTING", "RDSALES"), Sub(f)
            Dim lSection As RDSection = CType(Pattern(1, 2).Parent, RDSection)
            ' not on the total level
            SelectIn(1, 1, 2, 1, 2)
            Assert.IsFalse(Cmd(f, "cmdInsertRule").Enabled)
            SelectIn(1, 2, 3, 2, 3)
            WithSelectorPick("M02", Sub() Click(Cmd(f, "cmdInsertRule")))
            SelectIn(1, 3, 3, 3, 3)
            WithSelectorPick("M03", Sub() Click(Cmd(f, "cmdInsertRule")))
            Assert.AreEqual("Lamp Helmet 0MATERIAL", String.Join(" ", lSection.RowPatterns.Values.Cast(Of RDRowpattern).Select(Function(p) p.Name)))
            ' The picked members appear in the XML in pattern order, M03 before M02.
            StringAssert.IsMatch("<constantstring>M03</constantstring>.*<constantstring>M02</constantstring>", RIXml())
            StringAssert.Contains("Helmet", Ctl.ReportTreeToString())
            ' Pattern 2 is the Helmet rule; deleting it leaves two patterns and drops its member
            ' from the XML.
            TreeSelect(RDReportCommon.cRDRowPattern(lSection.RowPatterns.Item(2)))
            Answer("YES")
            MenuClick(TreeOf(), "Delete Conditional Formatting")
            Assert.AreEqual(2, lSection.RowPatterns.Count)
            StringAssert.DoesNotContain("<constantstring>M02</constantstring>", RIXml())
        End Sub)
    End Sub

    <Test>
    Public Sub HierarchyRowPatternsForLevelsAndNodeTypes()
        Offline(Sub(f)
            ' Name of the query to add with the new section.
            Log.Trace.Unit.InputString = "RD_SALES_HIER"
            Click(Cmd(f, "cmdInsertSectionQuery"))
            Dim lSection As RDSection = CType(Pattern(2, 3).Parent, RDSection)
            Dim lNames As Func(Of String) = Function() String.Join(" ", lSection.RowPatterns.Values.Cast(Of RDRowpattern).Select(Function(p) p.Name))
            Assert.AreEqual("0COUNTRY 0HIER_NODE REGIONS_Leaf REGIONS_Rest", lNames())
            SelectIn(2, 3, 2, 3, 2)
            ' Adds one pattern per hierarchy level, Level_1 and Level_2.
            Click(Cmd(f, "cmdAddHierLevels"))
            Assert.AreEqual("0COUNTRY 0HIER_NODE REGIONS_Leaf REGIONS_Rest Level_1 Level_2", lNames())
            ' patterns that exist are not added twice
            SelectIn(2, 3, 2, 3, 2)
            ' Node patterns and a second level request both find theirs present, so the count
            ' stays 6.
            Click(Cmd(f, "cmdAddHierNodes"))
            TreeSelect(lSection)
            MenuClick(TreeOf(), "Insert Row Patterns for Hierarchy Levels")
            Assert.AreEqual(6, lSection.RowPatterns.Count)
            StringAssert.IsMatch("displaylevel.*<constantstring>1</constantstring>.*displaylevel.*<constantstring>2</constantstring>", RIXml())
            StringAssert.Contains("Level_2", Ctl.ReportTreeToString())
        End Sub)
    End Sub

    <Test>
    Public Sub PageBreaksRepeatHeaderAndKeepTogetherInThePanels()
        Offline(Sub(f)
            Dim lDetail As RDRowpattern = Pattern(1, 2)
            ' Sets both page-break flags through the row pattern panel, then checks them on the
            ' object and in the XML.
            SetValue(ShowPanel(Of RDPropertyRowPattern)(lDetail), "chkPageBreakBefore", True)
            SetValue(Panel(Of RDPropertyRowPattern)(), "chkpagebreakafter", True)
            Assert.IsTrue(lDetail.PageBreakBefore And lDetail.PageBreakAfter)
            StringAssert.IsMatch("<pagebreakbefore>.*<pagebreakafter>", RIXml())
            ' First child of the section: group g0, whose repeat-header and keep-together flags
            ' are set.
            Dim lGroup As RDGroup = RDReportCommon.cRDGroup(Block(1).GetChildCollection.Item(1))
            SetValue(ShowPanel(Of RDPropertyGroup)(lGroup), "chkRepeatHeader", True)
            SetValue(Panel(Of RDPropertyGroup)(), "chkKeepGroupTogether", True)
            StringAssert.Contains("<group name=""g0""><repeatheaderonnewpage><true /></repeatheaderonnewpage><keepgrouptogether><true /></keepgrouptogether>", RIXml())
            ' the detail group repeats no header, a page header breaks no page
            Assert.IsFalse(ShowPanel(Of RDPropertyGroup)(lDetail.Parent.Parent).Controls.Find("chkRepeatHeader", True)(0).Enabled)
            Click(Cmd(f, "cmdInsertPageHeader"))
            Assert.IsFalse(ShowPanel(Of RDPropertyRowPattern)(RDReportCommon.PageHeader).Controls.Find("chkPageBreakBefore", True)(0).Enabled)
        End Sub)
    End Sub

    <Test>
    Public Sub DeleteContentsOfRowsColumnsAndSections()
        Offline(Sub(f)
            Dim lFields As Func(Of Integer) = Function() Regex.Matches(RIXml(), "<text ").Count
            ' 13 text fields at start; the detail row's delete removes 5 (8 left), column 3
            ' removes 2 (6 left), and the whole section the rest, while the layout stays the same.
            Assert.AreEqual(13, lFields())
            SelectIn(1, 2, 0, 2, 0)
            ' NO at the prompt deletes nothing.
            Answer("NO")
            MenuClick(Cells(1), "Delete Contents")
            Assert.AreEqual(13, lFields())
            Answer("YES")
            MenuClick(Cells(1), "Delete Contents")
            Assert.AreEqual(8, lFields())
            SelectIn(1, 0, 3, 0, 3)
            Answer("YES")
            MenuClick(Cells(1), "Delete Contents")
            Assert.AreEqual(6, lFields())
            SelectIn(1, 0, 0, 0, 0)
            Answer("YES")
            MenuClick(Cells(1), "Delete Contents")
            Assert.AreEqual(0, lFields())
            Assert.AreEqual(cStart, Shape())
        End Sub)
    End Sub

    <Test>
    Public Sub DebugMenusInsertAboveBelowLeftRightAndSetSizesAndPositions()
        NewStore()
        ' Debug mode adds extra context menu items; Finally resets it because the flag is shared.
        SetDebugMode(True)
        Try
            RunDesigner(Sub(d) d.Run(True), Sub(f)
                SelectIn(1, 2, 0, 2, 0)
                ' One row above and one below the detail give header 1 row, detail 3 rows, footer
                ' 1 row.
                MenuClick(Cells(1), "Insert Row (above)")
                SelectIn(1, 3, 0, 3, 0)
                MenuClick(Cells(1), "Insert Row (below)")
                SelectIn(1, 0, 2, 0, 2)
                MenuClick(Cells(1), "Insert Column (left)")
                SelectIn(1, 0, 2, 0, 2)
                ' Columns left and right of column 2 make seven; column 3 is then set to 77.
                MenuClick(Cells(1), "Insert Column (right)")
                SelectIn(1, 0, 3, 0, 3)
                Log.Trace.Unit.InputString = "77"
                MenuClick(Cells(1), "Width")
                SelectIn(1, 2, 0, 2, 0)
                Log.Trace.Unit.InputString = "33"
                MenuClick(Cells(1), "Height")
                ' the queried detail row, second of three, moves to the end
                SelectIn(1, 3, 0, 3, 0)
                ' In the Position submenu, item 3 moves the detail row, now grid row 3, to the end
                ' of its pattern: grid row 4.
                FindItem(CType(FindItem(Ctl.GetXPContextMenu(Cells(1)).ParentBarItem, "Position"), ParentBarItem), "3").PerformClick()
                Settle(100)
                Dim lRow As String = "130,130,77,130,130,130,130"
                Assert.AreEqual(lRow & " ; " & lRow & "/" & lRow & "/" & lRow & " ; " & lRow, Shape())
                ' Header, the three detail rows with the 33 px one first, then the footer.
                Assert.AreEqual("18,33,18,18,18", Heights())
                Assert.IsTrue(RDReportCommon.cRDRow(Block(1).GetRows(4)).HasComponents)
                ' the toggles of the row pattern and group menus
                TreeSelect(Pattern(1, 2))
                MenuClick(TreeOf(), "Perform Pagebreak before")
                TreeSelect(Block(1).GetChildCollection.Item(1))
                ' The debug toggles set keep-together on the group and page break before on the
                ' pattern.
                MenuClick(TreeOf(), "Keep Group together")
                StringAssert.IsMatch("<keepgrouptogether><true />.*<pagebreakbefore>", RIXml())
            End Sub)
        Finally
            SetDebugMode(False)
        End Try
    End Sub
End Class
