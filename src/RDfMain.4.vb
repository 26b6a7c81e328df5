' Code for the report designer's main window: it decides whether the window may close, sets up
' optional test and trace buttons when the form loads, sends every menu and toolbar click to the
' matching operation on RDControl, and refreshes the window title. ExitApplication and the load
' handler both branch on whether RDControl.Controller.Report is set, and the title code reads the
' same report. On close, the RDThreadController singleton is suspended while the user is asked to
' save, and then either stopped or restored. The click handler logs each action on entry and exit
' and updates the title only after the command finishes without an exception.
#Region "Imports"
Imports Microsoft.VisualBasic
Imports System.Xml
Imports Syncfusion.Windows.Forms.Tools.XPMenus

Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.Communication.BExURLServices
Imports dramevel.bi.et.Communication.BExCommRFC

Imports dramevel.bi.et.reportdesigner.RDCellComponent
Imports dramevel.bi.et.reportdesigner.RDCellStyle

Imports dramevel.bi.et.api
Imports dramevel.bi.et.Communication.RSR_DOCU_RFC
#End Region


''' <summary>
''' Report Designer Main-Form
''' </summary>
''' <remarks>
''' </remarks>

Partial Public Class RDfMain
    Inherits System.Windows.Forms.Form

    Public Delegate Sub BeforeCloseReportEventHandler()

#Region "Windows Form Designer generated fields"

#End Region


#Region "Form Code - Load, Close"

    ' ************************************************************************************************
    ' * Function:      Save all Data and close application
    ' *
    ' * Returns:       boolean:
    ' *                  True - Close Form 
    ' *                  False don't Close Form
    ' ************************************************************************************************
    Private Function _
    ExitApplication() As Boolean
        ' With no report open there is nothing to save, so the threads are stopped and closing is
        ' allowed without asking the user anything.
        If Me.RDControl.Controller.Report Is Nothing Then
            RDThreadController.Instance.Stop() '14.06.2010
            Return True
        End If

        Try
            ' The threads are suspended while the save question is open, and every path below then
            ' either stops them (the form closes) or restores them (the form stays open).
            RDThreadController.Instance.Suspend()
            Dim result As MsgBoxResult = Me.RDControl.Controller.SaveModifiedReport()

            ' Yes and No both end with the report closed and the form allowed to close. Any other
            ' answer, such as Cancel, falls to the Else branch.
            If ((result = MsgBoxResult.Yes) Or (result = MsgBoxResult.No)) Then
                ' The report is closed before the threads are stopped, so the threads are still
                ' under the controller while the report is torn down.
                Me.RDControl.Controller.CloseReport()
                RDThreadController.Instance.Stop() '14.06.2010
                Return True
            Else
                ' => cancel or error => do not close
                RDThreadController.Instance.Restore()
                ' False tells the caller to keep the form open. The threads were restored just
                ' above, so the designer carries on as it was before the close attempt.
                Return False
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
            RDThreadController.Instance.Stop()
            ' Any exception while saving or closing is logged and the threads are stopped, and True
            ' still lets the window close, so a failing save prompt never keeps the application open.
            Return True
        End Try
    End Function

    ' **********************************************************************************************************
    ' * Event Handler Procedures - RD Form
    ' **********************************************************************************************************

    ' ************************************************************************************************
    ' * Purpose: Handles Form-Load Event of RD-Main-Form.        
    ' *  FormName: RDfMain
    ' *  controlName: RDfMain
    ' *  Date: 27.05.2008
    ' ************************************************************************************************
    ''' <summary>
    ''' Handles Form-Load Event of RD-Main-Form. 
    ''' </summary>
    ''' <param name="sender">The Form</param>
    ''' <param name="e">EventArgs</param>
    ''' <remarks>OnLoad</remarks>
    Private Sub _
    RDfMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The setting is read under the "RD" key and defaults to False when it is missing, so the
        ' button appears only when test mode is switched on.
        cmdSaveToFile.Visible = False  ' to save the xml to disk as formula readable (workaround to check formulas, because for them RFC is not available)
        If BExRegistryServices.RegistryGetBool("RD", "TEST_MODE", False) Then cmdSaveToFile.Visible = True

        cmdStartTrace.Visible = False : cmdStopTrace.Visible = False : cmdRunTrace.Visible = False ' to start monitoring function calls in the Reportdesigner
        ' The three trace buttons are shown or hidden together. This setting is read with
        ' GetRegAppSettingBool, not RegistryGetBool as the test-mode flag is.
        If BExRegistryServices.GetRegAppSettingBool("RD", "TRACE", False) Then
            cmdStartTrace.Visible = True : cmdStopTrace.Visible = True : cmdRunTrace.Visible = True
        End If

        ' If no report is open yet, a new one is started, so the designer does not come up empty.
        If Me.RDControl.Controller.Report Is Nothing Then
            Me.RDControl.startNewReport()
        End If

        ' A ReportLoad redraw with no element is raised after the report exists, so that every
        ' view refreshes against it.
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ReportLoad, Nothing, Nothing)
    End Sub
#End Region


#Region "Menu Code - Handle Menu-Events and Code of XP-Toolbar"
    ''' <summary>
    ''' Handles Menu and Toolbar - ClickEvent
    ''' </summary>
    ''' <param name="sender">MainframeBarManager</param>
    ''' <param name="args">BarItemClickedEventArgs, the clicked item is .ClickedBarItem</param>
    Private Sub _
    MainFrameBarManager1_ItemClicked(ByVal sender As Object, ByVal args As Syncfusion.Windows.Forms.Tools.XPMenus.BarItemClickedEventArgs) Handles ctlMainFrameBarManager.ItemClicked
        ' All dispatch work sits inside one Try. An exception is logged as "Main Loop Catch" and
        ' swallowed, so the closing trace entry and the title update are skipped for that click.
        Try
            ' The "->" entry here pairs with the "<-" entry after the Select, so each command
            ' appears bracketed in the trace log.
            Log.Push(Log.Level.Trace, "-> User pressed item:" & args.ClickedBarItem.ID, Nothing)

            ' Always set focus to RDControl
            Me.RDControl.Focus()
            ' Focus and a refresh go to the designer control before any command runs, so editing
            ' commands act on it and not on the toolbar.
            Me.RDControl.Refresh()

            ' Event if user wants to insert Text or picture, so 2 steps could be done
            Dim strResult As String

            ' The clicked item's ID is compared with each command's ID in turn, and the first
            ' match runs. An ID that matches no case reaches Case Else.
            Select Case args.ClickedBarItem.ID
                ' Close does not leave the designer without a report: like New, it starts a fresh
                ' report.
                Case cmdNew.ID, cmdClose.ID
                    Me.RDControl.startNewReport()

                Case cmdOpen.ID
                    Me.RDControl.loadReport()

                Case cmdExit.ID
                    Me.Close()

                Case cmdSave.ID
                    Me.RDControl.SaveToBackend(False)

                Case cmdSaveAs.ID
                    ' The Boolean flag is the only difference between Save (False) and Save As
                    ' (True).
                    Me.RDControl.SaveToBackend(True)

                Case cmdSaveToFile.ID
                    Me.RDControl.SaveToFile()

                Case cmdDeleteReport.ID
                    Me.RDControl.DeleteReport()

                Case cmdPageSetup.ID
                    Me.RDControl.ShowPageSetup()

                Case cmdPrintPreview.ID
                    ' Print preview is served by the PDF export tool.
                    Me.RDControl.LaunchTool(RDCommon.eBExTool.ExportPDF, False)

                Case cmdPublishToRole.ID
                    Me.RDControl.LaunchTool(RDCommon.eBExTool.OpenSave, False)

                Case cmdPublishToPCD.ID
                    ' Publishing to PCD and launching the broadcaster use the same tool and differ
                    ' only in the Boolean flag passed to LaunchTool.
                    Me.RDControl.LaunchTool(RDCommon.eBExTool.Broadcaster, True)

                Case cmdLaunchBroadcaster.ID
                    Me.RDControl.LaunchTool(RDCommon.eBExTool.Broadcaster, False)

                Case cmdEditDescription.ID
                    Me.RDControl.EditDescription()

                Case cmdExecute.ID
                    Me.RDControl.Execute()

                Case cmdCut.ID
                    Me.RDControl.Cut()

                Case cmdCopy.ID
                    Me.RDControl.Copy()

                Case cmdPaste.ID
                    Me.RDControl.Paste()

                Case cmdPasteContents.ID

                    Me.RDControl.PasteContents()

                Case cmdDelete.ID
                    Me.RDControl.DeleteElement()

                Case cmdDeleteSection.ID
                    Me.RDControl.DeleteSection(True)

                Case cmdUndo.ID
                    RDUndoFrameWork.UnDo()

                Case cmdRedo.ID
                    RDUndoFrameWork.Redo()

                Case cmdShowReportStructure.ID
                    ' Checked holds the window's current state, and its negation is passed on.
                    ' Clicking a checked item therefore hides the window, and clicking an
                    ' unchecked one shows it.
                    Me.RDControl.SetWindowVisibility(RDCommon.eToggleVisibility.ReportStructure, Not cmdShowReportStructure.Checked)

                Case cmdShowFieldCatalog.ID
                    Me.RDControl.SetWindowVisibility(RDCommon.eToggleVisibility.FieldCatalog, Not cmdShowFieldCatalog.Checked)

                Case cmdShowPropertiesDlg.ID
                    Me.RDControl.SetWindowVisibility(RDCommon.eToggleVisibility.PropertyDlg, Not cmdShowPropertiesDlg.Checked)

                Case cmdShowFormatCatalog.ID
                    Me.RDControl.SetWindowVisibility(RDCommon.eToggleVisibility.FormatCatalog, Not cmdShowFormatCatalog.Checked)

                Case cmdShowGroupLevel.ID
                    Me.RDControl.SetWindowVisibility(RDCommon.eToggleVisibility.GroupLevel, Not cmdShowGroupLevel.Checked)

                Case cmdShowRuler.ID
                    Me.RDControl.SetWindowVisibility(RDCommon.eToggleVisibility.Ruler, Not cmdShowRuler.Checked)

                Case cmdInsertSectionQuery.ID
                    ' Section kinds are passed as literal strings ("dynamic", "PageHeader",
                    ' "PageFooter", "static") and must match what InsertSection expects.
                    Me.RDControl.InsertSection("dynamic")

                Case cmdCheckDataprovider.ID
                    Me.RDControl.UpdateQueryFields()

                Case cmdInsertPageHeader.ID
                    Me.RDControl.InsertSection("PageHeader")

                Case cmdInsertPageFooter.ID
                    Me.RDControl.InsertSection("PageFooter")

                Case cmdInsertSection.ID
                    Me.RDControl.InsertSection("static")

                Case cmdInsertText.ID
                    ' The text, graphic and chart commands share InsertIntoCell. Only the
                    ' component type differs.
                    Me.RDControl.InsertIntoCell(eComponentType.CustomText)

                Case cmdInsertGrafic.ID
                    Me.RDControl.InsertIntoCell(eComponentType.Image)

                Case cmdInsertChart.ID
                    Me.RDControl.InsertIntoCell(eComponentType.BWChart)

                Case cmdEditFormat.ID
                    Me.RDControl.EditFormat()

                Case cmdThemes.ID

                    ' The theme name is taken from the combo box text as typed or selected.
                    Me.RDControl.SwitchTheme(cmdThemes.TextBoxValue)


                Case cmdFont.ID
