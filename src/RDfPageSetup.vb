' Dialog that edits a report's page setup (paper size, display unit, orientation and margins) and
' draws a scaled preview of the page and its printable area. InitDlg loads a setup whose sizes are
' in pixels, and the unit combo then converts the six numeric fields into the chosen unit. Each
' field handler keeps the margins inside the page, re-detects a predefined paper size, derives the
' orientation from width and height, and redraws the preview. The shared flag pValueUpdate stops
' handlers from reacting to values set by code. Apply and OK call ApplyChanges, which converts the
' fields back to pixels, stores a new setup on the report, sets the design and ruler unit, and
' triggers a redraw.
Partial Public Class RDfPageSetup
    ''' <summary>
    ''' Largest page or margin size in pixels. Every numeric field is capped at this value in
    ''' pixels, or at this value converted into the current unit.
    ''' </summary>
    Private Const cUnlimitedPagesize As Integer = 32100

    Private pValueUpdate As Boolean = False                 'set this variable True if values are set by the program code so they should not be reformatted or the dialog fields shouldn´t be enabled/disabled
    Private pPageSetupChanged As Boolean = False            'set this variable True if everything changed in the dialog and Apply/OK is possible
    ''' <summary>
    ''' Baseline that PageSetupChanged compares the fields against. ApplyChanges replaces it after a
    ''' successful store, so a second Apply with no edits does nothing.
    ''' </summary>
    Private pOldPageSetup As RDReportCommon.RDPageSetup

    ''' <summary>
    ''' While True, cmbUnit_SelectedIndexChanged only updates labels, decimal places and ranges and
    ''' skips converting the field values.
    ''' </summary>
    Private mSettingUnitInitial As Boolean = False
    ''' <summary>
    ''' Kept in step with the fields by ChangeOrientation (width greater than height means
    ''' landscape) and by the two orientation check boxes.
    ''' </summary>
    Private mPageIsPortrait As Boolean = True
    ''' <summary>
    ''' Unit the numeric fields are currently shown in. It is always the source unit for
    ''' RecalculateValueInPixel.
    ''' </summary>
    Private mCurrentUnit As RDReportCommon.eUnit

    ''' <summary>
    ''' Units per inch. All conversions go through inches, so the ratio from unit A to unit B is (1
    ''' / ratio A) * ratio B.
    ''' </summary>
    Private Shared mRatio_Inch As Double = 1.0
    Private Shared mRatio_Cm As Double = 2.54
    Private Shared mRatio_Points As Double = 72.0
    Private Shared mRatio_Pixel As Double = 96.0

    Sub New()
        InitializeComponent()
    End Sub

    'initialize dialog controls
    Public Sub InitDlg(ByVal iPageSetup As RDReportCommon.RDPageSetup)
        ' pValueUpdate stays True while texts and values are loaded, so no field handler reacts.
        ' ChangeOrientation and CheckForDefinedPage run only after the flag is cleared, since they
        ' do nothing while the flag is set.
        pValueUpdate = True
        ' Kept as the comparison baseline for PageSetupChanged.
        pOldPageSetup = iPageSetup

        'set Text
        Me.Text = RDCommon.GetTextFromBW("440", "Page Setup", "", "", "", "")
        Me.grpOrientation.Text = RDCommon.GetTextFromBW("441", "Orientation", "", "", "", "")
        Me.lblPortrait.Text = RDCommon.GetTextFromBW("442", "Portrait", "", "", "", "")
        Me.lblPortrait.AccessibleName = RDCommon.GetTextFromBW("442", "Portrait", "", "", "", "")
        Me.lblPortrait.AccessibleDescription = RDCommon.GetTextFromBW("442", "Portrait", "", "", "", "")
        Me.lblLandscape.Text = RDCommon.GetTextFromBW("443", "Landscape", "", "", "", "")
        Me.cbLandscape.AccessibleName = RDCommon.GetTextFromBW("443", "Landscape", "", "", "", "")
        Me.cbLandscape.AccessibleDescription = RDCommon.GetTextFromBW("443", "Landscape", "", "", "", "")
        Me.grpUnit.Text = RDCommon.GetTextFromBW("468", "Unit", "", "", "", "")
        Me.lblUnit.Text = RDCommon.GetTextFromBW("444", "Unit", "", "", "", "")
        Me.grpPaperSize.Text = RDCommon.GetTextFromBW("445", "Paper Size", "", "", "", "")
        Me.lblWidth.Text = RDCommon.GetTextFromBW("405", "Width", "", "", "", "")
        Me.lblHeight.Text = RDCommon.GetTextFromBW("406", "Height", "", "", "", "")
        Me.grpMargins.Text = RDCommon.GetTextFromBW("446", "Margins", "", "", "", "")
        Me.lblLeft.Text = RDCommon.GetTextFromBW("447", "Left", "", "", "", "")
        Me.lblRight.Text = RDCommon.GetTextFromBW("448", "Right", "", "", "", "")
        Me.lblTop.Text = RDCommon.GetTextFromBW("449", "Oben", "", "", "", "")
        Me.lblBottom.Text = RDCommon.GetTextFromBW("450", "Bottom", "", "", "", "")
        Me.grpPreview.Text = RDCommon.GetTextFromBW("453", "Preview", "", "", "", "")
        Me.btnOK.Text = RDCommon.GetTextFromBW("469", "OK", "", "", "", "")
        Me.btnCancel.Text = RDCommon.GetTextFromBW("470", "Cancel", "", "", "", "")
        Me.btnApply.Text = RDCommon.GetTextFromBW("471", "Apply", "", "", "", "")


        ' The items are RDPageSetup objects, not strings. CheckForDefinedPage and ApplyChanges
        ' cast SelectedItem back to RDPageSetup.
        Me.cmbPaperSize.Items.Clear()
        Me.cmbPaperSize.Items.AddRange(New Object() {RDReportCommon.PageDinA4, RDReportCommon.PageLetter, RDReportCommon.PageCustom})

        If Info.Backend.isMinimumSP10 Then
            Me.grpMargins.Enabled = True
        Else
            Me.grpMargins.Enabled = False
        End If

        ' Texts are set before the values so the unit labels copy the finished combo text.
        UpdateValues(iPageSetup)
        pValueUpdate = False
        ChangeOrientation()
        CheckForDefinedPage()
    End Sub

    ''' <summary>
    ''' Loads a setup whose sizes are in pixels. The unit is first forced to pixel without
    ''' conversion so the raw pixel numbers fit the widened 0..32100 range. Setting CurrentUnit to
    ''' the setup's unit afterwards makes the combo handler convert all six fields into that unit.
    ''' </summary>
    Private Sub UpdateValues(ByVal iSetup As RDReportCommon.RDPageSetup)
        mSettingUnitInitial = True
        Me.CurrentUnit = eUnit.pixel        ' initial report unit 
        mSettingUnitInitial = False

        With iSetup
            Me.cmbPaperSize.SelectedItem = .Name


            ' A width or height of zero or less falls back to 1, so the preview never scales by
            ' zero.
            Dim mWidth As Decimal = 1
            Dim mHeight As Decimal = 1

            If .Width > 0 Then
                mWidth = .Width
            End If

            If .Height > 0 Then
                mHeight = .Height
            End If

            ' Uses the orientation the dialog already holds. In landscape the stored width and
            ' height are swapped before display.
            If Not mPageIsPortrait Then
                Dim mTemp As Decimal = mHeight
                mHeight = mWidth
                mWidth = mTemp
            End If

            Me.numWidth.Value = mWidth
            Me.numHeight.Value = mHeight

            ' Margins are assigned unchecked. They are clamped only later, by the field handlers.
            Me.numLeft.Value = CDec(.MarginLeft)
            Me.numRight.Value = CDec(.MarginRight)
            Me.numTop.Value = CDec(.MarginTop)
            Me.numBottom.Value = CDec(.MarginBottom)
        End With
        '
        '   change the preview orientation
        '
        Me.ChangeOrientation()

        '
        '   change state of values
        '
        Me.CurrentUnit = iSetup.Unit

        Me.UpdatePreview()

    End Sub

    ''' <summary>
    ''' Returns True on the first difference found. Sizes are compared in pixels, so a value typed
    ''' in cm is rounded to whole pixels before it is compared. For example, 21.00 cm gives 794
    ''' pixels.
    ''' </summary>
    Private Function PageSetupChanged() As Boolean

        With pOldPageSetup

            ' Compares the Name of the selected paper-size object, not the object itself.
            If Not .Name = CType(Me.cmbPaperSize.SelectedItem, RDReportCommon.RDPageSetup).Name Then
                Return True
            End If

            If Not .Unit = mCurrentUnit Then
                Return True
            End If

            ' A difference smaller than half a pixel disappears in the Integer rounding and does
            ' not count as a change.
            If Not .Height = Me.RecalculateValueInPixel(Me.numHeight.Value) Then
                Return True
            End If

            If Not .Width = Me.RecalculateValueInPixel(Me.numWidth.Value) Then
                Return True
            End If

            If mPageIsPortrait Then
                If Not .PageOrientation = RDReportCommon.eOrientation.Portrait Then
                    Return True
                End If                    
            Else
                If Not .PageOrientation = RDReportCommon.eOrientation.Landscape Then
                    Return True
                End If                    
            End If

            If Not .MarginLeft.Equals(Me.RecalculateValueInPixel(Me.numLeft.Value)) Then
                Return True
            End If

            If Not .MarginRight.Equals(Me.RecalculateValueInPixel(Me.numRight.Value)) Then
                Return True
            End If

            If Not .MarginTop.Equals(Me.RecalculateValueInPixel(Me.numTop.Value)) Then
                Return True
            End If

            If Not .MarginBottom.Equals(Me.RecalculateValueInPixel(Me.numBottom.Value)) Then
                Return True
            End If
        End With

        Return False       ' nothing has been changed
    End Function

    'apply menu changes to report
    Private Sub btnApply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApply.Click
        Try
            ApplyChanges()
        Catch ex As Exception
            ' Errors are only logged, and the dialog stays open.
            dramevel.bi.et.common.appl.Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    'apply menu changes to report
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            ApplyChanges()
            ' Closes with OK once ApplyChanges returns, whether or not it stored anything.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            dramevel.bi.et.common.appl.Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    'cancel or close menu changes to report
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        Catch ex As Exception
            dramevel.bi.et.common.appl.Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    '   apply Dialog settings
    '
    Private Sub ApplyChanges()
        ' Nothing is stored when the fields match pOldPageSetup or when the margins do not fit the
        ' page.
        If PageSetupChanged() Then
            If CheckMarginsAndPageSize() Then
                RDReportCommon.Report.IsModified = True
                Dim cPageSetup As RDReportCommon.RDPageSetup
                cPageSetup = New RDReportCommon.RDPageSetup
                With cPageSetup

                    ' Every size is stored in pixels. The unit is kept separately so the dialog
                    ' can show the values in that unit again.
                    .Name = CType(Me.cmbPaperSize.SelectedItem, RDReportCommon.RDPageSetup).Name
                    .Unit = Me.mCurrentUnit
                    .Height = Me.RecalculateValueInPixel(Me.numHeight.Value)
                    .Width = Me.RecalculateValueInPixel(Me.numWidth.Value)

                    If mPageIsPortrait Then
                        .PageOrientation = RDReportCommon.eOrientation.Portrait
                    Else
                        .PageOrientation = RDReportCommon.eOrientation.Landscape
                    End If

                    .MarginLeft = Me.RecalculateValueInPixel(Me.numLeft.Value)
                    .MarginRight = Me.RecalculateValueInPixel(Me.numRight.Value)
                    .MarginTop = Me.RecalculateValueInPixel(Me.numTop.Value)
                    .MarginBottom = Me.RecalculateValueInPixel(Me.numBottom.Value)
                End With

                ' Replacing the report's setup with a new object, rather than changing the old
                ' one, keeps pOldPageSetup and the report pointing at the same instance after the
                ' next line.
                RDReportCommon.Report.PageSetup = cPageSetup
                Me.pOldPageSetup = cPageSetup
                Dim nUnit As RDRulerControl.enumScaleMode
                ' Maps the dialog unit to the ruler's scale mode and sets it as the report's
                ' design unit.
                Select Case Me.mCurrentUnit
                    Case RDReportCommon.eUnit.inch
                        nUnit = RDRulerControl.enumScaleMode.INCHES
                        RDReportCommon.Report.DesignUnit = RDReportCommon.eUnit.inch

                    Case RDReportCommon.eUnit.cm
                        nUnit = RDRulerControl.enumScaleMode.CENTIMETER
                        RDReportCommon.Report.DesignUnit = RDReportCommon.eUnit.cm

                    Case RDReportCommon.eUnit.pixel
                        nUnit = RDRulerControl.enumScaleMode.PIXELS
                        RDReportCommon.Report.DesignUnit = RDReportCommon.eUnit.pixel

                    Case RDReportCommon.eUnit.points
                        nUnit = RDRulerControl.enumScaleMode.POINTS
                        RDReportCommon.Report.DesignUnit = RDReportCommon.eUnit.points

                    Case Else
                        dramevel.bi.et.common.appl.Log.Trace.Fail("not supported", "")

                End Select
                RDReportCommon.Controller.RDControl.MainDocument.RulerUnit = nUnit

                ' FB4964: 
                ' This is the right place for redraw. 
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Page, Nothing, Nothing)
                ' The page is redrawn first and the grid second, after the new setup and unit are
                ' already in place.
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Grid, Nothing, Nothing)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Checks the fields in the current unit. Both checks always run, so both warnings can appear
    ''' together. Margins that exactly fill the page, leaving a difference of zero, are accepted.
    ''' </summary>
    Private Function CheckMarginsAndPageSize() As Boolean
        Dim mPageHeight As Decimal = Me.numHeight.Value
        Dim mMarginTop As Decimal = Me.numTop.Value
        Dim mMarginBottom As Decimal = Me.numBottom.Value

        Dim mPageWidth As Decimal = Me.numWidth.Value
        Dim mMarginLeft As Decimal = Me.numLeft.Value
        Dim mMarginRight As Decimal = Me.numRight.Value

        Dim cont As Boolean = True

        If mPageWidth - mMarginLeft - mMarginRight < 0 Then
            Message.Warning(RDCommon.GetTextFromBW("927", "Horizontal margins are too big", "", "", "", ""), RDCommon.GetTextFromBW("930", "Sum of the horizontal margins is bigger than the page width.", "", "", "", ""))
            cont = False
        End If
        If mPageHeight - mMarginTop - mMarginBottom < 0 Then
            Message.Warning(RDCommon.GetTextFromBW("928", "Vertical margins are too big", "", "", "", ""), RDCommon.GetTextFromBW("929", "Sum of the vertical margins is bigger than the page width.", "", "", "", ""))
            cont = False
        End If

        Return cont
    End Function

    ''' <summary>
    ''' A user choice of A4 or Letter reloads the fields from that predefined setup. Custom keeps
    ''' the current values, so the user can edit from them.
    ''' </summary>
    Private Sub cmbPaperSize_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPaperSize.SelectedIndexChanged
        If Not pValueUpdate Then

            pValueUpdate = True

            ' Chooses the case by the Name string of the selected setup object.
            Select Case CType(Me.cmbPaperSize.SelectedItem, RDReportCommon.RDPageSetup).Name
                Case "A4"
                    Me.UpdateValues(RDReportCommon.PageDinA4)
                Case "Letter"
                    Me.UpdateValues(RDReportCommon.PageLetter)
                Case "Custom"
                    'ACP002449, don´t do anything
                Case Else
                    dramevel.bi.et.common.appl.Log.Debug.Fail("Case Else", "")
            End Select

            pValueUpdate = False

            ' Runs after the flag is cleared, so the preview reflects the reloaded values.
            Me.UpdatePreview()
        End If
    End Sub

    ''' <summary>
    ''' After a height change, the top and bottom margins are shrunk until they fit. Then the paper
    ''' size and orientation are re-detected and the preview is redrawn.
    ''' </summary>
    Private Sub numHeight_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numHeight.ValueChanged
        Try
            If Not pValueUpdate Then
                '
                '   Check if the upper margins ar to big
                '
                Dim i As Integer = 0
                ' The top margin is reduced first, the bottom only when the top is already zero.
                ' Example with height 4, top 6, bottom 5: top becomes 0 (because 4 - 5 < 0), then
                ' bottom becomes 4 - 0 = 4. At most 10 rounds run.
                While Me.numHeight.Value - Me.numTop.Value - Me.numBottom.Value < 0
                    i += 1
                    ' Caps the loop so it cannot run forever when the fields refuse a value.
                    If i > 10 Then Exit While

                    pValueUpdate = True

                    ' Sets the flag so the margin handlers do not re-clamp or redraw on each step.
                    If Me.numTop.Value > 0 Then
                        If Me.numHeight.Value - Me.numBottom.Value < 0 Then
                            Me.numTop.Value = 0
                        Else
                            Me.numTop.Value = Me.numHeight.Value - Me.numBottom.Value
                        End If
                    ElseIf Me.numBottom.Value > 0 Then
                        If Me.numHeight.Value - Me.numTop.Value < 0 Then
                            Me.numBottom.Value = 0
                        Else
                            Me.numBottom.Value = Me.numHeight.Value - Me.numTop.Value
                        End If
                    End If

                    pValueUpdate = False

                End While

                ' Paper size is matched before the orientation is updated. The preview comes last
                ' so it uses the final values.
                Me.CheckForDefinedPage()
                Me.ChangeOrientation()

                Me.UpdatePreview()
            End If
        Catch ex As Exception
            dramevel.bi.et.common.appl.Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of numHeight_ValueChanged for width. The left margin is reduced first, then the
    ''' right.
    ''' </summary>
    Private Sub numWidth_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numWidth.ValueChanged
        Try
            If Not pValueUpdate Then
                '   ensure that the left and  right margin size is not bigger than the page
                '
                '   adjust margins
                '
                Dim i As Integer = 0
                ' Example with width 10, left 8, right 3: left becomes 10 - 3 = 7 and the loop
                ' ends.
                While Me.numWidth.Value - Me.numLeft.Value - Me.numRight.Value < 0
                    i += 1
                    If i > 10 Then Exit While

                    pValueUpdate = True

                    If Me.numLeft.Value > 0 Then
                        If Me.numWidth.Value - Me.numRight.Value < 0 Then
                            Me.numLeft.Value = 0
                        Else
                            Me.numLeft.Value = Me.numWidth.Value - Me.numRight.Value
                        End If
                    ElseIf Me.numRight.Value > 0 Then
                        If Me.numWidth.Value - Me.numLeft.Value < 0 Then
                            Me.numRight.Value = 0
                        Else
                            Me.numRight.Value = Me.numWidth.Value - Me.numLeft.Value
                        End If
                    End If

                    pValueUpdate = False
                End While

                Me.CheckForDefinedPage()
                Me.ChangeOrientation()

                Me.UpdatePreview()
            End If
        Catch ex As Exception
            dramevel.bi.et.common.appl.Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the predefined paper whose pixel size matches the fields in either orientation, and
    ''' falls back to Custom otherwise. Selection happens with the flag set, so
    ''' cmbPaperSize_SelectedIndexChanged does not reload values.
    ''' </summary>
    Private Sub CheckForDefinedPage()
        If Not pValueUpdate Then

            For Each dPagesize As RDReportCommon.RDPageSetup In Me.cmbPaperSize.Items

                If dPagesize.Name <> "Custom" Then
                    ' The second test matches a rotated page. For example, fields showing 1100 x
                    ' 800 pixels match a predefined 800 x 1100 page.
                    If (dPagesize.Width = Me.RecalculateValueInPixel(Me.numWidth.Value) AndAlso dPagesize.Height = Me.RecalculateValueInPixel(Me.numHeight.Value)) _
                     Or (dPagesize.Width = Me.RecalculateValueInPixel(Me.numHeight.Value) AndAlso dPagesize.Height = Me.RecalculateValueInPixel(Me.numWidth.Value)) Then
                        pValueUpdate = True
                        Me.cmbPaperSize.SelectedItem = dPagesize
                        pValueUpdate = False
                        Return
                    End If
                End If

            Next

            ' Reached only when no predefined entry matched.
            pValueUpdate = True
            Me.cmbPaperSize.SelectedItem = RDReportCommon.PageCustom
            pValueUpdate = False
        End If
    End Sub

    ''' <summary>
    ''' Derives the orientation from the numbers. A square page counts as portrait. Only the panel
    ''' highlights and mPageIsPortrait change; the check boxes are left as they are.
    ''' </summary>
    Private Sub ChangeOrientation()
        If Not pValueUpdate Then
            pValueUpdate = True

            If Me.numWidth.Value > Me.numHeight.Value Then
                Me.mPageIsPortrait = False

                Me.SetOrientationVisualization(Me.pnlPortraitBck, False)
                Me.SetOrientationVisualization(Me.pnlLandscapeBck, True)
            Else
                Me.mPageIsPortrait = True

                Me.SetOrientationVisualization(Me.pnlPortraitBck, True)
                Me.SetOrientationVisualization(Me.pnlLandscapeBck, False)
            End If

            pValueUpdate = False
        End If
    End Sub

    ''' <summary>
    ''' Clamps the left margin so the left and right margins together never exceed the width.
    ''' Example with width 10, right 3, left typed as 8: left becomes 7.
    ''' </summary>
    Private Sub numLeft_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numLeft.ValueChanged
        If Not pValueUpdate Then
            If Me.numWidth.Value - Me.numLeft.Value - Me.numRight.Value < 0 Then
                pValueUpdate = True
                Me.numLeft.Value = Me.numWidth.Value - Me.numRight.Value
                pValueUpdate = False
            End If
            Me.UpdatePreview()
        End If
    End Sub

    Private Sub numRight_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numRight.ValueChanged
        If Not pValueUpdate Then
            If Me.numWidth.Value - Me.numLeft.Value - Me.numRight.Value < 0 Then
                pValueUpdate = True
                Me.numRight.Value = Me.numWidth.Value - Me.numLeft.Value
                pValueUpdate = False
            End If
            Me.UpdatePreview()
        End If
    End Sub

    Private Sub numTop_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numTop.ValueChanged
        If Not pValueUpdate Then
            If Me.numHeight.Value - Me.numTop.Value - Me.numBottom.Value < 0 Then
                pValueUpdate = True
                Me.numTop.Value = Me.numHeight.Value - Me.numBottom.Value
                pValueUpdate = False
            End If
            Me.UpdatePreview()
        End If
    End Sub

    Private Sub numBottom_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numBottom.ValueChanged
        If Not pValueUpdate Then
            If Me.numHeight.Value - Me.numTop.Value - Me.numBottom.Value < 0 Then
                pValueUpdate = True
                Me.numBottom.Value = Me.numHeight.Value - Me.numTop.Value
                pValueUpdate = False
            End If
            Me.UpdatePreview()
        End If
    End Sub

    ''' <summary>
    ''' Switching to portrait swaps width and height and rotates the margins. Unchecking the box
    ''' while it is the active orientation checks it again, so one box always stays checked.
    ''' </summary>
    Private Sub cbPortrait_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbPortrait.CheckedChanged
        If Me.cbPortrait.Checked Then
            ' The flag is tested only here. The re-check below runs even during program updates.
            If Not pValueUpdate AndAlso Not Me.mPageIsPortrait Then
                Me.mPageIsPortrait = True

                Me.SetOrientationVisualization(Me.pnlLandscapeBck, False)
                Me.SetOrientationVisualization(Me.pnlPortraitBck, True)

                pValueUpdate = True
                Me.cbLandscape.Checked = False
                pValueUpdate = False

                SetPageSize()
                Me.UpdatePreview()
            End If
        ElseIf Me.mPageIsPortrait Then
            ' Re-checking raises this handler again, and it then does nothing because the page is
            ' already portrait.
            Me.cbPortrait.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Landscape counterpart of cbPortrait_CheckedChanged.
    ''' </summary>
    Private Sub cbLandscape_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbLandscape.CheckedChanged
        If Me.cbLandscape.Checked Then
            If Not pValueUpdate AndAlso Me.mPageIsPortrait Then
                Me.mPageIsPortrait = False

                Me.SetOrientationVisualization(Me.pnlLandscapeBck, True)
                Me.SetOrientationVisualization(Me.pnlPortraitBck, False)

                pValueUpdate = True
                Me.cbPortrait.Checked = False
                pValueUpdate = False

                SetPageSize()
                Me.UpdatePreview()
            End If
        ElseIf Not Me.mPageIsPortrait Then
            ' Keeps the active orientation box checked.
            Me.cbLandscape.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Highlights or clears one orientation panel. On return pValueUpdate is False, whatever it was
    ''' before the call.
    ''' </summary>
    Private Sub SetOrientationVisualization(ByVal iPnl As Panel, ByVal iSelected As Boolean)
        pValueUpdate = True
        If iSelected Then
            iPnl.BackColor = SystemColors.Highlight
        Else
            iPnl.BackColor = SystemColors.Window
        End If
        pValueUpdate = False
    End Sub

    ''' <summary>
    ''' Rotates the page by a quarter turn. mPageIsPortrait must already hold the new orientation,
    ''' because it picks the direction in which the margins move.
    ''' </summary>
    Private Sub SetPageSize()
        '
        '   change page size by rotating the page
        '
        Try
            ' Does nothing while other code is setting values.
            If pValueUpdate Then
                Return
            End If

            pValueUpdate = True

            Dim dTmp As Double
            ' Width and height are swapped through a temporary variable.
            dTmp = Me.numWidth.Value
            Me.numWidth.Value = Me.numHeight.Value
            Me.numHeight.Value = CDec(dTmp)

            '---------------------------------------

            If Me.mPageIsPortrait Then
                ' Rotation toward portrait: left takes top, top takes right, right takes bottom,
                ' bottom takes left. Example with L1 T2 R3 B4: L2 T3 R4 B1.
                dTmp = Me.numLeft.Value
                Me.numLeft.Value = Me.numTop.Value
                Me.numTop.Value = Me.numRight.Value
                Me.numRight.Value = Me.numBottom.Value
                Me.numBottom.Value = CDec(dTmp)
            Else
                ' Rotation toward landscape, the reverse turn. Example with L1 T2 R3 B4: R2 T1 L4
                ' B3.
                dTmp = Me.numRight.Value
                Me.numRight.Value = Me.numTop.Value
                Me.numTop.Value = Me.numLeft.Value
                Me.numLeft.Value = Me.numBottom.Value
                Me.numBottom.Value = CDec(dTmp)
            End If

            pValueUpdate = False


        Catch ex As Exception
            dramevel.bi.et.common.appl.Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' The setter selects the combo index for a unit, which normally runs the combo handler and its
    ''' conversion. It then records the unit and re-checks the paper size.
    ''' </summary>
    Public Property CurrentUnit() As RDReportCommon.eUnit
        Get
            Return mCurrentUnit
        End Get
        Set(ByVal Value As RDReportCommon.eUnit)
            ' The index order cm, inch, pixel, points must match the combo items.
            ' RecalculateValues asserts this order.
            Select Case Value
                Case eUnit.cm
                    Me.cmbUnit.SelectedIndex = 0
                Case eUnit.inch
                    Me.cmbUnit.SelectedIndex = 1
                Case eUnit.pixel
                    Me.cmbUnit.SelectedIndex = 2
                Case eUnit.points
                    Me.cmbUnit.SelectedIndex = 3
                Case Else
                    dramevel.bi.et.common.appl.Log.Trace.Fail("not allowed", "")
            End Select

            ' Set after the combo handler has run, because that handler converts from the old
            ' value of mCurrentUnit.
            mCurrentUnit = Value
            CheckForDefinedPage()
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the index handler. When both events fire for one change, the second run finds
    ''' mCurrentUnit already equal to the new unit, so GetRatio returns 1 and the values stay as
    ''' they are.
    ''' </summary>
    Private Sub cmbUnit_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbUnit.SelectedValueChanged
        Me.cmbUnit_SelectedIndexChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Applies the selected unit: labels, decimal places and value ranges, and, unless this is the
    ''' initial pixel setup, converts all six fields from the previous unit.
    ''' </summary>
    Private Sub cmbUnit_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbUnit.SelectedIndexChanged
        Dim eNewUnit As eUnit
        Dim nNumericDigits As Integer = 0
        Dim nMaximum As Double = 0
        Dim nMinimum As Double = 0

        Me.lblUnitWidth.Text = Me.cmbUnit.Text
        Me.lblUnitHeight.Text = Me.cmbUnit.Text
        Me.lblUnitTop.Text = Me.cmbUnit.Text
        Me.lblUnitBottom.Text = Me.cmbUnit.Text
        Me.lblUnitLeft.Text = Me.cmbUnit.Text
        Me.lblUnitRight.Text = Me.cmbUnit.Text

        ' Pixels use whole numbers, points one decimal place, cm and inch two.
        Select Case Me.cmbUnit.SelectedIndex
            Case 0                  ' cm
                eNewUnit = eUnit.cm
                nNumericDigits = 2
                ' The pixel cap converted to the unit: 32100 / 96 * 2.54 = 849.3125 cm. For inch
                ' the cap is 334.375, and for points 24075.
                nMaximum = cUnlimitedPagesize / mRatio_Pixel * mRatio_Cm
                ' The cm and inch minimums equal one pixel: 2.54 / 96 cm and 1 / 96 inch.
                nMinimum = 0.0264583333333334
            Case 1                  ' inch
                eNewUnit = eUnit.inch
                nNumericDigits = 2
                nMaximum = cUnlimitedPagesize / mRatio_Pixel
                nMinimum = 0.010416666666666666
            Case 2                  ' pixel
                eNewUnit = eUnit.pixel
                nNumericDigits = 0
                nMaximum = cUnlimitedPagesize
                nMinimum = 1
            Case 3                  ' point
                eNewUnit = eUnit.points
                nNumericDigits = 1
                nMaximum = cUnlimitedPagesize / mRatio_Pixel * mRatio_Points
                nMinimum = 0.7528125000000001
            Case Else
                dramevel.bi.et.common.appl.Log.Trace.Fail("not allowed", "")
        End Select

        Me.numWidth.DecimalPlaces = nNumericDigits
        Me.numHeight.DecimalPlaces = nNumericDigits
        Me.numTop.DecimalPlaces = nNumericDigits
        Me.numBottom.DecimalPlaces = nNumericDigits
        Me.numLeft.DecimalPlaces = nNumericDigits
        Me.numRight.DecimalPlaces = nNumericDigits

        ' The ranges are first widened to 0..32100 so a converted value is not rejected by the old
        ' unit's limits during conversion.
        Me.numWidth.Minimum = 0
        Me.numHeight.Minimum = 0
        Me.numTop.Minimum = 0
        Me.numBottom.Minimum = 0
        Me.numLeft.Minimum = 0
        Me.numRight.Minimum = 0

        Me.numWidth.Maximum = cUnlimitedPagesize
        Me.numHeight.Maximum = cUnlimitedPagesize
        Me.numTop.Maximum = cUnlimitedPagesize
        Me.numBottom.Maximum = cUnlimitedPagesize
        Me.numLeft.Maximum = cUnlimitedPagesize
        Me.numRight.Maximum = cUnlimitedPagesize

        ' Skipped during the initial forced switch to pixel, which leaves the ranges wide for raw
        ' pixel values.
        If Not mSettingUnitInitial Then

            ' Example from pixel to cm: 794 pixels * 2.54 / 96 = 21.01 cm.
            RecalculateValues(Me.mCurrentUnit, eNewUnit)
            Me.mCurrentUnit = eNewUnit

            CheckForDefinedPage()

            ChangeOrientation()

            ' Only width and height get a positive lower bound. Margins may be zero.
            Me.numWidth.Minimum = nMinimum
            Me.numHeight.Minimum = nMinimum
            Me.numTop.Minimum = 0
            Me.numBottom.Minimum = 0
            Me.numLeft.Minimum = 0
            Me.numRight.Minimum = 0

            Me.numWidth.Maximum = nMaximum
            Me.numHeight.Maximum = nMaximum
            Me.numTop.Maximum = nMaximum
            Me.numBottom.Maximum = nMaximum
            Me.numLeft.Maximum = nMaximum
            Me.numRight.Maximum = nMaximum

        End If

    End Sub

    ''' <summary>
    ''' Multiplies each field by one ratio with the flag set, so no handler clamps the values
    ''' halfway through. The flag is False afterwards.
    ''' </summary>
    Private Sub RecalculateValues(ByVal mCurrentUnit As eUnit, ByVal mNextUnit As eUnit)
        ' Converting from cm to inch gives (1 / 2.54) * 1.0 = 0.3937.
        Dim nRatio As Double = RDfPageSetup.GetRatio(mCurrentUnit, mNextUnit)

        pValueUpdate = True

        Me.numWidth.Value = CDec(CDbl(Me.numWidth.Value) * nRatio)
        Me.numHeight.Value = CDec(CDbl(Me.numHeight.Value) * nRatio)
        Me.numTop.Value = CDec(CDbl(Me.numTop.Value) * nRatio)
        Me.numBottom.Value = CDec(CDbl(Me.numBottom.Value) * nRatio)
        Me.numLeft.Value = CDec(CDbl(Me.numLeft.Value) * nRatio)
        Me.numRight.Value = CDec(CDbl(Me.numRight.Value) * nRatio)

        pValueUpdate = False

        ' sanity checks
        If dramevel.bi.et.common.appl.Log.TraceLevel >= dramevel.bi.et.common.appl.Log.Level.L_ERROR Then
            ' Checks that the combo item texts are in the order the index mapping assumes.
            dramevel.bi.et.common.appl.Log.Debug.Assert(CStr(Me.cmbUnit.Items(0)) = "cm", "No information provided", "")
            dramevel.bi.et.common.appl.Log.Debug.Assert(CStr(Me.cmbUnit.Items(1)) = "inch", "No information provided", "")
            dramevel.bi.et.common.appl.Log.Debug.Assert(CStr(Me.cmbUnit.Items(2)) = "pixel", "No information provided", "")
            dramevel.bi.et.common.appl.Log.Debug.Assert(CStr(Me.cmbUnit.Items(3)) = "points", "No information provided", "")
        End If

    End Sub

    ''' <summary>
    ''' Gives the factor that turns a value in the current unit into the next unit, going through
    ''' inches. Example from points to pixel: (1 / 72) * 96 = 1.333.
    ''' </summary>
    Public Shared Function GetRatio(ByVal mCurrentUnit As eUnit, ByVal mNextUnit As eUnit) As Double
        Dim nRatio As Double
        Dim nRatioFromCurrentUnit As Double = -1

        ' The same unit returns 1 at once, which keeps repeated handler runs from changing the
        ' values.
        If mCurrentUnit = mNextUnit Then
            Return 1
        End If
        ' calculate ratio from CurrentUnit to pixel:
        Select Case mCurrentUnit
            ' Step one: the value per inch of the current unit.
            Case eUnit.cm
                nRatioFromCurrentUnit = 1 / mRatio_Cm
            Case eUnit.inch
                nRatioFromCurrentUnit = 1 / mRatio_Inch
            Case eUnit.pixel
                nRatioFromCurrentUnit = 1 / mRatio_Pixel
            Case eUnit.points
                nRatioFromCurrentUnit = 1 / mRatio_Points
            Case Else
                dramevel.bi.et.common.appl.Log.Trace.Fail("not supported", "")
        End Select

        ' Step two: multiply by the target unit's amount per inch.
        Select Case mNextUnit
            Case eUnit.cm
                nRatioFromCurrentUnit *= mRatio_Cm
            Case eUnit.inch
                nRatioFromCurrentUnit *= mRatio_Inch
            Case eUnit.pixel
                nRatioFromCurrentUnit *= mRatio_Pixel
            Case eUnit.points
                nRatioFromCurrentUnit *= mRatio_Points
            Case Else
                dramevel.bi.et.common.appl.Log.Trace.Fail("not supported", "")
        End Select

        nRatio = nRatioFromCurrentUnit
        Return nRatio
    End Function

    ''' <summary>
    ''' Converts a field value from mCurrentUnit to whole pixels. It is used for every comparison
    ''' and store, so stored setups hold integers.
    ''' </summary>
    Private Function RecalculateValueInPixel(ByVal iValue As Decimal) As Integer
        Dim mNextUnit As eUnit = eUnit.pixel

        Dim nRatioFromCurrentUnit As Double = 1

        Select Case mCurrentUnit ' from
            Case eUnit.cm
                nRatioFromCurrentUnit = 1 / mRatio_Cm
            Case eUnit.inch
                nRatioFromCurrentUnit = 1 / mRatio_Inch
            Case eUnit.pixel
                nRatioFromCurrentUnit = 1 / mRatio_Pixel
            Case eUnit.points
                nRatioFromCurrentUnit = 1 / mRatio_Points
            Case Else
                dramevel.bi.et.common.appl.Log.Trace.Fail("not supported", "")
        End Select

        Select Case mNextUnit ' out (pixel)
            Case eUnit.cm
                nRatioFromCurrentUnit *= mRatio_Cm
            Case eUnit.inch
                nRatioFromCurrentUnit *= mRatio_Inch
            Case eUnit.pixel
                nRatioFromCurrentUnit *= mRatio_Pixel
            Case eUnit.points
                nRatioFromCurrentUnit *= mRatio_Points
            Case Else
                dramevel.bi.et.common.appl.Log.Trace.Fail("not supported", "")
        End Select

        ' The conversion to Integer rounds to the nearest value, with halves going to even.
        ' Example: 21 cm * 96 / 2.54 = 793.7, which gives 794.
        Return CType(CDbl(iValue) * nRatioFromCurrentUnit, Integer)
    End Function

    ''' <summary>
    ''' Scales the page so its longer side is 165 preview pixels. The page and margin panels are
    ''' sized from that scale and centred in the group.
    ''' </summary>
    Private Sub UpdatePreview()
        Me.grpPreview.SuspendLayout()
        Dim mPagesizeMax As Integer = -1

        ' The larger of height and width sets the scale, so the page always fits inside the
        ' square.
        If Me.numHeight.Value > Me.numWidth.Value Then
            mPagesizeMax = Me.RecalculateValueInPixel(Me.numHeight.Value)
        Else
            mPagesizeMax = Me.RecalculateValueInPixel(Me.numWidth.Value)
        End If

        '
        '   set up new values
        '
        Dim mRatio As Double = 165 / mPagesizeMax

        ' Example with a page of 800 x 1100 pixels: the ratio is 165 / 1100 = 0.15, so the preview
        ' is 120 x 165.
        Dim mPageWidth As Integer = CType(Me.RecalculateValueInPixel(Me.numWidth.Value) * mRatio, Integer)
        Dim mPageHeight As Integer = CType(Me.RecalculateValueInPixel(Me.numHeight.Value) * mRatio, Integer)

        Dim mMarginTop As Integer = CType(Me.RecalculateValueInPixel(Me.numTop.Value) * mRatio, Integer)
        Dim mMarginBottom As Integer = CType(Me.RecalculateValueInPixel(Me.numBottom.Value) * mRatio, Integer)
        Dim mMarginLeft As Integer = CType(Me.RecalculateValueInPixel(Me.numLeft.Value) * mRatio, Integer)
        Dim mMarginRight As Integer = CType(Me.RecalculateValueInPixel(Me.numRight.Value) * mRatio, Integer)

        Me.pnlPrevPage.Width = mPageWidth
        Me.pnlPrevPage.Height = mPageHeight
        ' The added 5 pixels shift the page down inside the group box.
        Me.pnlPrevPage.Top = CType((Me.grpPreview.Height - Me.pnlPrevPage.Height) / 2, Integer) + 5
        Me.pnlPrevPage.Left = CType((Me.grpPreview.Width - Me.pnlPrevPage.Width) / 2, Integer)

        ' The printable area is the scaled page minus the scaled margins, offset by the top and
        ' left margins.
        Me.pnlPrevMargin.Width = mPageWidth - mMarginLeft - mMarginRight
        Me.pnlPrevMargin.Height = mPageHeight - mMarginTop - mMarginBottom
        Me.pnlPrevMargin.Top = mMarginTop
        Me.pnlPrevMargin.Left = mMarginLeft

        Me.pnlPrevBack.Width = mPageWidth
        Me.pnlPrevBack.Height = mPageHeight
        ' The back panel has the page size and sits 3 pixels right of and below the page panel.
        Me.pnlPrevBack.Top = Me.pnlPrevPage.Top + 3
        Me.pnlPrevBack.Left = Me.pnlPrevPage.Left + 3

        Me.grpPreview.ResumeLayout()
        Me.grpPreview.Refresh()
    End Sub

End Class
