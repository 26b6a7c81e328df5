' A property panel for one component of a report cell. Initialize binds the element, shows or
' hides controls by component type, and fills in the image size, keep-ratio and type fields. Each
' control's event handler writes edits back into the bound element and reports them through
' RDReportCommon.OnElementChanged with a redraw mode. While the code itself writes into controls,
' the inherited InitializingJustNow flag is raised so that value-changed handlers do not write
' back. Text is committed on Leave, on Escape or on a plain Enter through SaveComponentText.
Imports dramevel.bi.et.common.appl

Partial Public Class RDPropertyCellComp

#Region "Class Fields"

    ''' <summary>
    ''' Set by KeyDown when Enter commits the text and cleared by the next KeyPress, which it
    ''' suppresses, so the Enter character never reaches the text box.
    ''' </summary>
    Private mDoNotProcessPress As Boolean = False

#End Region

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' iRDbElement must be an RDCellComponent whose Parent is a cRDCell. Any exception is only
    ''' logged, and the flag is reset after the Try, so the handlers come back to life even after a
    ''' failure.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal iRDbElement As IRD_Element)
        InitializingJustNow = True
        Try

            InitializeBase(iRDbElement)

            ' The mime select button is kept only when Info.Backend.isMinimumSP12 holds; the
            ' branches below may hide it further.
            If Not Info.Backend.isMinimumSP12 Then
                Me.btnMimeSelect.Visible = False
            End If

            ' Every component-only control starts hidden, and only the Image branch turns them
            ' back on.
            pnlMainComponent.Visible = False
            lblType.Visible = False
            cmbType.Visible = False

            Dim lRDCellComp As RDCellComponent = CType(iRDbElement, RDCellComponent)

            Select Case lRDCellComp.Type
                Case RDCellComponent.eComponentType.CustomText
                    Log.Trace.Fail("not longer supported", "")

                ' Field-like components show their display string read-only; disabling the image
                ' group keeps the size and ratio handlers from ever firing for them.
                Case _
                    RDCellComponent.eComponentType.TextElement, _
                    RDCellComponent.eComponentType.FilterElement, _
                    RDCellComponent.eComponentType.VariableElement, _
                    RDCellComponent.eComponentType.ReportField
                    Me.grpImg.Enabled = False

                    Me.txtText.Enabled = False
                    Me.txtText.Text = iRDbElement.DisplayString

                    Me.btnMimeSelect.Visible = False

                ' For images the text box holds the link, not display text, and its label is
                ' changed to match.
                Case RDCellComponent.eComponentType.Image
                    pnlMainComponent.Visible = True
                    txtText.Text = lRDCellComp.Link
                    lblText.Text = RDCommon.GetTextFromBW("431", "Mime", "", "", "", "")
                    Me.nmcHeight.Value = lRDCellComp.ImageHeight
                    Me.nmcWidth.Value = lRDCellComp.ImageWidth
                    Me.chkKeepRatio.Checked = lRDCellComp.KeepRatio
                    Me.lblType.Text = RDCommon.GetTextFromBW("???", "Type", "", "", "", "")
                    ' The item order must match the index mapping both here and in
                    ' cmbType_SelectedIndexChanged: 0 gif, 1 jpg, 2 undefined.
                    cmbType.Items.Add("gif")
                    cmbType.Items.Add("jpg/jpeg")
                    cmbType.Items.Add(RDCommon.GetTextFromBW("M10", "undefined", "", "", "", ""))
                    Select Case lRDCellComp.ImageType
                        Case RDCellComponent.eImageType.gif
                            ' Setting SelectedIndex raises cmbType_SelectedIndexChanged, which
                            ' returns at once because InitializingJustNow is True.
                            Me.cmbType.SelectedIndex = 0
                        Case RDCellComponent.eImageType.jpg
                            Me.cmbType.SelectedIndex = 1
                        Case RDCellComponent.eImageType.undefined
                            Me.cmbType.SelectedIndex = 2
                        Case Else
                            Log.Trace.Fail("not possible", "")
                    End Select

                    ' The type can be edited only when isMinimumSP12 is false; otherwise the combo
                    ' is shown but disabled.
                    If Info.Backend.isMinimumSP12 Then
                        Me.cmbType.Enabled = False
                    Else
                        Me.cmbType.Enabled = True
                    End If

                    Me.lblType.Visible = True
                    Me.cmbType.Visible = True

                Case RDCellComponent.eComponentType.ExpanderImage
                    pnlMainComponent.Visible = False
                Case Else
                    Log.Debug.Fail("Case Else", "")

            End Select

            lblWidth.Text = RDCommon.GetTextFromBW("405", "Width", "", "", "", "")
            lblHeight.Text = RDCommon.GetTextFromBW("406", "Height", "", "", "", "")
            chkKeepRatio.Text = RDCommon.GetTextFromBW("407", "Keep Ratio", "", "", "", "")
            grpImg.Text = RDCommon.GetTextFromBW("408", "Image", "", "", "", "")

            ' The upper position bound is the parent cell's component count, so a cell with three
            ' components allows positions up to 3.
            Me.numPosition.Maximum = RDReportCommon.cRDCell(lRDCellComp.Parent).Components.Count
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
        InitializingJustNow = False
    End Sub

    Private Sub txtText_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtText.KeyDown
        If e.KeyCode = Keys.Escape Then
            SaveComponentText()
            e.Handled = True
        ElseIf e.KeyCode = Keys.Enter And (Keys.Shift And Control.ModifierKeys) <> Keys.Shift And (Keys.Control And Control.ModifierKeys) <> Keys.Control Then
            SaveComponentText()
            mDoNotProcessPress = True
            e.Handled = True
        End If
    End Sub

    Private Sub txtText_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtText.KeyPress
        If mDoNotProcessPress Then
            mDoNotProcessPress = False
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The old width is read from the element before it is overwritten, and that ratio rescales the
    ''' height. For example, width 100 to 150 gives ratio 1.5, so height 40 becomes 60.
    ''' </summary>
    Private Sub nmcWidth_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nmcWidth.ValueChanged
        Try
            If InitializingJustNow Then Return
            Dim lcomp As RDCellComponent = CType(pRDbElement, RDCellComponent)
            Dim ratio As Double
            ratio = nmcWidth.Value / lcomp.ImageWidth
            lcomp.ImageWidth = nmcWidth.Value
            If chkKeepRatio.Checked Then
                ' Raising the flag stops nmcHeight_ValueChanged from rescaling the width back in
                ' turn, which would otherwise bounce between the two handlers.
                InitializingJustNow = True
                Try
                    ' A scaled value outside the control's Minimum or Maximum throws
                    ' ArgumentOutOfRangeException. The Finally still clears the flag, and the
                    ' exception is logged, with ImageWidth already updated but ImageHeight not.
                    nmcHeight.Value *= CDec(ratio)
                Finally
                    InitializingJustNow = False
                End Try
                lcomp.ImageHeight = nmcHeight.Value
            End If

            ' A size change needs a layout pass as well as a data refresh.
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.doLayout Or RDCommon.RedrawMode.doDataToScreen, pRDbElement, Nothing)
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' This mirrors nmcWidth_ValueChanged with the roles swapped. For example, height 40 to 20
    ''' gives ratio 0.5, so width 150 becomes 75.
    ''' </summary>
    Private Sub nmcHeight_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nmcHeight.ValueChanged
        Try
            If InitializingJustNow Then Return
            Dim lcomp As RDCellComponent = CType(pRDbElement, RDCellComponent)
            Dim ratio As Double
            ratio = nmcHeight.Value / lcomp.ImageHeight
            lcomp.ImageHeight = nmcHeight.Value
            If chkKeepRatio.Checked Then
                InitializingJustNow = True
                Try
                    nmcWidth.Value *= CDec(ratio)
                Finally
                    InitializingJustNow = False
                End Try
                lcomp.ImageWidth = nmcWidth.Value
            End If

            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.doLayout Or RDCommon.RedrawMode.doDataToScreen, pRDbElement, Nothing)
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' There is no InitializingJustNow check here, so the Checked assignment in Initialize also
    ''' runs this and writes the same value back.
    ''' </summary>
    Private Sub chkKeepRatio_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkKeepRatio.CheckedChanged
        Try
            Dim lcomp As RDCellComponent = CType(pRDbElement, RDCellComponent)
            lcomp.KeepRatio = chkKeepRatio.Checked
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The control's own height follows the panel, so hiding the component panel collapses the
    ''' whole property control.
    ''' </summary>
    Private Sub pnlMainComponent_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlMainComponent.VisibleChanged
        Try
            If pnlMainComponent.Visible Then
                Me.Height = pnlMainPropertiesGeneral.Height + pnlMainSpecific.Height + pnlMainComponent.Height + 20
            Else
                Me.Height = pnlMainPropertiesGeneral.Height + pnlMainSpecific.Height + 15
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub txtText_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtText.Leave
        SaveComponentText()
    End Sub

    ''' <summary>
    ''' Only CustomText and Image change anything. Every path that does not return early still ends
    ''' in OnElementChanged, including the unsupported types.
    ''' </summary>
    Private Sub SaveComponentText()

        Dim lComp As RDCellComponent = CType(pRDbElement, RDCellComponent)
        Dim hasSuccessfully As Boolean = False
        Dim lCommand As RDCommandObject = Nothing
        Select Case lComp.Type
            Case RDCellComponent.eComponentType.CustomText
                If pRDbElement.DisplayString <> txtText.Text Then
                    ' The command is built before the assignment so that it captures the old
                    ' DisplayString next to the new text.
                    lCommand = New RDCommandObject(pRDbElement, RDCommon.GetTextFromBW("252", "Text"), "set_DisplayString", "set_DisplayString", New RDCommand.SetDisplayString(pRDbElement.DisplayString, txtText.Text).GetParams)
                    pRDbElement.DisplayString = txtText.Text
                Else
                    Return
                End If
            Case RDCellComponent.eComponentType.BWField
                Log.Debug.Fail("not supported", "")
                txtText.Enabled = False
            Case RDCellComponent.eComponentType.Image
                ' The comparison uses the untrimmed text while the stored link is trimmed, so text
                ' that differs only by surrounding spaces still reloads.
                If lComp.Link = txtText.Text Then
                    Return
                Else
                    lComp.Link = txtText.Text.Trim
                    hasSuccessfully = lComp.ReloadImageFromMime(True, True)
                End If
            Case RDCellComponent.eComponentType.ExpanderImage
                Log.Debug.Fail("not supported", "")
            Case RDCellComponent.eComponentType.BWChart
                Log.Debug.Fail("not possible", "")
            Case Else
                Log.Debug.Fail("Case Else", "")
        End Select
        ' A successful reload redraws the whole corresponding block with formatting regenerated.
        ' Otherwise only this component's data is refreshed, passing lCommand, which is set only
        ' in the CustomText case.
        If hasSuccessfully Then
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.doFormattingCRGeneration Or RDCommon.RedrawMode.doDataToScreen, lComp.GetCorrespondingBlock, Nothing)
        Else
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.doDataToScreen, lComp, lCommand)
        End If
    End Sub

    ''' <summary>
    ''' When SelectImageFromMime returns True, the element's link, size and name are copied into the
    ''' controls. hasSuccessfully then picks the redraw scope, as in SaveComponentText.
    ''' </summary>
    Private Sub btnMimeSelect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMimeSelect.Click

        Dim lComp As RDCellComponent = CType(pRDbElement, RDCellComponent)

        Dim hasSuccessfully As Boolean = False
        If lComp.SelectImageFromMime(hasSuccessfully) Then
            ' The flag keeps the width and height handlers from rescaling and pushing these values
            ' back into the element.
            InitializingJustNow = True

            Me.txtText.Text = lComp.Link
            Me.nmcWidth.Value = lComp.ImageWidth
            Me.nmcHeight.Value = lComp.ImageHeight

            Me.txtName.Text = lComp.Name

            InitializingJustNow = False

            If hasSuccessfully Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.doFormattingCRGeneration Or RDCommon.RedrawMode.doDataToScreen, pRDbElement.GetCorrespondingBlock, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.doDataToScreen, pRDbElement, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The selected index maps back to the image type in the same order the items were added in
    ''' Initialize.
    ''' </summary>
    Private Sub cmbType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbType.SelectedIndexChanged
        Try
            If Me.InitializingJustNow Then Return

            Dim lImage As RDCellComponent = CType(pRDbElement, RDCellComponent)
            Select Case cmbType.SelectedIndex
                Case 0
                    lImage.ImageType = RDCellComponent.eImageType.gif
                Case 1
                    lImage.ImageType = RDCellComponent.eImageType.jpg
                Case 2
                    lImage.ImageType = RDCellComponent.eImageType.undefined
                Case Else
                    Log.Trace.Fail("NI", "")
            End Select

            ' Assigning Link to itself runs its property setter again, now with the new ImageType
            ' in place.
            lImage.Link = lImage.Link

            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.doDataToScreen, pRDbElement, Nothing)
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

End Class
