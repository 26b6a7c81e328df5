' Holds the state and controls of a Windows Forms user control for editing a format's settings,
' with cell, text and border tab pages and a preview panel. Font family and size each pair a text
' box with a list box, and style adds bold, italic and underline check boxes. Border edges get
' color panels with select buttons plus combo boxes for style, padding and width. Every control is
' declared WithEvents, so handlers in this partial class can attach through Handles clauses, and
' Dispose releases the designer container before the base control.
Imports dramevel.bi.et.ReportDesigner
Imports [com].sap.bi.et.ReportDesigner.ReportDesignerSharedComponents
Imports [com].sap.bi.businessexplorer.reportdesigner.goa.dialogs
Imports Syncfusion.Windows.Forms.Tools
Imports Syncfusion.Windows.Forms.Grid
Imports [com].sap.bi.et.goa.plugin
Imports [com].sap.bi.et.goa.presentation

Namespace Global.com.sap.bi.et.ReportDesigner
Partial Public Class RDbFormatDialog
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' The format being edited starts as Nothing, so code reading it must not assume one has been
    ''' assigned.
    ''' </summary>
    Private mFormat As RDFormat = Nothing
    ''' <summary>
    ''' Grid style object for border settings, also Nothing until set.
    ''' </summary>
    Private mBorderCellStyle As GridStyleInfo = Nothing

    Private mInitializing As Boolean = False

    Private mChangingPropertiesAll As Boolean = False

    ' ***** Mrz 21. 2006  BW32897  ***** BEGIN
    Private mPnlBorderColorSelectBackColorEmpty As Boolean = False
    ' ***** Mrz 21. 2006  BW32897  ***** END

#Region "Variables to change multiple settings with ColChangedProperties"
    'For one time use only. Legt fest ob die Einstellung beim Setzen der neuen Werte bereits genutzt wurde
    Private mSettingsAlreadyAppliedTop As Boolean = False
    ''' <summary>
    ''' Each flag starts False, and there is one per direction: top, bottom, right, left, horizontal
    ''' and vertical. Each direction is therefore tracked on its own.
    ''' </summary>
    Private mSettingsAlreadyAppliedBottom As Boolean = False
    Private mSettingsAlreadyAppliedRight As Boolean = False
    Private mSettingsAlreadyAppliedLeft As Boolean = False
    Private mSettingsAlreadyAppliedHorizontal As Boolean = False
    Private mSettingsAlreadyAppliedVertical As Boolean = False
#End Region

    ''' <summary>
    ''' InitializeComponent has to run first, because every WithEvents control field below stays
    ''' Nothing until it is assigned.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The container is disposed only on an explicit dispose. When disposing is False, managed
        ' components are left alone, and a Nothing container is skipped.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base call runs whichever branch was taken above, so the control's own resources are
        ' released in both cases.
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Tab pages for the three groups of settings: cell, text and border.
    ''' </summary>
    Friend WithEvents tabCell As System.Windows.Forms.TabPage
    Friend WithEvents tabText As System.Windows.Forms.TabPage
    Friend WithEvents tabBorder As System.Windows.Forms.TabPage
    ''' <summary>
    ''' The preview area is typed as RDFormatCatalogCell rather than a plain Panel.
    ''' </summary>
    Friend WithEvents pnlPreview As RDFormatCatalogCell
    Friend WithEvents grpPreview As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' This field is typed as a TabControl, not a TabPage like the three fields above it.
    ''' </summary>
    Friend WithEvents tabPage As System.Windows.Forms.TabControl
    Friend WithEvents grpTextFont As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' Family and size each have both a text box and a list box, so a value can be typed or picked.
    ''' </summary>
    Friend WithEvents txtTextFamily As System.Windows.Forms.TextBox
    Friend WithEvents chkTextWrapping As System.Windows.Forms.CheckBox
    Friend WithEvents btnTextBold As System.Windows.Forms.CheckBox
    Friend WithEvents lblTextFamily As System.Windows.Forms.Label
    Friend WithEvents lstTextFamily As System.Windows.Forms.ListBox
    Friend WithEvents lblTextSize As System.Windows.Forms.Label
    Friend WithEvents lstTextSize As System.Windows.Forms.ListBox
    Friend WithEvents lblTextStyle As System.Windows.Forms.Label
    Friend WithEvents btnTextItalic As System.Windows.Forms.CheckBox
    Friend WithEvents btnTextUnderline As System.Windows.Forms.CheckBox
    Friend WithEvents txtTextSize As System.Windows.Forms.TextBox
    Friend WithEvents grpTextColor As System.Windows.Forms.GroupBox
    Friend WithEvents grpTextAdditional As System.Windows.Forms.GroupBox
    Friend WithEvents lstTextStyle As System.Windows.Forms.ListBox
    Friend WithEvents lblFontForeColor As System.Windows.Forms.Label
    ''' <summary>
    ''' Font color is chosen through a select button, with this label as its caption.
    ''' </summary>
    Friend WithEvents btnFontForeColorSelect As System.Windows.Forms.Button
    Friend WithEvents grpAlignment As System.Windows.Forms.GroupBox
    Friend WithEvents lblHorizontalAlignment As System.Windows.Forms.Label
    Friend WithEvents cmbHorizontalAlignment As System.Windows.Forms.ComboBox
    Friend WithEvents cmbVerticalAlignment As System.Windows.Forms.ComboBox
    Friend WithEvents grpCellColor As System.Windows.Forms.GroupBox
    Friend WithEvents pnlCellBackgroundColor As System.Windows.Forms.Panel
    Friend WithEvents btnCellBackgroundColorSelect As System.Windows.Forms.Button
    Friend WithEvents lblCellBackgroundColor As System.Windows.Forms.Label
    ''' <summary>
    ''' Border color uses a panel plus a button for All and for each of top, right, bottom and left,
    ''' five pairs in total.
    ''' </summary>
    Friend WithEvents pnlBorderColorAll As System.Windows.Forms.Panel
    Friend WithEvents btnBorderColorSelectAll As System.Windows.Forms.Button
    Friend WithEvents pnlBorderColorTop As System.Windows.Forms.Panel
    Friend WithEvents btnBorderColorSelectTop As System.Windows.Forms.Button
    Friend WithEvents pnlBorderColorRight As System.Windows.Forms.Panel
    Friend WithEvents btnBorderColorSelectRight As System.Windows.Forms.Button
    Friend WithEvents pnlBorderColorBottom As System.Windows.Forms.Panel
    Friend WithEvents btnBorderColorSelectBottom As System.Windows.Forms.Button
    Friend WithEvents pnlBorderColorLeft As System.Windows.Forms.Panel
    Friend WithEvents btnBorderColorSelectLeft As System.Windows.Forms.Button
    ''' <summary>
    ''' The left edge has combo boxes for style, padding and width, each with a label, plus a color
    ''' label.
    ''' </summary>
    Friend WithEvents cmbBorderStyleLeft As System.Windows.Forms.ComboBox
    Friend WithEvents lblBorderPaddingLeft As System.Windows.Forms.Label
    Friend WithEvents cmbBorderPaddingLeft As System.Windows.Forms.ComboBox
    Friend WithEvents lblBorderStyleLeft As System.Windows.Forms.Label
    Friend WithEvents lblBorderColorLeft As System.Windows.Forms.Label
    Friend WithEvents cmbBorderWidthLeft As System.Windows.Forms.ComboBox
    Friend WithEvents lblBorderWidthLeft As System.Windows.Forms.Label
    ''' <summary>
    ''' The right edge gets style and padding combo boxes with labels and a color label, like the
    ''' left.
    ''' </summary>
    Friend WithEvents cmbBorderStyleRight As System.Windows.Forms.ComboBox
    Friend WithEvents lblBorderPaddingRight As System.Windows.Forms.Label
    Friend WithEvents cmbBorderPaddingRight As System.Windows.Forms.ComboBox
    Friend WithEvents lblBorderStyleRight As System.Windows.Forms.Label
    Friend WithEvents lblBorderColorRight As System.Windows.Forms.Label

End Class
End Namespace
