#Region "Imports"
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports Syncfusion.Windows.Forms.Grid
Imports System.Reflection
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.appl.Log
Imports dramevel.bi.et.common.BExObjects
Imports dramevel.bi.et.common.BExTools
Imports dramevel.bi.et.common.BExMsg
Imports dramevel.bi.et.Communication

#End Region

Public Partial Class RDControl

    Private Const pDocking As Boolean = False

    ''' <summary>
    ''' Notifications for the hosting form. UndoStackChanged, NewReport and BeforeReportClose relay
    ''' the controller events of the same purpose, ElementChanged follows redraws and selection
    ''' changes, and the three StatusBar events carry the selected element, the pointer position on
    ''' the page and the ruler unit.
    ''' </summary>
    Public Event UndoStackChanged()
    Public Event ElementChanged(ByVal iElement As IRD_Element)
    Public Event NewReport()
    Public Event BeforeReportClose()
    ''' <summary>
    ''' Raised by OnElementChanged when the ComponentsTree flag is set; the constructor subscribes
    ''' UpdateTrees to it, so raising it rebuilds the field catalog.
    ''' </summary>
    Public Event UpdateTreesEvent()
    Public Event StatusBarUpdateElement(ByVal iElement As IRD_Element)
    Public Event StatusBarUpdatePosition(ByVal iLeft As Double, ByVal iTop As Double)
    Public Event StatusBarUpdateUnit(ByVal iScale As RDRulerControl.enumScaleMode)
    ''' <summary>
    ''' Set once per process by the shared constructor and read by mController_ElementChanged; while
    ''' False every redraw runs synchronously on the calling thread, whatever threading flags the
    ''' redraw mode carries.
    ''' </summary>
    Public Shared UseThreads As Boolean = False

    ''' <summary>
    ''' Attaches the Syncfusion XP popup menus to controls; SetXPContextMenu and GetXPContextMenu go
    ''' through it, and it is created on the designer's components container.
    ''' </summary>
    Private PopupMenusManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager
    ''' <summary>
    ''' Backing field of the Disposing property; UpdateFormatGrid reads that property through
    ''' Controller.RDControl to decide whether a caught error is reported.
    ''' </summary>
    Private mDisposing As Boolean = False

    ''' <summary>
    ''' Reads the registry switch once, before any instance exists; a value that is not there counts
    ''' as False, so threaded redraws have to be switched on explicitly.
    ''' </summary>
    Shared Sub New()
        If BExRegistryServices.RegistryGetBool("RD", "USEEVENTSTHREADS", False) Then
            UseThreads = True
        End If
    End Sub

    ''' <summary>
    ''' Builds the designer surface, creates the controller and connects this instance to the report
    ''' events. The handlers added to RDGridGlobals and RDReportCommon events are attached to
    ''' class-level events, so every constructed instance receives them.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Has to follow InitializeComponent, because the dock labels are set on the controls
        ' created there.
        InitDockLabels()

        ' The controller starts without a report; the WithEvents field binds the Handles
        ' mController clauses of this class to it.
        mController = New RDController(Nothing)
        PopupMenusManager = New Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager(components)

        AddHandler RDGridGlobals.ComponentClicked, AddressOf HandlerComponentClicked
        AddHandler RDGridGlobals.ElementChanged, AddressOf ElementChangedHandler
        AddHandler mMainDocument.KeyDown, AddressOf mMainDocument_KeyDown
        AddHandler mMainDocument.RDbElementSelected, AddressOf mMainDocument_RDbElementSelected
        AddHandler RDReportCommon.ClearSelection, AddressOf RDReportCommon_ClearSelection
        AddHandler RDReportCommon.ReportCreated, AddressOf RDReportCommon_ReportCreated
        AddHandler RDReportCommon.SaveAsReusableElement, AddressOf SaveReusableElementToBackend
        AddHandler RDReportCommon.OpenReusableElement, AddressOf OpenReusableElementFromBackend
        AddHandler Me.UpdateTreesEvent, AddressOf UpdateTrees
        AddHandler sgrdFormat.CellButtonClicked, AddressOf sgrdFormat_CellButtonClicked

        ' Publishes this instance's controller as the shared controller and links the controller
        ' back, so code that goes through RDReportCommon.Controller.RDControl reaches this
        ' control; a later instance replaces the shared controller.
        RDReportCommon.Controller = mController
        mController.RDControl = Me

        ' Pointer position and ruler unit changes of the page are forwarded to the hosting form as
        ' status bar events.
        AddHandler mMainDocument.MousePositionChanged, AddressOf FireMouseMoveOnPage
        AddHandler mMainDocument.RulerUnitChanged, AddressOf FireRulerUnitChanged
    End Sub

    ''' <summary>
    ''' Set from outside this class; while True, an exception caught in UpdateFormatGrid is dropped
    ''' without any report.
    ''' </summary>
    Public Property Disposing() As Boolean
        Get
            Return mDisposing
        End Get
        Set(ByVal Value As Boolean)
            mDisposing = Value
        End Set
    End Property

#Region "Internal vars"
    Dim pReportNode As TreeNode = New System.Windows.Forms.TreeNode()
    Dim pMetaFormat As Boolean
    Dim pRI_XML As String
    Dim pJSP As String
    Dim pJSP_URL As String
    ''' <summary>
    ''' True only until the Load event has fired.
    ''' </summary>
    Dim pStartup As Boolean = True
    ''' <summary>
    ''' Expand states of the Defaults and Specific groups of the format catalog; toggled by the
    ''' group push buttons and read by UpdateFormatGrid to lay out rows and row heights.
    ''' </summary>
    Dim pFormatDefaultsExpand As Boolean = True
    Dim pFormatSpecificExpand As Boolean = True
    ''' <summary>
    ''' Set by a mouse down on a format cell and cleared by mouse up, mouse leave or the start of a
    ''' drag, so MouseMove starts at most one drag per press.
    ''' </summary>
    Dim pFormatCatlgMouseDown As Boolean
    ' Controller is accessible for RD CIC handlers 
    Private WithEvents mController As RDController
    ''' <summary>
    ''' Re-entrance guard for the resize handler of the format grid.
    ''' </summary>
    Private mUpdatingFormats As Boolean = False
    ''' <summary>
    ''' Every format shown in the catalog, defaults included, keyed by the format's string form;
    ''' UpdateFormats replaces it with a new list on each run.
    ''' </summary>
    Private mHashtableForMergedFormats As New SortedList()
    ''' <summary>
    ''' Only the head, detail and foot default formats, keyed the same way and holding the same
    ''' objects as the merged list; a count of zero means the catalog has not been filled yet.
    ''' </summary>
    Private mHashtableForDefaultFormats As New SortedList()
    ''' <summary>
    ''' Counts exceptions that UpdateFormatGrid catches in unit test mode; the first one is not
    ''' reported, every later one is.
    ''' </summary>
    Private mNumberOfExceptionsInUnitTestMode As Integer


#End Region

#Region "Properties"

    ''' <summary>
    ''' Nothing until the controller holds a report; UpdateFormats checks for that before walking
    ''' the rows.
    ''' </summary>
    Private ReadOnly Property getReport() As RDReport
        Get
            Return Me.mController.Report
        End Get
    End Property

    Public ReadOnly Property MainDocument() As RDDocument
        Get
            Return Me.mMainDocument
        End Get
    End Property

#End Region

#Region "Shared properties"
    'These variables are shared between RDControl instances (if multiple RD exist)
    Public Shared pCatalogCellCache As Hashtable = New Hashtable()
    ''' <summary>
    ''' When True, UpdateProperties leaves the property container as it is.
    ''' </summary>
    Private mDoNotRenderProperties As Boolean = False
    ''' <summary>
    ''' To find out if CTRL is pressed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>Ctrl key is probably required for Range drop</remarks>
    Private Sub mMainDocument_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Evaluated on every key down of the page, so a key pressed without Ctrl switches copy
        ' mode off again until Ctrl is held on a later key down.
        If e.Control Then
            RDGridGlobals.DragModeCopy = True
        Else
            RDGridGlobals.DragModeCopy = False
        End If
    End Sub
#End Region

#Region "CICs from RD"


#Region "New Events"
    ''' <summary>
    '''Called when a new rep is created
    ''' </summary>
    ''' <remarks>Use this method to perform all activities when a new report is created
    ''' Ex: 
    ''' Update all trees, grids</remarks>    
    Private Sub mController_NewReport() Handles mController.NewReport
        ' The selection is cleared before the report is announced, so NewReport handlers and the
        ' redraw below do not work on an element of the previous report.
        Try
            mMainDocument.CurrentSelection = Nothing
            RaiseEvent NewReport()
            ' BlockingThread makes this full redraw run synchronously even when threads are
            ' enabled, so the trees are complete before the ruler unit is set. Page lays the page
            ' out after the report's page setup; Formats lists the new report's formats in the catalog.
            mController_ElementChanged(RDCommon.RedrawMode.AllTrees Or RDCommon.RedrawMode.Grid Or RDCommon.RedrawMode.Properties Or RDCommon.RedrawMode.Page Or RDCommon.RedrawMode.Formats Or RDCommon.RedrawMode.BlockingThread, Nothing)

            Dim mUnit As RDRulerControl.enumScaleMode

            ' The report's design unit is mapped onto the ruler's scale mode; for an unsupported
            ' unit Trace.Fail fires and mUnit keeps the enum's default value.
            Select Case RDReportCommon.Report.DesignUnit
                Case RDReportCommon.eUnit.inch
                    mUnit = RDRulerControl.enumScaleMode.Inches
                Case RDReportCommon.eUnit.cm
                    mUnit = RDRulerControl.enumScaleMode.CentiMeter
                Case RDReportCommon.eUnit.pixel
                    mUnit = RDRulerControl.enumScaleMode.Pixels
                Case RDReportCommon.eUnit.points
                    mUnit = RDRulerControl.enumScaleMode.Points
                Case Else
                    Trace.Fail("not supported")
            End Select
            Me.mMainDocument.RulerUnit = mUnit
        Catch ex As Exception
            Debug.Exception(ex)
        End Try

    End Sub
#End Region

#Region "CIC handlers"
    ''' <summary>
    ''' handle CICs from lower layers
    ''' start thread if backgroud is selected in iRedrawMode
    ''' </summary>
    ''' <param name="iRedrawmode"></param>
    ''' <param name="iElement"></param>
    ''' <remarks></remarks>
    Private Sub mController_ElementChanged(ByVal iRedrawmode As RDCommon.RedrawMode, ByVal iElement As IRD_Element) Handles mController.ElementChanged

        ' Without threads every request runs here synchronously under a wait cursor, and the
        ' BackgroundThread and BlockingThread flags play no part.
        If Not RDControl.UseThreads Then

            Me.Cursor = Cursors.WaitCursor
            OnElementChanged(iRedrawmode, iElement, Nothing)
            Me.Cursor = Cursors.Default

            Exit Sub

        End If

        ' Background requests go to the thread controller's background entry, and control returns
        ' to the caller at once.
        If (iRedrawmode And RDCommon.RedrawMode.BackgroundThread) = RDCommon.RedrawMode.BackgroundThread Then
            RDThreadController.Instance.SetElementInformationBackground(iRedrawmode, iElement, Nothing)
        Else
            ' Blocking requests run on the calling thread like the unthreaded path, so the caller
            ' sees the complete redraw when this returns.
            If (iRedrawmode And RDCommon.RedrawMode.BlockingThread) = RDCommon.RedrawMode.BlockingThread Then
                Me.Cursor = Cursors.WaitCursor
                OnElementChanged(iRedrawmode, iElement, Nothing)
                Me.Cursor = Cursors.Default
            Else
                ' Any other request is handed to the thread controller, whose OnElementChanged
                ' callback Init registers.
                RDThreadController.Instance.SetElementInformation(iRedrawmode, iElement, Nothing)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Entry point for worker threads: Control.Invoke runs the delegate on the thread that owns
    ''' this control and waits for it, passing the three arguments in the delegate's parameter
    ''' order.
    ''' </summary>
    Public Sub OnElementChangedThreaded(ByVal iDeleg As RDThreadController.DelegOnElementChanged, ByVal iRedrawmode As RDCommon.RedrawMode, ByVal iElement As IRD_Element, ByVal iCommand As RDCommandObject)
        Me.Invoke(iDeleg, New Object() {iRedrawmode, iElement, iCommand})
    End Sub

    ''' <summary>
    ''' Applies one redraw request. Each RedrawMode flag selects one part to rebuild: report tree,
    ''' page setup and scroll position, format catalog, property container, coordinates, tree
    ''' selection, grid views, other grids and field catalog, in that order. SuppressEvents is held
    ''' True throughout, so the tree selection and grid updates made here do not start new selection
    ''' handling, and layout is suspended around the grid work. Both are put back in the catch as
    ''' well, guarded by the flags set right after each change.
    ''' </summary>
    Public Sub OnElementChanged(ByVal iRedrawmode As RDCommon.RedrawMode, ByVal iElement As IRD_Element,
                                ByVal iCommand As RDCommandObject)
        Dim oldSup As Boolean
        Dim lSupRaised As Boolean = False
        Dim lLayoutSuspended As Boolean = False

        Try
            ' Thread controller calls can arrive after the control is gone; no control may be
            ' touched then.
            If Me.IsDisposed Then Exit Sub


            oldSup = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True
            lSupRaised = True

            ' A cell that continues a merge (isMergedFollow) is not expected to be redrawn on its
            ' own.
            If TypeOf iElement Is RDCell Then
                Debug.Assert(Not (RDReportCommon.cRDCell(iElement).isMergedFollow), "This cell cannot be technically updated!")
            End If
            Dim lThreadIsBGThread As Boolean

            '--------------------------------------------------------
            '-----HERE CHANGE EVERYTHING , due to controller CIC-----
            '--------------------------------------------------------

            If (iRedrawmode And RDCommon.RedrawMode.ReportStructureTree) = RDCommon.RedrawMode.ReportStructureTree Then
                Me.UpdateReportModelTree()
            End If

            ' if page has to be resetted
            If (iRedrawmode And RDCommon.RedrawMode.Page) = RDCommon.RedrawMode.Page Then
                ' Page changes lay the page out from the report's page setup and set both scroll
                ' bars back to zero before ValidateScrollBars recomputes their ranges.
                Me.mMainDocument.MainPage.SetupPage(RDReportCommon.Report.PageSetup)
                Me.HorScrollBar.Value = 0
                Me.VertScrollBar.Value = 0
                Me.ValidateScrollBars()
                ' The scroll handlers are called directly so the page position follows the reset
                ' values, since WinForms scroll bars raise Scroll only for user scrolling, not for
                ' values set in code.
                VertScrollbar_Scroll(Nothing, Nothing)
                HorScrollbar_Scroll(Nothing, Nothing)
            End If

            If (iRedrawmode And RDCommon.RedrawMode.Formats) = RDCommon.RedrawMode.Formats Then

                ' Unit tests need the catalog rebuilt before this call returns; in normal runs
                ' only a flag is raised and the rebuild is left to the thread controller's formats
                ' thread.
                If Trace.UnitTestsMode Then
                    UpdateFormats()
                Else 'use threads in normal mode
                    RDThreadController.Instance.GoOnFormats = True
                End If
            End If

            ' Properties are refreshed unless the caller opts out with NoProperties, which is why
            ' this flag is tested the other way round.
            If (iRedrawmode And RDCommon.RedrawMode.NoProperties) <> RDCommon.RedrawMode.NoProperties Then
                If Trace.UnitTestsMode Then
                    Me.UpdateProperties()
                Else
                    RDThreadController.Instance.GoOnProperties = True
                End If
            End If

            ' Background requests skip SetCoordinates; every other mode recomputes the report's
            ' coordinates before the grid updates below.
            lThreadIsBGThread = ((iRedrawmode And RDCommon.RedrawMode.BackgroundThread) = RDCommon.RedrawMode.BackgroundThread)

            If Not lThreadIsBGThread Then
                Me.getReport.SetCoordinates()
            End If

            ' Callers that react to a tree click pass NoTreeSelection, since the clicked node is
            ' already selected there.
            If (iRedrawmode And RDCommon.RedrawMode.NoTreeSelection) <> RDCommon.RedrawMode.NoTreeSelection Then
                If Not Me.mMainDocument.CurrentSelection Is Nothing Then
                    Me.SelectNodeInReportTree(Me.mMainDocument.CurrentSelection)
                End If
            End If

            Me.SuspendLayout()
            lLayoutSuspended = True
            If (iRedrawmode And RDCommon.RedrawMode.Grid) = RDCommon.RedrawMode.Grid Then
                ' A row height change takes the narrower UpdateViewOnlyRowHeightChanged path,
                ' which needs the element to be an RDBlock (asserted); other grid redraws use
                ' UpdateView and pass whether this is a background request.
                If (iRedrawmode And RDCommon.RedrawMode.RowHeightChanged) = RDCommon.RedrawMode.RowHeightChanged Then
                    Trace.Assert(TypeOf iElement Is RDBlock, "No information provided")
                    Me.mMainDocument.UpdateViewOnlyRowHeightChanged(mController.Report, iElement, True)
                Else
                    Me.mMainDocument.UpdateView(mController.Report, iElement, lThreadIsBGThread)
                End If
            End If

            ' ClearOtherGrids is tested on its own and can be combined with the Grid flag.
            If (iRedrawmode And RDCommon.RedrawMode.ClearOtherGrids) = RDCommon.RedrawMode.ClearOtherGrids Then
                Me.mMainDocument.ClearOtherGrids(mController.Report, iElement, True)
            End If

            ' Raising the public event rather than calling UpdateTrees lets the hosting form react
            ' as well; UpdateTrees is one of its subscribers.
            If (iRedrawmode And RDCommon.RedrawMode.ComponentsTree) = RDCommon.RedrawMode.ComponentsTree Then
                RaiseEvent UpdateTreesEvent()
            End If

            If Log.TraceLevel >= Log.Level.InfoMode Then
                Me.CheckGridIntegrity()
            End If

            ' Restore the setting for the SuppressEvents
            RDCommon.SuppressEvents = oldSup
            ' SuppressEvents is restored and layout resumed before ElementChanged is raised, so
            ' the hosting form's handlers run with the caller's setting; clearing the two flags
            ' keeps the catch from restoring a second time.
            lSupRaised = False
            Me.ResumeLayout()
            lLayoutSuspended = False

            ' select current element
            If iElement Is Nothing Then
                ' raise CIC to upper layer
                RaiseEvent ElementChanged(Nothing)
            Else
                ' iElement is typed IRD_Element, so any element that is not Nothing passes this
                ' test and is announced as it is.
                If TypeOf iElement Is IRD_Element Then
                    RaiseEvent ElementChanged(iElement)
                End If
            End If

        Catch ex As Exception
            Debug.Exception(ex)
            ' On failure only what this call changed is put back: SuppressEvents if it had been
            ' raised, layout if it is still suspended.
            If lSupRaised Then RDCommon.SuppressEvents = oldSup
            If lLayoutSuspended Then Me.ResumeLayout()
        End Try

    End Sub

    ''' <summary>
    ''' Relayed unchanged to the hosting form.
    ''' </summary>
    Private Sub mController_UndoStackChanged() Handles mController.UndoStackChanged
        RaiseEvent UndoStackChanged()
    End Sub

    ''' <summary>
    ''' The report name the controller passes is not handed on.
    ''' </summary>
    Private Sub mController_BeforeCloseReport(ByVal iReportName As String) Handles mController.BeforeReportClose
        RaiseEvent BeforeReportClose()
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Grid component clicks are wrapped in a single-element selection and handled like a selection
    ''' made on the page.
    ''' </summary>
    Private Sub HandlerComponentClicked(ByVal iElement As IRD_Element)
        Dim newSelection As RDSelection
        newSelection = New RDSelection(iElement)
        mMainDocument_RDbElementSelected(newSelection)

    End Sub


