' Sets up the main form's menus and toolbars: captions, icons, which commands are visible, and the
' font and theme choice lists. InitTextsAndIcons first assigns the shared small image list, so
' every ImageIndex below points into it. It then sets command visibility from configuration,
' backend level and connection state, reads each caption through RDCommon.GetTextFromBW with a key
' and an English literal, and fills the font and theme lists. Finally it may add menu mnemonics,
' then hands off to RDControl.InitTextsAndIcons and AddControlsToStatusBar. FillThemes can also be
' called on its own to refill the theme combo.
Option Strict Off
Option Explicit On

Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports dramevel.bi.et.ReportDesigner.Info
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.common
Imports System.Globalization.CultureInfo

Partial Public Class RDfMain
    Inherits System.Windows.Forms.Form

#Region "Main Menu"

#Region "Standard Toolbar Items"
#End Region

#Region "Menu Toolbar Items"
#End Region

#Region "Format Toolbar Items"
#End Region

#Region "MainFrameBarManager"
#End Region

#Region "InitTextsAndIcons"
    ''' <summary>
    ''' Order matters here: the image list is assigned before any ImageIndex, visibility is decided
    ''' before captions, and mnemonics, control texts and the status bar come last, after every
    ''' caption on the form has been set.
    ''' </summary>
    Private Sub InitTextsAndIcons()

        Dim ff As System.Drawing.FontFamily

        ' All numeric ImageIndex values in this method are positions in this shared list. The bar
        ' manager uses it directly, and cmdEditFormat is given it explicitly further down.
        RDCommon.GlobalImageList = BExSharedImageList.SmallImageList

        ctlMainFrameBarManager.ImageList = RDCommon.GlobalImageList
        ' A missing "Language" key returns Nothing, which VB compares as an empty string, so only
        ' the exact value "EN" reaches the FileNameInit call. That call runs before the first
        ' caption is read.
        If System.Configuration.ConfigurationSettings.AppSettings.Item("Language") = "EN" Then
            ' take english names for menu items
            BExTextPool.FileNameInit("EN")
        End If

        'cmdCut This menu point will be added if you need it.
        cmdCut.Visible = True
        'cmdCopy This menu point will be added if you need it.
        cmdCopy.Visible = True
        'cmdPaste This menu point will be added if you need it.
        cmdPaste.Visible = True
        ' These three commands are shown unconditionally, with no configuration or backend check.
        cmdPasteContents.Visible = True
        cmdMergeCells.Visible = True
        cmdUnmergeCells.Visible = True

        ' Hidden here even though the Standard toolbar section later gives it an icon and a
        ' caption.
        cmdFormatBrush.Visible = False

        'cmdUnderline This menu point will be added if you need it.
        cmdUnderline.Visible = False
        cmdInsertGrafic.Visible = True

        'Chart possible in SP12?
        If Backend.isMinimumSP12 Then
            cmdInsertChart.Visible = True
        Else
            cmdInsertChart.Visible = False
        End If

        ' Hidden although its caption is still assigned in the Tools section below.
        cmdShowOptions.Visible = False

        'if the versionnumber is less then SP6 set it invisible
        If RDCommon.Offline = False AndAlso CommunicationFactory.SAPConnection.ServerVersion < "70006" Then
            cmdPublishToPCD.Visible = False
        End If

        ' Every GetTextFromBW call pairs a text key with an English literal. The window title uses
        ' key "001".
        Text = RDCommon.GetTextFromBW("001", "BEx Report Designer")

#Region "Menu"
        tlbMenu.BarName = RDCommon.GetTextFromBW("199", "Menu")

        'mnuReport
        mnuReport.Text = RDCommon.GetTextFromBW("201", "Report")

        'cmdNew
        cmdNew.Text = RDCommon.GetTextFromBW("202", "New")
        cmdNew.ImageIndex = 146

        'cmdOpen
        cmdOpen.Text = RDCommon.GetTextFromBW("203", "Open ...")
        cmdOpen.ImageIndex = 147

        'cmdClose
        cmdClose.Text = RDCommon.GetTextFromBW("204", "Close")

        'cmdSave
        cmdSave.Text = RDCommon.GetTextFromBW("205", "Save")
        cmdSave.ImageIndex = 150

        'cmdSaveAs
        cmdSaveAs.Text = RDCommon.GetTextFromBW("206", "Save as ...")

        'cmdDeleteReport
        cmdDeleteReport.Text = RDCommon.GetTextFromBW("207", "Delete")
        cmdDeleteReport.ImageIndex = 144

        cmdPageSetup.Text = RDCommon.GetTextFromBW("440", "Page Setup")

        ' The "..." is appended after the lookup, so the ellipsis appears whatever language the
        ' looked-up text is in. The tooltip repeats the same key and suffix.
        cmdInsertSectionQuery.Text = RDCommon.GetTextFromBW("211", "Add data provider") & "..."
        cmdInsertSectionQuery.Tooltip = RDCommon.GetTextFromBW("211", "Add data provider") & "..."
        cmdInsertSectionQuery.ImageIndex = 238

        cmdCheckDataprovider.Text = RDCommon.GetTextFromBW("900", "Check Dataprovider") & "..."

        'cmdExecute
        cmdExecute.Text = RDCommon.GetTextFromBW("209", "Execute")

        'cmdPrintPreview
        cmdPrintPreview.Text = RDCommon.GetTextFromBW("210", "Print Version")

        'cmdPublish
        mnuPublish.Text = RDCommon.GetTextFromBW("212", "Publish")

        'cmdPublishToRole
        cmdPublishToRole.Text = RDCommon.GetTextFromBW("213", "into Role ...")

        'cmdPublishToPCD
        cmdPublishToPCD.Text = RDCommon.GetTextFromBW("214", "into Portal ...")

        'cmdLaunchBroadcaster
        cmdLaunchBroadcaster.Text = RDCommon.GetTextFromBW("215", "BEx Broadcaster ...")

        ' Key "076" is used for this Report-menu entry. The View-menu Properties command uses a
        ' different key, "283".
        cmdEditDescription.Text = RDCommon.GetTextFromBW("076", "Properties")

        'cmdExit
        cmdExit.Text = RDCommon.GetTextFromBW("208", "Exit")

        'mnuEdit
        mnuEdit.Text = RDCommon.GetTextFromBW("220", "Edit")

        'cmdUndo
        cmdUndo.Text = RDCommon.GetTextFromBW("221", "Undo")
        ' The Standard toolbar section assigns the same Undo and Redo indices (152, 149) again.
        ' The later assignment is the one that stays, so both places must change together.
        cmdUndo.ImageIndex = 152

        'cmdRedo
        cmdRedo.Text = RDCommon.GetTextFromBW("222", "Redo")
        cmdRedo.ImageIndex = 149

        'cmdCut
        cmdCut.Text = RDCommon.GetTextFromBW("223", "Cut")
        cmdCut.ImageIndex = 143

        'cmdCopy
        cmdCopy.Text = RDCommon.GetTextFromBW("224", "Copy")
        cmdCopy.ImageIndex = 142

        'cmdPaste
        cmdPaste.Text = RDCommon.GetTextFromBW("225", "Paste")
        cmdPaste.ImageIndex = 148

        'cmdPasteContents
        cmdPasteContents.Text = RDCommon.GetTextFromBW("M10", "Paste Contents")

        'cmdDelete
        cmdDelete.Text = RDCommon.GetTextFromBW("226", "Delete")

        'cmdDeleteSection
        cmdDeleteSection.Text = RDCommon.GetTextFromBW("075", "Delete Section")

        'mnuView
        mnuView.Text = RDCommon.GetTextFromBW("240", "View")

        'cmdShowReportStructure
        cmdShowReportStructure.Text = RDCommon.GetTextFromBW("281", "Report Structure")

        'cmdShowFieldCatalog
        cmdShowFieldCatalog.Text = RDCommon.GetTextFromBW("282", "Field Catalog")

        'cmdShowPropertiesDlg
        cmdShowPropertiesDlg.Text = RDCommon.GetTextFromBW("283", "Properties")

        'cmdShowFormatCatalog
        cmdShowFormatCatalog.Text = RDCommon.GetTextFromBW("284", "Format Catalog")

        'cmdShowGroupLevel
        cmdShowGroupLevel.Text = RDCommon.GetTextFromBW("084", "Group Level")

        'cmdShowRuler
        cmdShowRuler.Text = RDCommon.GetTextFromBW("242", "Ruler")

        'cmdInsertReportHeader
        cmdInsertReportHeader.Text = RDCommon.GetTextFromBW("054", "Report Header")

        'cmdInsertReportFooter
        cmdInsertReportFooter.Text = RDCommon.GetTextFromBW("055", "Report Footer")

        'cmdInsertPageHeader
        cmdInsertPageHeader.Text = RDCommon.GetTextFromBW("056", "Page Header")
        cmdInsertPageHeader.ImageIndex = 466

        'cmdInsertPageFooter
        cmdInsertPageFooter.Text = RDCommon.GetTextFromBW("057", "Page Footer")
        cmdInsertPageFooter.ImageIndex = 465

        'cmdInsertSection
        cmdInsertSection.Text = RDCommon.GetTextFromBW("254", "Report Section")
        cmdInsertSection.ImageIndex = 458

        'mnuInsert
        mnuInsert.Text = RDCommon.GetTextFromBW("250", "Insert")

        'cmdInsertGrafic
        cmdInsertGrafic.Text = RDCommon.GetTextFromBW("251", "Image")
        cmdInsertGrafic.ImageIndex = 252

        'cmdInsertText
        cmdInsertText.Text = RDCommon.GetTextFromBW("252", "Text")
        cmdInsertText.ImageIndex = 460

        'cmdInsertChart
        cmdInsertChart.Text = RDCommon.GetTextFromBW("253", "Chart ...")
        cmdInsertChart.ImageIndex = 471

        'mnuFormat
        mnuFormat.Text = RDCommon.GetTextFromBW("260", "Format")

        'cmdEditFormat
        cmdEditFormat.Text = RDCommon.GetTextFromBW("027", "Edit Format...")
        ' cmdEditFormat is the only command here whose ImageList is set explicitly. Index 16
        ' refers to GlobalImageList.
        cmdEditFormat.ImageList = RDCommon.GlobalImageList
        cmdEditFormat.ImageIndex = 16

        ' font family list
        cmdFont.ChoiceList.Clear()
        ' The list holds every font family installed on the machine at startup, added by name in
        ' the order FontFamily.Families returns them. It is supplied through a new ListBox rather
        ' than ChoiceList, which was just cleared.
        Dim fonts() As System.Drawing.FontFamily
        fonts = System.Drawing.FontFamily.Families
        'fill it with all fonts that are available
        Dim flb As New Windows.Forms.ListBox()
        For Each ff In fonts
            flb.Items.Add(ff.Name)
        Next ff
        cmdFont.ListBox = flb

        'cmdThemes
        cmdThemes.Text = RDCommon.GetTextFromBW("265", "Theme")
        ' Called right after the theme caption is set. If no themes are loaded, FillThemes returns
        ' early and the combo keeps its previous entries.
        FillThemes()

        'mnuBorders
        mnuBorders.Text = RDCommon.GetTextFromBW("344", "Borders")
        ' Index 178 is shared by the Borders menu, the "Borders outside" command and the
        ' Format-toolbar Borders button.
        mnuBorders.ImageIndex = 178

        'cmdBorderNone
        cmdBorderNone.Text = RDCommon.GetTextFromBW("345", "No Borders")
        cmdBorderNone.ImageIndex = 177

        'cmdBorderAll
        cmdBorderAll.Text = RDCommon.GetTextFromBW("346", "Borders outside")
        cmdBorderAll.ImageIndex = 178

        'cmdBorderRight
        cmdBorderRight.Text = RDCommon.GetTextFromBW("347", "Border Right")
        cmdBorderRight.ImageIndex = 179

        'cmdBordersLeft
        cmdBordersLeft.Text = RDCommon.GetTextFromBW("348", "Border Left")
        cmdBordersLeft.ImageIndex = 176

        'cmdBordersBottom
        cmdBordersBottom.Text = RDCommon.GetTextFromBW("351", "Border Bottom")
        cmdBordersBottom.ImageIndex = 174

        'cmdBorderTop
        cmdBorderTop.Text = RDCommon.GetTextFromBW("350", "Borders Top")
        cmdBorderTop.ImageIndex = 180

        'cmdAligment
        mnuAlignment.Text = RDCommon.GetTextFromBW("264", "Alignment")

        'cmdInsertRule
        cmdInsertRule.Text = RDCommon.GetTextFromBW("370", "Conditional Formatting...")
        cmdInsertRule.ImageIndex = 472

        'mnuFormatHierarchy
        mnuFormatHierarchy.Text = RDCommon.GetTextFromBW("293", "Hierarchy")
        mnuFormatHierarchy.ImageIndex = 116

        cmdAddHierLevels.Text = RDCommon.GetTextFromBW("295", "Insert Row Patterns for Hierarchy Levels")

        cmdAddHierNodes.Text = RDCommon.GetTextFromBW("294", "Insert Row Patterns for Types of Hierarchy Node")


        'mnuExtra
        mnuTools.Text = RDCommon.GetTextFromBW("270", "Tools")

        'cmdLaunchQueryDesigner
        cmdLaunchQueryDesigner.Text = RDCommon.GetTextFromBW("272", "BEx Query Designer ...")

        'cmdLaunchWebAnalyzer
        cmdLaunchWebAnalyzer.Text = RDCommon.GetTextFromBW("273", "BEx Web Analyzer ...")

        'cmdShowOptions
        cmdShowOptions.Text = RDCommon.GetTextFromBW("271", "Options ...")


        'mnuHelp
        mnuHelp.Text = RDCommon.GetTextFromBW("290", "Help")

        'cmdShowDocumentation
        cmdShowDocumentation.Text = RDCommon.GetTextFromBW("291", "Online Help")

        'cmdShowAboutBox
        cmdShowAboutBox.Text = RDCommon.GetTextFromBW("292", "Info")

#End Region

#Region "Toolbar Standard"
        ' This section re-sets icons for commands already captioned in the menu section. Only
        ' cmdFormatBrush gets its caption here.
        tlbStandard.BarName = RDCommon.GetTextFromBW("310", "Standard")

        ' Execute gets its icon only here; the menu section gave it just a caption.
        cmdExecute.ImageIndex = 145

        'cmdUndo
        cmdUndo.ImageIndex = 152

        'cmdRedo
        cmdRedo.ImageIndex = 149

        'cmdPrintPreview
        cmdPrintPreview.ImageIndex = 237

        ' cmdFormatBrush stays invisible from earlier in this method; its icon and caption are
        ' still set.
        cmdFormatBrush.ImageIndex = 182
        cmdFormatBrush.Text = RDCommon.GetTextFromBW("311", "Apply Format")

#End Region

#Region "Toolbar Format"
        'tlbFormat
        tlbFormat.BarName = RDCommon.GetTextFromBW("330", "Format")

        'cmdFont
        cmdFont.Text = RDCommon.GetTextFromBW("331", "Font")
        ' The tooltip copies the already localized caption, so it follows the language of the
        ' lookup. Font Size below does the same.
        cmdFont.Tooltip = cmdFont.Text

        'cmdFontSize
        cmdFontSize.Text = RDCommon.GetTextFromBW("332", "Font Size")
        cmdFontSize.Tooltip = cmdFontSize.Text

        'cmdBold
        cmdBold.ImageIndex = 163
        cmdBold.Text = RDCommon.GetTextFromBW("333", "Bold")

        'cmdItalic
        cmdItalic.ImageIndex = 164
        cmdItalic.Text = RDCommon.GetTextFromBW("334", "Italic")

        'cmdUnderline
        cmdUnderline.ImageIndex = 165
        cmdUnderline.Text = RDCommon.GetTextFromBW("335", "Underline")

        'cmdAlignLeft
        cmdAlignLeft.ImageIndex = 166
        cmdAlignLeft.Text = RDCommon.GetTextFromBW("336", "Align Left")

        'cmdAlignCenter
        cmdAlignCenter.ImageIndex = 167
        cmdAlignCenter.Text = RDCommon.GetTextFromBW("337", "Center")

        'cmdAlignRight
        cmdAlignRight.ImageIndex = 168
        cmdAlignRight.Text = RDCommon.GetTextFromBW("338", "Align Right")

        'cmdAlignTop
        cmdAlignTop.ImageIndex = 172
        cmdAlignTop.Text = RDCommon.GetTextFromBW("339", "Align Top")

        'cmdAlignMiddle
        cmdAlignMiddle.ImageIndex = 173
        cmdAlignMiddle.Text = RDCommon.GetTextFromBW("340", "Align Middle")

        'cmdAlignBottom
        cmdAlignBottom.ImageIndex = 171
        cmdAlignBottom.Text = RDCommon.GetTextFromBW("341", "Align Bottom")

        'cmdMergeCells
        cmdMergeCells.ImageIndex = 181
        ' Unmerge Cells gets no image index in either section, only a caption.
        cmdMergeCells.Text = RDCommon.GetTextFromBW("266", "Merge Cells")

        'cmdUnmergeCells
        cmdUnmergeCells.Text = RDCommon.GetTextFromBW("267", "Unmerge Cells")

        'cmdColumnAlign
        cmdColumnAlign.ImageIndex = 234
        cmdColumnAlign.Text = RDCommon.GetTextFromBW("363", "Align Columns")

        'cmdBorders
        cmdBorders.ImageIndex = 178
        cmdBorders.Text = RDCommon.GetTextFromBW("344", "Borders")

        'cmdFillColor
        cmdFillColor.ImageIndex = 169
        cmdFillColor.Text = RDCommon.GetTextFromBW("360", "Background Color")

        'cmdFontColor
        cmdFontColor.ImageIndex = 170
        cmdFontColor.Text = RDCommon.GetTextFromBW("362", "Font Color")

        ' add mnemonics
        If System.Configuration.ConfigurationSettings.AppSettings("IDE2005") IsNot Nothing AndAlso System.Configuration.ConfigurationSettings.AppSettings("IDE2005") = False Then
            ' Under Option Strict Off, the setting string is converted to Boolean for this
            ' comparison. A value of "False" or "0" creates mnemonics, while "True" or a missing
            ' key skips them. Text that converts to neither raises InvalidCastException.
            CreateMenuMnemonics()
        End If

#End Region

        'init Texts and Icons for the controls
        RDControl.InitTextsAndIcons()

        ' The status-bar controls are added only after the menus and RDControl texts are in place.
        AddControlsToStatusBar()

    End Sub

#End Region

#Region "Menu Mnemonics for IDE2008"
    ''' <summary>
    ''' Passes the bar manager and each of the seven top-level menus to
    ''' BExMenuSupport.CreateMnemonic. Its only caller in this class runs it after every caption has
    ''' been assigned.
    ''' </summary>
    Private Sub CreateMenuMnemonics()

        BExMenuSupport.CreateMnemonic(ctlMainFrameBarManager)
        BExMenuSupport.CreateMnemonic(mnuReport)
        BExMenuSupport.CreateMnemonic(mnuEdit)
        BExMenuSupport.CreateMnemonic(mnuView)
        BExMenuSupport.CreateMnemonic(mnuInsert)
        BExMenuSupport.CreateMnemonic(mnuFormat)
        BExMenuSupport.CreateMnemonic(mnuTools)
        BExMenuSupport.CreateMnemonic(mnuHelp)

    End Sub
