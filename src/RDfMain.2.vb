' Keeps the report designer main form's commands, status bar and undo/redo drop-down in step with
' the current report and selection. Events from RDControl (ElementChanged, NewReport,
' UndoStackChanged) lead to SetCommandStatus, which calls SetFormatCommandsStatus,
' SetCutCopyPasteStatus and SetInsertCommandsStatus, and reads the shared RDClipBoard,
' RDUndoFrameWork stacks and RDReportCommon header and footer. The status bar panels are created
' by AddControlsToStatusBar, which must run before RDControl raises its status events. A unit
' change sets mRatioFromPixels and mDecimalPlacesForDisplay, and the element size display then
' reads both. mUndoListIsRedo is set when the Undo or Redo drop-down opens and is read by the list
' box handlers that follow.
#Region " Imports "

Imports System
Imports System.IO
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms

imports dramevel.bi.et.common.BExSharedImageList
imports dramevel.bi.et.common.BExSB

Imports dramevel.bi.et.ReportDesigner.WindowsSamples
imports dramevel.bi.et.ReportDesigner.WindowsSamples.menus
imports dramevel.bi.et.common.appl

Imports dramevel.connectorFactories
imports dramevel.bi.et.BExDataProvider.names
imports dramevel.bi.et.BExDataProvider
imports Syncfusion.Windows.Forms.Tools.Enums
imports Syncfusion.Windows.Forms.Tools
imports System.Resources
imports System.Text.RegularExpressions
imports dramevel.bi.et.BExDataProvider.selector

#End Region

Partial Public Class RDfMain
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    'Events

#End Region

#Region "Statusbar"

    '######## Statusbar ############

#End Region

#Region "Commands"

    '######## Commandbuttons ############

    'File

    'Edit

    'View

    'Insert

    'Format
    Friend WithEvents cmdAlignLeft, cmdAlignMiddle As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem

#End Region