#Region "CICs from Document"
    ''' <summary>
    ''' Grid-level change notifications take the same route as controller notifications, the
    ''' threading decision included.
    ''' </summary>
    Private Sub ElementChangedHandler(ByVal iRedrawNeccessary As RDCommon.RedrawMode, ByVal iElement As IRD_Element)
        mController_ElementChanged(iRedrawNeccessary, iElement)
    End Sub

    ''' <summary>
    ''' Page commands for inserting sections map onto InsertSection with the section kind string it
    ''' switches on.
    ''' </summary>
    Private Sub mMainDocument_AddDataprovider() Handles mMainDocument.AddDataprovider
        Me.InsertSection("dynamic")
    End Sub

    Private Sub mMainDocument_InsertStaticSection() Handles mMainDocument.InsertStaticSection
        Me.InsertSection("static")
    End Sub
#End Region

#Region "Main Document Events"

    ''' <summary>
    ''' Central handler for a new selection from the page or a grid component. Nothing clears the
    ''' selection and tells the hosting form; a different selection object is stored, announced with
    ''' an OnlySelectionChanged redraw, mirrored in the report tree and raised to the hosting form.
    ''' The comparison is by reference, so passing the same selection object again does nothing.
    ''' </summary>
    Private Sub mMainDocument_RDbElementSelected(ByRef iElement As RDSelection)

        Try

            ' selection registry in treeview changed
            If iElement Is Nothing Then
                Me.mMainDocument.CurrentSelection = Nothing
                Me.trvwReport.ContextMenu = Nothing

                RaiseEvent ElementChanged(Me.mMainDocument.CurrentSelection)

                Return
            End If

            If Not iElement Is Nothing Then
                Log.Push(Log.Level.InfoMode, "Element Selected " & iElement.ToString)
            Else
                Log.Push(Log.Level.InfoMode, "Nothing Selected")
            End If

            'The check is done because setting the output fires
            'a new selectedNodeChanged event which in turn sets the context menu to the same value as it
            'already has
            If Me.mMainDocument.CurrentSelection IsNot iElement Then

                Me.mMainDocument.CurrentSelection = iElement  'this event wouldn't be executed in an Equals-Situation

                ' The redraw goes through RDReportCommon, so it passes the same dispatcher as any
                ' other change, before the tree is brought in line.
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.OnlySelectionChanged, Nothing, Nothing)

                ' SelectNodeInReportTree holds SuppressEvents while it changes the tree selection,
                ' so the tree's AfterSelect handling does not select the element on the page a
                ' second time.
                Me.SelectNodeInReportTree(iElement)
                Me.UpdateCurrentSelection(iElement.RDElement)

                Me.pMetaFormat = False

                RaiseEvent ElementChanged(Me.mMainDocument.CurrentSelection)

            End If


        Catch ex As Exception
            Debug.Exception(ex)
        End Try

    End Sub

#End Region

#Region "trvwFieldCtlg"
    ''' <summary>
    ''' Runs for every mouse button, so a right-click also selects the node under the pointer before
    ''' the context menu opens, and ItemDrag, which reads SelectedNode, drags the node that was
    ''' pressed.
    ''' </summary>
    Private Sub trvwFieldCatalog_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles trvwFieldCatalog.MouseDown
        'left-click gets the node selected
        Me.trvwFieldCatalog.SelectedNode = Me.trvwFieldCatalog.GetNodeAtPoint(e.X, e.Y)
    End Sub


#End Region

#Region "RD Specific Logic"

    Private Sub RDControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        pStartup = False
    End Sub
#End Region

#Region "Properties"

    Private Sub RDReportCommon_ReportCreated(ByVal iReport As RDReport)
    End Sub

    Private Sub RDReportCommon_SelectCell(ByVal iRow As Integer, ByVal iCol As Integer)
    End Sub
#End Region

#Region "Report Model"
    ''' <summary>
    ''' Selection and the node change before a context menu both lead to NodeClickActionReportTree,
    ''' so a right-click sets up page selection and menu just like a left-click.
    ''' </summary>
    Private Sub trvwReport_AfterSelect(ByVal sender As Object, ByVal e As System.EventArgs) Handles trvwReport.AfterSelect
        Try
            Dim lNode As TreeNodeAdv
            lNode = (CType(sender, TreeViewAdv)).SelectedNode
            Me.NodeClickActionReportTree(lNode)
        Catch ex As Exception
            Debug.Exception(ex)
        End Try

    End Sub

    Private Sub trvwReport_NodeChangedBeforeContextMenu(ByVal iNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv) Handles trvwReport.NodeChangedBeforeContextmenu
        Try
            NodeClickActionReportTree(iNode)
        Catch ex As Exception
            Debug.Exception(ex)
        End Try

    End Sub

#End Region

#Region "Components"
    ''' <summary>
    ''' In the field catalog both events lead to NodeClickActionComponentsTree, which sets the
    ''' context menu and tooltip for the node.
    ''' </summary>
    Private Sub trvwFieldCatalog_AfterSelect(ByVal sender As Object, ByVal e As System.EventArgs) Handles trvwFieldCatalog.AfterSelect
        Try

            NodeClickActionComponentsTree((CType(sender, TreeViewAdv)).SelectedNode)
        Catch ex As Exception
            Debug.Exception(ex)
        End Try
    End Sub

    Private Sub trvwFieldCatalog_NodeChangedBeforeContextMenu(ByVal iNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv) Handles trvwFieldCatalog.NodeChangedBeforeContextmenu
        Try
            NodeClickActionComponentsTree(iNode)
        Catch ex As Exception
            Debug.Exception(ex)
        End Try
    End Sub


#End Region

#Region "Grid Format"
    ''' <summary>
    ''' The catalog is laid out again at the new size, since column 4 takes the remaining grid width
    ''' and the cached preview controls are keyed by cell size.
    ''' </summary>
    Private Sub sgrdFormat_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles sgrdFormat.SizeChanged
        Try
            ' Before the first UpdateFormats run the default list is empty and nothing is drawn.
            If mHashtableForDefaultFormats.Count = 0 Then Exit Sub ' do not update grid on resize if not yet updated the first time
            ' The flag keeps a SizeChanged raised while the grid is being rebuilt from starting a
            ' second rebuild.
            If mUpdatingFormats Then Exit Sub
            mUpdatingFormats = True

            UpdateFormatGrid()
            mUpdatingFormats = False
        Catch ex As Exception
            Debug.Exception(ex)
        End Try

    End Sub
#End Region

#Region "Format Catalog Events"

    ''' <summary>
    ''' The Tag of each group header button is "Default" or "Specific", set by UpdateFormatGrid; a
    ''' click toggles that group's expand state and requests a Formats redraw, which rebuilds the
    ''' catalog with the new row layout.
    ''' </summary>
    Private Sub sgrdFormat_CellButtonClicked(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridCellButtonClickedEventArgs)

        If CStr(Me.sgrdFormat.Item(CType(e, GridCellCancelEventArgs).RowIndex, CType(e, GridCellCancelEventArgs).ColIndex).Tag) = "Default" Then
            Me.pFormatDefaultsExpand = Not Me.pFormatDefaultsExpand
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Formats, Nothing, Nothing)

        ElseIf CStr(Me.sgrdFormat.Item(CType(e, GridCellCancelEventArgs).RowIndex, CType(e, GridCellCancelEventArgs).ColIndex).Tag) = "Specific" Then

            Me.pFormatSpecificExpand = Not Me.pFormatSpecificExpand
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Formats, Nothing, Nothing)

        End If
    End Sub

    Private Sub FireMouseMoveOnPage(ByVal iLeft As Double, ByVal iTop As Double)
        RaiseEvent StatusBarUpdatePosition(iLeft, iTop)
    End Sub

    Private Sub FireRulerUnitChanged(ByVal iScale As RDRulerControl.enumScaleMode)
        RaiseEvent StatusBarUpdateUnit(iScale)
    End Sub


#End Region

#Region "DragAndDrop for FieldCatalog"

    ''' <summary>
    ''' Only field catalog nodes carrying an RDCellComponent can be dragged; category and query
    ''' nodes are ignored. The drag object and its source are stored in RDReportCommon before
    ''' DoDragDrop starts, so drop targets can read them while the drag runs.
    ''' </summary>
    Private Sub trvwFieldCatalog_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles trvwFieldCatalog.ItemDrag
        Try
            Dim lNode As TreeNodeAdv

            lNode = CType(sender, TreeViewAdv).SelectedNode

            If lNode Is Nothing Then
                Exit Sub
            End If

            If Not lNode.Tag Is Nothing _
                    AndAlso TypeOf lNode.Tag Is RDCellComponent Then
                RDReportCommon.DragObject = CType(CType(sender, TreeViewAdv).SelectedNode.Tag, IRD_DragableObject)
                RDReportCommon.DragSource = RDReportCommon.eDragSource.FieldTree
                Me.trvwFieldCatalog.DoDragDrop(CType(sender, TreeViewAdv).SelectedNode.Tag, DragDropEffects.Copy)
            End If

        Catch ex As Exception
            Debug.Exception(ex, "RDControl - trvwFieldCatalog_ItemDrag")
        End Try
    End Sub
#End Region

#Region "Main Docking View"


    ''' <summary>
    ''' Resizing the page view scrolls back to the origin; skipped while SuppressEvents is set, as
    ''' it is during OnElementChanged's layout work.
    ''' </summary>
    Private Sub MainDockingView_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MainDockingView.Resize
        Try
            If RDCommon.SuppressEvents Then Exit Sub

            Me.HorScrollBar.Value = 0
            Me.VertScrollBar.Value = 0
            Me.ValidateScrollBars()
            Me.VertScrollbar_Scroll(Nothing, Nothing)
            Me.HorScrollbar_Scroll(Nothing, Nothing)
        Catch ex As Exception
            Debug.Exception(ex)
        End Try
    End Sub

#End Region

#Region "Drag and drop of format"
    ''' <summary>
    ''' Prepares a press on the format catalog: the grid's standard context menu is cleared, and on
    ''' a format cell the drag flag is set and an XP context menu for that format is attached. A
    ''' format without an owner element gets a throwaway RDCell as owner, marked as manually
    ''' created, with the format marked temporary.
    ''' </summary>
    Private Sub sgrdFormat_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles sgrdFormat.MouseDown

        sgrdFormat.ContextMenu = Nothing
        Dim iRow As Integer
        Dim iCol As Integer
        If Me.sgrdFormat.PointToRowCol(New Point(e.X, e.Y), iRow, iCol) Then
            Dim lStyleInfo As GridStyleInfo
            lStyleInfo = Me.sgrdFormat.Item(iRow, iCol)
            If TypeOf lStyleInfo.Tag Is RDFormat Then
                pFormatCatlgMouseDown = True

                Dim lRDFormat As RDFormat = RDReportCommon.cRDFormat(lStyleInfo.Tag)
                'add a dummy element if not existent
                If lRDFormat.OwnerElement Is Nothing Then
                    Dim pCell As New RDCell()
                    ' The new cell is taken out of the shared element registry right after
                    ' construction, so the throwaway owner is not counted among the report's
                    ' elements.
                    RDReportCommon.Elements_Remove(CType(pCell, RDbElement).Guid)
                    lRDFormat.IsTemporary = True
                    pCell.OwnFormat = lRDFormat
                    pCell.AddEventsToFormat(lRDFormat)
                    lRDFormat.OwnerElement = pCell
                    lRDFormat.OwnerElementCreatedManually = True
                End If

                ' The menu comes from the format's default indexed member, called with True and
                ' the format's CanEditTextStyle.
                RDReportCommon.Controller.RDControl.SetXPContextMenu(sgrdFormat, lRDFormat(True, lRDFormat.CanEditTextStyle))
            Else
                pFormatCatlgMouseDown = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Starts a format drag on the first move after a press on a format cell. The format is
    ''' published as RDReportCommon.DragObject with FormatTree as source before the blocking
    ''' DoDragDrop, and the grid's current cell state is reset once the drag has ended.
    ''' </summary>
    Private Sub sgrdFormat_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles sgrdFormat.MouseMove

        'DoDragEvent of GridControl Format Part
        Dim iRow As Integer
        Dim iCol As Integer

        If Me.pFormatCatlgMouseDown Then

            If Me.sgrdFormat.PointToRowCol(New Point(e.X, e.Y), iRow, iCol) Then

                Dim lStyle As GridStyleInfo = Me.sgrdFormat.Item(iRow, iCol)

                Trace.Assert(Not lStyle Is Nothing, "Format Catalog: CurrentCell is Nothing")

                If TypeOf lStyle.Tag Is RDFormat Then
                    Dim lRDFormat As RDFormat = RDReportCommon.cRDFormat(lStyle.Tag)

                    Trace.Assert(Not lRDFormat Is Nothing, "Format Catalog: Format Tag is Nothing")

                    RDReportCommon.DragObject = CType(lRDFormat, RDFormat)
                    RDReportCommon.DragSource = RDReportCommon.eDragSource.FormatTree
                    ' DoDragDrop blocks until the drop ends. The flag is cleared before, so
                    ' further moves with the button still down (also those handled during the
                    ' drag) do not start a second drag.
                    Me.pFormatCatlgMouseDown = False
                    Me.sgrdFormat.DoDragDrop(CType(lRDFormat, RDFormat), DragDropEffects.Copy)
                    Me.sgrdFormat.ResetCurrentCellInfo()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mouse up and leaving the grid both end a pending press, so a later move without a press
    ''' cannot start a drag.
    ''' </summary>
    Private Sub sgrdFormat_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles sgrdFormat.MouseUp
        Me.pFormatCatlgMouseDown = False
    End Sub

    Private Sub sgrdFormat_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles sgrdFormat.MouseLeave
        Me.pFormatCatlgMouseDown = False
    End Sub
#End Region