#Region "Font"
                    ' The font name comes from the box text. After it is applied, it is added to
                    ' the choice list only if it is not already there. Entering "Arial" twice
                    ' therefore adds it once.
                    strResult = cmdFont.TextBoxValue

                    Me.RDControl.FormatFont(cmdFont.ID, strResult)

                    If Not cmdFont.ChoiceList.Contains(strResult) Then
                        cmdFont.ChoiceList.Add(strResult)
                    End If
#End Region

                Case cmdFontSize.ID
                    ' The size is passed as raw text. Unlike font names, sizes are never added to
                    ' the choice list.
                    Me.RDControl.FormatFont(cmdFontSize.ID, cmdFontSize.TextBoxValue)

                Case cmdBorderNone.ID
#Region "Border: None"
                    ' Each border button maps to one orientation value; None removes borders.
                    Me.RDControl.FormatSetBorder(RDReportCommon.eBorderOrientation.None)
#End Region

                Case cmdBorderAll.ID
#Region "Border: All"

                    Me.RDControl.FormatSetBorder(RDReportCommon.eBorderOrientation.All)
#End Region

                Case cmdBorderRight.ID
#Region "Border: Right"

                    Me.RDControl.FormatSetBorder(RDReportCommon.eBorderOrientation.Right)

#End Region

                Case cmdBordersLeft.ID