#End Region

#Region "FillThemes()"
    ''' <summary>
    ''' Fills the theme combo with every theme key and preselects the default theme.
    ''' </summary>
    Public Sub FillThemes()
        ' Any failure while reading or filling themes is logged and swallowed, so the caller,
        ' including InitTextsAndIcons, carries on. The combo may be left partly filled if the loop
        ' throws midway.
        Try
            ' When no themes are available, the combo is returned untouched rather than cleared.
            If dramevel.bi.et.common.BExThemes.Themes Is Nothing Then
                Return
            End If
            Dim thmkey As String
            ' Clearing before the loop keeps repeated calls from adding duplicate entries.
            cmdThemes.ChoiceList.Clear()
            ' Each theme key is added in the collection's enumeration order.
            For Each thmkey In dramevel.bi.et.common.BExThemes.Themes
                cmdThemes.ChoiceList.Add(thmkey)
            Next
            ' The default theme is written straight into the text box, without checking that it
            ' appears among the choices just added.
            cmdThemes.TextBoxValue = dramevel.bi.et.common.BExThemes.DefaultTheme
        Catch ex As Exception
            ' The exception goes to the trace log with a fixed message and is not rethrown.
            common.appl.Log.Trace.Exception(ex, "Loading of BEx Themes failed")
        End Try
    End Sub
#End Region

#End Region

End Class
