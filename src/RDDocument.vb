' A user control that places the report page mMainPage between a horizontal and a vertical ruler.
' It passes the page's selection, data-provider and static-section events up to its own listeners,
' and it raises its own events when a page header or footer is created. After each page update it
' resizes itself to the page plus the ruler strips, then realigns the rulers. A ruler unit change
' on either ruler is copied to both rulers while RDCommon.SuppressEvents is set. Hover over either
' ruler is reported as one left/top position.
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms

Imports dramevel.bi.et.common.appl

Partial Public Class RDDocument
    Inherits System.Windows.Forms.UserControl
#Region "vars"
    Private pRepository As New RDGridRepository
    Private WithEvents pRepDesCtl As RDControl
    Private pUpdating As Boolean = False
#End Region

    Public Sub New()
        InitializeComponent()
        ' Both rulers share one handler, so a unit chosen on either ruler is applied to both
        ' through RulerUnit.
        AddHandler ctlRulerHorizontal.ScaleModeChanged, AddressOf ctlRuler_ScaleModeChanged
        AddHandler ctlRulerVertical.ScaleModeChanged, AddressOf ctlRuler_ScaleModeChanged
        ' Both rulers' hover is subscribed; the handler reads both rulers' current
        ' values.
        AddHandler ctlRulerHorizontal.HooverValue, AddressOf ctlRuler_HooverValueChanged
        AddHandler ctlRulerVertical.HooverValue, AddressOf ctlRuler_HooverValueChanged
    End Sub

#Region "events"
    ' general events
    Public Event Cell_Changed(ByVal iCell As RDCell)

    ' report events
    Public Event RDbElementSelected(ByRef iElement As RDSelection)

    ' event for selecting a range of lines in the grouplevel
    Public Event GroupLevelRowSelected(ByVal iRowTop As Integer, ByVal iRowBottom As Integer)

    ' EventArgs
    Public Event ReportHeaderCreated()
    Public Event ReportFooterCreated()
    Public Event PageHeaderCreated()
    Public Event PageFooterCreated()

    ' the grid to be considered for the new dataprovider element
    Public Event AddDataprovider()
    ' the grid were to insert the new static section
    Public Event InsertStaticSection()

    ' ruler
    Public Event MousePositionChanged(ByVal iLeft As Double, ByVal iTop As Double)
    Public Event RulerUnitChanged(ByVal iScale As dramevel.bi.et.ReportDesigner.RDRulerControl.enumScaleMode)
#End Region

#Region "misc"
    Private Sub GridControl1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' DragModeCopy is True only while Control is part of the pressed key combination.
        RDGridGlobals.DragModeCopy = e.Control
    End Sub

    Private Sub GridControl1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Any key release clears copy mode, even if Control is still held down.
        RDGridGlobals.DragModeCopy = False
    End Sub

    Private Sub GridControl1_CellDoubleClick(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridCellClickEventArgs)
    End Sub
#End Region

#Region "selection"

    ''' <summary>
    ''' Unlike the other forwarders, this stores the selection on the page before raising, so
    ''' CurrentSelection already returns it when handlers run.
    ''' </summary>
    Private Sub HeaderFooter_ElementSelected(ByVal iElement As RDSelection)
        mMainPage.CurrentSelection = iElement
        RaiseEvent RDbElementSelected(iElement)
    End Sub

    Private Sub MainGrid_RDbElementSelected(ByRef iElement As RDSelection)
        RaiseEvent RDbElementSelected(iElement)
    End Sub

    Private Sub MainPage_RDbElementSelected(ByRef iElement As RDSelection) Handles mMainPage.RDbElementSelected
        RaiseEvent RDbElementSelected(iElement)
    End Sub

    Private Sub MainPage_AddDataprovider() Handles mMainPage.AddDataprovider
        RaiseEvent AddDataprovider()
    End Sub

    Private Sub MainPage_InsertStaticSection() Handles mMainPage.InsertStaticSection
        RaiseEvent InsertStaticSection()
    End Sub

    Private Sub ctlRuler_ScaleModeChanged(ByVal sender As Object, ByVal e As dramevel.bi.et.ReportDesigner.RDRulerControl.RulerControl.ScaleModeChangedEventArgs)
        ' Ignored while RulerUnit's setter suppresses events, so its own ScaleMode assignments
        ' don't call back into the setter.
        If Not dramevel.bi.et.ReportDesigner.RDCommon.SuppressEvents Then
            Me.RulerUnit = e.Mode
        End If
    End Sub

    Private Sub ctlRuler_HooverValueChanged(ByVal sender As Object, ByVal e As dramevel.bi.et.ReportDesigner.RDRulerControl.RulerControl.HooverValueEventArgs)
        ' The sender is ignored. The current values of both rulers are reported together, so
        ' listeners always get a left/top pair.
        RaiseEvent MousePositionChanged(Me.ctlRulerHorizontal.ScaleValue, Me.ctlRulerVertical.ScaleValue)
    End Sub

#End Region