#Region "Report Mode"

    Public Function FieldCatalogTreeToString() As String
        Return Me.trvwFieldCatalog.TreeToString()
    End Function

    Public Function ReportTreeToString() As String
        Return Me.trvwReport.TreeToString()
    End Function

    ''' <summary>
    ''' Rebuilds the catalog first, so the dump reflects the current report. Defaults come first,
    ''' then every merged format that is not also a default, one line each, such as &lt;FORMAT
    ''' DEFAULT="True" STR="..." /&gt; with the format's ToString in STR.
    ''' </summary>
    Public Function FormatsToString() As String
        UpdateFormats()

        Dim H As String = "<FORMATS>" & vbCrLf
        Dim lRowColStyleInfo As RDFormat
        For Each lRowColStyleInfo In Me.mHashtableForDefaultFormats.Values
            H += "<FORMAT DEFAULT=""" & lRowColStyleInfo.isDefaultFormat & """ STR=""" & lRowColStyleInfo.ToString() & """ />" & vbCrLf
        Next


        ' The defaults were added to both lists as the same objects, so ContainsValue finds them
        ' here and they are not written twice.
        For Each lRowColStyleInfo In Me.mHashtableForMergedFormats.Values
            If Not Me.mHashtableForDefaultFormats.ContainsValue(lRowColStyleInfo) Then
                H += "<FORMAT DEFAULT=""" & lRowColStyleInfo.isDefaultFormat & """ STR=""" & lRowColStyleInfo.ToString() & """ />" & vbCrLf
            End If
        Next

        H += "</FORMATS>"
        Return H

    End Function

    ''' <summary>
    ''' Writes the counts of the shared report collections as INFO lines with NAMAE and VALUE
    ''' attributes, plus the unit test message when that is not empty.
    ''' </summary>
    Public Function GeneralInfoToString() As String
        Dim H As String = "<GENERAL_INFORMATION>" & vbCrLf
        H += "<INFO NAMAE=""RDReportCommon.Elements.Count"" VALUE=""" & RDReportCommon.Elements.Count & """ />" & vbCrLf
        H += "<INFO NAMAE=""RDReportCommon.TextElements.Count"" VALUE=""" & RDReportCommon.TextElements.Count & """ />" & vbCrLf
        H += "<INFO NAMAE=""RDReportCommon.CommonComponents.Count"" VALUE=""" & RDReportCommon.CommonComponents.Count & """ />" & vbCrLf
        H += "<INFO NAMAE=""RDReportCommon.QueryCollection.Count"" VALUE=""" & RDReportCommon.QueryCollection.Count & """ />" & vbCrLf
        H += "<INFO NAMAE=""RDReportCommon.RDFormats.Count"" VALUE=""" & RDReportCommon.RDFormats.Count & """ />" & vbCrLf

        If Not Trace.Unit.SomethingToSay = "" Then
            H += "<INFO NAMAE=""Log.Trace.Unit.SomethingToSay"" VALUE=""" & Trace.Unit.SomethingToSay & """ />" & vbCrLf
        End If
        H += "</GENERAL_INFORMATION>"
        Return H
    End Function
    Public Function PropertiesToString() As String
        Dim XMLString As String

        XMLString = Me.RdPropertyContainer.PropertiesToXML()

        Return XMLString
    End Function

    Public Function ContextMenuForReportTree() As String
        Return Me.trvwReport.ContextMenuToString()
    End Function

    Public Function GetElementForTreeCoordinates(ByVal lCoordinates() As String) As RDbElement
        Return CType(Me.trvwReport.GetElementForTreeCoordinates(lCoordinates), RDbElement)
    End Function

    Public Function GetFieldCatalogElementForTreeCoordinates(ByVal lCoordinates() As String) As Object
        Return Me.trvwFieldCatalog.GetElementForTreeCoordinates(lCoordinates)
    End Function
#End Region

#Region "Cmd Handlers"

    ''' <summary>
    ''' Handler for the shared ClearSelection event: empties the property container and drops the
    ''' page selection, without a redraw or a notice to the hosting form.
    ''' </summary>
    Private Sub RDReportCommon_ClearSelection()
        Me.RdPropertyContainer.Clear()
        Me.mMainDocument.CurrentSelection = Nothing
    End Sub

    'Replaces the Param Value for a Param in a JSP-Template
    'Preconditions:
    'If a Param for a Metaformat is replaced, iParamName must begin with RDCommon.cMF
    'If iParamName is one of the general Parameters, it begins with RDCommon.cGP
    'If iParamName is one of the DataProvider Parameters, it begins with RDCommon.cDP
    Private Function ReplaceParamValueInJSPTemplate(ByVal iJSPTemplate As String, ByVal iParamName As String, ByVal iNewParValue As String, ByVal iDPBlock As Boolean, Optional ByVal iDPname As String = "") As String
        ' Finds the first <bi:param name="..." value=" tag for iParamName after a start point and
        ' replaces its value. The start point is the <body> tag, or for a data provider block the
        ' first data provider tag, after the literal Sales provider name has been renamed to
        ' iDPname when one is given. The value is read with 1-based Mid: for a tag at index 10 and
        ' a 30-character prefix, value abc gives lStartPos 41, the closing quote at index 43,
        ' lEndPos 44 and a length of 3.
        Dim lStartBrCntxt As String
        Dim lStartPos As Integer
        Dim lEndPos As Integer
        Dim lOldParamvalue As String
        Dim lStartPosContext As Integer

        If Not iDPBlock Then
            lStartPosContext = iJSPTemplate.IndexOf("<body>")
        Else ' we want to replace a dataprovider block
            If iDPname <> "" Then
                iJSPTemplate = iJSPTemplate.Replace("<bi:data_provider name=""Sales", "<bi:data_provider name=""" & iDPname)
            End If
            lStartPosContext = iJSPTemplate.IndexOf("<bi:data_provider name=")
        End If

        lStartBrCntxt = "<bi:param name=""" & iParamName & """ value="""
        lStartPos = iJSPTemplate.IndexOf(lStartBrCntxt, lStartPosContext) + Len(lStartBrCntxt) + 1
        lEndPos = iJSPTemplate.IndexOf("""", lStartPos) + 1
        lOldParamvalue = Mid(iJSPTemplate, lStartPos, lEndPos - lStartPos)
        ' The replacement is a String.Replace of value="<old value> over the whole template, so
        ' every attribute that starts with the same old value is changed, not only the one found.
        Return iJSPTemplate.Replace("value=""" & lOldParamvalue, "value=""" & iNewParValue)
    End Function

#End Region

#Region "select Elements in either Trees"

    Private Sub UpdateCurrentSelection(ByVal iElement As IRD_Element)
        If TypeOf iElement Is RDRowpattern Then
            With RDReportCommon.cRDRowPattern(iElement)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Handles a node chosen in the report tree: its element becomes the page selection, is
    ''' selected on the page, trees and properties are redrawn, and the tree gets the element's
    ''' context menu. Returns early for no node, while SuppressEvents is set (the tree is being
    ''' changed from code, as in SelectNodeInReportTree) and for nodes without an RDbElement tag;
    ''' the ROOT node only removes the XP menu.
    ''' </summary>
    Private Sub NodeClickActionReportTree(ByVal iSelectedNode As TreeNodeAdv)
        Try


            If iSelectedNode Is Nothing Then Exit Sub


            If RDCommon.SuppressEvents Then
                Exit Sub
            End If


            If Not TypeOf iSelectedNode.Tag Is RDbElement Then

                'reset context menu of explorer trees
                If TypeOf iSelectedNode.Tag Is String Then
                    Select Case CType(iSelectedNode.Tag, String)
                        Case "ROOT"
                            RDReportCommon.Controller.RDControl.SetXPContextMenu(trvwReport, Nothing)
                            Exit Sub
                    End Select
                End If

                Exit Sub
            End If

            Dim iElement As IRD_Element
            iElement = CType(iSelectedNode.Tag, IRD_Element)

            Log.Push(Log.Level.InfoMode, "Tree Selected Element: " & iElement.Name & ", " & iElement.Name)

            ' A new RDSelection wraps the element, so page and commands see a single-element
            ' selection.
            Me.mMainDocument.CurrentSelection = New RDSelection(iElement)

            If TypeOf iElement Is RDRowpattern Then
                With RDReportCommon.cRDRowPattern(iElement)
                End With
            Else
                If TypeOf iElement Is RDRow Then
                    With RDReportCommon.cRDRowPattern(iElement.Parent)

                    End With
                Else
                    If TypeOf iElement Is RDCell Then
                        With RDReportCommon.cRDCell(iElement)
                            Dim tmpRowPattern As RDRowpattern = .GetRowPattern
                        End With
                    Else
                        If TypeOf iElement Is RDCellComponent Then
                            With RDReportCommon.cRDCellComponent(iElement)
                                Dim tmpRowPattern As RDRowpattern = .GetRowPattern
                            End With

                        End If

                    End If
                End If
            End If

            Me.mMainDocument.MainPage.SelectElement(iElement)

            ' NoTreeSelection keeps OnElementChanged from selecting the clicked node again, while
            ' both trees and the properties are still redrawn.
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentsTree Or RDCommon.RedrawMode.ReportStructureTree Or RDCommon.RedrawMode.NoTreeSelection Or RDCommon.RedrawMode.Properties, iElement, Nothing)

            ' Cell components get their restricted menu here, other elements their full one.
            If TypeOf iElement Is RDCellComponent Then
                RDReportCommon.Controller.RDControl.SetXPContextMenu(trvwReport, CType(iElement, RDCellComponent).getContextMenuRestricted)
            Else
                RDReportCommon.Controller.RDControl.SetXPContextMenu(trvwReport, iElement.getContextMenu)
            End If

            ' The hosting form receives a new RDSelection, not the element itself.
            RaiseEvent ElementChanged(New RDSelection(iElement))

        Catch ex As Exception
            Debug.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the field catalog's context menu and tooltip from the node's tag: queries show their
    ''' own menu and tooltip, custom texts, images and charts a restricted menu, field-like
    ''' components no menu, expander images their full menu; any other node gets no standard menu
    ''' and an empty tooltip.
    ''' </summary>
    Private Sub NodeClickActionComponentsTree(ByVal iSelectedNode As TreeNodeAdv)
        Try
            If iSelectedNode Is Nothing Then Exit Sub
            If Not iSelectedNode.Tag Is Nothing _
                    AndAlso TypeOf iSelectedNode.Tag Is RDQuery Then


                RDReportCommon.Controller.RDControl.SetXPContextMenu(trvwFieldCatalog, RDReportCommon.cRDQuery(iSelectedNode.Tag).ContextMenu)
                trvwFieldCatalog.ToolTipControl.Text = RDReportCommon.cRDQuery(iSelectedNode.Tag).ToolTip

            ElseIf Not iSelectedNode.Tag Is Nothing AndAlso TypeOf iSelectedNode.Tag Is RDCellComponent Then
                Select Case RDReportCommon.cRDCellComponent(iSelectedNode.Tag).Type

                    Case RDCellComponent.eComponentType.CustomText, RDCellComponent.eComponentType.Image, RDCellComponent.eComponentType.BWChart

                        RDReportCommon.Controller.RDControl.SetXPContextMenu(trvwFieldCatalog, RDReportCommon.cRDCellComponent(iSelectedNode.Tag).getContextMenuRestricted)
                        trvwFieldCatalog.ToolTipControl.Text = RDReportCommon.cRDCellComponent(iSelectedNode.Tag).DisplayString

                    Case RDCellComponent.eComponentType.BWField, RDCellComponent.eComponentType.TextElement, _
                         RDCellComponent.eComponentType.FilterElement, RDCellComponent.eComponentType.VariableElement, _
                         RDCellComponent.eComponentType.ReportField
                        trvwFieldCatalog.ContextMenu = Nothing
                        trvwFieldCatalog.ToolTipControl.Text = RDReportCommon.cRDCellComponent(iSelectedNode.Tag).DisplayString

                    Case RDCellComponent.eComponentType.ExpanderImage
                        RDReportCommon.Controller.RDControl.SetXPContextMenu(trvwFieldCatalog, RDReportCommon.cRDCellComponent(iSelectedNode.Tag).getContextMenu)
                        trvwFieldCatalog.ToolTipControl.Text = RDReportCommon.cRDCellComponent(iSelectedNode.Tag).DisplayString

                    Case Else
                        Debug.Fail("else")

                End Select

            Else
                'These two lines are necessary else all objects are clickable
                trvwFieldCatalog.ContextMenu = Nothing
                trvwFieldCatalog.ToolTipControl.Text = ""
            End If
        Catch ex As Exception
            Debug.Exception(ex)
        End Try
    End Sub
#End Region

#Region "Public Functions"

#Region "Updating"



    Private Sub CheckGridIntegrity()
        'makes no sense to be present in RELEASE VERSION
    End Sub