#Region "Border: Left"

                    Me.RDControl.FormatSetBorder(RDReportCommon.eBorderOrientation.Left)
#End Region

                Case cmdBorderTop.ID
#Region "Border: Top"

                    Me.RDControl.FormatSetBorder(RDReportCommon.eBorderOrientation.Top)
#End Region

                Case cmdBordersBottom.ID
#Region "Border: Bottom"
                    Me.RDControl.FormatSetBorder(RDReportCommon.eBorderOrientation.Bottom)
#End Region
                Case cmdInsertRule.ID
                    Me.RDControl.InsertRule()

                Case cmdAddHierLevels.ID
                    Me.RDControl.InsertHierRowpatterns(True)


                Case cmdAddHierNodes.ID
                    Me.RDControl.InsertHierRowpatterns(False)


                Case cmdLaunchQueryDesigner.ID
                    Me.RDControl.LaunchTool(RDCommon.eBExTool.QueryDesigner, False)

                Case cmdLaunchWebAnalyzer.ID
                    Me.RDControl.LaunchTool(RDCommon.eBExTool.WebAnalyzer, False)

                Case cmdShowOptions.ID
                    Me.RDControl.ShowOptions()

                Case cmdShowDocumentation.ID
                    Try
                        ' Only CommunicationError from building the help URL or opening it is
                        ' handled here; it shows text 723, with an English fallback. Any other
                        ' exception goes to the outer catch.
                        System.Diagnostics.Process.Start(BExURLServices.GetDocuUrl(BExURLServices.BExTopic.RD_ReportDesigner, "", Nothing))
                    Catch ex As BExURLServices.CommunicationError
                        Message.Error("", RDCommon.GetTextFromBW("723", "Error in help command", "", "", "", ""))
                    End Try

                Case cmdShowAboutBox.ID
                    Me.RDControl.ShowAboutBox()

                Case cmdFillColor.ID
                    'ex ColorSelection:
                    Me.RDControl.FormatColor(cmdFillColor.ID)

                Case cmdFontColor.ID
                    'ex ColorSelection:
                    Me.RDControl.FormatColor(cmdFontColor.ID)

                Case cmdBold.ID
                    ' Bold and italic are passed as lowercase style names. No underline command is
                    ' routed here.
                    Me.RDControl.FormatBIU("bold")

                Case cmdItalic.ID
                    Me.RDControl.FormatBIU("italic")

                ' Horizontal alignments pass eHAlignVal values and vertical alignments pass
                ' eVAlignVal values, both to FormatSetAlignment.
                Case cmdAlignLeft.ID : Me.RDControl.FormatSetAlignment(RDCellStyle.eHAlignVal.Left)
                Case cmdAlignCenter.ID : Me.RDControl.FormatSetAlignment(RDCellStyle.eHAlignVal.Center)
                Case cmdAlignRight.ID : Me.RDControl.FormatSetAlignment(RDCellStyle.eHAlignVal.Right)

                Case cmdAlignTop.ID : Me.RDControl.FormatSetAlignment(RDCellStyle.eVAlignVal.Top)
                Case cmdAlignMiddle.ID : Me.RDControl.FormatSetAlignment(RDCellStyle.eVAlignVal.Middle)
                Case cmdAlignBottom.ID : Me.RDControl.FormatSetAlignment(RDCellStyle.eVAlignVal.Bottom)

                Case cmdMergeCells.ID
                    Me.RDControl.MergeCells()

