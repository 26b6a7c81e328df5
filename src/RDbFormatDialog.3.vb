' Sizes the format preview and edits cell borders for the dialog, with every control event
' funnelled through a shared mInitializing guard so values set from code do not fire handlers
' again. The preview width and height combos are parsed, clamped, used to resize and centre
' pnlPreviewOuter, and then pnlPreview is re-rendered. Clicks on a border's visualization panel or
' apply panel, and changes to its visibility checkbox, go to ApplyBorder for the four outer edges
' (stored in Format) or to ApplyBorderInternal for the inner horizontal and vertical lines (stored
' in InternalBordersStyle). Six per-edge flags record that the current style was applied, so a
' repeat action removes that border instead. Changing the border style or width clears all six
' flags, which makes the next action apply again.
Imports System.Drawing
Imports System.Windows.Forms
Imports dramevel.bi.et.common.appl

Partial Public Class RDbFormatDialog
    Inherits System.Windows.Forms.UserControl


#Region "Preview of format settings"

    ''' <summary>
    ''' Resizes the preview box to the typed width and keeps it horizontally centred. Text changes
    ''' made by code while mInitializing is set are ignored here.
    ''' </summary>
    Private Sub cmbPreviewWidth_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPreviewWidth.TextChanged
        If Me.mInitializing Then
            Exit Sub
        End If
        Try
            Dim iNewWidth As Integer = -1
            Try
                ' Non-numeric text such as "abc" throws FormatException, and text too large for an
                ' Integer throws OverflowException; either one shows the error and leaves the
                ' preview unchanged.
                iNewWidth = Integer.Parse(cmbPreviewWidth.Text)
            Catch ex As Exception
                Message.Error(RDCommon.GetTextFromBW("752", "Input not valid", "", "", "", ""), RDCommon.GetTextFromBW("753", "Value must be an integer.", "", "", "", ""))
                Exit Sub
            End Try
            ' Widths from 0 to 335 inclusive pass unchanged. A negative entry resets to 130 and
            ' anything above 335 is clamped to 335.
            If iNewWidth < 0 OrElse iNewWidth > 335 Then
                If iNewWidth < 0 Then
                    iNewWidth = 130
                    ' The flag is raised around the write back to the combo so that the
                    ' TextChanged it raises exits at once instead of parsing again.
                    Me.mInitializing = True
                    cmbPreviewWidth.Text = "130"
                    Me.mInitializing = False
                Else
                    iNewWidth = 335
                    Me.mInitializing = True
                    cmbPreviewWidth.Text = "335"
                    Me.mInitializing = False
                End If
            End If
            Me.pnlPreviewOuter.Width = iNewWidth
            ' Centring: the left offset is half the leftover width of the content panel, and CInt
            ' rounds halves to even. With a content width of 400 and a box width of 335, the
            ' offset is 65 / 2 = 32.5, which becomes 32.
            pnlPreviewOuter.Left = CInt((Me.pnlPreviewContent.Width - Me.pnlPreviewOuter.Width) / 2)
            ' Re-render only after the outer panel has its final size and position, so the preview
            ' draws into the new bounds.
            pnlPreview.RenderContent()
        Catch ex As Exception
            dramevel.bi.et.common.appl.Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the width handler, applied to the preview height and the vertical position.
    ''' </summary>
    Private Sub cmbPreviewHeight_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPreviewHeight.TextChanged
        If Me.mInitializing Then
            Exit Sub
        End If
        Try
            Dim iNewHeight As Integer = -1
            Try
                iNewHeight = Integer.Parse(cmbPreviewHeight.Text)
            Catch ex As Exception
                Message.Error(RDCommon.GetTextFromBW("752", "Input not valid", "", "", "", ""), RDCommon.GetTextFromBW("753", "Value must be an integer.", "", "", "", ""))
                Exit Sub
            End Try
            ' Heights from 0 to 80 inclusive are kept. A negative value resets to 18 and a value
            ' above 80 is clamped to 80.
            If iNewHeight < 0 OrElse iNewHeight > 80 Then
                If iNewHeight < 0 Then
                    iNewHeight = 18
                    Me.mInitializing = True
                    cmbPreviewHeight.Text = "18"
                    Me.mInitializing = False
                Else
                    iNewHeight = 80
                    Me.mInitializing = True
                    cmbPreviewHeight.Text = "80"
                    Me.mInitializing = False
                End If
            End If
            Me.pnlPreviewOuter.Height = iNewHeight
            ' Vertical centring works the same way. For example, a content height of 100 and a box
            ' height of 18 gives (100 - 18) / 2 = 41.
            pnlPreviewOuter.Top = CInt((Me.pnlPreviewContent.Height - Me.pnlPreviewOuter.Height) / 2)
            pnlPreview.RenderContent()
        Catch ex As Exception
            dramevel.bi.et.common.appl.Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub txtPreviewText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPreviewText.TextChanged
        If Me.mInitializing Then
            Exit Sub
        End If
        ' Copies the sample text into the preview panel before rendering, so the preview always
        ' shows the current text box contents.
        pnlPreview.DisplayString = txtPreviewText.Text
        pnlPreview.RenderContent()
    End Sub


#End Region

#Region "Border formatting"
    ''' <summary>
    ''' Both the apply panel and the top visualization panel route here. Only a single left-button
    ''' press counts. The second MouseDown of a double-click has Clicks = 2 and is dropped, so a
    ''' double-click toggles the border once, not twice.
    ''' </summary>
    Private Sub pnlBorderApplyTop_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlBorderApplyTop.MouseDown, pnlBorderVisualizationTop.MouseDown
        If Me.mInitializing OrElse e.Clicks <> 1 OrElse e.Button <> MouseButtons.Left Then
            Exit Sub
        End If
        ApplyBorder(RDReportCommon.eBorderOrientation.Top, Me.pnlBorderVisualizationTop, Me.btnBorderVisibilityTop)
    End Sub

    Private Sub pnlBorderApplyBottom_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlBorderApplyBottom.MouseDown, pnlBorderVisualizationBottom.MouseDown
        If Me.mInitializing OrElse e.Clicks <> 1 OrElse e.Button <> MouseButtons.Left Then
            Exit Sub
        End If
        ApplyBorder(RDReportCommon.eBorderOrientation.Bottom, Me.pnlBorderVisualizationBottom, Me.btnBorderVisibilityBottom)
    End Sub

    Private Sub pnlBorderApplyRight_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlBorderApplyRight.MouseDown, pnlBorderVisualizationRight.MouseDown
        If Me.mInitializing OrElse e.Clicks <> 1 OrElse e.Button <> MouseButtons.Left Then
            Exit Sub
        End If
        ApplyBorder(RDReportCommon.eBorderOrientation.Right, Me.pnlBorderVisualizationRight, Me.btnBorderVisibilityRight)
    End Sub

    Private Sub pnlBorderApplyLeft_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlBorderApplyLeft.MouseDown, pnlBorderVisualizationLeft.MouseDown
        If Me.mInitializing OrElse e.Clicks <> 1 OrElse e.Button <> MouseButtons.Left Then
            Exit Sub
        End If
        ApplyBorder(RDReportCommon.eBorderOrientation.Left, Me.pnlBorderVisualizationLeft, Me.btnBorderVisibilityLeft)
    End Sub

    ''' <summary>
    ''' The inner horizontal line is keyed by the Top orientation in ApplyBorderInternal, which
    ''' stores it in InternalBordersStyle rather than in Format.
    ''' </summary>
    Private Sub pnlBorderApplyHorizontal_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlBorderApplyHorizontal.MouseDown, pnlBorderVisualizationHorizontal.MouseDown
        If Me.mInitializing OrElse e.Clicks <> 1 OrElse e.Button <> MouseButtons.Left Then
            Exit Sub
        End If
        ApplyBorderInternal(RDReportCommon.eBorderOrientation.Top, Me.pnlBorderVisualizationHorizontal, Me.btnBorderVisibilityHorizontal)
    End Sub

    ''' <summary>
    ''' The inner vertical line is keyed by the Left orientation and is handled by
    ''' ApplyBorderInternal in the same way as the horizontal one.
    ''' </summary>
    Private Sub pnlBorderApplyVertical_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlBorderApplyVertical.MouseDown, pnlBorderVisualizationVertical.MouseDown
        If Me.mInitializing OrElse e.Clicks <> 1 OrElse e.Button <> MouseButtons.Left Then
            Exit Sub
        End If
        ApplyBorderInternal(RDReportCommon.eBorderOrientation.Left, Me.pnlBorderVisualizationVertical, Me.btnBorderVisibilityVertical)
    End Sub

    ''' <summary>
    ''' The centre panel toggles both inner lines: first the horizontal line, then the vertical one,
    ''' each with its own flag. If only one of them is currently applied, that one is removed while
    ''' the other is applied.
    ''' </summary>
    Private Sub pnlBorderApplyCenter_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlBorderApplyCenter.MouseDown
        If Me.mInitializing OrElse e.Clicks <> 1 OrElse e.Button <> MouseButtons.Left Then
            Exit Sub
        End If
        ApplyBorderInternal(RDReportCommon.eBorderOrientation.Top, Me.pnlBorderVisualizationHorizontal, Me.btnBorderVisibilityHorizontal)
        ApplyBorderInternal(RDReportCommon.eBorderOrientation.Left, Me.pnlBorderVisualizationVertical, Me.btnBorderVisibilityVertical)
    End Sub

    ''' <summary>
    ''' The assigned value is not read: any assignment sets all six applied flags to Nothing. The
    ''' later "= True" checks then fail, so the next click or checkbox change applies the current
    ''' settings instead of removing the border.
    ''' </summary>
    Private WriteOnly Property SettingsAlreadyApplied() As Boolean
        Set(ByVal value As Boolean)
            Me.mSettingsAlreadyAppliedTop = Nothing
            Me.mSettingsAlreadyAppliedBottom = Nothing
            Me.mSettingsAlreadyAppliedRight = Nothing
            Me.mSettingsAlreadyAppliedLeft = Nothing
            Me.mSettingsAlreadyAppliedHorizontal = Nothing
            Me.mSettingsAlreadyAppliedVertical = Nothing
        End Set
    End Property

    ''' <summary>
    ''' A user change to the checkbox goes through the same toggle as a click. ApplyBorder then
    ''' writes the checkbox back from panel visibility under mInitializing, so that write does not
    ''' loop back here.
    ''' </summary>
    Private Sub btnBorderVisibilityTop_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBorderVisibilityTop.CheckedChanged
        If Me.mInitializing = True Then
            Exit Sub
        End If
        ApplyBorder(RDReportCommon.eBorderOrientation.Top, Me.pnlBorderVisualizationTop, btnBorderVisibilityTop)
    End Sub

    Private Sub btnBorderVisibilityBottom_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBorderVisibilityBottom.CheckedChanged
        If Me.mInitializing = True Then
            Exit Sub
        End If
        ApplyBorder(RDReportCommon.eBorderOrientation.Bottom, Me.pnlBorderVisualizationBottom, btnBorderVisibilityBottom)
    End Sub

    Private Sub btnBorderVisibilityLeft_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBorderVisibilityLeft.CheckedChanged
        If Me.mInitializing = True Then
            Exit Sub
        End If
        ApplyBorder(RDReportCommon.eBorderOrientation.Left, Me.pnlBorderVisualizationLeft, btnBorderVisibilityLeft)
    End Sub

    Private Sub btnBorderVisibilityRight_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBorderVisibilityRight.CheckedChanged
        If Me.mInitializing = True Then
            Exit Sub
        End If
        ApplyBorder(RDReportCommon.eBorderOrientation.Right, Me.pnlBorderVisualizationRight, btnBorderVisibilityRight)
    End Sub

    ''' <summary>
    ''' Inner-line checkboxes call ApplyBorderInternal, which does not re-render the preview after
    ''' it changes the line.
    ''' </summary>
    Private Sub btnBorderVisibilityHorizontal_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBorderVisibilityHorizontal.CheckedChanged
        If Me.mInitializing Then
            Exit Sub
        End If
        ApplyBorderInternal(RDReportCommon.eBorderOrientation.Top, Me.pnlBorderVisualizationHorizontal, btnBorderVisibilityHorizontal)
    End Sub

    Private Sub btnBorderVisibilityVertical_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBorderVisibilityVertical.CheckedChanged
        If Me.mInitializing Then
            Exit Sub
        End If
        ApplyBorderInternal(RDReportCommon.eBorderOrientation.Left, Me.pnlBorderVisualizationVertical, btnBorderVisibilityVertical)
    End Sub

    ''' <summary>
    ''' Changing the style marks every edge as not yet applied, so clicking an edge that is already
    ''' shown restyles it instead of removing it.
    ''' </summary>
    Private Sub cmbBorderStyleSelect_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbBorderStyleSelect.SelectedIndexChanged
        Me.SettingsAlreadyApplied = False
    End Sub

    ''' <summary>
    ''' The width combo resets the flags in the same way, so the next click redraws an edge with the
    ''' new width.
    ''' </summary>
    Private Sub cmbBorderWidthSelect_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbBorderWidthSelect.SelectedIndexChanged
        Me.SettingsAlreadyApplied = False
    End Sub

    ''' <summary>
    ''' Toggles one outer edge. If the edge is shown and its flag says the current settings were
    ''' applied, it is cleared to None with width 0 and hidden. Otherwise the selected style, width
    ''' and colour are written to Format, and the visualization panel is resized from the widths
    ''' Format then reports. iOrientation must be Top, Bottom, Left or Right; any other value only
    ''' logs a failure.
    ''' </summary>
    Private Sub ApplyBorder(ByVal iOrientation As RDReportCommon.eBorderOrientation, ByVal pnlBorderApply As Panel, ByVal btnBorderVisibility As CheckBox)
        If Me.mInitializing Then
            Exit Sub
        End If

        Try
            Dim bSettingsAlreadyApplied As Boolean = True
            ' Removal needs both conditions: the panel is visible and the edge's flag is True. A
            ' visible edge whose flag was cleared by a style or width change falls through and is
            ' re-applied.
            If pnlBorderApply.Visible = True Then
                Select Case iOrientation
                    Case RDReportCommon.eBorderOrientation.Top
                        If Me.mSettingsAlreadyAppliedTop = True Then
                            Format.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.None, 0, Nothing, 0, True, False, False, False)
                            pnlBorderApply.Visible = False
                            Me.mSettingsAlreadyAppliedTop = False
                            bSettingsAlreadyApplied = False
                        End If

                    Case RDReportCommon.eBorderOrientation.Bottom
                        If Me.mSettingsAlreadyAppliedBottom = True Then
                            Format.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.None, 0, Nothing, 0, True, False, False, False)
                            pnlBorderApply.Visible = False
                            Me.mSettingsAlreadyAppliedBottom = False
                            bSettingsAlreadyApplied = False
                        End If

                    Case RDReportCommon.eBorderOrientation.Left
                        If Me.mSettingsAlreadyAppliedLeft = True Then
                            Format.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.None, 0, Nothing, 0, True, False, False, False)
                            pnlBorderApply.Visible = False
                            Me.mSettingsAlreadyAppliedLeft = False
                            bSettingsAlreadyApplied = False
                        End If

                    Case RDReportCommon.eBorderOrientation.Right
                        If Me.mSettingsAlreadyAppliedRight = True Then
                            Format.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.None, 0, Nothing, 0, True, False, False, False)
                            pnlBorderApply.Visible = False
                            Me.mSettingsAlreadyAppliedRight = False
                            bSettingsAlreadyApplied = False
                        End If

                    Case Else
                        Log.Debug.Fail("Case Else", "")
                End Select
            End If

            ' Reaching this point means nothing was removed above, so the current combo settings
            ' are applied to the edge.
            If bSettingsAlreadyApplied = True Then
                Dim iBorderWidth As Integer = -1
                Dim bIsBorderSelected As Boolean = False
                Try
                    ' If the width text does not parse, iBorderWidth stays -1. The same happens
                    ' for an empty combo. For example, "2" gives width 2 and marks a width as
                    ' selected, while "" gives -1 and marks none.
                    iBorderWidth = Integer.Parse(Me.cmbBorderWidthSelect.Text)
                Catch ex As Exception
                    bIsBorderSelected = False
                End Try

                If iBorderWidth >= 0 Then
                    bIsBorderSelected = True
                Else
                    bIsBorderSelected = False
                End If

                Dim bCreateSystemBackColor As Boolean = False
                ' The chosen colour is copied to the visualization panel, and
                ' bCreateSystemBackColor is passed as True, only when a colour has actually been
                ' picked. Otherwise the panel keeps its current colour.
                If Me.mPnlBorderColorSelectBackColorEmpty = False Then
                    bCreateSystemBackColor = True
                    pnlBorderApply.BackColor = pnlBorderColorSelect.BackColor
                End If
                ' Index 0 (None) writes the style and hides the panel. Indexes 1 to 3 write Solid,
                ' Dashed or Dotted and show the panel. Any other index, including -1 when nothing
                ' is selected, only logs, and visibility stays as it was.
                Select Case Me.cmbBorderStyleSelect.SelectedIndex
                    Case 0  ' none
                        Format.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.None, iBorderWidth, pnlBorderColorSelect.BackColor, 0, True, bIsBorderSelected, bCreateSystemBackColor, False)
                        pnlBorderApply.Visible = False
                    Case 1  ' single
                        Format.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.Solid, iBorderWidth, pnlBorderColorSelect.BackColor, 0, True, bIsBorderSelected, bCreateSystemBackColor, False)
                        pnlBorderApply.Visible = True
                    Case 2
                        Format.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.Dashed, iBorderWidth, pnlBorderColorSelect.BackColor, 0, True, bIsBorderSelected, bCreateSystemBackColor, False)
                        pnlBorderApply.Visible = True
                    Case 3  ' dotted
                        Format.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.Dotted, iBorderWidth, pnlBorderColorSelect.BackColor, 0, True, bIsBorderSelected, bCreateSystemBackColor, False)
                        pnlBorderApply.Visible = True
                    Case Else
                        Log.Trace.Fail("not supported", "")
                End Select

                ' Panel sizes come from the widths Format reports after DefineBorder, not from the
                ' parsed text. Setting the flag here means the next action on this edge removes
                ' it.
                Select Case iOrientation
                    Case RDReportCommon.eBorderOrientation.Top
                        pnlBorderApply.Height = Format.CellStyle.BorderWidthTop
                        Me.mSettingsAlreadyAppliedTop = True

                    Case RDReportCommon.eBorderOrientation.Bottom
                        pnlBorderApply.Height = Format.CellStyle.BorderWidthBottom
                        ' The bottom panel is anchored so that its last row is 95. For example, a
                        ' width of 3 gives Top = 95 - 3 + 1 = 93, covering rows 93 to 95.
                        pnlBorderApply.Top = 95 - Format.CellStyle.BorderWidthBottom + 1
                        Me.mSettingsAlreadyAppliedBottom = True

                    Case RDReportCommon.eBorderOrientation.Left
                        pnlBorderApply.Width = Format.CellStyle.BorderWidthLead
                        Me.mSettingsAlreadyAppliedLeft = True

                    Case RDReportCommon.eBorderOrientation.Right
                        pnlBorderApply.Width = Format.CellStyle.BorderWidthTrail
                        ' The right panel is anchored in the same way to column 150. A width of 2
                        ' gives Left = 149, covering columns 149 and 150.
                        pnlBorderApply.Left = 150 - Format.CellStyle.BorderWidthTrail + 1
                        Me.mSettingsAlreadyAppliedRight = True

                    Case Else
                        Log.Debug.Fail("Case Else", "")
                End Select
            End If

            ' The checkbox mirrors the final panel visibility. The guard stops the CheckedChanged
            ' handler from calling ApplyBorder again while the checkbox is being updated.
            Me.mInitializing = True
            btnBorderVisibility.Checked = pnlBorderApply.Visible
            Me.mInitializing = False
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' Inner-line counterpart of ApplyBorder. It uses the same toggle rule but stores the result in
    ''' InternalBordersStyle and uses the Horizontal and Vertical flags. Top stands for the
    ''' horizontal line and Left for the vertical line; any other orientation only logs. It does not
    ''' call RenderContent.
    ''' </summary>
    Private Sub ApplyBorderInternal(ByVal iOrientation As RDReportCommon.eBorderOrientation, ByVal pnlBorderApply As Panel, ByVal btnBorderVisibility As CheckBox)
        If Me.mInitializing Then
            Exit Sub
        End If

        Try
            Dim bSettingsAlreadyApplied As Boolean = True
            If pnlBorderApply.Visible = True Then
                Select Case iOrientation
                    Case RDReportCommon.eBorderOrientation.Top
                        If Me.mSettingsAlreadyAppliedHorizontal = True Then
                            Me.InternalBordersStyle.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.None, 0, Nothing, 0, True, False, False, False)
                            pnlBorderApply.Visible = False
                            Me.mSettingsAlreadyAppliedHorizontal = False
                            bSettingsAlreadyApplied = False
                        End If

                    Case RDReportCommon.eBorderOrientation.Left
                        If Me.mSettingsAlreadyAppliedVertical = True Then
                            Me.InternalBordersStyle.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.None, 0, Nothing, 0, True, False, False, False)
                            pnlBorderApply.Visible = False
                            Me.mSettingsAlreadyAppliedVertical = False
                            bSettingsAlreadyApplied = False
                        End If

                    Case Else
                        Log.Debug.Fail("not supported", "")
                End Select
            End If

            If bSettingsAlreadyApplied = True Then
                Dim iBorderWidth As Integer = -1
                Dim bIsBorderSelected As Boolean = False
                Try
                    ' Width parsing and the colour rule are the same as in ApplyBorder: text that
                    ' does not parse leaves -1 and no width is selected.
                    iBorderWidth = Integer.Parse(Me.cmbBorderWidthSelect.Text)
                Catch ex As Exception
                    bIsBorderSelected = False
                End Try

                If iBorderWidth >= 0 Then
                    bIsBorderSelected = True
                Else
                    bIsBorderSelected = False
                End If

                Dim bCreateSystemBackColor As Boolean = False
                If Me.mPnlBorderColorSelectBackColorEmpty = False Then
                    bCreateSystemBackColor = True
                    pnlBorderApply.BackColor = pnlBorderColorSelect.BackColor
                End If
                ' Same mapping of style index to border style and panel visibility as for the
                ' outer edges, here written to InternalBordersStyle.
                Select Case Me.cmbBorderStyleSelect.SelectedIndex
                    Case 0  ' none
                        Me.InternalBordersStyle.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.None, iBorderWidth, pnlBorderColorSelect.BackColor, 0, True, bIsBorderSelected, bCreateSystemBackColor, False)
                        pnlBorderApply.Visible = False
                    Case 1  ' single
                        Me.InternalBordersStyle.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.Solid, iBorderWidth, pnlBorderColorSelect.BackColor, 0, True, bIsBorderSelected, bCreateSystemBackColor, False)
                        pnlBorderApply.Visible = True
                    Case 2
                        Me.InternalBordersStyle.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.Dashed, iBorderWidth, pnlBorderColorSelect.BackColor, 0, True, bIsBorderSelected, bCreateSystemBackColor, False)
                        pnlBorderApply.Visible = True
                    Case 3  ' dotted
                        Me.InternalBordersStyle.DefineBorder(iOrientation, RDCellStyle.eBorderStyle.Dotted, iBorderWidth, pnlBorderColorSelect.BackColor, 0, True, bIsBorderSelected, bCreateSystemBackColor, False)
                        pnlBorderApply.Visible = True
                    Case Else
                        Log.Trace.Fail("not supported", "")
                End Select

                Select Case iOrientation
                    Case RDReportCommon.eBorderOrientation.Top
                        pnlBorderApply.Height = Me.InternalBordersStyle.BorderWidthTop
                        ' The horizontal line is centred on row 56. A width of 1 sits at 56. Wider
                        ' lines move up by CInt(width / 2) - 1, and CInt rounds halves to even.
                        ' For example, width 2 gives 56 and width 3 gives 1.5, rounded to 2, so
                        ' 55.
                        If Me.InternalBordersStyle.BorderWidthTop = 1 Then
                            pnlBorderApply.Top = 56
                        Else
                            pnlBorderApply.Top = 56 - CInt(Me.InternalBordersStyle.BorderWidthTop / 2) + 1
                        End If
                        Me.mSettingsAlreadyAppliedHorizontal = True

                    Case RDReportCommon.eBorderOrientation.Left
                        pnlBorderApply.Width = Me.InternalBordersStyle.BorderWidthLead
                        ' The vertical line is centred on column 84 using the same rule. For
                        ' example, width 4 gives Left = 84 - 2 + 1 = 83.
                        If Me.InternalBordersStyle.BorderWidthLead = 1 Then
                            pnlBorderApply.Left = 84
                        Else
                            pnlBorderApply.Left = 84 - CInt(Me.InternalBordersStyle.BorderWidthLead / 2) + 1
                        End If
                        Me.mSettingsAlreadyAppliedVertical = True

                    Case Else
                        Log.Debug.Fail("Case Else", "")
                End Select
            End If

            ' Syncs the checkbox with the line's visibility under the guard so its CheckedChanged
            ' handler does not toggle the line a second time.
            Me.mInitializing = True
            btnBorderVisibility.Checked = pnlBorderApply.Visible
            Me.mInitializing = False
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub
#End Region

End Class