#Region "Formats"
    ''' <summary>
    ''' Moves every style onto the newly selected theme. SwitchTheme maps from the old semantic
    ''' style to the new one, so the previous theme must be passed in. Head styles follow
    ''' sbxHeaderRow, detail styles Input and foot styles sbxFooterRow, the semantic styles
    ''' RDController.initStyles builds the defaults from; cell and text defaults of one area share
    ''' the same pair.
    ''' </summary>
    Private Sub ApplyTheme(ByVal iOldTheme As BExTheme)
        Dim myOldHeadSemCellStyle As BExSemanticStyle = iOldTheme.Styles(BExTheme.BExStyle.sbxHeaderRow)
        Dim myNewHeadSemCellStyle As BExSemanticStyle = RDReportCommon.userSelectedTheme.Styles(BExTheme.BExStyle.sbxHeaderRow)

        Dim myOldDetailSemCellStyle As BExSemanticStyle = iOldTheme.Styles(BExTheme.BExStyle.Input)
        Dim myNewDetailSemCellStyle As BExSemanticStyle = RDReportCommon.userSelectedTheme.Styles(BExTheme.BExStyle.Input)

        Dim myOldFootSemCellStyle As BExSemanticStyle = iOldTheme.Styles(BExTheme.BExStyle.sbxFooterRow)
        Dim myNewFootSemCellStyle As BExSemanticStyle = RDReportCommon.userSelectedTheme.Styles(BExTheme.BExStyle.sbxFooterRow)

        RDReportCommon.DefaultHeadCellStyle.SwitchTheme(myOldHeadSemCellStyle, myNewHeadSemCellStyle)
        RDReportCommon.DefaultDetailCellStyle.SwitchTheme(myOldDetailSemCellStyle, myNewDetailSemCellStyle)
        RDReportCommon.DefaultFootCellStyle.SwitchTheme(myOldFootSemCellStyle, myNewFootSemCellStyle)

        RDReportCommon.DefaultHeadTextStyle.SwitchTheme(myOldHeadSemCellStyle, myNewHeadSemCellStyle)
        RDReportCommon.DefaultDetailTextStyle.SwitchTheme(myOldDetailSemCellStyle, myNewDetailSemCellStyle)
        RDReportCommon.DefaultFootTextStyle.SwitchTheme(myOldFootSemCellStyle, myNewFootSemCellStyle)

        ' Non-default formats are tied to an area through the guid of the default style they
        ' reference and switched with that area's old and new semantic styles; default formats are
        ' skipped, as the six defaults were switched above.
        For Each lFormat As IRD_Format In RDReportCommon.RDFormats.Values
            If Not lFormat.isDefaultFormat Then
                If lFormat.DefaultStyle = RDReportCommon.DefaultHeadCellStyle.Guid Then
                    'assuming they all now have the guid of the first created format
                    lFormat.SwitchTheme(myOldHeadSemCellStyle, myNewHeadSemCellStyle)
                ElseIf lFormat.DefaultStyle = RDReportCommon.DefaultDetailCellStyle.Guid Then
                    lFormat.SwitchTheme(myOldDetailSemCellStyle, myNewDetailSemCellStyle)

                ElseIf lFormat.DefaultStyle = RDReportCommon.DefaultFootCellStyle.Guid Then
                    lFormat.SwitchTheme(myOldFootSemCellStyle, myNewFootSemCellStyle)

                ElseIf lFormat.DefaultStyle = RDReportCommon.DefaultHeadTextStyle.Guid Then
                    lFormat.SwitchTheme(myOldHeadSemCellStyle, myNewHeadSemCellStyle)

                ElseIf lFormat.DefaultStyle = RDReportCommon.DefaultDetailTextStyle.Guid Then
                    lFormat.SwitchTheme(myOldDetailSemCellStyle, myNewDetailSemCellStyle)

                ElseIf lFormat.DefaultStyle = RDReportCommon.DefaultFootTextStyle.Guid Then
                    lFormat.SwitchTheme(myOldFootSemCellStyle, myNewFootSemCellStyle)

                ElseIf lFormat.DefaultStyle = String.Empty Then
                    Debug.Fail("DefaultStyle is Empty")
                Else
                    Debug.Fail("DefaultStyle not Recognized")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Called from the formats thread: the delegate runs on the control's thread through Invoke,
    ''' then a full garbage collection is forced on the calling thread, logged before and after.
    ''' </summary>
    Public Sub UpdateFormatsThreaded(ByVal lDeleg As RDThreadController.DelegUpdateFormats)
        Me.Invoke(lDeleg)

        Log.Push(Log.Level.InfoMode, "GC Collect Start")
        System.GC.Collect()
        Log.Push(Log.Level.InfoMode, "GC Collect End")
    End Sub

    ''' <summary>
    ''' Rebuilds the default and merged format lists from the current report and redraws the
    ''' catalog. lSorthash maps a cell style's string form to the key of the first merged format
    ''' built on that style; cells without components fold into that entry. With no report only the
    ''' defaults are drawn.
    ''' </summary>
    Public Sub UpdateFormats()
        Try


            Log.Push(Log.Level.InfoMode, "Update formats start")
            ' in case someone tries to open different report.
            ' Refuse to update when user calls "File-New" twice.
            If RDReportCommon.StylesNotInitialized Then Exit Sub
            'clear cache
            Dim lSorthash As New SortedList() 'A SortedList orders the Elements by their Key
            'this SL saves the cell style as KEY and the key of the first format
            'which the cells with this style have

            Me.mHashtableForMergedFormats = New SortedList() 'stores all formats one after another
            Me.mHashtableForDefaultFormats = New SortedList()


            ' The catalog entry is built from clones of the shared default styles, and the
            ' uncloned pair is then merged in with AddFormat.
            Dim lDefaultHeadFormat As New RDFormat(RDReportCommon.DefaultHeadCellStyle.Clone(False), RDReportCommon.DefaultHeadTextStyle.Clone())
            lDefaultHeadFormat.AddFormat(New RDFormat(RDReportCommon.DefaultHeadCellStyle, RDReportCommon.DefaultHeadTextStyle))
            ' Keys are the format strings; ContainsKey keeps two defaults with the same string
            ' form from making SortedList.Add throw, and the second one is then not listed.
            If Not Me.mHashtableForDefaultFormats.ContainsKey(lDefaultHeadFormat.ToString()) Then
                Me.mHashtableForDefaultFormats.Add(lDefaultHeadFormat.ToString(), lDefaultHeadFormat)
            End If
            If Not Me.mHashtableForMergedFormats.ContainsKey(lDefaultHeadFormat.ToString()) Then
                Me.mHashtableForMergedFormats.Add(lDefaultHeadFormat.ToString(), lDefaultHeadFormat)
            End If

            ' The detail and footer blocks below repeat these steps for their own default styles.
            If Not lSorthash.ContainsKey(RDReportCommon.DefaultHeadCellStyle.ToString()) Then
                lSorthash.Add(RDReportCommon.DefaultHeadCellStyle.ToString(), lDefaultHeadFormat.ToString())
            End If


            Dim lDefaultDetailFormat As New RDFormat(RDReportCommon.DefaultDetailCellStyle.Clone(False), RDReportCommon.DefaultDetailTextStyle.Clone())
            lDefaultDetailFormat.AddFormat(New RDFormat(RDReportCommon.DefaultDetailCellStyle, RDReportCommon.DefaultDetailTextStyle))
            If Not Me.mHashtableForDefaultFormats.ContainsKey(lDefaultDetailFormat.ToString()) Then
                Me.mHashtableForDefaultFormats.Add(lDefaultDetailFormat.ToString(), lDefaultDetailFormat)
            End If
            If Not Me.mHashtableForMergedFormats.ContainsKey(lDefaultDetailFormat.ToString()) Then
                Me.mHashtableForMergedFormats.Add(lDefaultDetailFormat.ToString(), lDefaultDetailFormat)
            End If

            If Not lSorthash.ContainsKey(RDReportCommon.DefaultDetailCellStyle.ToString()) Then
                lSorthash.Add(RDReportCommon.DefaultDetailCellStyle.ToString(), lDefaultDetailFormat.ToString())
            End If

            Dim lDefaultFooterFormat As New RDFormat(RDReportCommon.DefaultFootCellStyle.Clone(False), RDReportCommon.DefaultFootTextStyle.Clone())
            lDefaultFooterFormat.AddFormat(New RDFormat(RDReportCommon.DefaultFootCellStyle, RDReportCommon.DefaultFootTextStyle))
            If Not Me.mHashtableForDefaultFormats.ContainsKey(lDefaultFooterFormat.ToString()) Then
                Me.mHashtableForDefaultFormats.Add(lDefaultFooterFormat.ToString(), lDefaultFooterFormat)
            End If
            If Not Me.mHashtableForMergedFormats.ContainsKey(lDefaultFooterFormat.ToString()) Then
                Me.mHashtableForMergedFormats.Add(lDefaultFooterFormat.ToString(), lDefaultFooterFormat)
            End If


            If Not lSorthash.ContainsKey(RDReportCommon.DefaultFootCellStyle.ToString()) Then
                lSorthash.Add(RDReportCommon.DefaultFootCellStyle.ToString(), lDefaultFooterFormat.ToString())
            End If

            RDReportCommon.SetNodeImage(New TreeNodeAdv With {.Text = RDCommon.GetTextFromBW("030", "Defaults")}, ImageKey.FormatDefault, 0, 0)

            RDReportCommon.SetNodeImage(New TreeNodeAdv With {.Text = RDCommon.GetTextFromBW("031", "Custom") & " [ " & RDCommon.GetTextFromBW("451", "Cell Styles") & " ]"}, ImageKey.FormatSpecific, 0, 0)
            RDReportCommon.SetNodeImage(New TreeNodeAdv With {.Text = RDCommon.GetTextFromBW("031", "Custom") & " [ " & RDCommon.GetTextFromBW("452", "Text Styles") & " ]"}, ImageKey.FormatSpecific, 0, 0)
            RDReportCommon.SetNodeImage(New TreeNodeAdv With {.Text = RDCommon.GetTextFromBW("031", "Custom") & " [ " & RDCommon.GetTextFromBW("yyy", "Merged Styles") & " ]"}, ImageKey.FormatSpecific, 0, 0)

            'iterate over trough each row of the report


            If getReport Is Nothing Then
                Log.Push(Log.Level.InfoMode, "Report is Empty -> Only Defaults")
                UpdateFormatGrid()
                Exit Sub
            End If
            ' Each cell adds one merged format per formattable component with a text style, or one
            ' for the cell itself when it has no components.
            For Each lRow As RDRow In Me.getReport.GetRows().Values
                'iterate over trough each cell in row

                If Not lRow Is Nothing Then
                    For Each lCell As RDCell In lRow.getCells.Values
                        'get the formats of the cell, its components and the texts
                        'textformat has to be joined with the BOXFORMAT and be treated as textformat

                        'get Cell Formats
                        Dim lFormatCell As RDFormat = lCell.ToolbarFormat(False)
                        ' lKey, the cell style's string form, is the lSorthash key linking the
                        ' cell's style to its first merged format.
                        Dim lKey As String = lFormatCell.CellStyle.ToString()
                        'clone cell format, because of setting GUIDs in ToolbarFormat
                        lFormatCell = lFormatCell.Clone(False)

                        ' Becomes 1 once this cell's Guid has been added to an already existing
                        ' merged format; later components of the same cell that hit an existing
                        ' format add only their own Guid.
                        Dim lCsCount As Integer = 0
                        'go to all TextComponents and Format Textes
                        If lCell.GetChildCollection.Count() > 0 Then
                            With lCell.GetChildCollection
                                ' The child collection is 1-based; each item must be an
                                ' RDCellComponent, anything else triggers Trace.Fail.
                                For lComponentPosition As Integer = 1 To lCell.GetChildCollection.Count

                                    Dim lComponent As Object = lCell.GetChildCollection.Item(lComponentPosition)

                                    If TypeOf lComponent Is RDCellComponent Then
                                        If CType(lComponent, RDCellComponent).CanFormat Then
                                            Dim lcpFormat As RDFormat = CType(lComponent, RDCellComponent).ToolbarFormat(False)

                                            'BUGFIX 10470 

                                            If lcpFormat.HasTextStyle AndAlso Not lcpFormat.TextStyle.ToString() Is Nothing Then
                                                ' A merged format pairs the cell's cell style with
                                                ' the component's text style; its string form
                                                ' decides whether it joins an existing entry.
                                                Dim lFormat As New RDFormat(lFormatCell.CellStyle.Clone(False), lcpFormat.TextStyle.Clone())

                                                Dim lFormatSt As String = lFormat.ToString

                                                ' A new combination records the cell and component
                                                ' Guids and allows text style editing; if the cell
                                                ' style has no entry in lSorthash yet, this one
                                                ' becomes its first.
                                                If Not Me.mHashtableForMergedFormats.ContainsKey(lFormatSt) Then

                                                    'Add Text of 1s cell
                                                    lFormat.AddElementGuid(lCell.Guid)
                                                    'Add Text of Cell Component
                                                    lFormat.AddElementGuid(CType(lComponent, RDCellComponent).Guid)

                                                    ' Set any formatted cell component to TRUE
                                                    lFormat.CanEditTextStyle = True

                                                    Me.mHashtableForMergedFormats.Add(lFormatSt, lFormat)

                                                    ' to remember first merged format
                                                    If Not lSorthash.ContainsKey(lKey) Then
                                                        lSorthash.Add(lKey, lFormatSt)
                                                    End If
                                                Else
                                                    ' An existing combination with a text style has the
                                                    ' pair merged in and the component Guid added; the
                                                    ' cell Guid is added only once per cell through
                                                    ' lCsCount.
                                                    If CType(Me.mHashtableForMergedFormats(lFormatSt), RDFormat).HasTextStyle Then
                                                        Dim lExistingFormat As RDFormat = CType(Me.mHashtableForMergedFormats(lFormatSt), RDFormat)
                                                        lExistingFormat.AddFormat(New RDFormat(lFormatCell.CellStyle, lcpFormat.TextStyle))
                                                        If lCsCount = 0 Then
                                                            lExistingFormat.AddElementGuid(lCell.Guid)
                                                            lCsCount = lCsCount + 1
                                                        End If
                                                        ' Set any formatted cell component to TRUE
                                                        lExistingFormat.CanEditTextStyle = True
                                                        lExistingFormat.AddElementGuid(CType(lComponent, RDCellComponent).Guid)
                                                        Me.mHashtableForMergedFormats(lFormatSt) = lExistingFormat
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        Trace.Fail("not an option")
                                    End If

                                Next
                            End With
                        Else
                            'We want the TextContent of the cell 
                            Dim lFormat As RDFormat = New RDFormat(lFormatCell.CellStyle.Clone(False), lCell.VisibleFormat.TextStyle.Clone())
                            Dim lFormatSt As String = lFormat.ToString

                            ' A component-less cell whose cell style already has an entry is
                            ' folded into that first entry: only its cell style is merged, without
                            ' text style, and its Guid added. Otherwise it opens a new entry with
                            ' the cell's visible text style, marked as not text-editable, and
                            ' becomes the first entry for its cell style.
                            If lSorthash.ContainsKey((lKey)) Then
                                Dim lExFormat As RDFormat = CType(Me.mHashtableForMergedFormats(lSorthash(lKey)), RDFormat)
                                ' merge default text style to already joined with cell styles
                                lExFormat.AddFormat(New RDFormat(lFormatCell.CellStyle, Nothing))
                                lExFormat.AddElementGuid(lCell.Guid)
                                ' insert format in hashtable
                                Me.mHashtableForMergedFormats(lSorthash(lKey)) = lExFormat
                            Else
                                lFormat.CanEditTextStyle = False
                                lFormat.AddElementGuid(lCell.Guid)

                                Me.mHashtableForMergedFormats.Add(lFormatSt, lFormat)
                                lSorthash.Add(lKey, lFormatSt)
                            End If

                        End If
                    Next

                Else

                    Debug.Fail("Row is, but nothing?")
                End If
            Next

            ' At unit test trace level the merged list is logged as key ## format string pairs, in
            ' the SortedList's key order.
            If Log.TraceLevel = Log.Level.UnitTestMode Then
                Log.Push(Log.Level.UnitTestMode, "### Formats List Start ###")
                Dim myEnum As System.Collections.IDictionaryEnumerator = mHashtableForMergedFormats.GetEnumerator()
                While myEnum.MoveNext()
                    Dim myEntr As System.Collections.DictionaryEntry = myEnum.Current

                    Log.Push(Log.Level.InfoMode, myEntr.Key.ToString & " ## " & CType(myEntr.Value, RDFormat).ToString)

                End While
                Log.Push(Log.Level.UnitTestMode, "### Formats List End ###")
            End If

            Log.Push(Log.Level.InfoMode, "Formats grid start")
            UpdateFormatGrid()

            Log.Push(Log.Level.InfoMode, "Update formats end + GC Start")

        Catch ex As Exception
            Debug.Exception(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Lays out the format catalog grid from the two lists: row 1 is the Defaults header, followed
    ''' by the defaults when expanded, then the Specific header and, when expanded, every merged
    ''' format that is not a default. Each header has a push button in column 2 whose Tag names its
    ''' group, and formats are shown as controls in column 4. Nothing happens while SuppressEvents
    ''' is set.
    ''' </summary>
    Private Sub UpdateFormatGrid()

        ' This prevents endless calling of this function!
        If Not RDCommon.SuppressEvents Then

            Dim myRow As Integer = 1
            Dim myDefaultExpand As String
            Dim myBorderMargins As Integer = 3
            Dim myRowHeigth As Integer = 32

            Try
                Me.sgrdFormat.SuspendLayout()
                Me.sgrdFormat.BeginUpdate()
                ' Clear the grid first
                Me.sgrdFormat.Data.Clear()
                Me.sgrdFormat.CoveredRanges.Clear()
                Me.sgrdFormat.Model.Options.DefaultGridBorderStyle = GridBorderStyle.None

                ' Set the general grid settings
                Me.sgrdFormat.ColCount = 4
                ' Example: 3 defaults and 2 other merged formats give 5 merged entries and 7 rows:
                ' Defaults header, 3 defaults, Specific header and 2 formats when both groups are
                ' expanded.
                Me.sgrdFormat.RowCount = Me.mHashtableForMergedFormats.Count + 2 ' Headerline + default cat + spec cat
                Dim lMaxRowExtend As Integer = Me.sgrdFormat.RowCount

                ' empty formats are not allowed
                ' standard formats are contained in non standard formats
                ' non standard formats are merged formats which are different from standard formats


                'header Default
                Me.sgrdFormat.SetRowHeight(1, 1, 18)
                ' The heights count on three default rows: expanded, rows 2 to 4 hold formats and
                ' row 5 is the Specific header; collapsed, row 2 is that header. Header rows are
                ' 18 high and format rows 32.
                If Me.pFormatDefaultsExpand Then
                    ' So show the symbolized formats
                    Me.sgrdFormat.SetRowHeight(2, 4, myRowHeigth)
                    Me.sgrdFormat.SetRowHeight(5, 5, 18)
                    Me.sgrdFormat.SetRowHeight(6, lMaxRowExtend, myRowHeigth)
                Else
                    Me.sgrdFormat.SetRowHeight(2, 2, 18)
                    Me.sgrdFormat.SetRowHeight(3, lMaxRowExtend, myRowHeigth)
                End If
                ' Columns 1 to 3 are 2, 18 and 7 wide and column 4 takes the rest: 173 for a
                ' 200-wide grid. RenderFormatInGrid sizes each preview, and builds its cache key,
                ' from this width.
                Me.sgrdFormat.ColWidths(1) = 2
                Me.sgrdFormat.ColWidths(2) = 18
                Me.sgrdFormat.ColWidths(3) = 7
                Me.sgrdFormat.ColWidths(4) = Me.sgrdFormat.GridBounds.Width - (Me.sgrdFormat.ColWidths(1) + Me.sgrdFormat.ColWidths(2) + Me.sgrdFormat.ColWidths(3))

                ' List the formats
                Me.sgrdFormat.Item(myRow, 1).CellType = "Static"
                Me.sgrdFormat.Item(myRow, 1).Enabled = False

                Me.sgrdFormat.Item(myRow, 2).CellType = "PushButton"
                ' second col margins lesser than all others
                Dim myBorderMarginsSecondCol As GridMarginsInfo
                myBorderMarginsSecondCol = Me.sgrdFormat.Item(myRow, 2).BorderMargins
                myBorderMarginsSecondCol.Top = myBorderMargins
                myBorderMarginsSecondCol.Bottom = myBorderMargins
                myBorderMarginsSecondCol.Right = myBorderMargins
                myBorderMarginsSecondCol.Left = myBorderMargins

                If Me.pFormatDefaultsExpand Then
                    ' So show the symbolized formats
                    myDefaultExpand = "-"
                Else
                    myDefaultExpand = "+"
                End If
                ' The button shows - while its group is expanded and + while collapsed, in a
                ' 6-point Symbol font.
                Me.sgrdFormat.Item(myRow, 2).Description = myDefaultExpand

                Me.sgrdFormat.Item(myRow, 2).Font.Facename = "Symbol"
                Me.sgrdFormat.Item(myRow, 2).Font.Size = 6
                ' sgrdFormat_CellButtonClicked recognises the group by this Tag.
                Me.sgrdFormat.Item(myRow, 2).Tag = "Default"

                Me.sgrdFormat.Item(myRow, 3).CellType = "Static"
                Me.sgrdFormat.Item(myRow, 3).Text = RDCommon.GetTextFromBW("030", "Defaults")
                Me.sgrdFormat.Item(myRow, 3).Font.Bold = True
                ' The caption spans columns 3 and 4 through a covered range.
                Me.sgrdFormat.CoveredRanges.Add(GridRangeInfo.Cells(myRow, 3, myRow, 4)) 'combined cols
                Me.sgrdFormat.Item(myRow, 3).Enabled = False

                ' ************************************************************************
                ' RenderFormatsInMyDefaultiew
                ' ************************************************************************

                If Me.pFormatDefaultsExpand Then
                    ' List the default formats
                    For Each lDefaultFormat As RDFormat In Me.mHashtableForDefaultFormats.Values
                        ' myRow is advanced before each format, so the first default lands in row
                        ' 2.
                        myRow = myRow + 1
                        ' A failure on one row is logged and the next row is still filled.
                        Try
                            Debug.Assert(Me.sgrdFormat.Item(myRow, 1) IsNot Nothing, "index out of rnage?!")
                            Me.sgrdFormat.Item(myRow, 1).CellType = "Static"
                            Me.sgrdFormat.Item(myRow, 1).Enabled = False

                            Me.sgrdFormat.Item(myRow, 2).CellType = "Static"
                            Me.sgrdFormat.Item(myRow, 2).Enabled = False

                            Me.sgrdFormat.Item(myRow, 3).CellType = "Static"
                            Me.sgrdFormat.Item(myRow, 3).Enabled = False

                            ' The format object sits in the Tag of column 4; sgrdFormat_MouseDown
                            ' and MouseMove read it from there for menus and drags.
                            Me.sgrdFormat.Item(myRow, 4).Tag = lDefaultFormat
                            RenderFormatInGrid(lDefaultFormat, myRow, 4)
                        Catch ex As Exception
                            Debug.Exception(ex)
                        End Try
                    Next
                End If

                ' Specific category
                myRow = myRow + 1

                Me.sgrdFormat.Item(myRow, 1).CellType = "Static"
                Me.sgrdFormat.Item(myRow, 1).Enabled = False

                Me.sgrdFormat.Item(myRow, 2).CellType = "PushButton"
                ' second col margins lesser than all others
                Dim BorderMarginsSecondCol As GridMarginsInfo
                BorderMarginsSecondCol = Me.sgrdFormat.Item(myRow, 2).BorderMargins
                BorderMarginsSecondCol.Top = myBorderMargins
                BorderMarginsSecondCol.Bottom = myBorderMargins
                BorderMarginsSecondCol.Right = myBorderMargins
                BorderMarginsSecondCol.Left = myBorderMargins

                If Me.pFormatSpecificExpand Then
                    ' So show the symbolized formats
                    myDefaultExpand = "-"
                Else
                    myDefaultExpand = "+"
                End If
                Me.sgrdFormat.Item(myRow, 2).Description = myDefaultExpand

                Me.sgrdFormat.Item(myRow, 2).Font.Facename = "Symbol"
                Me.sgrdFormat.Item(myRow, 2).Font.Size = 6
                Me.sgrdFormat.Item(myRow, 2).Tag = "Specific"

                Me.sgrdFormat.Item(myRow, 3).CellType = "Static"
                Me.sgrdFormat.Item(myRow, 3).Text = RDCommon.GetTextFromBW("080", "Specific")
                Me.sgrdFormat.Item(myRow, 3).Font.Bold = True
                Me.sgrdFormat.CoveredRanges.Add(GridRangeInfo.Cells(myRow, 3, myRow, 4)) 'combined cols
                Me.sgrdFormat.Item(myRow, 3).Enabled = False

                ' ************************************************************************
                ' RenderFormatsInMySpecificView
                ' ************************************************************************

                ' Specific category
                ' List the formats
                If Me.pFormatSpecificExpand Then
                    For Each lFormats As RDFormat In Me.mHashtableForMergedFormats.Values

                        ' ContainsValue skips the defaults, which are in the merged list as well.
                        If Not Me.mHashtableForDefaultFormats.ContainsValue(lFormats) Then
                            myRow = myRow + 1

                            Try
                                Me.sgrdFormat.Item(myRow, 1).CellType = "Static"
                                Me.sgrdFormat.Item(myRow, 1).Enabled = False

                                Me.sgrdFormat.Item(myRow, 2).CellType = "Static"
                                Me.sgrdFormat.Item(myRow, 2).Enabled = False

                                Me.sgrdFormat.Item(myRow, 3).CellType = "Static"
                                Me.sgrdFormat.Item(myRow, 3).Enabled = False


                                Me.sgrdFormat.Item(myRow, 4).Tag = lFormats
                                RenderFormatInGrid(lFormats, myRow, 4)
                            Catch ex As Exception
                                Debug.Exception(ex)
                            End Try
                        End If
                    Next
                End If


            Catch ex As Exception
                ' No error is reported while the control is disposing; in unit test mode the first
                ' caught error is only counted.
                If Controller.RDControl.Disposing Then Exit Sub
                If Not Trace.UnitTestsMode Then
                    Trace.Exception(ex)
                Else
                    If Me.mNumberOfExceptionsInUnitTestMode >= 1 Then
                        Trace.Exception(ex)
                    End If
                    Me.mNumberOfExceptionsInUnitTestMode += 1
                End If

            Finally
                ' EndUpdate and ResumeLayout run in Finally, so the grid is released after an
                ' error as well.
                Me.sgrdFormat.EndUpdate()
                Me.sgrdFormat.ResumeLayout()
            End Try

        End If 'not suppress events
    End Sub


    ''' <summary>
    ''' Puts a preview control for a format into a grid cell. Previews are kept in the shared
    ''' pCatalogCellCache under the format string plus the cell size, such as &lt;format&gt;#173x32,
    ''' so all RDControl instances reuse them; a hit only updates size and format, a miss builds and
    ''' renders a new RDFormatCatalogCell. In both cases the format gets a throwaway RDCell owner,
    ''' removed from the element registry, and is marked temporary.
    ''' </summary>
    Private Sub RenderFormatInGrid(ByVal iFormat As RDFormat, ByVal iRow As Integer, ByVal iCol As Integer)

        Try

            Dim mCatalogCell As RDFormatCatalogCell
            Dim myWidth As Integer = Me.sgrdFormat.ColWidths(iCol)
            Dim myHeight As Integer = Me.sgrdFormat.RowHeights(iRow)

            Dim key As String = iFormat.ToString() & "#" & myWidth & "x" & myHeight
            If pCatalogCellCache.ContainsKey(key) Then
                mCatalogCell = pCatalogCellCache.Item(key)
                mCatalogCell.Width = myWidth
                mCatalogCell.Height = myHeight
                Dim pCell As New RDCell()
                RDReportCommon.Elements_Remove(CType(pCell, RDbElement).Guid)

                iFormat.IsTemporary = True
                pCell.OwnFormat = iFormat
                iFormat.OwnerElement = pCell
                iFormat.OwnerElementCreatedManually = True
                ' Since the cell is a copy of the cell within the cache set the passed format to the cell.
                mCatalogCell.Format = iFormat
            Else

                'create formatcatalogCell
                ' We need a fake cell
                Dim pCell As New RDCell()
                RDReportCommon.Elements_Remove(CType(pCell, RDbElement).Guid)

                iFormat.IsTemporary = True
                pCell.OwnFormat = iFormat
                iFormat.OwnerElement = pCell
                iFormat.OwnerElementCreatedManually = True

                mCatalogCell = New RDFormatCatalogCell()

                'Set the cell properties
                mCatalogCell.DisplayString = ""
                mCatalogCell.DragAndDropEnabled = True
                mCatalogCell.Format = iFormat
                mCatalogCell.HighlightBreakLine = False
                mCatalogCell.HighlightOnMouseOver = True
                mCatalogCell.ShowFormatTypeArea = False
                mCatalogCell.ShowToolTip = True
                mCatalogCell.Name = "pnlPreview"
                mCatalogCell.Size = New System.Drawing.Size(myWidth, myHeight)
                ' Text style editing in the preview follows CanEditTextStyle as UpdateFormats
                ' decided it.
                mCatalogCell.TextFormatAllowed = iFormat.CanEditTextStyle
                mCatalogCell.RestrictBordersAndPadding = True
                mCatalogCell.RenderContent()
                mCatalogCell.setContextMenu(True)
                pCatalogCellCache.Add(key, mCatalogCell)
            End If

            ' Past 3000 entries the whole cache is emptied; the preview taken above is still
            ' placed in the grid below.
            If pCatalogCellCache.Count > 3000 Then
                Debug.Fail("Clearing Format Catalog Cache")
                pCatalogCellCache.Clear()
            End If

            ' Set the cell Control
            Me.sgrdFormat.Item(iRow, iCol).Control = mCatalogCell
            ' Column 4 then shows the preview control instead of text.
            Me.sgrdFormat.Item(iRow, iCol).CellType = "Control"
        Catch ex As Exception
            Debug.Exception(ex)
        End Try

    End Sub


#End Region

#Region "Properties"
    ''' <summary>
    ''' Thread entry for property updates; the delegate runs on the control's thread through Invoke.
    ''' </summary>
    Public Sub UpdatePropertiesThreaded(ByVal lDeleg As RDThreadController.DelegUpdateProperties)
        Me.Invoke(lDeleg)
    End Sub

    ''' <summary>
    ''' Fills the property container for the current selection and updates the status bar. A range
    ''' clears the container, a nested RDSelection element leaves it as it is and only updates the
    ''' status bar, any other element is loaded into it. On failure the container is cleared as a
    ''' fallback, and with no selection it is cleared as well.
    ''' </summary>
    Private Sub UpdateProperties()

        ' Thread requests can arrive after disposal.
        If Me.IsDisposed Then Exit Sub
        If Me.mDoNotRenderProperties Then Exit Sub

        Log.Push(Log.Level.InfoMode, "Update Properties")

        If Not Me.mMainDocument.CurrentSelection Is Nothing Then

            'if you update a controller, call SuspendLayout() so nothing is drawn,
            ' then initialize the property container,
            ' then Refresh() to draw
            Me.RdPropertyContainer.SuspendLayout()

            Try


                If Not TypeOf Me.mMainDocument.CurrentSelection.RDElement Is RDRange Then
                    If Not TypeOf Me.mMainDocument.CurrentSelection.RDElement Is RDSelection Then

                        Me.RdPropertyContainer.Initialize(Me.mMainDocument.CurrentSelection.RDElement)

                        RaiseEvent StatusBarUpdateElement(Me.mMainDocument.CurrentSelection.RDElement)


                    Else
                        RaiseEvent StatusBarUpdateElement(Me.mMainDocument.CurrentSelection.RDElement)

                    End If
                Else
                    Me.RdPropertyContainer.Initialize(Nothing)

                    RaiseEvent StatusBarUpdateElement(Me.mMainDocument.CurrentSelection.RDElement)

                End If
            Catch ex As Exception

                Debug.Exception(ex, "Update Failed -> Proceed Clear")
                Try
                    ' Last try, clear and go. No content is better than corrupt content
                    Me.RdPropertyContainer.Initialize(Nothing)
                    RaiseEvent StatusBarUpdateElement(Nothing)
                Catch ex2 As Exception
                    Debug.Exception(ex2, "Clear Failed (2).")
                End Try
            End Try

        Else
            ' to initialize the property container for empty selection
            Try
                Me.RdPropertyContainer.Initialize(Nothing)
                RaiseEvent StatusBarUpdateElement(Nothing)
            Catch ex As Exception
                Debug.Exception(ex, "Clear Failed (1).")
            End Try

        End If

        ' Layout resumes and the container repaints on every path, the cleared ones included.
        Me.RdPropertyContainer.ResumeLayout()
        Me.RdPropertyContainer.Refresh()

    End Sub