#Region " Handle CommandEnabled/Disabled "
    ''' <summary>
    ''' Starts with all four clipboard commands disabled, so Nothing or an element that cannot be
    ''' copied leaves them off. Paste and Paste Contents sit inside the CanCopy test, so they also
    ''' need a copyable element, a non-empty clipboard and the element's consent to take the stored
    ''' selection.
    ''' </summary>
    Private Sub SetCutCopyPasteStatus(ByVal iElement As IRD_Element)
        cmdCut.Enabled = False
        cmdCopy.Enabled = False
        cmdPaste.Enabled = False
        cmdPasteContents.Enabled = False
        If Not iElement Is Nothing Then
            If iElement.CanCopy Then
                cmdCut.Enabled = True
                cmdCopy.Enabled = True
                If Not RDClipBoard.isEmpty Then
                    cmdPaste.Enabled = iElement.CanPasteInto(RDClipBoard.StoredSelection)
                    cmdPasteContents.Enabled = iElement.CanPasteInto(RDClipBoard.StoredSelection)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recomputes every selection-dependent command. The argument is replaced by Nothing when the
    ''' document has no current selection, so a selection passed in by the caller cannot enable
    ''' anything once it is gone.
    ''' </summary>
    Private Sub SetCommandStatus(ByVal iElement As RDSelection)
        Dim lReport As RDReport

        ' Both buttons follow the framework stacks; e.g. after undoing the only command, UndoList
        ' holds 0 entries and RedoList 1, so only Redo is enabled.
        cmdUndo.Enabled = RDUndoFrameWork.UndoList.Count > 0
        cmdRedo.Enabled = RDUndoFrameWork.RedoList.Count > 0

        lReport = Me.RDControl.Controller.Report
        ' Delete Report needs a report that exists and is not flagged IsNew.
        cmdDeleteReport.Enabled = Not (lReport Is Nothing OrElse lReport.IsNew)
        ' Starts disabled; only the selector branch below turns it back on.
        cmdCheckDataprovider.Enabled = False

        ' Header and footer can be inserted only while none exists, so these commands never add a
        ' second one.
        cmdInsertPageHeader.Enabled = RDReportCommon.PageHeader Is Nothing
        cmdInsertPageFooter.Enabled = RDReportCommon.PageFooter Is Nothing

        If Me.RDControl.MainDocument.CurrentSelection Is Nothing Then iElement = Nothing

        ' Runs before the Nothing test so the format commands are also updated when nothing is
        ' selected; SetFormatCommandsStatus handles Nothing itself.
        SetFormatCommandsStatus(iElement)

        If iElement Is Nothing Then
            cmdDelete.Enabled = False
            ' With no element the caption falls back to text 226 ("Delete"); otherwise the element
            ' supplies its own MenuDeleteText.
            cmdDelete.Text = RDCommon.GetTextFromBW("226", "Delete")
            SetCutCopyPasteStatus(iElement)
            SetInsertCommandsStatus(False)
            cmdColumnAlign.Enabled = False
            cmdInsertRule.Enabled = False
            mnuFormatHierarchy.Visible = False
            cmdMergeCells.Enabled = False
            cmdUnmergeCells.Enabled = False
        Else
            cmdDelete.Enabled = iElement.CanDelete
            cmdDelete.Text = iElement.MenuDeleteText

            SetCutCopyPasteStatus(iElement)
            SetInsertCommandsStatus(iElement.CanInsert)

            Dim lElement As IRD_Element
            Dim lCreateRuleAllowed As Boolean = False 'Rules can't be created on page element
            Dim lShowHierarchyAllowed As Boolean = False

            ' Rule and hierarchy flags can only become True for an element whose block has
            ' BlockType "dynamic". With a dynamic query, blocks and groups are excluded and the
            ' element must sit at a row level above 0. Any other query type in such a block is
            ' handled as a selector and enables Check Dataprovider instead.
            If TypeOf iElement Is RDSelection Then
                lElement = iElement.RDElement
                If Not lElement Is Nothing AndAlso Not lElement.GetCorrespondingBlock Is Nothing Then
                    If lElement.GetCorrespondingBlock.BlockType = "dynamic" Then
                        If lElement.GetCorrespondingBlock.Query.QueryType = RDQuery.eQueryType.Dynamic Then
                            If TypeOf lElement Is RDBlock Or TypeOf lElement Is RDGroup Then ' no rule creation possible when block or group is selected
                                lCreateRuleAllowed = False 'Rules can't be created on group or block
                            ElseIf lElement.Level > 0 Then
                                ' RowDimensions is indexed by the element's Level; e.g. an element
                                ' at level 2 reads RowDimensions(2). Rules need a non-structure
                                ' dimension, and the hierarchy menu needs HierarchyActive on the
                                ' same dimension.
                                If Not CType(lElement.GetCorrespondingBlock.Query.RowDimensions(lElement.Level), RDDimension).IsStructure Then
                                    lCreateRuleAllowed = True
                                End If
                                If CType(lElement.GetCorrespondingBlock.Query.RowDimensions(lElement.Level), RDDimension).HierarchyActive Then lShowHierarchyAllowed = True
                            End If
                        Else ' selector
                            cmdCheckDataprovider.Enabled = True
                        End If
                    End If
                End If
            End If
            ' Both flags start False, so any failed condition above leaves Insert Rule disabled
            ' and the hierarchy menu hidden.
            cmdInsertRule.Enabled = lCreateRuleAllowed
            mnuFormatHierarchy.Visible = lShowHierarchyAllowed

            If TypeOf iElement Is RDSelection Then
                ' Merging and unmerging are decided by the selection itself.
                cmdMergeCells.Enabled = RDReportCommon.cRDSelection(iElement).CanMerge
                cmdUnmergeCells.Enabled = RDReportCommon.cRDSelection(iElement).CanUnmerge
            Else
                cmdMergeCells.Enabled = False
                cmdUnmergeCells.Enabled = False
            End If
        End If
        ' Delete Section depends only on whether the document has a current selection, not on the
        ' element passed in.
        If Me.RDControl.MainDocument.CurrentSelection Is Nothing Then
            cmdDeleteSection.Enabled = False
        Else
            cmdDeleteSection.Enabled = True
        End If
        'Column Alignment
        If Not lReport Is Nothing AndAlso lReport.Blocks.Count > 1 Then
            ' Reached when the report has at least two blocks. It runs after both branches above,
            ' so with two blocks Column Align is enabled even when nothing is selected.
            cmdColumnAlign.Enabled = True
        Else
            cmdColumnAlign.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Text, graphic and chart insertion share one flag, which comes from the element's CanInsert.
    ''' </summary>
    Private Sub SetInsertCommandsStatus(ByVal iStatus As Boolean)
        cmdInsertText.Enabled = iStatus
        cmdInsertGrafic.Enabled = iStatus
        cmdInsertChart.Enabled = iStatus
    End Sub

    ''' <summary>
    ''' Enables the format commands when the element allows formatting, then mirrors the element's
    ''' ToolbarFormat as swatch colours, font boxes and checked states. Swatches and font boxes are
    ''' reset first, so values from the previous selection never remain.
    ''' </summary>
    Private Sub SetFormatCommandsStatus(ByVal iElement As IRD_Element)
        Dim lhAlign As RDCellStyle.eHAlignVal
        Dim lvAlign As RDCellStyle.eVAlignVal
        Dim lIsEnabled As Boolean
        If iElement Is Nothing Then
            lIsEnabled = False
        Else
            lIsEnabled = iElement.CanFormat
        End If
        'set colors that can't be set to default, to avoid ugly looking colored buttons
        RepaintColor(cmdFontColor.ImageIndex, Color.LightGray)
        ' Both swatches are painted light gray until a style supplies a real colour.
        RepaintColor(cmdFillColor.ImageIndex, Color.LightGray)

        ' Cleared so the boxes stay blank when no text style is found.
        cmdFont.TextBoxValue = ""
        cmdFontSize.TextBoxValue = ""

        If lIsEnabled Then
            mnuFormat.Enabled = True
            cmdEditFormat.Enabled = True
            cmdFont.Enabled = True
            cmdFontSize.Enabled = True
            cmdFontColor.Enabled = True
            cmdBold.Enabled = True
            cmdItalic.Enabled = True
            cmdFillColor.Enabled = True
            cmdAlignCenter.Enabled = True
            cmdAlignLeft.Enabled = True
            cmdAlignRight.Enabled = True
            cmdAlignTop.Enabled = True
            cmdAlignMiddle.Enabled = True
            cmdAlignBottom.Enabled = True
            Dim lCellStyle As RDCellStyle
            Dim lTextStyle As RDTextStyle
            Dim lFormat As RDFormat
            ' An exception while reading the format is logged. The commands keep the enabled state
            ' set above, and the swatches stay gray.
            Try
                lFormat = iElement.ToolbarFormat(True)
                If Not lFormat Is Nothing Then
                    lCellStyle = lFormat.CellStyle
                    lTextStyle = lFormat.TextStyle
                    If Not lCellStyle Is Nothing Then
                        ' this code must run before CellstyleAlign
                        If iElement.DoesNotHaveCellFormat Then
                            ' The element has a cell style but takes no cell formatting. The fill
                            ' swatch turns black, and fill and all alignment buttons are unchecked
                            ' and disabled again, overriding the enabling above.
                            RepaintColor(cmdFillColor.ImageIndex, Color.Black)
                            mnuAlignment.Enabled = False
                            cmdAlignLeft.Checked = False
                            cmdAlignCenter.Checked = False
                            cmdAlignRight.Checked = False
                            cmdAlignTop.Checked = False
                            cmdAlignMiddle.Checked = False
                            cmdAlignBottom.Checked = False
                            cmdFillColor.Enabled = False
                            cmdAlignLeft.Enabled = False
                            cmdAlignCenter.Enabled = False
                            cmdAlignRight.Enabled = False
                            cmdAlignTop.Enabled = False
                            cmdAlignMiddle.Enabled = False
                            cmdAlignBottom.Enabled = False

                        Else
                            ' The fill swatch shows the cell's background colour.
                            RepaintColor(cmdFillColor.ImageIndex, lCellStyle.BackgroundColor)
                            lhAlign = lCellStyle.HorizontalAlign
                            ' BeginOfLine counts as Left and EndOfLine as Right, so either value
                            ' checks the same button. Any other horizontal value leaves all three
                            ' unchecked.
                            cmdAlignLeft.Checked = lhAlign = RDCellStyle.eHAlignVal.Left Or lhAlign = RDCellStyle.eHAlignVal.BeginOfLine
                            cmdAlignCenter.Checked = lhAlign = RDCellStyle.eHAlignVal.Center
                            cmdAlignRight.Checked = lhAlign = RDCellStyle.eHAlignVal.Right Or lhAlign = RDCellStyle.eHAlignVal.EndOfLine
                            ' Vertical alignment checks at most one of Top, Middle and Bottom; a
                            ' value outside these three leaves all unchecked.
                            lvAlign = lCellStyle.VerticalAlign
                            cmdAlignTop.Checked = lvAlign = RDCellStyle.eVAlignVal.Top
                            cmdAlignMiddle.Checked = lvAlign = RDCellStyle.eVAlignVal.Middle
                            cmdAlignBottom.Checked = lvAlign = RDCellStyle.eVAlignVal.Bottom

                            cmdFillColor.Enabled = True
                            mnuAlignment.Enabled = True
                            cmdAlignLeft.Enabled = True
                            cmdAlignCenter.Enabled = True
                            cmdAlignRight.Enabled = True
                            cmdAlignTop.Enabled = True
                            cmdAlignMiddle.Enabled = True
                            cmdAlignBottom.Enabled = True
                        End If

                    Else
                        Log.Debug.Fail("ohooo..")
                    End If
                    If Not lTextStyle Is Nothing Then
                        ' The font colour swatch and the font family and size boxes take their
                        ' values from the text style.
                        RepaintColor(cmdFontColor.ImageIndex, lTextStyle.TextColor)
                        cmdFont.TextBoxValue = lTextStyle.FontFamily
                        cmdFontSize.TextBoxValue = lTextStyle.FontSize
                        ' Bold is checked only for FontWeight Bold, and Italic only for FontStyle
                        ' Italic.
                        cmdBold.Checked = (lTextStyle.FontWeight = RDTextStyle.eFontWeight.Bold)
                        cmdItalic.Checked = (lTextStyle.FontStyle = RDTextStyle.eFontStyle.Italic)
                    Else
                        Log.Debug.Fail("ohooo..")
                    End If
                Else
                    Log.Debug.Fail("who does not have a format?")
                End If
            Catch ex As Exception
                Log.Debug.Exception(ex)
            End Try
            ' Both colour buttons are set to update their UI when the application is idle, after
            ' their swatch images were changed above.
            cmdFillColor.UpdateUIOnAppIdle = True
            cmdFontColor.UpdateUIOnAppIdle = True
            ' Borders follows the element's CanBorder, separately from the other format commands.
            cmdBorders.Enabled = iElement.CanBorder
        Else
            ' Formatting not allowed, or no element: every format command is disabled, including
            ' Borders.
            cmdEditFormat.Enabled = False
            cmdFont.Enabled = False
            cmdFontSize.Enabled = False
            cmdBold.Enabled = False
            cmdItalic.Enabled = False
            cmdUnderline.Enabled = False
            cmdFontColor.Enabled = False
            cmdFillColor.Enabled = False
            mnuAlignment.Enabled = False
            cmdAlignLeft.Enabled = False
            cmdAlignCenter.Enabled = False
            cmdAlignRight.Enabled = False
            cmdAlignTop.Enabled = False
            cmdAlignMiddle.Enabled = False
            cmdAlignBottom.Enabled = False
            cmdBorders.Enabled = False
        End If
        ' In both branches the Borders menu ends in the same state as the Borders command.
        mnuBorders.Enabled = cmdBorders.Enabled
    End Sub

    ''' <summary>
    ''' Paints iColor as a bar along the bottom of image iImageIndex of RDCommon.GlobalImageList
    ''' (the swatch of the font and fill colour buttons) and refreshes the bar items showing it.
    ''' An empty colour clears the bar.
    ''' </summary>
    Private Sub RepaintColor(ByVal iImageIndex As Integer, ByVal iColor As Color)
        Dim lImageList As ImageList = RDCommon.GlobalImageList
        ' A missing image list or an index outside it leaves the images and bar items unchanged.
        If lImageList Is Nothing OrElse iImageIndex < 0 OrElse iImageIndex >= lImageList.Images.Count Then
            Exit Sub
        End If
        ' Draws on a copy of the image; the copy then replaces the entry in the list.
        Dim lImage As New Bitmap(lImageList.Images(iImageIndex))
        Using lGraphics As Graphics = Graphics.FromImage(lImage)
            ' SourceCopy writes the brush colour over the pixels instead of blending with them, so
            ' a transparent colour really replaces the bar.
            lGraphics.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
            Using lBrush As New SolidBrush(iColor)
                ' Fills the bottom four pixel rows; e.g. a 16x16 image gets rows 12 to 15.
                lGraphics.FillRectangle(lBrush, 0, lImage.Height - 4, lImage.Width, 4)
            End Using
        End Using
        lImageList.Images(iImageIndex) = lImage
        For Each lItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem In ctlMainFrameBarManager.Items
            If lItem.ImageIndex = iImageIndex Then
                ' Each item gets the index it already had; that assignment is the only thing the
                ' loop does.
                lItem.ImageIndex = iImageIndex
            End If
        Next
    End Sub