#Region "Unmergecells, SaveAsTemplate, Aligncolumn, Border, Traces"

                Case cmdUnmergeCells.ID
                    Me.RDControl.UnMergeCells()

                Case "SaveAsTemplate"


                Case cmdColumnAlign.ID
                    Me.RDControl.AlignColumns()

#Region "Border"
                Case cmdBorders.ID
                    ' The general Borders button does the same as Border: All.
                    Me.RDControl.FormatSetBorder(RDReportCommon.eBorderOrientation.All)

#End Region

#Region "TraceActions"
                Case cmdStartTrace.ID
                    Me.RDControl.StartTrace()

                Case cmdStopTrace.ID
                    Me.RDControl.StopTrace()

                Case cmdRunTrace.ID
                    Me.RDControl.RunTrace()
#End Region


#End Region

                Case Else
                    ' An unknown command ID is reported as a debug failure. Nothing else happens,
                    ' and the title is still refreshed.
                    Log.Debug.Fail("Case Else", "")
            End Select
            ' The title is refreshed after each command that completes, because opening, creating
            ' or saving as can change the report's description and technical name.
            Log.Push(Log.Level.Trace, "<- User pressed item:" & args.ClickedBarItem.ID, Nothing)

            ' BIWP-12550 set Title
            SetAppTitle()

        Catch ex As Exception
            Log.Trace.Exception(ex, "Main Loop Catch")
        End Try
    End Sub


    ''' <summary>
    ''' The title is built from RDReportCommon.BExRD, plus " - Description [TechName]" when a report
    ''' is open. For example, a report with description "Sales" and technical name "ZSALES" gives
    ''' BExRD &amp; " - Sales [ZSALES]".
    ''' </summary>
    Private Sub _
    SetAppTitle()
        ' BIWP-12550 set Title
        Dim strMainTitle As String = RDReportCommon.BExRD
        ' With no report there is no description or technical name to show, so the title falls
        ' back to the bare product text.
        If Not Me.RDControl.Controller.Report Is Nothing Then
            Me.Text = strMainTitle _
                      & " - " & RDControl.Controller.Report.Description _
                      & " [" & RDControl.Controller.Report.TechName & "]"
        Else
            Me.Text = strMainTitle
        End If
    End Sub

#End Region

End Class