#End Region

#Region "Update Trees"
    Private Sub UpdateTrees()
        UpdateComponentsTree()
    End Sub
    ''' <summary>
    ''' Rebuilds the field catalog: the category nodes stay, their children are rebuilt from each
    ''' query and from the common components, custom fields are sorted by text, and the node
    ''' selected before is selected again.
    ''' </summary>
    Private Sub UpdateComponentsTree()
        Try

            Me.trvwFieldCatalog.BeginUpdate()

            ' Kept to restore the selection once the children have been rebuilt.
            Dim lSelectedNode As TreeNodeAdv = trvwFieldCatalog.SelectedNode
            'OSS Note 0000001027:
            FieldCatalogInit()

            Dim lCustom, lTextElements, lFilterElements, lVariableElements As TreeNodeAdv
            ' QueryCollection is 1-based; each query adds one subnode to each of the query field,
            ' text element, filter and variable categories.
            For I As Integer = 1 To RDReportCommon.QueryCollection.Count
                Dim lQuery1 As RDQuery = CType(RDReportCommon.QueryCollection(I), RDQuery)
                lCustom = lQuery1.TreeNodeForBWFields
                mQueryFields.Nodes.Add(lCustom)
                lTextElements = lQuery1.TreeNodeForTextFields
                mTextElements.Nodes.Add(lTextElements)
                lFilterElements = lQuery1.TreeNodeForFilterElements
                mFilterElements.Nodes.Add(lFilterElements)
                lVariableElements = lQuery1.TreeNodeForVariableElements
                mVariableElements.Nodes.Add(lVariableElements)
            Next
            Dim lCurrentNode As TreeNodeAdv

            'CUSTOM COMMON COMPONENTS
            For Each lComponent As RDCellComponent In RDReportCommon.CommonComponents.Values

                ' clone is used to avoid that the single node is moved from one treeview to the other by failure
                lCurrentNode = lComponent.GetTreenode.Clone()
                RDReportCommon.SetNodeImage(lCurrentNode, -1, 0, 0)

                ' Only images, charts, expander images and custom texts go under Custom Fields; a
                ' text element is logged as a warning and not shown.
                Select Case lComponent.Type

                    Case RDCellComponent.eComponentType.Image, RDCellComponent.eComponentType.BWChart, _
                    RDCellComponent.eComponentType.ExpanderImage, RDCellComponent.eComponentType.CustomText

                        mCustomFields.Nodes.Add(lCurrentNode)

                    Case RDCellComponent.eComponentType.TextElement

                        Log.Push(Log.Level.WarningMode, "Text Element in CustomComponents")

                    Case Else
                        Debug.Fail("Case Else")
                End Select


            Next

            ' Sorting is set on the category node and applied once, after all nodes are in.
            mCustomFields.SortOrder = System.Windows.Forms.SortOrder.Ascending
            mCustomFields.SortType = Syncfusion.Windows.Forms.Tools.TreeNodeAdvSortType.Text

            mCustomFields.Nodes.Sort()

            'Restore the selection
            Try
                ' The old node may no longer be part of the rebuilt tree; a failure to select it
                ' is ignored.
                Me.trvwFieldCatalog.SelectedNode = lSelectedNode
            Catch ex As Exception
            End Try

        Catch ex As Exception
            Debug.Exception(ex)
        Finally
            Me.trvwFieldCatalog.EndUpdate()
        End Try

    End Sub

    ''' <summary>
    ''' Category nodes of the field catalog, created once by FieldCatalogInit and reused on every
    ''' rebuild.
    ''' </summary>
    Private mCustomFields As TreeNodeAdv, mQueryFields As TreeNodeAdv, mTextElements As TreeNodeAdv, mFilterElements As TreeNodeAdv, mVariableElements As TreeNodeAdv, mReportFields As TreeNodeAdv

    ''' <summary>
    ''' Creates the six category nodes and the report fields once per instance, guarded by
    ''' mInitialized, then empties five categories on every call; Report Fields is not emptied, so
    ''' its two fields remain.
    ''' </summary>
    Private Sub FieldCatalogInit()
        If Not mInitialized Then

            Me.trvwFieldCatalog.Nodes.Clear()

            mCustomFields = New TreeNodeAdv(RDCommon.GetTextFromBW("096", "Custom Fields"))
            mCustomFields.Expanded = True
            RDReportCommon.SetNodeImage(mCustomFields, ImageKey.CustomFields, 0, 0)
            trvwFieldCatalog.Nodes.Add(mCustomFields)
            mQueryFields = New TreeNodeAdv(RDCommon.GetTextFromBW("097", "Query Fields"))
            mQueryFields.Expanded = True
            RDReportCommon.SetNodeImage(mQueryFields, ImageKey.QueryFields, 0, 0)
            trvwFieldCatalog.Nodes.Add(mQueryFields)
            mTextElements = New TreeNodeAdv(RDCommon.GetTextFromBW("098", "Text Elements"))
            mTextElements.Expanded = True
            RDReportCommon.SetNodeImage(mTextElements, ImageKey.TextElement, 0, 0)
            trvwFieldCatalog.Nodes.Add(mTextElements)
            mFilterElements = New TreeNodeAdv(RDCommon.GetTextFromBW("102", "Filters"))
            mFilterElements.Expanded = True
            RDReportCommon.SetNodeImage(mFilterElements, ImageKey.Filter, 0, 0)
            trvwFieldCatalog.Nodes.Add(mFilterElements)
            mVariableElements = New TreeNodeAdv(RDCommon.GetTextFromBW("103", "Variables"))
            mVariableElements.Expanded = True
            RDReportCommon.SetNodeImage(mVariableElements, ImageKey.Variable, 0, 0)
            trvwFieldCatalog.Nodes.Add(mVariableElements)
            mReportFields = New TreeNodeAdv(RDCommon.GetTextFromBW("104", "Report Fields"))
            mReportFields.Expanded = True
            RDReportCommon.SetNodeImage(mReportFields, ImageKey.ReportField, 0, 0)
            trvwFieldCatalog.Nodes.Add(mReportFields)

            ' OSS Note 0000001027: Add the report fields (Page Number & Total Page Count)
            AddReportFields(mReportFields)

            mInitialized = True
        End If

        mCustomFields.Nodes.Clear()
        mQueryFields.Nodes.Clear()
        mTextElements.Nodes.Clear()
        mFilterElements.Nodes.Clear()
        mVariableElements.Nodes.Clear()

    End Sub

    ''' <summary>
    ''' Set by FieldCatalogInit once the category nodes exist.
    ''' </summary>
    Private mInitialized As Boolean = False

    ''' <summary>
    ''' Adds the page number and total page count fields as draggable catalog nodes.
    ''' </summary>
    Private Sub AddReportFields(ByVal iReportFieldsNode As TreeNodeAdv)
        Dim pageNoField As New RDCellComponent
        pageNoField.CreateReportField(RDCellComponent.eReportFieldType.PageNumber)
        iReportFieldsNode.Nodes.Add(pageNoField.GetTreenode)
        Dim pageCountField As New RDCellComponent
        pageCountField.CreateReportField(RDCellComponent.eReportFieldType.TotalPageCount)
        iReportFieldsNode.Nodes.Add(pageCountField.GetTreenode)
    End Sub

    ''' <summary>
    ''' Rebuilds the report structure tree: the page header block first, then dynamic blocks and
    ''' static blocks whose section Type is empty, in the order of Report.Blocks, then the page
    ''' footer block. HeaderFooter blocks are skipped in the loop, so header and footer appear only
    ''' through RDReportCommon.PageHeader and PageFooter. Does nothing without a report.
    ''' </summary>
    Sub UpdateReportModelTree()
        If mController.Report Is Nothing Then Exit Sub
        Me.trvwReport.BeginUpdate()
        Me.trvwReport.Nodes.Clear()

        ' The tree's XP menu is removed and the page's context menu built again before the nodes
        ' change.
        Me.SetXPContextMenu(trvwReport, Nothing)

        Me.MainDocument.mMainPage.CreateContextMenu()

        'Page Header Logic
        If Not RDReportCommon.PageHeader Is Nothing Then
            Me.trvwReport.Nodes.Add(CType(RDReportCommon.PageHeader.GetCorrespondingBlock.GetTreenode, TreeNodeAdv))
        End If

        For Each lBlock As RDBlock In mController.Report.Blocks.Values
            Select Case lBlock.BlockType
                Case "dynamic"
                    Me.trvwReport.Nodes.Add(lBlock.GetTreenode)
                Case "static"
                    If lBlock.StaticBlockSection.Type = "" Then
                        Me.trvwReport.Nodes.Add(lBlock.GetTreenode)
                    End If
                Case "HeaderFooter"
                    'do nothing
                Case Else
                    Debug.Fail("Case Else")
            End Select
        Next

        'Page Footer Logic
        If Not RDReportCommon.PageFooter Is Nothing Then
            Me.trvwReport.Nodes.Add(CType(RDReportCommon.PageFooter.GetCorrespondingBlock.GetTreenode, TreeNodeAdv))
        End If

        Me.trvwReport.EndUpdate()

        ' Dimensions are recalculated after EndUpdate, once the new nodes are in place.
        For Each lTreeNode As TreeNodeAdv In Me.trvwReport.Nodes
            lTreeNode.RecalculateAllDimensions()
        Next
    End Sub


#End Region

#End Region

    ''' <summary>
    ''' Selects an element's node in the report tree and attaches its context menu. Selections are
    ''' unwrapped: single and range selections recurse with their element, a non-contiguous one uses
    ''' the block of its first child. Columns and ranges are shown through their block, and Nothing
    ''' clears the tree selection and the tree's standard menu.
    ''' </summary>
    Public Sub SelectNodeInReportTree(ByVal iInputElementNotCasted As IRD_Element)
        Try
            If iInputElementNotCasted Is Nothing Then

                'reset context menu of explorer trees
                Me.trvwReport.SelectedNode = Nothing
                Me.trvwReport.ContextMenu = Nothing
                Log.Push(Log.Level.InfoMode, "Selecting Element Nothing")
                Exit Sub
            Else
                Dim iInputElement As IRD_Element = Nothing
                If TypeOf iInputElementNotCasted Is RDSelection Then
                    Dim mySelection As RDSelection = RDReportCommon.cRDSelection(iInputElementNotCasted)
                    Select Case mySelection.Type
                        Case RDSelection.myType.Singleonly
                            SelectNodeInReportTree(mySelection.RDElement)
                            Exit Sub
                        Case RDSelection.myType.Range
                            SelectNodeInReportTree(mySelection.RDElement)
                            Exit Sub
                        Case RDSelection.myType.NonContiguous
                            If Not mySelection.GetChildCollection.Item(1) Is Nothing Then
                                iInputElement = mySelection.GetChildCollection.Item(1).GetCorrespondingBlock
                            Else
                                Debug.Fail("When is nothing?")
                                SelectNodeInReportTree(Nothing)
                                Exit Sub
                            End If
                        Case Else
                            Debug.Fail("not possible")
                    End Select

                Else
                    iInputElement = iInputElementNotCasted
                End If

                If iInputElement Is Nothing Then
                    Debug.Fail("how possible?")

                    Me.SelectNodeInReportTree(Nothing)
                    Exit Sub
                End If

                If TypeOf iInputElement Is RDColumn Then
                    iInputElement = iInputElement.GetCorrespondingBlock
                Else
                    If TypeOf iInputElement Is RDRange Then
                        iInputElement = iInputElement.GetCorrespondingBlock
                    End If
                End If

                Log.Push(Log.Level.InfoMode, "Selecting Element " & RDReportCommon.cRDbElement(iInputElement).ToString)
                ' SuppressEvents is raised while the node is selected, so
                ' NodeClickActionReportTree ignores the AfterSelect this causes, and is then set
                ' back to the caller's value.
                Dim myOldSup As Boolean = RDCommon.SuppressEvents

                RDCommon.SuppressEvents = True

                Me.trvwReport.SelectedNode = iInputElement.GetTreenode

                RDReportCommon.Controller.RDControl.SetXPContextMenu(trvwReport, iInputElement.getContextMenu)
                RDCommon.SuppressEvents = myOldSup

            End If
        Catch ex As Exception
            Debug.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers a control with the docking manager and docks it on the left edge of this control,
    ''' 200 pixels wide.
    ''' </summary>
    Public Sub EnableDockingOnControl(ByVal iControl As Control)
        Me.DockingManager1.SetEnableDocking(iControl, True)
        Me.DockingManager1.DockControl(iControl, Me, Syncfusion.Windows.Forms.Tools.DockingStyle.Left, 200)
    End Sub
    ''' <summary>
    ''' Takes the control out of this control and the docking manager, hides and disposes it; ByRef
    ''' lets the caller's variable become Nothing.
    ''' </summary>
    Public Sub RemoveControl(ByRef iControl As Control)
        Me.Controls.Remove(iControl)
        Me.DockingManager1.SetEnableDocking(iControl, False)
        Me.DockingManager1.SetDockVisibility(iControl, False)
        iControl.Hide()
        iControl.Dispose()
        iControl = Nothing
    End Sub


