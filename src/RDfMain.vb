' Declares the main form's docking and popup-menu managers, five status bar text panels and two
' display fields, and connects the form to events from its RDControl and from RDReportCommon. The
' constructor builds the controls while RDCommon event suppression is on, restores the earlier
' suppression state, and only then sets texts and icons and adds the event handlers.
Imports System.Drawing.Graphics
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging


Imports System.Web


Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports Syncfusion.Grid.Windows.Base

Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.datastructures
Imports dramevel.bi.et.common.BExSB
Imports dramevel.bi.et.OpenSaveServices
Imports System.Globalization.CultureInfo
Imports dramevel.bi.et.common.utils
Imports dramevel.bi.et.xmlservices
Imports dramevel.it.warehouse.data.transactional
Imports dramevel.bi.et.common.BExSB.BExStatusBar
Imports dramevel.bi.et.BExDBConverter.Controls
Imports dramevel.bi.et.datamodelservices
Imports dramevel.bi.et.selectorapi.odata
Imports dramevel.bi.et.selectorapi.pcd
Imports dramevel.bi.et.publicationservices
Imports dramevel.bi.bx.ReportDesigner.Ruler
Imports dramevel.bi.et.api.manager
Imports dramevel.bi.et.navigationservices
Imports dramevel.bi.et.xmlservices.BExQuery__Result
Imports dramevel.bi.et.common.util


Partial Public Class RDfMain
    Inherits System.Windows.Forms.Form

#Region "Standard Windows Form Designer"
    Friend WithEvents DockingManager1 As Syncfusion.Windows.Forms.Tools.DockingManager
    Friend WithEvents PopupMenusManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        ' The previous SuppressEvents value is saved and put back instead of being set to False,
        ' so a caller that had already suppressed events keeps them suppressed after this form is
        ' built.
        Dim oldSuppressEvents As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True
        InitializeComponent()
        RDCommon.SuppressEvents = oldSuppressEvents

        ' This runs after the flag is restored, so any events raised while texts and icons are set
        ' are not suppressed here.
        InitTextsAndIcons()
        AddHandler Me.RDControl.ActivateClipboard, AddressOf ActivateClipboard
        AddHandler Me.RDControl.DeActivateClipboard, AddressOf DeActivateClipboard
        ' These three events come from RDReportCommon rather than from a control on this form.
        AddHandler RDReportCommon.CurrentOperationChanged, AddressOf UpdateStatusbar
        AddHandler RDReportCommon.startProcessing, AddressOf StartProcessing
        AddHandler RDReportCommon.stopProcessing, AddressOf StopProcessing
    End Sub

    ''' <summary>
    ''' Only an explicit Dispose call releases the component container; when disposing is False,
    ''' only the base form's cleanup runs.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

#End Region


#End Region

#Region "Declarations"

#Region "Event Variables"
    Public Event BeforeCloseReport As BeforeCloseReportEventHandler
#End Region

#End Region

#Region " My objects"
    ''' <summary>
    ''' Field initializers run right after MyBase.New, so these panels already exist when
    ''' InitializeComponent runs.
    ''' </summary>
    Private mStatusBarCopyCut As New RDStatusBarTextPanel
    Private mStatusBarSelection As New RDStatusBarTextPanel
    Private mStatusBarPosition As New RDStatusBarTextPanel
    Private mStatusBarSize As New RDStatusBarTextPanel
    Private mStatusBarUnit As New RDStatusBarTextPanel


#End Region

#Region "private variables"
    Private mDecimalPlacesForDisplay As Integer = 0
    Private mRatioFromPixels As Double = 0
#End Region

#Region "Definition of  Menu and Toolbar especially icons"



#End Region

    Private Sub StartProcessing()
    End Sub

    Private Sub StopProcessing()
    End Sub

End Class