#Region "Properties"

    Friend WriteOnly Property RepDesCtl() As RDControl
        Set(ByVal value As RDControl)
            pRepDesCtl = value
        End Set
    End Property

    ''' <summary>
    ''' Holds no state of its own. The selection lives on the page.
    ''' </summary>
    Property CurrentSelection() As RDSelection
        Get
            Return mMainPage.CurrentSelection
        End Get
        Set(ByVal value As RDSelection)
            mMainPage.CurrentSelection = value
        End Set
    End Property

    ReadOnly Property MainPage() As RDPage
        Get
            Return mMainPage
        End Get
    End Property
#End Region

#Region "report building methods"

    Public Sub HeaderFooterCreated(ByVal iRowPatt As RDRowpattern, ByVal iType As RDCommon.eHeaderFooterType)
        ' Any type other than page header or page footer reaches Log.Debug.Fail and raises no
        ' event. ReportHeaderCreated and ReportFooterCreated are not raised here.
        Select Case iType
            Case RDCommon.eHeaderFooterType.PageHeader
                ' The row pattern is stored in RDReportCommon before the event is raised, so
                ' handlers can read it there.
                RDReportCommon.PageHeader = iRowPatt
                RaiseEvent PageHeaderCreated()
            Case RDCommon.eHeaderFooterType.PageFooter
                RDReportCommon.PageFooter = iRowPatt
                RaiseEvent PageFooterCreated()
            Case Else
                Log.Debug.Fail("Case Else", "")
        End Select
    End Sub

    Public Sub ClearOtherGrids(ByVal iReport As RDReport, ByVal iObject As IRD_Element, ByVal iRemove As Boolean)
        mMainPage.ClearOtherGrids(iReport, iObject, iRemove)
    End Sub

    Public Sub UpdateView(ByVal iReport As RDReport, ByVal iObject As IRD_Element, ByVal iIsBackground As Boolean)
        mMainPage.UpdateView(iReport, iObject, iIsBackground)
        ' Sizing happens after the page lays itself out. The rulers are adjusted last because
        ' AdjustRulers reads the page's new position.
        Me.Height = pnlHorizRuler.Height + mMainPage.Height
        Me.Width = pnlVertRuler.Width + mMainPage.Width
        Me.AdjustRulers()
    End Sub

    Public Sub UpdateViewOnlyRowHeightChanged(ByVal iReport As RDReport, ByVal iObject As IRD_Element, ByVal iRemove As Boolean)
        mMainPage.UpdateViewOnlyRowHeightChanged(iReport, iObject, iRemove)
        Me.Height = pnlHorizRuler.Height + mMainPage.Height
        Me.Width = pnlVertRuler.Width + mMainPage.Width
        Me.AdjustRulers()
    End Sub

    Public Sub ShowGroupLevel(ByVal iVisible As Boolean)
        mMainPage.ShowGroupLevel = iVisible
        ' The page must be re-laid out before AdjustRulers, which reads mMainPage and Panel2
        ' offsets.
        mMainPage.AdjustPage()
        AdjustRulers()
    End Sub

    Public Sub AdjustRulers()
        If dramevel.bi.et.ReportDesigner.RDCommon.RulerVisible Then
            ' Example: page Left 10, Panel2.Left 30 and a vertical ruler panel 25 wide give a
            ' spacer 15 wide.
            Me.pnlSpacerLeft.Width = Me.mMainPage.Left + mMainPage.Panel2.Left - Me.pnlVertRuler.Width
            Me.ctlRulerHorizontal.Width = RDReportCommon.Report.Width

            Me.pnlSpace.Height = Me.mMainPage.Top + mMainPage.Panel2.Top
            Me.ctlRulerVertical.Height = RDReportCommon.Report.Height
            ' Called directly so the rulers are repositioned even when the page's location did not
            ' change.
            MainPage_LocationChanged(Nothing, Nothing)

            ' Keeps the rulers and the corner panel drawn above the page when they overlap.
            Me.pnlHorizRuler.BringToFront()
            Me.pnlVertRuler.BringToFront()
            Me.pnlCornerOnTop.BringToFront()
        End If
    End Sub

    Public Property RulerUnit() As dramevel.bi.et.ReportDesigner.RDRulerControl.enumScaleMode
        Get
            ' The horizontal ruler is the source, and the setter keeps both rulers equal.
            Return Me.ctlRulerHorizontal.ScaleMode
        End Get
        Set(ByVal value As dramevel.bi.et.ReportDesigner.RDRulerControl.enumScaleMode)
            ' The previous suppression state is restored rather than reset to False, so a caller
            ' that was already suppressing events stays suppressed.
            Dim Supp As Boolean = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True
            Me.ctlRulerHorizontal.ScaleMode = value
            Me.ctlRulerVertical.ScaleMode = value
            RDCommon.SuppressEvents = Supp

            ' Raised on every set, even when the value is unchanged, and only after suppression
            ' has been restored.
            RaiseEvent RulerUnitChanged(value)
        End Set
    End Property

    Private Sub MainPage_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mMainPage.LocationChanged
        ' Continuing the spacer example, a page Left of 10 with a spacer of 15 puts the horizontal
        ' ruler at 29.
        Me.ctlRulerVertical.Top = Me.mMainPage.Top - 3
        Me.ctlRulerHorizontal.Left = Me.mMainPage.Left + Me.pnlSpacerLeft.Width + 4
    End Sub

#End Region

End Class