#End Region

    ''' <summary>
    ''' A new controller rebinds the Handles mController clauses through WithEvents; the shared
    ''' RDReportCommon.Controller and the controller's RDControl link set in the constructor are not
    ''' changed here.
    ''' </summary>
    Public Property Controller() As dramevel.bi.et.ReportDesigner.RDController
        Get
            Return mController
        End Get
        Set(ByVal Value As dramevel.bi.et.ReportDesigner.RDController)
            mController = Value
        End Set
    End Property

    ''' <summary>
    ''' Both trees draw their left and state images from the same shared image list.
    ''' </summary>
    Public Sub InitTextsAndIcons()
        Me.trvwReport.LeftImageList = RDCommon.GlobalImageList
        Me.trvwReport.StateImageList = RDCommon.GlobalImageList
        Me.trvwFieldCatalog.LeftImageList = RDCommon.GlobalImageList
        Me.trvwFieldCatalog.StateImageList = RDCommon.GlobalImageList
    End Sub

    ''' <summary>
    ''' Dock captions come from GetTextFromBW text keys, each with a default text.
    ''' </summary>
    Private Sub InitDockLabels()
        Me.DockingManager1.SetDockLabel(Me.trvwReport, RDCommon.GetTextFromBW("281", "Report Structure"))
        Me.DockingManager1.SetDockLabel(Me.trvwFieldCatalog, RDCommon.GetTextFromBW("282", "Field Catalog"))
        Me.DockingManager1.SetDockLabel(Me.sgrdFormat, RDCommon.GetTextFromBW("284", "Format Catalog"))
        Me.DockingManager1.SetDockLabel(Me.RdPropertyContainer, RDCommon.GetTextFromBW("283", "Properties"))
    End Sub

    ''' <summary>
    ''' Registers this instance's UpdateFormats, UpdateProperties and OnElementChanged as the thread
    ''' controller's callbacks, each before its thread is initialised, then creates themes, styles
    ''' and the page's context menu.
    ''' </summary>
    Public Sub Init()
        RDThreadController.Instance.DelegForUpdateFormats = New RDThreadController.DelegUpdateFormats(AddressOf UpdateFormats)
        RDThreadController.Instance.InitFormatsThread()
        RDThreadController.Instance.DelegForUpdateProperties = New RDThreadController.DelegUpdateProperties(AddressOf UpdateProperties)
        RDThreadController.Instance.InitPropertiesThread()
        RDThreadController.Instance.DelegForOnElementChanged = New RDThreadController.DelegOnElementChanged(AddressOf OnElementChanged)
        RDThreadController.Instance.InitOnElementChangedThread()
        Controller.initThemes()
        Controller.initStyles()
        Me.mMainDocument.MainPage.CreateContextMenu()
    End Sub

    ''' <summary>
    ''' Builds the query with events suppressed, so its construction starts no redraws, and inserts
    ''' a section with it as data provider, returning the controller's result.
    ''' </summary>
    Public Function InsertDPFromBExTool(ByVal iQueryName As String, ByVal iIsQueryView As Boolean) As Boolean
        RDCommon.SuppressEvents = True
        Dim lQuery As New RDQuery(iQueryName, "", iIsQueryView)
        RDCommon.SuppressEvents = False
        If lQuery Is Nothing Then
            Return False
        Else
            Return Controller.InsertSectionWithDataProvider(lQuery)
        End If
    End Function

    ''' <summary>
    ''' After the report is created the status bar is told the vertical ruler's scale mode.
    ''' </summary>
    Public Sub startNewReport()    ' Create an empty report (Session) 
        Controller.CreateReport(Nothing, True)
        RaiseEvent StatusBarUpdateUnit(Me.mMainDocument.ctlRulerVertical.ScaleMode)
    End Sub


    Public Sub loadReport(ByVal iReportName As String)
        Controller.LoadReport(iReportName)
    End Sub

    Public Sub loadReport()
        'provides load of report from backend

        Controller.LoadReport()
    End Sub


    Public Sub loadReportFromFile(ByVal iFileName As String)
        Controller.Deserialize_Report(iFileName, iFileName)
    End Sub


    Public Sub UpdateQueryFields()
        Controller.UpdateStaticQueryFields(Nothing)
    End Sub

    ''' <summary>
    ''' Report properties are displayed before saving; online, the report goes to the backend, and
    ''' in debug mode an offline copy is written as well, online or not.
    ''' </summary>
    Public Sub SaveToBackend(ByVal iSaveAs As Boolean)
        RDReportCommon.DisplayReportProperties() 'OSS Note 0001071434
        If Not RDCommon.Offline Then
            Controller.SaveToBackend(iSaveAs)
        End If
        If RDCommon.DebugMode Then
            Controller.SaveReportOffline()
        End If
    End Sub


    Public Sub SaveToFile()
        RDReportCommon.DisplayReportProperties() 'OSS Note 0001071434
        Controller.SaveToFile()
    End Sub


    'BUG FIX 4368
    Public Sub StartTrace()
        Controller.StartTrace()
    End Sub

    Public Sub StopTrace()
        Controller.StopTrace()
    End Sub

    Public Sub RunTrace()
        Controller.RunTrace()
    End Sub

    Public Sub DeleteReport()
        Controller.DeleteReport()
    End Sub

    ''' <summary>
    ''' Asks to save and opens the report in the browser. SaveReport's answer decides: Cancel does
    ''' nothing, No is accepted only for a report saved before, Yes launches directly. The launch
    ''' parameters carry VARIABLE_SCREEN=X and a DUMMY counter.
    ''' </summary>
    Public Sub Execute()
        Dim myResult As MsgBoxResult = Controller.SaveReport


        If Not (myResult = MsgBoxResult.Cancel) Then
            If (myResult = MsgBoxResult.No) Then
                If Controller.Report.IsNew Then
                    Message.Error(RDCommon.GetTextFromBW("209", "Execute"), RDCommon.GetTextFromBW("934", "Report cannot be executed because it has not yet been saved."))
                    Exit Sub
                Else
                    Dim objectType As BExObjectType
                    objectType = BExObjectType.BiReport3

                    Dim retCode As Integer = 0
                    Dim retString As String = ""
                    Dim messages As RSWAD.BICS_PROV_T_MESSAGE = Nothing

                    BExURLServices.LaunchObjectInBrowser(objectType, Controller.Report.TechName, "VARIABLE_SCREEN=X&DUMMY=" & mSharedDummyValue, retCode, retString, messages)
                End If
            Else
                If (myResult = MsgBoxResult.Yes) Then
                    Dim objectType As BExObjectType
                    objectType = BExObjectType.BiReport3

                    Dim retCode As Integer = 0
                    Dim retString As String = ""
                    Dim messages As RSWAD.BICS_PROV_T_MESSAGE = Nothing

                    BExURLServices.LaunchObjectInBrowser(objectType, Controller.Report.TechName, "VARIABLE_SCREEN=X&DUMMY=" & mSharedDummyValue, retCode, retString, messages)
                Else
                    Debug.Fail("not possible")
                End If
            End If
            ' The counter is shared by all instances and changes after every call that got past
            ' the save question, so two launches in a row differ in DUMMY; past 100000000 it
            ' starts again at 0.
            mSharedDummyValue += 1
            If mSharedDummyValue > 100000000 Then mSharedDummyValue = 0
        End If
    End Sub
    Private Shared mSharedDummyValue As Integer = 0


    ''' <summary>
    ''' Files from disk are read from RDCommon.TempPath and failures are only logged; backend files
    ''' use the name as given and exceptions reach the caller.
    ''' </summary>
    Public Sub DeSerialize(ByVal iFilename As String, Optional ByVal iFromBackend As Boolean = False)
        If Not iFromBackend Then
            Try
                Controller.Deserialize_Report(RDCommon.TempPath & iFilename, iFilename)
            Catch ex As Exception
                Debug.Exception(ex)
            End Try
        Else
            Controller.Deserialize_Report(iFilename, iFilename)
        End If
    End Sub

    Public Sub SaveReusableElementToBackend(ByVal iElement As RDbElement)
    End Sub

    Public Sub OpenReusableElementFromBackend(ByVal iElement As RDbElement)
    End Sub


#Region "Menu Command Handlers"

#Region "Menu File - OSS Note 0001513974"

    ''' <summary>
    ''' Shows the page setup dialog with the report's design unit preselected; on OK the chosen unit
    ''' becomes both the report's design unit and the ruler unit.
    ''' </summary>
    Public Sub ShowPageSetup()
        Dim myPageSetupDialog As New RDfPageSetup
        myPageSetupDialog.InitDlg(RDReportCommon.Report.PageSetup)

        Select Case RDReportCommon.Report.DesignUnit
            Case RDReportCommon.eUnit.inch
                myPageSetupDialog.CurrentUnit = RDReportCommon.eUnit.inch
            Case RDReportCommon.eUnit.cm
                myPageSetupDialog.CurrentUnit = RDReportCommon.eUnit.cm
            Case RDReportCommon.eUnit.pixel
                myPageSetupDialog.CurrentUnit = RDReportCommon.eUnit.pixel
            Case RDReportCommon.eUnit.points
                myPageSetupDialog.CurrentUnit = RDReportCommon.eUnit.points
            Case Else
                Trace.Fail("not supported")
        End Select


        If myPageSetupDialog.ShowDialog(Me) = DialogResult.OK Then
            Dim mUnit As RDRulerControl.enumScaleMode

            Select Case myPageSetupDialog.CurrentUnit
                Case RDReportCommon.eUnit.inch
                    mUnit = RDRulerControl.enumScaleMode.Inches
                    ' Bugfix 12837 Unit changed on dialog
                    RDReportCommon.Report.DesignUnit = RDReportCommon.eUnit.inch
                Case RDReportCommon.eUnit.cm
                    mUnit = RDRulerControl.enumScaleMode.CentiMeter
                    RDReportCommon.Report.DesignUnit = RDReportCommon.eUnit.cm
                Case RDReportCommon.eUnit.pixel
                    mUnit = RDRulerControl.enumScaleMode.Pixels
                    RDReportCommon.Report.DesignUnit = RDReportCommon.eUnit.pixel
                Case RDReportCommon.eUnit.points
                    mUnit = RDRulerControl.enumScaleMode.Points
                    RDReportCommon.Report.DesignUnit = RDReportCommon.eUnit.points
                Case Else
                    Trace.Fail("not supported")
            End Select

            Me.mMainDocument.RulerUnit = mUnit
        End If

    End Sub

    ' Menu command: Edit Report Description
    Public Sub EditDescription()
        ' reset Selected Page
        RDReportCommon_ClearSelection()
        ' The selection is cleared and the property container emptied, then the property window is
        ' shown and activated in the docking manager.
        Me.RdPropertyContainer.Initialize(Nothing)

        Me.SetWindowVisibility(RDCommon.eToggleVisibility.PropertyDlg, True)
        Me.DockingManager1.ActivateControl(Me.RdPropertyContainer)

    End Sub
#End Region


#Region "Menu Edit - OSS Note 0001514012"
    ''' <summary>
    ''' Cut and Copy store the current selection in RDClipBoard, wrapping a plain element in a new
    ''' RDSelection first; the second argument marks cut mode, which Paste reads back from
    ''' RDClipBoard.IsCutMode.
    ''' </summary>
    Public Sub Cut()
        If Not (Me.mMainDocument.CurrentSelection Is Nothing) Then
            If TypeOf (Me.mMainDocument.CurrentSelection.RDElement) Is RDSelection Then
                RDClipBoard.SetClipBoardEntry(CType(Me.mMainDocument.CurrentSelection.RDElement, RDbElement), True)
            Else
                RDClipBoard.SetClipBoardEntry(New RDSelection(Me.mMainDocument.CurrentSelection.RDElement), True)
            End If
        End If
    End Sub

    Public Sub Copy()
        If Not (Me.mMainDocument.CurrentSelection Is Nothing) Then
            If TypeOf (Me.mMainDocument.CurrentSelection.RDElement) Is RDSelection Then
                RDClipBoard.SetClipBoardEntry(CType(Me.mMainDocument.CurrentSelection.RDElement, RDbElement), False)
            Else
                RDClipBoard.SetClipBoardEntry(New RDSelection(Me.mMainDocument.CurrentSelection.RDElement), False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paste and PasteContents hand the stored selection and the cut flag to the current selection;
    ''' the third argument is False for a normal paste and True for PasteContents.
    ''' </summary>
    Public Sub Paste()
        ' paste if currentselection not Nothing
        If Not (Me.mMainDocument.CurrentSelection Is Nothing) Then
            Me.mMainDocument.CurrentSelection.Paste(RDClipBoard.StoredSelection, RDClipBoard.IsCutMode, False)
        End If
    End Sub

    ' Menu command: PasteContents from GUI 
    Public Sub PasteContents()
        ' paste if currentselection not Nothing
        If Not (Me.mMainDocument.CurrentSelection Is Nothing) Then
            Me.mMainDocument.CurrentSelection.Paste(RDClipBoard.StoredSelection, RDClipBoard.IsCutMode, True)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the selected element through its parent and clears the selection; a range without a
    ''' parent has its rows or columns deleted through the selection's context menu handler, and
    ''' anything else only reports that it could not be deleted.
    ''' </summary>
    Public Sub DeleteElement()
        Dim lElement As RDbElement

        ' delete if currentselection not Nothing
        If Not (Me.mMainDocument.CurrentSelection Is Nothing) Then

            lElement = CType(Me.mMainDocument.CurrentSelection.RDElement, RDbElement)
            If Not lElement Is Nothing Then

                Dim name As String = lElement.DisplayString

                ' Delete element within its parent
                Dim lParentElement As RDbElement = lElement.Parent
                If Not lParentElement Is Nothing Then
                    lParentElement.DeleteChild(lElement)
                    Me.mMainDocument.CurrentSelection = Nothing
                    RDReportCommon.OnClearSelection()
                    RDReportCommon.OnCurrentOperationChanged(RDCommon.GetTextFromBW("656", "Element '&1' has been deleted.", name))
                Else
                    If TypeOf lElement Is RDRange Then
                        Me.MainDocument.CurrentSelection.ContextMenuDeleteSelectedRowsOrColumns_Event(lElement, Nothing)
                    Else
                        RDReportCommon.OnCurrentOperationChanged(RDCommon.GetTextFromBW("659", "Element '&1' could not be deleted.", name))
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the block of the current selection together with its query. The block is first
    ''' selected on page and tree; iAskForDelete False skips the question and only informs about the
    ''' query. The undo history is cleared, and one redraw of trees and grid follows after
    ''' SuppressEvents is back to the caller's value.
    ''' </summary>
    Public Sub DeleteSection(ByVal iAskForDelete As Boolean)
        Dim lBlock As RDBlock
        If Not (Me.mMainDocument.CurrentSelection Is Nothing) Then
            Try
                lBlock = Me.mMainDocument.CurrentSelection.GetCorrespondingBlock()
                If Not lBlock Is Nothing Then
                    Me.mMainDocument.MainPage.SelectElement(lBlock)
                    Try
                        Me.trvwReport.SelectedNode = lBlock.GetTreenode

                        RDReportCommon.Controller.RDControl.SetXPContextMenu(trvwReport, lBlock.getContextMenu)
                    Catch ex As Exception

                        Debug.Exception(ex)

                    End Try
                    Dim myQuery As RDQuery = Nothing 'Is retrieved later, MUST be initialized to Nothing for reset

                    ' delete query collection item if not used anymore
                    myQuery = lBlock.Query
                    ' Ask user everything
                    Dim myReturnValue As MsgBoxResult = MsgBoxResult.No
                    Dim myText As String = ""
                    Dim myQueryText As String = RDCommon.GetTextFromBW("605", "Do you want to delete current section?")
                    If myQuery IsNot Nothing Then
                        myText = RDCommon.GetTextFromBW("606", "The Query '&1' will be also deleted if not in use in other sections.", myQuery.QueryName)
                        myQueryText += " " + myText
                    End If
                    If iAskForDelete Then
                        myReturnValue = Message.QuestionYesNo(RDCommon.GetTextFromBW("090", "Delete Report Section"), myQueryText)
                    Else
                        ' Display only information about deleting query because this
                        ' is executed form AddDynamicBlock procedure
                        If myQuery IsNot Nothing Then
                            Message.Info("", myText)
                        End If
                        myReturnValue = MsgBoxResult.Yes
                    End If

                    If myReturnValue = MsgBoxResult.Yes Then
                        ' Suppress (useless) ElementChanged event
                        Dim oldSup As Boolean = RDCommon.SuppressEvents
                        RDCommon.SuppressEvents = True

                        ' delete block
                        mController.Report.DeleteBlock(lBlock)
                        ' the undo and redo steps on the section's elements go with it
                        RDUndoFrameWork.Clear()
                        RDReportCommon.OnUndoStackChanged()

                        If myQuery IsNot Nothing Then
                            myQuery.DeleteFromCollection()
                        End If

                        ' Reset the SuppressEvents flag
                        RDCommon.SuppressEvents = oldSup

                        Me.mMainDocument.CurrentSelection = Nothing
                        RDReportCommon.OnClearSelection()
                        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.AllTrees Or RDCommon.RedrawMode.Grid, Nothing, Nothing)
                        RDReportCommon.OnCurrentOperationChanged(RDCommon.GetTextFromBW("657", "Section has been deleted", lBlock.Name))
                    End If
                End If
            Catch ex As Exception
                Debug.Exception(ex)
            End Try
        End If
    End Sub

#End Region

