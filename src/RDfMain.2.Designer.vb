Partial Class RDfMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents cmdZoom As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdShowRuler As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdInsertSectionQuery As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents mnuPublish As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents cmdPublishToPCD As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdInsertRow As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdLaunchQueryDesigner As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdLaunchWebAnalyzer As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdLaunchBroadcaster As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdPublishToRole As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdInsertReportHeader As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents mnuAlignment As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents ParentBarItem1 As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents cmdInsertRule As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdBorderAll As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdBorderTop As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdBorderRight As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents mnuBorders As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents cmdBorders As Syncfusion.Windows.Forms.Tools.XPMenus.DropDownBarItem
    Friend WithEvents cmdBordersBottom As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdBordersLeft As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdInsertReportFooter As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdBorderNone As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents ListBarItem1 As Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItem
    Friend WithEvents cmdThemes As Syncfusion.Windows.Forms.Tools.XPMenus.ComboBoxBarItem
    Friend WithEvents cmdShowGroupLevel As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdPageSetup As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdDeleteSection As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents RDControl As RDControl
    Friend WithEvents cmdEditFormat As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdCheckDataprovider As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdUnmergeCells As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdPasteContents As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdSaveToFile As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdStartTrace As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdStopTrace As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdRunTrace As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents mnuFormatHierarchy As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents cmdAddHierLevels As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdAddHierNodes As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Friend WithEvents cmdEditDescription As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem

End Class