#End Region

    ' Updating Statusbar
    Private Sub UpdateStatusbar(ByVal IString As String, ByVal iImageindex As Integer)
        ' Only panel 0 gets the text. Any exception while setting it is ignored, and the refresh
        ' still runs.
        Try
            MainStatusBar.Panels(0).Text = IString
        Catch
        End Try
        MainStatusBar.Refresh()
    End Sub

    ''' <summary>
    ''' Adds five text panels in this order: copy/cut, unit, size, selection, position. Each
    ''' RDControl status handler is subscribed right after the panel it writes, so the panels exist
    ''' before any update arrives.
    ''' </summary>
    Private Sub AddControlsToStatusBar()
        mStatusBarCopyCut = New RDStatusBarTextPanel
        mStatusBarCopyCut.Width = 200
        mStatusBarCopyCut.Content = ""
        MainStatusBar.AddPanel(mStatusBarCopyCut)


        mStatusBarUnit = New RDStatusBarTextPanel
        mStatusBarUnit.Width = 50
        mStatusBarUnit.Content = ""
        MainStatusBar.AddPanel(mStatusBarUnit)
        AddHandler Me.RDControl.StatusBarUpdateUnit, AddressOf UpdateUnitInStatusBar

        mStatusBarSize = New RDStatusBarTextPanel
        mStatusBarSize.Width = 120
        mStatusBarSize.Content = ""
        MainStatusBar.AddPanel(mStatusBarSize)
        AddHandler Me.RDControl.StatusBarUpdateElement, AddressOf UpdateElementInStatusBar

        mStatusBarSelection = New RDStatusBarTextPanel
        mStatusBarSelection.Width = 200
        mStatusBarSelection.Content = ""
        MainStatusBar.AddPanel(mStatusBarSelection)

        mStatusBarPosition = New RDStatusBarTextPanel
        mStatusBarPosition.Width = 120
        mStatusBarPosition.Content = ""
        MainStatusBar.AddPanel(mStatusBarPosition)
        AddHandler Me.RDControl.StatusBarUpdatePosition, AddressOf UpdatePositionInStatusBar

        'Hides some StatusBarPanels
        If Not RDReportCommon.UseExcelLikeNumbering Then
            ' Without Excel-like numbering these two panels are hidden. UpdateElementInStatusBar
            ' fills them only under that same setting.
            mStatusBarCopyCut.Visible = False
            mStatusBarSelection.Visible = False
        End If
    End Sub

    Private Sub UpdateElementInStatusBar(ByVal iElement As IRD_Element)
        ' Nothing clears the size and selection panels. The copy/cut panel keeps its last text.
        If iElement Is Nothing Then
            mStatusBarSize.Content = ""
            mStatusBarSelection.Content = ""
            Exit Sub
        End If
        If RDReportCommon.UseExcelLikeNumbering Then
            If iElement.GetCorrespondingBlock Is Nothing Then
                mStatusBarSelection.Content = ""
            Else
                ' Shows the block's PositionInCollection, then the translated coordinates of the
                ' selection, separated by " | ".
                mStatusBarSelection.Content = (iElement.GetCorrespondingBlock.PositionInCollection) & " | " & RDCommon.TranslateSelection(iElement.GetCoordinates)
            End If

            ' The copy/cut panel shows "EMPTY" or the mode, then the stored selection's
            ' coordinates, prefixed by the current element's block position when there is one.
            If RDClipBoard.isEmpty Then
                mStatusBarCopyCut.Content = "EMPTY"
            Else
                Dim lText As String = ""
                If RDClipBoard.IsCutMode Then
                    lText = "CUT | "
                Else
                    lText = "COPY | "
                End If
                If iElement.GetCorrespondingBlock Is Nothing Then
                    mStatusBarCopyCut.Content = lText & RDCommon.TranslateSelection(RDClipBoard.StoredSelection.GetCoordinates)
                Else
                    mStatusBarCopyCut.Content = lText & (iElement.GetCorrespondingBlock.PositionInCollection) & " | " & RDCommon.TranslateSelection(RDClipBoard.StoredSelection.GetCoordinates)
                End If
            End If
        End If

        ' A width or height of -1 means there is no size to show. Otherwise the pixel size is
        ' multiplied by mRatioFromPixels and rounded to the unit's decimals; e.g. a width of 200
        ' with ratio 0.5 and 2 decimals shows "W: 100".
        If iElement.Width <> -1 AndAlso iElement.Height <> -1 Then
            mStatusBarSize.Content = "W: " & CStr(Math.Round(iElement.Width * mRatioFromPixels, mDecimalPlacesForDisplay)) & "   H: " & CStr(Math.Round(iElement.Height * mRatioFromPixels, mDecimalPlacesForDisplay)) + ""
        Else
            mStatusBarSize.Content = ""
        End If
    End Sub


    Private Sub UpdatePositionInStatusBar(ByVal iLeft As Double, ByVal iTop As Double)
        ' Rounds to the current unit's decimals only; unlike the size panel, no ratio is applied
        ' here.
        mStatusBarPosition.Content = "X: " & CStr(Math.Round(iLeft, mDecimalPlacesForDisplay)) & "   Y: " & CStr(Math.Round(iTop, mDecimalPlacesForDisplay)) + ""
    End Sub


    ''' <summary>
    ''' Maps the ruler scale to a unit, shows its name and sets the decimals and the pixel ratio. It
    ''' then redraws the size and selection panels for the current selection, so the new unit shows
    ''' at once.
    ''' </summary>
    Private Sub UpdateUnitInStatusBar(ByVal iScale As RDRulerControl.enumScaleMode)

        Dim lUnit As RDReportCommon.eUnit
        Select Case iScale
            Case RDRulerControl.enumScaleMode.Inches
                mStatusBarUnit.Content = RDReportCommon.eUnit.inch.ToString
                lUnit = RDReportCommon.eUnit.inch
            Case RDRulerControl.enumScaleMode.Centimeter
                mStatusBarUnit.Content = RDReportCommon.eUnit.cm.ToString
                lUnit = RDReportCommon.eUnit.cm
            Case RDRulerControl.enumScaleMode.Pixels
                mStatusBarUnit.Content = RDReportCommon.eUnit.pixel.ToString
                lUnit = RDReportCommon.eUnit.pixel
            Case RDRulerControl.enumScaleMode.Points
                mStatusBarUnit.Content = RDReportCommon.eUnit.points.ToString
                lUnit = RDReportCommon.eUnit.points
            Case Else
                Log.Trace.Fail("not supported")
        End Select

        SetDecimalPlacesForDisplay(lUnit)
        ' The ratio converts from pixels to the chosen unit; UpdateElementInStatusBar multiplies
        ' element sizes by it.
        mRatioFromPixels = RDfPageSetup.GetRatio(RDReportCommon.eUnit.pixel, lUnit)

        If Me.RDControl.MainDocument.CurrentSelection Is Nothing Then
            UpdateElementInStatusBar(Nothing)
        Else
            UpdateElementInStatusBar(Me.RDControl.MainDocument.CurrentSelection.RDElement)
        End If

    End Sub

    ''' <summary>
    ''' cm and inch show 2 decimals, points 1 and pixels 0. Any other unit keeps the 0 from the
    ''' first assignment.
    ''' </summary>
    Private Sub SetDecimalPlacesForDisplay(ByVal iScale As RDReportCommon.eUnit)
        mDecimalPlacesForDisplay = 0
        Select Case iScale
            Case RDReportCommon.eUnit.cm
                mDecimalPlacesForDisplay = 2
            Case RDReportCommon.eUnit.inch
                mDecimalPlacesForDisplay = 2
            Case RDReportCommon.eUnit.pixel
                mDecimalPlacesForDisplay = 0
            Case RDReportCommon.eUnit.points
                mDecimalPlacesForDisplay = 1
        End Select
    End Sub

    Private Sub ActivateClipboard()
        ' Restores Ctrl+X, Ctrl+C and Ctrl+V on the bar items; DeActivateClipboard removes them
        ' again.
        cmdCut.Shortcut = Shortcut.CtrlX
        cmdCopy.Shortcut = Shortcut.CtrlC
        cmdPaste.Shortcut = Shortcut.CtrlV

    End Sub

    Private Sub DeActivateClipboard()
        'disable Shortcuts so they were handled by textbox of oldvalue
        cmdCut.Shortcut = Shortcut.None
        cmdCopy.Shortcut = Shortcut.None
        cmdPaste.Shortcut = Shortcut.None
    End Sub

    Private Sub RDControl_UndoStackChanged() Handles RDControl.UndoStackChanged
        Try
            ' Recomputes the commands from the current selection, so Undo and Redo follow the new
            ' stack counts.
            SetCommandStatus(Me.RDControl.MainDocument.CurrentSelection)

        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

    Private Sub RDControl_NewReport() Handles RDControl.NewReport
        Try
            If Not Me.RDControl.Controller.Report Is Nothing Then
                ' Save is enabled only while a report is loaded.
                cmdSave.Enabled = True
            Else
                cmdSave.Enabled = False
            End If
            SetAppTitle()

            ' Passing Nothing turns off the clipboard commands first and then recomputes the rest
            ' from the current selection.
            RDControl_ElementChanged(Nothing)

        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For an element that is not an RDSelection (a changed block, cell, ...) the remaining
    ''' commands follow the current selection, which the change keeps.
    ''' </summary>
    Private Sub RDControl_ElementChanged(ByVal iElement As IRD_Element) Handles RDControl.ElementChanged
        Try
            ' Clipboard state is first set from the changed element. SetCommandStatus calls
            ' SetCutCopyPasteStatus again with its own argument, so that later call decides the
            ' final clipboard state.
            SetCutCopyPasteStatus(iElement)

            If TypeOf iElement Is RDSelection Then
                SetCommandStatus(RDReportCommon.cRDSelection(iElement))
            Else
                SetCommandStatus(Me.RDControl.MainDocument.CurrentSelection)
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

    Private Sub RdControl_BeforeReportClose() Handles RDControl.BeforeReportClose
        Try
            ' Forwards the control's event as this form's BeforeCloseReport; exceptions from
            ' handlers are logged.
            RaiseEvent BeforeCloseReport()
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

    Private Sub DropDownBorder_Selected(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdBorders.Selected
        Try
            ' Each time Borders is selected, a new popup container with a new EditBorderCtl
            ' replaces the previous one and is sized to fit the control.
            Dim lPopupCtrlCont As Syncfusion.Windows.Forms.PopupControlContainer = New Syncfusion.Windows.Forms.PopupControlContainer

            Dim lEditBorderCtl As EditBorderCtl = New EditBorderCtl
            AddHandler lEditBorderCtl.SetBorder, AddressOf HandlerSetBorder
            cmdBorders.PopupControlContainer = lPopupCtrlCont
            cmdBorders.PopupControlContainer.Width = lEditBorderCtl.Width
            cmdBorders.PopupControlContainer.Height = lEditBorderCtl.Height
            cmdBorders.PopupControlContainer.Controls.Add(lEditBorderCtl)

        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

    Private Sub HandlerSetBorder(ByVal iBorder As RDReportCommon.eBorderOrientation)
        ' Closes the popup before passing the chosen orientation to RDControl.FormatSetBorder.
        cmdBorders.PopupControlContainer.HidePopup(Syncfusion.Windows.Forms.PopupCloseType.Done)
        Me.RDControl.FormatSetBorder(iBorder)
    End Sub

    ''' <summary>
    ''' Undo and Redo share ctlPopUpCont. Selecting either drop-down fills the list with that
    ''' stack, newest command first; mUndoListIsRedo remembers which one opened it.
    ''' </summary>
    Private mUndoListIsRedo As Boolean

    Private Sub DropDownUndoRedo_Selected(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUndo.Selected, cmdRedo.Selected
        Try
            ' The sender decides which stack fills the list; a command whose Operation is Nothing
            ' shows as an empty entry.
            mUndoListIsRedo = sender Is cmdRedo
            Dim lList As ArrayList = RDUndoFrameWork.UndoList
            If mUndoListIsRedo Then
                lList = RDUndoFrameWork.RedoList
            End If
            ctlUndoListbox.Items.Clear()
            For Each lCommand As RDCommandObject In lList
                ctlUndoListbox.Items.Add(If(lCommand.Operation, ""))
            Next
            ' The label shows a count of 0 until the mouse moves over an entry.
            SetUndoActionLabel(0)
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

    Private Sub SetUndoActionLabel(ByVal iCount As Integer)
        If mUndoListIsRedo Then
            ' The label reads the localized verb followed by the count, e.g. "Undo 3", with
            ' English fallback texts.
            ctlLabelUndoAction.Text = RDCommon.GetTextFromBW("222", "Redo") & " " & iCount
        Else
            ctlLabelUndoAction.Text = RDCommon.GetTextFromBW("221", "Undo") & " " & iCount
        End If
    End Sub

    ''' <summary>
    ''' Commands run newest first, so the mouse selects every entry from the top down to the one
    ''' under it.
    ''' </summary>
    Private Sub ctlUndoListbox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ctlUndoListbox.MouseMove
        Dim lIndex As Integer = ctlUndoListbox.IndexFromPoint(e.Location)
        If lIndex = ListBox.NoMatches Then
            Exit Sub
        End If
        ctlUndoListbox.BeginUpdate()
        For i As Integer = 0 To ctlUndoListbox.Items.Count - 1
            ' E.g. with the mouse over index 2, entries 0, 1 and 2 are selected and the label
            ' shows 3.
            ctlUndoListbox.SetSelected(i, i <= lIndex)
        Next
        ctlUndoListbox.EndUpdate()
        SetUndoActionLabel(lIndex + 1)
    End Sub

    Private Sub ctlUndoListbox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ctlUndoListbox.MouseUp
        Try
            ' NoMatches (-1) runs nothing and only closes the popup.
            Dim lIndex As Integer = ctlUndoListbox.IndexFromPoint(e.Location)
            ctlPopUpCont.HidePopup(Syncfusion.Windows.Forms.PopupCloseType.Done)
            ' Runs lIndex + 1 steps; e.g. a release over index 2 undoes or redoes three commands,
            ' after the popup is already closed.
            For i As Integer = 0 To lIndex
                If mUndoListIsRedo Then
                    RDUndoFrameWork.Redo()
                Else
                    RDUndoFrameWork.UnDo()
                End If
            Next
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

    Private Sub RDfMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            ' ExitApplication decides: True lets the form close and False cancels. If it throws,
            ' e.Cancel keeps the value it had before.
            If ExitApplication() Then
                e.Cancel = False
            Else
                e.Cancel = True
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

    Private Sub mnuView_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuView.Popup
        Try
            ' Each time the View menu opens, its checks are re-read from the docking visibility of
            ' the four panes, the page's group level setting and the ruler flag, so they match
            ' panes closed by other means.
            cmdShowReportStructure.Checked = Me.RDControl.DockingManager1.GetDockVisibility(Me.RDControl.trvwReport)
            cmdShowFieldCatalog.Checked = Me.RDControl.DockingManager1.GetDockVisibility(Me.RDControl.trvwFieldCatalog)
            cmdShowPropertiesDlg.Checked = Me.RDControl.DockingManager1.GetDockVisibility(Me.RDControl.RdPropertyContainer)
            cmdShowFormatCatalog.Checked = Me.RDControl.DockingManager1.GetDockVisibility(Me.RDControl.sgrdFormat)
            cmdShowGroupLevel.Checked = Me.RDControl.MainDocument.MainPage.ShowGroupLevel
            cmdShowRuler.Checked = RDCommon.RulerVisible
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

End Class