#Region "Menu Insert"
    ''' <summary>
    ''' Copies cell widths from the first row of a block to every cell with the same position in
    ''' every row of every block; the block is the selection's, or the first block when nothing is
    ''' selected. Example: a template row with widths 100 and 50 sets every first cell to 100 and
    ''' every second to 50, while cells past the template's count keep their widths.
    ''' </summary>
    Public Sub AlignColumns()
        ' OSS NOTE 1585309 Block is retrieved via Report.Blocks.Item(), as Report.Blocks() takes a block type. 
        ' methods reports on multiple blocks (example dynamic datas and static texts)
        Dim lForAlignBlock As RDBlock
        If Me.mMainDocument.CurrentSelection Is Nothing Then
            ' Take now first block
            lForAlignBlock = RDReportCommon.cRDBlock(Me.mController.Report.Blocks.Item(1))
        Else
            ' Take block corresponding to selection
            lForAlignBlock = Me.mMainDocument.CurrentSelection.GetCorrespondingBlock
        End If

        ' For all cells in Head Detail and Footer
        ' set width equal to the cell of first detail row
        For Each lTemplateCell As RDCell In RDReportCommon.cRDRow(lForAlignBlock.GetRows()(1)).getCells().Values
            For Each lBlock As RDBlock In Me.mController.Report.Blocks.Values

                For Each lRow As RDRow In lBlock.GetRows.Values
                    For Each lCell As RDCell In lRow.getCells().Values
                        ' Cells are matched by PositionInCollection only, across all blocks.
                        If lCell.PositionInCollection = lTemplateCell.PositionInCollection Then
                            lCell.Width = lTemplateCell.Width
                        End If
                    Next
                Next
            Next
        Next
        ' One grid redraw follows all width changes.
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Grid, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Inserts a text field, chart or image into the selected cell, only when the selection allows
    ''' insertion and its element is an RDCell.
    ''' </summary>
    Public Sub InsertIntoCell(ByVal iComponent As RDCellComponent.eComponentType)
        If Not Me.mMainDocument.CurrentSelection Is Nothing Then
            If Me.mMainDocument.CurrentSelection.CanInsert AndAlso TypeOf (Me.mMainDocument.CurrentSelection.RDElement) Is RDCell Then

                Select Case iComponent
                    Case RDCellComponent.eComponentType.CustomText
                        RDReportCommon.cRDCell(Me.mMainDocument.CurrentSelection.RDElement).InsertTextField()
                    Case RDCellComponent.eComponentType.BWChart
                        RDReportCommon.cRDCell(Me.mMainDocument.CurrentSelection.RDElement).InsertChart()
                    Case RDCellComponent.eComponentType.Image
                        RDReportCommon.cRDCell(Me.mMainDocument.CurrentSelection.RDElement).InsertImageField()
                    Case RDCellComponent.eComponentType.ExpanderImage
                        Debug.Fail("supported?")
                    Case Else
                        Debug.Fail("Case Else")
                End Select
            End If
        End If

    End Sub

    ''' <summary>
    ''' Inserts a section of the named kind: dynamic through the controller, whose Boolean result
    ''' decides success, static, or page header or footer. The selection is cleared first, and the
    ''' status line reports only a successful insert.
    ''' </summary>
    Public Sub InsertSection(ByVal iSection As String)
        Me.mMainDocument.CurrentSelection = Nothing
        Dim lInserted As Boolean = False

        Select Case iSection
            Case "dynamic"
                lInserted = Controller.InsertSectionWithDataProvider(Nothing)
            Case "static"
                Controller.Report.InsertStaticBlock(Nothing, Nothing)
                lInserted = True
            Case "PageHeader"
                Controller.Report.InsertHeaderFooter(RDCommon.eHeaderFooterType.PageHeader)
                lInserted = True
            Case "PageFooter"
                Controller.Report.InsertHeaderFooter(RDCommon.eHeaderFooterType.PageFooter)
                lInserted = True
            Case Else
                Debug.Fail("Case Else")
        End Select

        If lInserted Then
            RDReportCommon.OnCurrentOperationChanged(RDCommon.GetTextFromBW("658", "New section has been inserted"))
        End If
    End Sub

    ''' <summary>
    ''' Adds a data provider without a section; the status line changes only when a query came back.
    ''' </summary>
    Public Function InsertDataProviderForChart() As RDQuery
        Dim lQuery As RDQuery = Controller.InsertDataProviderWithoutSection(Nothing)
        If lQuery IsNot Nothing Then
            RDReportCommon.OnCurrentOperationChanged(RDCommon.GetTextFromBW("935", "New Data Provider has been inserted"))
        End If
        Return lQuery
    End Function

    ''' <summary>
    ''' Adds hierarchy levels or hierarchy node types to the section found for the current
    ''' selection, and does nothing when there is none.
    ''' </summary>
    Public Sub InsertHierRowpatterns(ByVal iCreateHierarchyLevels As Boolean)
        Dim lSectionToInsertRulesTo As RDSection = GetRuleSection() 'try and find a block to insert 

        Try
            If Not lSectionToInsertRulesTo Is Nothing Then
                If iCreateHierarchyLevels Then
                    lSectionToInsertRulesTo.ContextMenuAddHierLevels(Nothing, Nothing)
                Else
                    lSectionToInsertRulesTo.ContextMenuAddHierNodeTypes(Nothing, Nothing)
                End If
            End If
        Catch ex As Exception
            Debug.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks up from the selected element to its RDSection: a section itself, the parent of a row
    ''' pattern, the grandparent of a row, or the parent of the row pattern of a cell or of a
    ''' component's cell. Non-single selections use their first child; other element types and any
    ''' failure give Nothing.
    ''' </summary>
    Private Function GetRuleSection() As RDSection
        Dim lSectionToInsertRulesTo As RDSection = Nothing 'try and find a block to insert 

        Dim RDSelection As RDSelection = Me.mMainDocument.CurrentSelection
        If RDSelection Is Nothing Then
            Return Nothing
        End If

        Try
            Dim SelectedElement As IRD_Element
            If RDSelection.Type = dramevel.bi.et.ReportDesigner.RDSelection.myType.Singleonly Then
                SelectedElement = RDSelection.RDElement
            Else
                SelectedElement = RDSelection.GetChildCollection.Item(1)
            End If
            If TypeOf SelectedElement Is RDSection Then
                lSectionToInsertRulesTo = RDReportCommon.cRDSection(SelectedElement)
            Else
                If TypeOf SelectedElement Is RDRowpattern Then
                    lSectionToInsertRulesTo = RDReportCommon.cRDSection(SelectedElement.Parent)
                Else
                    If TypeOf SelectedElement Is RDRow Then
                        lSectionToInsertRulesTo = RDReportCommon.cRDSection(SelectedElement.Parent.Parent)
                    Else
                        If TypeOf SelectedElement Is RDCell Then
                            lSectionToInsertRulesTo = RDReportCommon.cRDSection(RDReportCommon.cRDCell(SelectedElement).GetRowPattern.Parent)
                        Else
                            If TypeOf SelectedElement Is RDCellComponent Then
                                lSectionToInsertRulesTo = RDReportCommon.cRDSection(RDReportCommon.cRDCell(SelectedElement.Parent).GetRowPattern.Parent)
                            End If
                        End If

                    End If

                End If
            End If
        Catch ex As Exception
            Debug.Exception(ex, "Insert Cond. Rowpattern / Hier. RPs")
            lSectionToInsertRulesTo = Nothing
        End Try
        Return lSectionToInsertRulesTo
    End Function

#End Region

#Region "Menu Format"

    Public Sub MergeCells()
        Try
            Dim lRDSelection As RDSelection

            lRDSelection = Me.mMainDocument.CurrentSelection
            If lRDSelection Is Nothing Then Exit Sub

            lRDSelection.MergeCells()
        Catch ex As Exception
            Trace.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unmerging runs only when the selection reports that it can be unmerged.
    ''' </summary>
    Public Sub UnMergeCells()
        Try
            Dim lRDSelection As RDSelection

            lRDSelection = Me.mMainDocument.CurrentSelection
            If lRDSelection Is Nothing Then Exit Sub

            If lRDSelection.CanUnmerge Then
                lRDSelection.UnmergeCells()
            End If
        Catch ex As Exception
            Trace.Exception(ex)
        End Try
    End Sub

#End Region
#End Region


#Region "Drawing area and scrollbars"

#Region "Events"

    ''' <summary>
    ''' Example: a scroll value of 120 with a 25-high horizontal ruler puts the page top at -95; at
    ''' value 0 the page starts right below the ruler.
    ''' </summary>
    Private Sub VertScrollbar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles VertScrollBar.Scroll
        ' OUR PAGE TOP == 0 and it can scroll to (-)A4 PageFormat (e.g. down (-) up (+))
        ' SCROLL BAR goes reversed
        Me.mMainDocument.MainPage.Top = -Me.VertScrollBar.Value + Me.mMainDocument.ctlRulerHorizontal.Height
    End Sub

    ''' <summary>
    ''' The same rule across, offset by the vertical ruler's width.
    ''' </summary>
    Private Sub HorScrollbar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles HorScrollBar.Scroll
        ' OUR PAGE LEFT == 0 and it can scroll to (-)A4 PageFormat (e.g. left (-) right (+))
        ' SCROLL BAR goes reversed
        Me.mMainDocument.MainPage.Left = -Me.HorScrollBar.Value + Me.mMainDocument.ctlRulerVertical.Width
    End Sub


    Private Sub mMainDocument_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mMainDocument.SizeChanged
        Me.ValidateScrollBars()
    End Sub
#End Region

    ''' <summary>
    ''' Sets the scroll ranges so the hidden part of the page can be scrolled into view.
    ''' DisplayScrollBars runs first, because the visible area depends on which bars are shown.
    ''' </summary>
    Private Sub ValidateScrollBars()

        DisplayScrollBars()

        Dim VisibleHeight As Integer = Me.MainDockingView.Height
        If HorScrollBar.Visible Then
            VisibleHeight = VisibleHeight - HorScrollBar.Height
        End If

        Dim VisibleWidth As Integer = Me.MainDockingView.Width
        If VertScrollBar.Visible Then
            VisibleWidth -= VertScrollBar.Width
        End If

        ' Example: a 600-wide view with a 17-wide vertical bar leaves 583; for a 1000-wide page
        ' Maximum becomes 417, LargeChange floor(417 x 600/1000) = 250 and Maximum 667. A WinForms
        ' scroll bar reaches at most Maximum - LargeChange + 1, here 418, so adding LargeChange
        ' keeps the full 417 reachable.
        If VisibleWidth < Me.mMainDocument.Width Then 'OSS Note 1409132
            Me.HorScrollBar.Maximum = Me.mMainDocument.Width - VisibleWidth 'Set Maximum 

            Dim MaxMoveFactor As Double = Me.MainDockingView.Width / Me.mMainDocument.Width ' Calculate Percentage of the Page that can be displayed
            Me.HorScrollBar.LargeChange = System.Math.Floor(Me.HorScrollBar.Maximum * MaxMoveFactor) 'Calculate pages (LargeChange) to represent the given percentage
            Me.HorScrollBar.Maximum += Me.HorScrollBar.LargeChange
        Else
            ' When the page fits, Maximum is just the visible width; the bar is hidden then and
            ' its value reset to 0.
            Me.HorScrollBar.Maximum = VisibleWidth 'maximum has to be larger than the actual maximum value(-1)
        End If

        If VisibleHeight < Me.mMainDocument.Height Then
            Me.VertScrollBar.Maximum = Me.mMainDocument.Height - VisibleHeight 'Set Maximum 

            Dim MaxMoveFactor As Double = Me.MainDockingView.Height / Me.mMainDocument.Height ' Calculate Percentage of the Page that can be displayed
            Me.VertScrollBar.LargeChange = System.Math.Floor(Me.VertScrollBar.Maximum * MaxMoveFactor) 'Calculate pages (LargeChange) to represent the given percentage
            Me.VertScrollBar.Maximum += Me.VertScrollBar.LargeChange
        Else
            Me.VertScrollBar.Maximum = VisibleHeight
        End If

        'set bounds of corner panels
        Me.pnlTopScroll.Width = Me.MainDockingView.Width
        ' The ruler corner panels get fixed sizes: the top panel 28 high across the view, the left
        ' panel 30 wide down it.
        Me.pnlTopScroll.Height = 28
        Me.pnlLeftScroll.Height = Me.MainDockingView.Height
        Me.pnlLeftScroll.Width = 30


    End Sub

    ''' <summary>
    ''' Shows a scroll bar only when the page is larger than the view in that direction; a hidden
    ''' bar is reset to 0 and the page moved back with it. Each bar's length leaves room for the
    ''' corner edge panels, and the panel between both bars shows only when both are visible.
    ''' </summary>
    Public Sub DisplayScrollBars()

        If Me.MainDockingView.Width > Me.mMainDocument.Width Then
            Me.HorScrollBar.Visible = False
            Me.HorScrollBar.Value = 0
            Me.HorScrollbar_Scroll(Nothing, Nothing)

            Me.VertScrollBar.Height = Me.MainDockingView.Height - Me.pnlScrollbarEdgeTop.Height
        Else
            Me.HorScrollBar.Visible = True

            Me.VertScrollBar.Height = Me.MainDockingView.Height - Me.pnlScrollbarEdge.Height - Me.pnlScrollbarEdgeTop.Height
        End If

        If Me.MainDockingView.Height > Me.mMainDocument.Height Then
            Me.VertScrollBar.Visible = False
            Me.VertScrollBar.Value = 0
            Me.VertScrollbar_Scroll(Nothing, Nothing)

            Me.HorScrollBar.Width = Me.MainDockingView.Width - Me.pnlScrollbarEdgeLeft.Width
        Else
            Me.VertScrollBar.Visible = True

            Me.HorScrollBar.Width = Me.MainDockingView.Width - Me.pnlScrollbarEdge.Width - Me.pnlScrollbarEdgeLeft.Width
        End If

        If (Me.HorScrollBar.Visible And Me.VertScrollBar.Visible) Then
            Me.pnlScrollbarEdge.Visible = True
        Else
            Me.pnlScrollbarEdge.Visible = False
        End If
    End Sub

#End Region

#Region "Cut & Paste Activity"
    ''' <summary>
    ''' Raised through the two public methods below, so other classes can switch cut, copy and paste
    ''' in the hosting form on and off.
    ''' </summary>
    Public Event DeActivateClipboard()

    Public Event ActivateClipboard()

    Public Sub RaiseEventDeactivateCutCopyPaste()
        RaiseEvent DeActivateClipboard()
    End Sub

    Public Sub RaiseEventActivateCutCopyPaste()
        RaiseEvent ActivateClipboard()


    End Sub
#End Region

#Region "XPMenue"

    'Methods to set the PopupMenu to the control, and to get the Control's PopupMenu
    Public Sub SetXPContextMenu(ByVal lControl As Control, ByVal lMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu)
        ' Context menus here are XP popup menus kept by PopupMenusManager per control; passing
        ' Nothing detaches the menu.
        PopupMenusManager.SetXPContextMenu(lControl, lMenu)
    End Sub
    Public Function GetXPContextMenu(ByVal lControl As Control) As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
        Return PopupMenusManager.GetXPContextMenu(lControl)
    End Function
#End Region

#Region "View"
    ''' <summary>
    ''' Shows or hides one docked window, the group level display or the rulers. For rulers the
    ''' shared RDCommon.RulerVisible flag is updated too, then both ruler panels are switched and
    ''' the rulers adjusted.
    ''' </summary>
    Public Sub SetWindowVisibility(ByVal iWindow As RDCommon.eToggleVisibility, ByVal iState As Boolean)
        ' Set the visibility
        Select Case iWindow
            Case RDCommon.eToggleVisibility.ReportStructure
                Me.DockingManager1.SetDockVisibility(Me.trvwReport, iState)
            Case RDCommon.eToggleVisibility.FieldCatalog
                Me.DockingManager1.SetDockVisibility(Me.trvwFieldCatalog, iState)
            Case RDCommon.eToggleVisibility.PropertyDlg
                Me.DockingManager1.SetDockVisibility(Me.RdPropertyContainer, iState)
            Case RDCommon.eToggleVisibility.FormatCatalog
                Me.DockingManager1.SetDockVisibility(Me.sgrdFormat, iState)
            Case RDCommon.eToggleVisibility.GroupLevel
                Me.mMainDocument.ShowGroupLevel(iState)
            Case RDCommon.eToggleVisibility.Ruler
                RDCommon.RulerVisible = iState

                Me.mMainDocument.pnlHorizRuler.Visible = iState
                Me.mMainDocument.pnlVertRuler.Visible = iState

                Me.mMainDocument.AdjustRulers()

            Case Else
                Debug.Fail("Case Else")
        End Select

    End Sub

