Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools


Partial Public Class RDfMain
	Inherits System.Windows.Forms.Form


    Friend WithEvents ImgLMain As System.Windows.Forms.ImageList
    Friend WithEvents ctlPopUpCont As Syncfusion.Windows.Forms.PopupControlContainer
    Friend WithEvents ctlLabelUndoAction As System.Windows.Forms.Label
    Friend WithEvents ctlUndoListbox As System.Windows.Forms.ListBox
    Friend WithEvents tlbStandard As Syncfusion.Windows.Forms.Tools.XPMenus.Bar
    Friend WithEvents tlbMenu As Syncfusion.Windows.Forms.Tools.XPMenus.Bar
    Friend WithEvents tlbFormat As Syncfusion.Windows.Forms.Tools.XPMenus.Bar
    Friend WithEvents btnSearch As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents btnSearchNext As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents ctlMainFrameBarManager As Syncfusion.Windows.Forms.Tools.XPMenus.MainFrameBarManager
    Friend WithEvents MainStatusBar As dramevel.bi.et.common.BExSB.BExStatusBar
    Friend WithEvents mnuOpen As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdNew As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdOpen As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdClose As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdSave As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdSaveAs As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdExit As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdUndo As Syncfusion.Windows.Forms.Tools.XPMenus.DropDownBarItem
    Friend WithEvents cmdRedo As Syncfusion.Windows.Forms.Tools.XPMenus.DropDownBarItem
    Friend WithEvents mnuReport As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents mnuEdit As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents mnuView As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents mnuInsert As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents mnuFormat As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents mnuTools As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents cmdCut As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdCopy As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdPaste As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdDeleteReport As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdDelete As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdShowReportStructure As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdShowFieldCatalog As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdShowPropertiesDlg As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdShowFormatCatalog As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdInsertGrafic As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdInsertText As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdInsertChart As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdShowOptions As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdShowDocumentation As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdShowAboutBox As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents mnuHelp As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents cmdInsertSection As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdInsertPageHeader As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdInsertPageFooter As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents mnuWindow As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents cmdFormatBrush As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdFont As Syncfusion.Windows.Forms.Tools.XPMenus.ComboBoxBarItem
    Friend WithEvents cmdFontSize As Syncfusion.Windows.Forms.Tools.XPMenus.ComboBoxBarItem
    Friend WithEvents cmdBold As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdItalic As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdUnderline As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdAlignCenter As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdAlignRight As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdAlignTop As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdAlignBottom As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdColumnAlign As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdFillColor As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdFontColor As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdMergeCells As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdExecute As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdPrintPreview As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
End Class