#End Region


    ''' <summary>
    ''' Loads the query designer from the directory of the running assembly and runs it for a query
    ''' name, an empty one included. The assertion popup's tool name is switched to the designer for
    ''' the run and back afterwards, also after an exception, which is only traced.
    ''' </summary>
    Private Sub StartQueryDesigner(ByVal iQueryName As String, Optional ByVal iGenUniId As String = "")
        'the querydesigner is loaded by the framework and its libraries remain in the backend
        Dim designer As IQueryDesigner
        designer = BExTools.QueryDesigner(System.IO.Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location))

        If designer Is Nothing Then
            Message.Error("", RDCommon.GetTextFromBW("602", "BEX Query Designer is not installed."))
            Exit Sub
        End If

        BExMsg.BExAssertMessagePopup.ChangeToolName("BEx Query Designer")
        Try
            designer.QueryName = iQueryName
            designer.Run()
        Catch ex As Exception
            Trace.Exception(ex, "Exception occured in Bex Query Designer")
        End Try
        BExMsg.BExAssertMessagePopup.ChangeToolName("BEx Report Designer")

    End Sub

    ''' <summary>
    ''' Opens an external tool for the report. The query is the selection's block query or else that
    ''' of the first dynamic block having one; without any, the query designer and web analyzer
    ''' start without a query. Broadcaster, favourites reference and PDF export first ask to save
    ''' via Controller.SaveReport and go on for Yes, or for No only with a report saved before.
    ''' iFlag adds the wizard start and export distribution parameters to the broadcaster launch.
    ''' </summary>
    Public Sub LaunchTool(ByVal iTool As RDCommon.eBExTool, Optional ByVal iFlag As Boolean = False)
        Dim myQuerytechname As String = ""
        Dim myQueryview As Boolean = False

        Dim retCode As Integer
        Dim retString As String = ""
        Dim messages As RSWAD.BICS_PROV_T_MESSAGE = Nothing
        Dim openSaveMessages As BExMsg.BExMessages = Nothing
        Dim exception As Exception = Nothing


        If Not Me.mMainDocument.CurrentSelection Is Nothing Then
            If Not Me.mMainDocument.CurrentSelection.GetCorrespondingBlock Is Nothing AndAlso
                Not Me.mMainDocument.CurrentSelection.GetCorrespondingBlock.Query Is Nothing Then

                myQuerytechname = Me.mMainDocument.CurrentSelection.GetCorrespondingBlock.Query.QueryName
                myQueryview = Me.mMainDocument.CurrentSelection.GetCorrespondingBlock.Query.IsQueryView
            End If
        End If


        If myQuerytechname = "" Then

            ' maybe the whole documet is in focus, so search for the first block and get the techname of the dataprovider
            With RDReportCommon.Report.getDynamicBlocks()
                If .Count > 0 Then
                    For i As Integer = 1 To .Count

                        If Not RDReportCommon.cRDBlock(.Item(i)).Query Is Nothing Then
                            myQuerytechname = RDReportCommon.cRDBlock(.Item(i)).Query.QueryName()
                            myQueryview = RDReportCommon.cRDBlock(.Item(i)).Query.IsQueryView
                            Exit For
                        End If

                    Next
                End If
            End With

        End If

        Select Case iTool

            Case RDCommon.eBExTool.QueryDesigner
                If myQuerytechname <> "" Then
                    'this starts the QD
                    If Not myQueryview Then
                        ' Query views are not opened in the query designer, which then starts
                        ' without a query.
                        StartQueryDesigner(myQuerytechname)
                    Else
                        StartQueryDesigner("")
                    End If


                Else
                    'start the QD anyway to allow the user to create a query
                    StartQueryDesigner("")
                End If

            Case RDCommon.eBExTool.WebAnalyzer
                If myQuerytechname <> "" Then
                    If Not myQueryview Then
                        ' The object type passed to the browser launch depends on whether the
                        ' source is a query view.
                        BExURLServices.LaunchObjectInBrowser(BExObjectType.Query, myQuerytechname, "", retCode, retString, messages)
                    Else
                        BExURLServices.LaunchObjectInBrowser(BExObjectType.QueryView, myQuerytechname, "", retCode, retString, messages)
                    End If
                Else
                    BExURLServices.LaunchObjectInBrowser(BExObjectType.Query, "", "", retCode, retString, messages)
                End If

            Case RDCommon.eBExTool.Broadcaster
                Dim myResult As MsgBoxResult = Controller.SaveReport
                If (Not (myResult = MsgBoxResult.Cancel)) Then
                    If (myResult = MsgBoxResult.No) Then
                        If Controller.Report.IsNew Then
                            Message.Error(RDCommon.GetTextFromBW("212", "Publish"), RDCommon.GetTextFromBW("772", "Report cannot be published because it has not yet been saved."))
                        Else
                            ' Send the Broadcaster information
                            If iFlag Then
                                BExURLServices.LaunchBroadcasterForObjectInBrowser(BExObjectType.BiReport3, Controller.Report.TechName, "START_WIZARD=X&DISTRIBUTION_TYPE=PCD_EXPORT", retCode, retString, messages, exception)
                            Else
                                BExURLServices.LaunchBroadcasterForObjectInBrowser(BExObjectType.BiReport3, Controller.Report.TechName, "", retCode, retString, messages, exception)
                            End If
                        End If
                    Else
                        If (myResult = MsgBoxResult.Yes) Then
                            ' Send the Broadcaster information
                            If iFlag Then
                                BExURLServices.LaunchBroadcasterForObjectInBrowser(BExObjectType.BiReport3, Controller.Report.TechName, "START_WIZARD=X&DISTRIBUTION_TYPE=PCD_EXPORT", retCode, retString, messages, exception)
                            Else
                                BExURLServices.LaunchBroadcasterForObjectInBrowser(BExObjectType.BiReport3, Controller.Report.TechName, "", retCode, retString, messages, exception)
                            End If
                        Else
                            Debug.Fail("not possible")
                        End If
                    End If
                End If
            Case RDCommon.eBExTool.OpenSave
                Dim myResult As MsgBoxResult = Controller.SaveReport
                If (Not (myResult = MsgBoxResult.Cancel)) Then
                    If (myResult = MsgBoxResult.No) Then
                        If Controller.Report.IsNew Then
                            Message.Error(RDCommon.GetTextFromBW("212", "Publish"), RDCommon.GetTextFromBW("772", "Report cannot be published because it has not yet been saved."))
                        Else
                            ' The open/save provider is created for this call and given the
                            ' connection's mode flag before a reference to the report is created
                            ' in the My Favorites folder.
                            Dim osServicesProvider As BExOpenSaveServices.IOSServicesProvider =
                            BExOpenSaveServices.OSServicesFactory.GetOpenSaveServicesProvider(BExOpenSaveServices.OSDataProvType.BEImodel)
                            osServicesProvider.B4HANA = Communication.CommunicationFactory.SAPConnection.B4HanaMode

                            ' Send the Open/Save task
                            osServicesProvider.CreateObjectRefInFolder(BExObjectType.BiReport3,
                                                                       Controller.Report.TechName,
                                                                       Controller.Report.Description,
                                                                       BExOpenSaveServices.OSFolderView.MyFavorites,
                                                                       Nothing, RDReportCommon.BExRD, openSaveMessages)
                        End If
                    Else
                        If (myResult = MsgBoxResult.Yes) Then
                            Dim osServicesProvider As BExOpenSaveServices.IOSServicesProvider =
                                BExOpenSaveServices.OSServicesFactory.GetOpenSaveServicesProvider(BExOpenSaveServices.OSDataProvType.BEImodel)
                            osServicesProvider.B4HANA = Communication.CommunicationFactory.SAPConnection.B4HanaMode

                            ' Send the Open/Save task
                            osServicesProvider.CreateObjectRefInFolder(BExObjectType.BiReport3,
                                                                       Controller.Report.TechName,
                                                                       Controller.Report.Description,
                                                                       BExOpenSaveServices.OSFolderView.MyFavorites,
                                                                       Nothing, RDReportCommon.BExRD, openSaveMessages)
                        Else
                            Debug.Fail("not possible")
                        End If
                    End If
                End If
            Case RDCommon.eBExTool.ExportPDF
                ' The export parameters start from a fixed command string; landscape pages append
                ' a paper orientation parameter.
                Dim myOpt As String = "BI_COMMAND_1-BI_COMMAND_TYPE=EXPORT&BI_COMMAND_1-SHOW_EXPORT_DIALOG=&BI_COMMAND_1-SHOW_INLINE=X&BI_COMMAND_1-ITEM_REF_LIST-ITEM_REF_1=REPORT_ITEM_1"
                If (Me.Controller.Report.PageSetup.PageOrientation = RDReportCommon.eOrientation.Landscape) Then
                    'Bug 7551
                    myOpt = myOpt & "&BI_COMMAND_1-PAPER_ORIENTATION=LANDSCAPE"
                End If
                Dim myResult As MsgBoxResult = Controller.SaveReport
                If (Not (myResult = MsgBoxResult.Cancel)) Then
                    If (myResult = MsgBoxResult.No) Then
                        If Controller.Report.IsNew Then
                            Message.Error(RDCommon.GetTextFromBW("212", "Publish"), RDCommon.GetTextFromBW("772", "Report cannot be published because it has not yet been saved."))
                        Else
                            BExURLServices.LaunchObjectInBrowser(BExObjectType.BiReport3, Controller.Report.TechName, myOpt, retCode, retString, messages)
                        End If
                    Else
                        If (myResult = MsgBoxResult.Yes) Then
                            BExURLServices.LaunchObjectInBrowser(BExObjectType.BiReport3, Controller.Report.TechName, myOpt, retCode, retString, messages)
                        Else
                            Debug.Fail("not possible")
                        End If
                    End If
                End If
            Case Else
                Debug.Fail("Case Else")
        End Select

    End Sub


#Region "Public Functions MENUCOMMANDS"

    Public Sub ShowOptions()
        Dim myOptionsDlg As New RDfrmOptions

        myOptionsDlg.initDialog()
        myOptionsDlg.ShowDialog(Me)
    End Sub


    ''' <summary>
    ''' Shows the about box with the version information of the assembly file that contains
    ''' RDbReportDesigner, then forces SuppressEvents off and redraws trees and properties.
    ''' </summary>
    Public Sub ShowAboutBox()
        Dim myAssembly As Assembly
        Dim myAssemblyInfo As FileVersionInfo = Nothing

        myAssembly = [Assembly].GetAssembly(GetType(RDbReportDesigner))

        If Not myAssembly Is Nothing Then
            myAssemblyInfo = FileVersionInfo.GetVersionInfo(myAssembly.Location)
        End If

        BExControls.BExSplashScreen.ShowAboutBox(BExControls.BExApps.reportDesigner, myAssemblyInfo, "", Nothing, Nothing, Nothing)

        RDCommon.SuppressEvents = False
        mController_ElementChanged(RDCommon.RedrawMode.ComponentsTree Or RDCommon.RedrawMode.ReportStructureTree Or RDCommon.RedrawMode.Properties, Nothing)

    End Sub
#End Region

#Region "used by Frontend XML-Request and backend integration"


    ''' <summary>
    ''' Opens the format editor for the selection's format, taken from its default indexed member
    ''' with True; nothing happens without selection or format.
    ''' </summary>
    Public Sub EditFormat()
        Dim lRDSelection As RDSelection

        lRDSelection = Me.mMainDocument.CurrentSelection
        If lRDSelection Is Nothing Then Exit Sub

        Dim lFormat As RDFormat = lRDSelection(True)

        If lFormat Is Nothing Then
            Exit Sub
        End If
        Debug.Assert(Not lFormat.OwnerElement Is Nothing, "Must have Owner Element")
        lFormat.EditWithEditor()

    End Sub

    ''' <summary>
    ''' Switches the user theme by name and moves all styles onto it; the old theme is read before
    ''' the switch because ApplyTheme maps from it, and a Formatting and Properties redraw follows.
    ''' </summary>
    Public Sub SwitchTheme(ByVal iTheme As String)
        Dim oldTheme As BExTheme = RDReportCommon.userSelectedTheme
        RDReportCommon.userSelectedTheme = BExThemes.Theme(iTheme)
        ApplyTheme(oldTheme)
        mController_ElementChanged(RDCommon.RedrawMode.Formatting Or RDCommon.RedrawMode.Properties, Nothing)
    End Sub
#End Region

#Region "used by frontend XML-Request"

    ' FONTFACE, SIZE, FONTCOLOR, FILLCOLOR
    Public Sub FormatFont(ByVal iFontCmd As String, ByVal iFontValue As String)

        ' Sets the font family for cmdFont or the size for cmdFontSize on the selection's toolbar
        ' format. Sizes go through CType to Int16, which rounds half to even: 10.5 gives 10 and
        ' 11.5 gives 12; a non-numeric value is ignored, and one outside the Int16 range throws
        ' out of this method. The redraw carries no undo command.
        Dim lRDSelection As RDSelection = Me.mMainDocument.CurrentSelection
        If lRDSelection Is Nothing Then Exit Sub

        Dim lFormat As RDFormat = lRDSelection.FormatForToolbarCommands

        If iFontCmd = "cmdFont" Then
            lFormat.FontFamily = iFontValue
        ElseIf iFontCmd = "cmdFontSize" Then
            If IsNumeric(iFontValue) Then
                lFormat.FontSize = CType(iFontValue, Int16)
            End If
        End If

        ' Row Heights are checked after a font change
        lFormat.CheckIfAllowedAndInform()

        ' We can't pass the modified element since this element is reset to null in a delegate
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Formatting Or RDCommon.RedrawMode.Properties, lRDSelection, Nothing)
    End Sub

    'BOLD, ITALIC, UNDERLINE

    Public Sub FormatBIU(ByVal iTextFormat As String)
        ' Toggles bold or italic on the selection's toolbar format when it has a text style. The
        ' cells' formats are captured before the change so FormatCommand can build the undo step,
        ' and UndoString names the state being left, such as Bold when bold is removed.
        Dim lRDSelection As RDSelection = Me.mMainDocument.CurrentSelection
        If lRDSelection Is Nothing Then Exit Sub

        Dim lFormat As RDFormat = lRDSelection.FormatForToolbarCommands
        If Not lFormat.HasTextStyle Then
            Debug.Fail("current does not have text format")
            Exit Sub
        End If
        Dim lUndo As RDReportCommon.RDCommandParams = FormatUndoParams(lRDSelection)

        Select Case iTextFormat
            Case "bold"
                If lFormat.FontWeight = RDTextStyle.eFontWeight.Bold Then
                    lFormat.UndoString = "Bold"
                    lFormat.FontWeight = RDTextStyle.eFontWeight.Normal
                Else
                    lFormat.UndoString = "not bold"
                    lFormat.FontWeight = RDTextStyle.eFontWeight.Bold
                End If

            Case "italic"
                If lFormat.FontStyle = RDTextStyle.eFontStyle.Italic Then
                    lFormat.UndoString = "Italic"
                    lFormat.FontStyle = RDTextStyle.eFontStyle.Normal
                Else
                    lFormat.UndoString = "not italic"
                    lFormat.FontStyle = RDTextStyle.eFontStyle.Italic
                End If

            Case Else
                Debug.Fail("Case Else")
        End Select
        ' Format change could change the cell height.
        lFormat.CheckIfAllowedAndInform()
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Formatting Or RDCommon.RedrawMode.Properties, lRDSelection, FormatCommand(lRDSelection, lUndo, lFormat.UndoString))
    End Sub

    ''' <summary>
    ''' Opens a colour dialog seeded with the selection's visible background or text colour and
    ''' applies the chosen colour; cancelling leaves everything unchanged. The undo capture happens
    ''' after the dialog and before the colour is set.
    ''' </summary>
    Public Sub FormatColor(ByVal iCmdId As String)
        'Default Color for Background of Cell should be white
        'Color for Text when formatting object text should be black

        Dim lColor As Color

        Try


            Dim lRDSelection As RDSelection = Me.mMainDocument.CurrentSelection
            If lRDSelection Is Nothing Then Exit Sub
            Dim lUndo As RDReportCommon.RDCommandParams
            Dim lFormat As RDFormat = Nothing

            If iCmdId = "cmdFillColor" Then
                Dim myVisibleColor As Color = lRDSelection.VisibleFormat.BackgroundColor
                If RDCommon.StartColorDialogCellBackground(myVisibleColor) Then
                    lColor = myVisibleColor
                Else
                    Exit Sub
                End If
                lFormat = lRDSelection.FormatForToolbarCommands
                lUndo = FormatUndoParams(lRDSelection)
                lFormat.UndoString = "Background Color"
                lFormat.BackgroundColor = lColor
            ElseIf iCmdId = "cmdFontColor" Then
                Dim myVisibleColor As Color = lRDSelection.VisibleFormat.TextColor
                If RDCommon.StartColorDialogTextColor(myVisibleColor) Then
                    lColor = myVisibleColor
                Else
                    Exit Sub
                End If
                lFormat = lRDSelection.FormatForToolbarCommands
                lUndo = FormatUndoParams(lRDSelection)
                lFormat.UndoString = "Text Color"
                lFormat.TextColor = lColor
            End If

            'Format change could change the cell height.

            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Formatting Or RDCommon.RedrawMode.Properties, lRDSelection, FormatCommand(lRDSelection, lUndo, lFormat.UndoString))

        Catch ex As Exception
            Debug.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the horizontal alignment with an undo step; the overload below does the same for the
    ''' vertical alignment.
    ''' </summary>
    Public Sub FormatSetAlignment(ByVal iHorizontalAlignment As RDCellStyle.eHAlignVal)
        Try
            Dim lRDSelection As RDSelection = Me.mMainDocument.CurrentSelection
            If lRDSelection Is Nothing Then Exit Sub

            Dim lFormat As Object
            lFormat = lRDSelection.FormatForToolbarCommands
            Dim lUndo As RDReportCommon.RDCommandParams = FormatUndoParams(lRDSelection)
            CType(lFormat, RDFormat).UndoString = "Horizontal Alignment"
            CType(lFormat, RDFormat).HorizontalAlign = iHorizontalAlignment

            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Formatting Or RDCommon.RedrawMode.Properties, lRDSelection, FormatCommand(lRDSelection, lUndo, lFormat.UndoString))
        Catch ex As Exception
            Debug.Exception(ex)
        End Try
    End Sub

    Public Sub FormatSetAlignment(ByVal iVerticalAlignment As RDCellStyle.eVAlignVal)
        Try


            Dim lRDSelection As RDSelection = Me.mMainDocument.CurrentSelection
            If lRDSelection Is Nothing Then Exit Sub

            Dim lFormat As RDFormat = lRDSelection.FormatForToolbarCommands
            Dim lUndo As RDReportCommon.RDCommandParams = FormatUndoParams(lRDSelection)

            lFormat.UndoString = "Vertical Alignment"
            lFormat.VerticalAlign = iVerticalAlignment

            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Formatting Or RDCommon.RedrawMode.Properties, lRDSelection, FormatCommand(lRDSelection, lUndo, lFormat.UndoString))
        Catch ex As Exception
            Debug.Exception(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The formats of the selection's cells before a format command, keyed by the cells' Guids
    ''' (RDCommand.SetFormat reads each cell's visible format); empty for a selection without cells.
    ''' </summary>
    Private Shared Function FormatUndoParams(ByVal iSelection As RDSelection) As RDReportCommon.RDCommandParams
        ' A non-contiguous selection holds its parts as children, so it is walked itself; other
        ' selections are walked from their element.
        Dim lCells As New RDCells
        CollectCells(If(iSelection.Type = RDSelection.myType.NonContiguous, iSelection, iSelection.RDElement), lCells)
        If lCells.Count = 0 Then Return Nothing
        Return New RDCommand.SetFormat(lCells, Nothing).GetParams
    End Function

    ''' <summary>
    ''' The undo step of a format command once it is applied: undo gives the cells their formats
    ''' from before, redo the ones they have now. A selection without cells (a field) gets none.
    ''' </summary>
    Private Shared Function FormatCommand(ByVal iSelection As RDSelection, ByVal iUndo As RDReportCommon.RDCommandParams, ByVal iName As String) As RDCommandObject
        ' Has to run after the format change: the redo params are read from the cells' formats as
        ' they are now, while iUndo holds the ones captured before.
        If iUndo.UndoParams Is Nothing Then Return Nothing
        iUndo.RedoParams = FormatUndoParams(iSelection).UndoParams
        Return New RDCommandObject(iSelection.GetCorrespondingBlock, iName, "SetFormats", "SetFormats", iUndo)
    End Function

    ''' <summary>The cells of an element, down its children (a group's head and foot through its rows).</summary>
    Private Shared Sub CollectCells(ByVal iElement As IRD_Element, ByVal eCells As RDCells)
        ' Cells are keyed by Guid, so a cell reached twice is added once.
        If TypeOf iElement Is RDCell Then
            If Not eCells.ContainsKey(iElement.Guid) Then eCells.Add(iElement.Guid, iElement)
        ElseIf TypeOf iElement Is RDGroup Then
            ' Groups are walked through their rows, not their child collection.
            For Each lRow As IRD_Element In iElement.GetRows.Values
                CollectCells(lRow, eCells)
            Next
        ElseIf iElement IsNot Nothing AndAlso iElement.GetChildCollection IsNot Nothing Then
            ' Other elements recurse into their child collection, read as a SortedList.
            For Each lChild As IRD_Element In CType(iElement.GetChildCollection, SortedList).Values
                CollectCells(lChild, eCells)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies outer borders of the given orientation: none removes them with style None and width
    ''' 0, every other orientation draws a solid black line of width 1. The redraw carries no undo
    ''' command.
    ''' </summary>
    Public Sub FormatSetBorder(ByVal iBorderOrientation As RDReportCommon.eBorderOrientation)
        Try
            Dim lRDSelection As RDSelection = Me.mMainDocument.CurrentSelection
            If lRDSelection Is Nothing Then Exit Sub

            Select Case iBorderOrientation
                Case RDReportCommon.eBorderOrientation.none
                    lRDSelection.ApplyOuterBorders(iBorderOrientation, RDCellStyle.eBorderStyle.None, 0, Color.Black, 0, True, True, True, True)
                Case Else
                    lRDSelection.ApplyOuterBorders(iBorderOrientation, RDCellStyle.eBorderStyle.Solid, 1, Color.Black, 0, True, True, True, True)
            End Select
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Formatting Or RDCommon.RedrawMode.Properties, lRDSelection, Nothing)
        Catch ex As Exception
            Debug.Exception(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Creates a rule in the section found for the current selection; nothing happens when there is
    ''' none.
    ''' </summary>
    Public Sub InsertRule()
        Dim lSectionToInsertRulesTo As RDSection = GetRuleSection() 'try and find a block to insert 
        Try
            If Not lSectionToInsertRulesTo Is Nothing Then
                lSectionToInsertRulesTo.ContextMenuCreateRule(Nothing, Nothing)
            End If
        Catch ex As Exception
            Debug.Exception(ex)
        End Try
    End Sub

#End Region

End Class
