Imports System.Drawing
Imports System.Windows.Forms
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.BExTypeConversions

Partial Public Class RDbFormatDialog
    Inherits System.Windows.Forms.UserControl


#Region "Loading"

    ''' <summary>
    ''' Runs when the dialog is first shown, after the owning form has set Format. Everything is
    ''' filled under mInitializing, so no handler writes back to Format while loading.
    ''' </summary>
    Private Sub RDbFormatDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Without a Format, nothing is filled and the captions and lists keep their designer
        ' state.
        If Format Is Nothing Then
            Exit Sub
        End If
        ' The flag must be set before any control is touched. Setting SelectedIndex, Text or
        ' Checked raises the handlers below, which would otherwise write to Format. The Finally
        ' clears the flag even when loading fails.
        Me.mInitializing = True
        Try
            tabCell.Text = RDCommon.GetTextFromBW("409", "Cell", "", "", "", "")
            tabText.Text = RDCommon.GetTextFromBW("252", "Text", "", "", "", "")
            grpAlignment.Text = RDCommon.GetTextFromBW("264", "Alignment", "", "", "", "")
            chkCellWrapping.Text = RDCommon.GetTextFromBW("369", "Field Wrapping", "", "", "", "")
            chkTextWrapping.Text = RDCommon.GetTextFromBW("368", "Word Wrapping", "", "", "", "")
            lblCellBackgroundColor.Text = RDCommon.GetTextFromBW("378", "Background", "", "", "", "")
            lblFontBackgroundColor.Text = RDCommon.GetTextFromBW("360", "Background Color", "", "", "", "")
            lblFontForegroundColor.Text = RDCommon.GetTextFromBW("362", "Text Color", "", "", "", "")
            grpTextFont.Text = RDCommon.GetTextFromBW("331", "Font", "", "", "", "")
            lblTextSize.Text = RDCommon.GetTextFromBW("332", "Font Size", "", "", "", "")
            grpPreview.Text = RDCommon.GetTextFromBW("453", "Preview", "", "", "", "")

            ' The item index plus one is the enum value (eHAlignVal, eVAlignVal, eBorderStyle).
            cmbHorizontalAlignment.Items.AddRange(New Object() {RDCommon.GetTextFromBW("366", "Begin of Line", "", "", "", ""), RDCommon.GetTextFromBW("367", "End of Line", "", "", "", ""), RDCommon.GetTextFromBW("337", "Center", "", "", "", ""), RDCommon.GetTextFromBW("336", "Left", "", "", "", ""), RDCommon.GetTextFromBW("338", "Right", "", "", "", "")})
            cmbVerticalAlignment.Items.AddRange(New Object() {RDCommon.GetTextFromBW("340", "Middle", "", "", "", ""), RDCommon.GetTextFromBW("339", "Top", "", "", "", ""), RDCommon.GetTextFromBW("341", "Bottom", "", "", "", "")})
            ' The four style names are fixed English texts and do not come from GetTextFromBW.
            For Each lBox As ComboBox In New ComboBox() {cmbBorderStyleSelect, cmbBorderStyleAll, cmbBorderStyleTop, cmbBorderStyleBottom, cmbBorderStyleLeft, cmbBorderStyleRight}
                lBox.Items.AddRange(New Object() {"None", "Solid", "Dashed", "Dotted"})
            Next
            ' The width and padding boxes are editable, so values outside these lists can be
            ' typed. ReadValue and CheckFormating check them.
            For Each lBox As ComboBox In WidthBoxes()
                lBox.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5"})
            Next
            For Each lBox As ComboBox In PaddingBoxes()
                lBox.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "8", "10"})
            Next
            ' Every installed font family is listed by name, in the order FontFamily.Families
            ' returns them.
            For Each lFamily As FontFamily In FontFamily.Families
                lstTextFamily.Items.Add(lFamily.Name)
            Next
            lstTextSize.Items.AddRange(New Object() {"6", "8", "9", "10", "11", "12", "14", "16", "18", "20", "22", "24", "28", "36", "48", "72"})
            ' Button i gets image i, so the ImageList's first six images must follow this order:
            ' top, bottom, left, right, horizontal, vertical.
            Dim lButtons() As CheckBox = {btnBorderVisibilityTop, btnBorderVisibilityBottom, btnBorderVisibilityLeft, btnBorderVisibilityRight, btnBorderVisibilityHorizontal, btnBorderVisibilityVertical}
            For i As Integer = 0 To lButtons.Length - 1
                lButtons(i).ImageList = Me.ImageList
                lButtons(i).ImageIndex = i
            Next

            ' Line settings of the border tab start as a solid line of width 1; the colour stays
            ' unset until one is picked.
            cmbBorderStyleSelect.SelectedIndex = 1
            cmbBorderWidthSelect.Text = "1"
            ' Marks that the select panel's colour is not a colour the user picked.
            ' btnBorderColorSelect_Click clears the mark.
            Me.mPnlBorderColorSelectBackColorEmpty = True

            Dim lCell As RDCellStyle = Format.CellStyle
            ' An enum value of 0 gives index -1, which clears the selection. A value past the end
            ' of the list throws, and the Catch logs it and leaves the remaining controls
            ' unfilled.
            cmbHorizontalAlignment.SelectedIndex = lCell.HorizontalAlign - 1
            cmbVerticalAlignment.SelectedIndex = lCell.VerticalAlign - 1
            chkCellWrapping.Checked = lCell.Wrapping
            ShowColor(pnlCellBackgroundColor, lblCellBackgroundColorName, lCell.BackgroundColor)
            ' The left and right boxes show the cell's lead and trail values. The same paddings
            ' appear again in the border tab through LoadSide.
            cmbPaddingSelectTop.Text = CStr(lCell.PaddingTop)
            cmbPaddingSelectBottom.Text = CStr(lCell.PaddingBottom)
            cmbPaddingSelectLeft.Text = CStr(lCell.PaddingLead)
            cmbPaddingSelectRight.Text = CStr(lCell.PaddingTrail)
            ShowBorder(pnlBorderVisualizationTop, btnBorderVisibilityTop, lCell.BorderStyleTop, lCell.BorderColorTop)
            ShowBorder(pnlBorderVisualizationBottom, btnBorderVisibilityBottom, lCell.BorderStyleBottom, lCell.BorderColorBottom)
            ShowBorder(pnlBorderVisualizationLeft, btnBorderVisibilityLeft, lCell.BorderStyleLead, lCell.BorderColorLead)
            ShowBorder(pnlBorderVisualizationRight, btnBorderVisibilityRight, lCell.BorderStyleTrail, lCell.BorderColorTrail)
            ' The inner horizontal and vertical lines take their style and colour from the top and
            ' lead sides of InternalBordersStyle.
            ShowBorder(pnlBorderVisualizationHorizontal, btnBorderVisibilityHorizontal, InternalBordersStyle.BorderStyleTop, InternalBordersStyle.BorderColorTop)
            ShowBorder(pnlBorderVisualizationVertical, btnBorderVisibilityVertical, InternalBordersStyle.BorderStyleLead, InternalBordersStyle.BorderColorLead)
            LoadSide(cmbBorderStyleTop, cmbBorderWidthTop, cmbBorderPaddingTop, pnlBorderColorTop, txtBorderColorTopName, lCell.BorderStyleTop, lCell.BorderWidthTop, lCell.PaddingTop, lCell.BorderColorTop)
            LoadSide(cmbBorderStyleBottom, cmbBorderWidthBottom, cmbBorderPaddingBottom, pnlBorderColorBottom, txtBorderColorBottomName, lCell.BorderStyleBottom, lCell.BorderWidthBottom, lCell.PaddingBottom, lCell.BorderColorBottom)
            LoadSide(cmbBorderStyleLeft, cmbBorderWidthLeft, cmbBorderPaddingLeft, pnlBorderColorLeft, txtBorderColorLeftName, lCell.BorderStyleLead, lCell.BorderWidthLead, lCell.PaddingLead, lCell.BorderColorLead)
            LoadSide(cmbBorderStyleRight, cmbBorderWidthRight, cmbBorderPaddingRight, pnlBorderColorRight, txtBorderColorRightName, lCell.BorderStyleTrail, lCell.BorderWidthTrail, lCell.PaddingTrail, lCell.BorderColorTrail)

            ' Without editable text the font group is hidden, which uncovers pnlTextNotEditable
            ' behind it.
            grpTextFont.Visible = Format.CanEditTextStyle
            ' Colour and additional text settings stay visible but disabled when the text style
            ' cannot be edited.
            grpTextColor.Enabled = Format.CanEditTextStyle
            grpTextAdditional.Enabled = Format.CanEditTextStyle
            ' Without a text style, the text controls keep their empty designer state.
            If Format.HasTextStyle Then
                Dim lText As RDTextStyle = Format.TextStyle
                txtTextFamily.Text = lText.FontFamily
                ' A family that is not installed gives index -1. The list then has no selection
                ' while the text box still shows the stored name.
                lstTextFamily.SelectedIndex = lstTextFamily.FindStringExact(txtTextFamily.Text)
                txtTextSize.Text = CStr(lText.FontSize)
                ' A size missing from the list, such as 13, leaves the list unselected and shows
                ' "13" in the box.
                lstTextSize.SelectedIndex = lstTextSize.FindStringExact(txtTextSize.Text)
                btnTextBold.Checked = lText.FontWeight = RDTextStyle.eFontWeight.Bold
                btnTextItalic.Checked = lText.FontStyle = RDTextStyle.eFontStyle.Italic
                ' The flag is already True here, and SyncTextStyle restores it to True, so the
                ' style list's handler stays silent.
                SyncTextStyle()
                chkTextWrapping.Checked = lText.Wrapping
                ShowColor(pnlFontForegroundColor, lblFontForegroundColorName, lText.TextColor)
                ShowColor(pnlFontBackgroundColor, lblFontBackgroundColorName, lText.BackgroundColor)
            End If
            ' The preview is rendered once after every control is filled.
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        Finally
            Me.mInitializing = False
        End Try
    End Sub

    ''' <summary>
    ''' Both Load and CheckFormating use this array, so a box added here is filled with width values
    ''' and also checked.
    ''' </summary>
    Private Function WidthBoxes() As ComboBox()
        Return New ComboBox() {cmbBorderWidthSelect, cmbBorderWidthAll, cmbBorderWidthTop, cmbBorderWidthBottom, cmbBorderWidthLeft, cmbBorderWidthRight}
    End Function

    ''' <summary>
    ''' The cell tab's padding boxes and the border tab's padding boxes are listed together, so both
    ''' get the same choices and checks.
    ''' </summary>
    Private Function PaddingBoxes() As ComboBox()
        Return New ComboBox() {cmbPaddingSelectTop, cmbPaddingSelectBottom, cmbPaddingSelectLeft, cmbPaddingSelectRight, cmbBorderPaddingAll, cmbBorderPaddingTop, cmbBorderPaddingBottom, cmbBorderPaddingLeft, cmbBorderPaddingRight}
    End Function

    ''' <summary>
    ''' An empty colour shows as an empty name and the panel's default background.
    ''' </summary>
    Private Sub ShowColor(ByVal iPanel As Panel, ByVal iName As TextBox, ByVal iColor As Color)
        iPanel.BackColor = iColor
        If iColor.IsEmpty Then
            iName.Text = ""
        Else
            iName.Text = ColorConversion.ColorToHTMLColor(iColor, False)
        End If
    End Sub

    Private Sub ShowBorder(ByVal iLine As Panel, ByVal iButton As CheckBox, ByVal iStyle As RDCellStyle.eBorderStyle, ByVal iColor As Color)
        ' The sample line for a side is visible only when its style is not None, and its toggle
        ' button mirrors that.
        iLine.Visible = iStyle <> RDCellStyle.eBorderStyle.None
        iLine.BackColor = iColor
        iButton.Checked = iLine.Visible
    End Sub

    Private Sub LoadSide(ByVal iStyleBox As ComboBox, ByVal iWidthBox As ComboBox, ByVal iPaddingBox As ComboBox, ByVal iColorPanel As Panel, ByVal iColorName As TextBox, ByVal iStyle As RDCellStyle.eBorderStyle, ByVal iWidth As Integer, ByVal iPadding As Integer, ByVal iColor As Color)
        ' eBorderStyle.None maps to index 0, matching the order of the four style names.
        iStyleBox.SelectedIndex = iStyle - 1
        iWidthBox.Text = CStr(iWidth)
        iPaddingBox.Text = CStr(iPadding)
        ShowColor(iColorPanel, iColorName, iColor)
    End Sub

#End Region

#Region "Checking typed values"

    ''' <summary>
    ''' Reads a typed width or padding with Integer.Parse. Empty, negative or non-integer text
    ''' gives False, so the handlers write nothing while the user is still typing.
    ''' </summary>
    Private Function ReadValue(ByVal iBox As ComboBox, ByRef oValue As Integer) As Boolean
        Try
            ' Integer.Parse accepts surrounding white space and a leading sign in the current
            ' culture, so " 3 " gives 3. "3.5" and "" throw and give False.
            oValue = Integer.Parse(iBox.Text)
        Catch ex As Exception
            Return False
        End Try
        ' A parsed negative value such as "-1" still gives False.
        Return oValue >= 0
    End Function

    ''' <summary>
    ''' Called before OK and Apply. An empty box is left alone; any other width or padding must be
    ''' a non-negative integer, else an error is shown and False returned.
    ''' </summary>
    Public Function CheckFormating() As Boolean
        Dim lValue As Integer
        ' All width and padding boxes, including the Select and All boxes, are checked in one
        ' pass.
        Dim lBoxes As New ArrayList(WidthBoxes())
        lBoxes.AddRange(PaddingBoxes())
        For Each lBox As ComboBox In lBoxes
            ' The first invalid box shows a single message and stops the check. Empty boxes are
            ' skipped.
            If lBox.Text <> "" AndAlso Not ReadValue(lBox, lValue) Then
                Message.Error(RDCommon.GetTextFromBW("752", "Input not valid", "", "", "", ""), RDCommon.GetTextFromBW("753", "Value must be an integer.", "", "", "", ""))
                Return False
            End If
        Next
        Return True
    End Function

#End Region

#Region "Cell format"

    Private Sub cmbHorizontalAlignment_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbHorizontalAlignment.SelectedIndexChanged
        ' Index -1 occurs when the selection is cleared, and nothing is written then.
        If Me.mInitializing OrElse cmbHorizontalAlignment.SelectedIndex < 0 Then
            Exit Sub
        End If
        Try
            Format.HorizontalAlign = CType(cmbHorizontalAlignment.SelectedIndex + 1, RDCellStyle.eHAlignVal)
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub cmbVerticalAlignment_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbVerticalAlignment.SelectedIndexChanged
        If Me.mInitializing OrElse cmbVerticalAlignment.SelectedIndex < 0 Then
            Exit Sub
        End If
        Try
            Format.VerticalAlign = CType(cmbVerticalAlignment.SelectedIndex + 1, RDCellStyle.eVAlignVal)
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub btnCellBackgroundColorSelect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCellBackgroundColorSelect.Click, pnlCellBackgroundColor.DoubleClick
        If Me.mInitializing Then
            Exit Sub
        End If
        Try
            ' The dialog starts from the format's current colour. Format changes only when the
            ' dialog call returns True.
            Dim lColor As Color = Format.BackgroundColor
            If RDCommon.StartColorDialogCellBackground(lColor) Then
                Format.BackgroundColor = lColor
                ShowColor(pnlCellBackgroundColor, lblCellBackgroundColorName, lColor)
                pnlPreview.RenderContent()
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub chkCellWrapping_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkCellWrapping.CheckedChanged
        If Me.mInitializing Then
            Exit Sub
        End If
        Try
            ' Cell wrapping and text wrapping are written to separate Format properties.
            Format.CellWrapping = chkCellWrapping.Checked
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

#End Region

#Region "Text format"

    Private Sub btnFontForegroundColorSelect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFontForegroundColorSelect.Click, pnlFontForegroundColor.DoubleClick
        If Me.mInitializing Then
            Exit Sub
        End If
        Try
            Dim lColor As Color = Format.TextColor
            If RDCommon.StartColorDialogTextColor(lColor) Then
                Format.TextColor = lColor
                ShowColor(pnlFontForegroundColor, lblFontForegroundColorName, lColor)
                pnlPreview.RenderContent()
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub lblFontBackgroundColorSelect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFontBackgroundColorSelect.Click, pnlFontBackgroundColor.DoubleClick
        If Me.mInitializing Then
            Exit Sub
        End If
        Try
            Dim lColor As Color = Format.TextBackgroundColor
            If RDCommon.StartColorDialogTextBackgroundColor(lColor) Then
                Format.TextBackgroundColor = lColor
                ShowColor(pnlFontBackgroundColor, lblFontBackgroundColorName, lColor)
                pnlPreview.RenderContent()
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub chkTextWrapping_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkTextWrapping.CheckedChanged
        If Me.mInitializing Then
            Exit Sub
        End If
        Try
            Format.TextWrapping = chkTextWrapping.Checked
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub btnTextBold_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTextBold.CheckedChanged
        If Me.mInitializing Then
            Exit Sub
        End If
        Try
            ' After Format is written, the style list is brought in line with the two buttons.
            Format.FontWeight = If(btnTextBold.Checked, RDTextStyle.eFontWeight.Bold, RDTextStyle.eFontWeight.Normal)
            SyncTextStyle()
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub btnTextItalic_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTextItalic.CheckedChanged
        If Me.mInitializing Then
            Exit Sub
        End If
        Try
            Format.FontStyle = If(btnTextItalic.Checked, RDTextStyle.eFontStyle.Italic, RDTextStyle.eFontStyle.Normal)
            SyncTextStyle()
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the bold and italic buttons' state in the style list (Normal, Bold, Italic, Bold
    ''' Italic) and its text box, without raising the list's handler.
    ''' </summary>
    Private Sub SyncTextStyle()
        ' The previous flag is kept, so a call during Load leaves it True. Outside Load, only the
        ' list assignment below is shielded.
        Dim lInitializing As Boolean = Me.mInitializing
        Me.mInitializing = True
        ' Bold adds 1 and italic adds 2. Example: bold only gives 1 (Bold), and bold with italic
        ' gives 3 (Bold Italic).
        lstTextStyle.SelectedIndex = If(btnTextBold.Checked, 1, 0) + If(btnTextItalic.Checked, 2, 0)
        txtTextStyle.Text = lstTextStyle.Text
        Me.mInitializing = lInitializing
    End Sub

    Private Sub lstTextStyle_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstTextStyle.SelectedIndexChanged
        If Me.mInitializing OrElse lstTextStyle.SelectedIndex < 0 Then
            Exit Sub
        End If
        Try
            ' The buttons are set under the flag so their own handlers don't write Format one at a
            ' time. Both values are then written together below. Example: index 3 gives 3 mod 2 =
            ' 1 (bold) and 3 >= 2 (italic).
            Me.mInitializing = True
            btnTextBold.Checked = (lstTextStyle.SelectedIndex Mod 2 = 1)
            btnTextItalic.Checked = (lstTextStyle.SelectedIndex >= 2)
            txtTextStyle.Text = lstTextStyle.Text
            ' The flag is cleared before Format is written, so later user actions are handled
            ' again.
            Me.mInitializing = False
            Format.FontWeight = If(btnTextBold.Checked, RDTextStyle.eFontWeight.Bold, RDTextStyle.eFontWeight.Normal)
            Format.FontStyle = If(btnTextItalic.Checked, RDTextStyle.eFontStyle.Italic, RDTextStyle.eFontStyle.Normal)
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub lstTextFamily_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstTextFamily.SelectedIndexChanged
        If Me.mInitializing OrElse lstTextFamily.SelectedIndex < 0 Then
            Exit Sub
        End If
        Try
            ' The text box follows the list, so a later LostFocus of the box sees the committed
            ' name.
            txtTextFamily.Text = lstTextFamily.Text
            Format.FontFamily = lstTextFamily.Text
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub lstTextSize_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstTextSize.SelectedIndexChanged
        If Me.mInitializing OrElse lstTextSize.SelectedIndex < 0 Then
            Exit Sub
        End If
        Try
            txtTextSize.Text = lstTextSize.Text
            ' The list holds only whole numbers, so Short.Parse succeeds on any selected entry.
            Format.FontSize = Short.Parse(lstTextSize.Text)
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' While typing, the matching list entry is only selected; the value is written when the box
    ''' loses the focus.
    ''' </summary>
    Private Sub txtText_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtTextFamily.KeyUp, txtTextSize.KeyUp, txtTextStyle.KeyUp
        ' Selections made while typing run under the flag, so the list handlers don't write Format
        ' on each key. The LostFocus handlers commit the value later.
        If Me.mInitializing Then
            Exit Sub
        End If
        Me.mInitializing = True
        If sender Is txtTextFamily Then
            ' Family and style use prefix matching, so "Ar" selects the first family that starts
            ' with "Ar". Size uses exact matching, so "1" does not select "10". When nothing
            ' matches, the selection is cleared to -1.
            lstTextFamily.SelectedIndex = lstTextFamily.FindString(txtTextFamily.Text)
        ElseIf sender Is txtTextSize Then
            lstTextSize.SelectedIndex = lstTextSize.FindStringExact(txtTextSize.Text)
        Else
            lstTextStyle.SelectedIndex = lstTextStyle.FindString(txtTextStyle.Text)
        End If
        Me.mInitializing = False
    End Sub

    ''' <summary>
    ''' Commits the family matched while typing; without a match the format's family is shown
    ''' again.
    ''' </summary>
    Private Sub txtTextFamily_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTextFamily.LostFocus
        ' Modified is set only by typing, and it is reset right away so a repeated LostFocus
        ' commits nothing twice.
        If Me.mInitializing OrElse Not txtTextFamily.Modified Then
            Exit Sub
        End If
        txtTextFamily.Modified = False
        If lstTextFamily.SelectedIndex < 0 Then
            txtTextFamily.Text = Format.FontFamily
        Else
            ' Calling the list handler writes the full name of the matched family, not the typed
            ' prefix, and copies that name into the box.
            lstTextFamily_SelectedIndexChanged(sender, e)
        End If
    End Sub

    Private Sub txtTextSize_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTextSize.LostFocus
        If Me.mInitializing OrElse Not txtTextSize.Modified Then
            Exit Sub
        End If
        txtTextSize.Modified = False
        Try
            ' Text that fails to parse, such as "abc" or "40000" (past the Short range), becomes
            ' 0. Zero or less shows the error and restores the format's size. A valid size missing
            ' from the list, such as 15, is still written.
            Dim lSize As Short = 0
            Try
                lSize = Short.Parse(txtTextSize.Text)
            Catch ex As Exception
                lSize = 0
            End Try
            If lSize <= 0 Then
                Message.Error(RDCommon.GetTextFromBW("752", "Input not valid", "", "", "", ""), RDCommon.GetTextFromBW("753", "Value must be an integer.", "", "", "", ""))
                txtTextSize.Text = CStr(Format.FontSize)
                Exit Sub
            End If
            Format.FontSize = lSize
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub txtTextStyle_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTextStyle.LostFocus
        If Me.mInitializing OrElse Not txtTextStyle.Modified Then
            Exit Sub
        End If
        txtTextStyle.Modified = False
        If lstTextStyle.SelectedIndex < 0 Then
            ' Without a match, the box is reset from the bold and italic buttons. Format is not
            ' written.
            SyncTextStyle()
        Else
            lstTextStyle_SelectedIndexChanged(sender, e)
        End If
    End Sub

#End Region

#Region "Borders"

    ''' <summary>
    ''' The line colour used by ApplyBorder once it is picked.
    ''' </summary>
    Private Sub btnBorderColorSelect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBorderColorSelect.Click, pnlBorderColorSelect.DoubleClick
        ' The picker starts from the panel's current colour. Format is not changed here.
        Dim lColor As Color = pnlBorderColorSelect.BackColor
        If RDCommon.StartColorDialogCellBackground(lColor) Then
            ShowColor(pnlBorderColorSelect, txtBorderColorSelect, lColor)
            Me.mPnlBorderColorSelectBackColorEmpty = False
            Me.SettingsAlreadyApplied = False
        End If
    End Sub

    ''' <summary>
    ''' The side a control of the border tabs stands for, read from the end of its name
    ''' (e.g. cmbPaddingSelectTop, btnBorderColorSelectAll).
    ''' </summary>
    Private Function SideOf(ByVal iControl As Object) As RDReportCommon.eBorderOrientation
        ' The controls' name endings are compared with the member names of eBorderOrientation.
        ' Example: cmbBorderWidthTop gives Top. cmbBorderStyleSelect and cmbBorderWidthSelect
        ' match no ending and give None.
        Dim lName As String = CType(iControl, Control).Name
        For Each lSide As RDReportCommon.eBorderOrientation In New RDReportCommon.eBorderOrientation() {RDReportCommon.eBorderOrientation.Left, RDReportCommon.eBorderOrientation.Right, RDReportCommon.eBorderOrientation.Top, RDReportCommon.eBorderOrientation.Bottom, RDReportCommon.eBorderOrientation.All}
            If lName.EndsWith(lSide.ToString) Then
                Return lSide
            End If
        Next
        Return RDReportCommon.eBorderOrientation.None
    End Function

    ''' <summary>
    ''' Writes only the flagged part of the control's side to Format.
    ''' </summary>
    Private Sub DefineSide(ByVal iControl As Object, ByVal iStyle As RDCellStyle.eBorderStyle, ByVal iWidth As Integer, ByVal iPadding As Integer, ByVal iSetStyle As Boolean, ByVal iSetWidth As Boolean, ByVal iSetPadding As Boolean)
        Try
            ' Colour is passed as Nothing with its flag False. Only the flagged parts are applied,
            ' so the other arguments passed in are ignored.
            Format.DefineBorder(SideOf(iControl), iStyle, iWidth, Nothing, iPadding, iSetStyle, iSetWidth, False, iSetPadding)
            pnlPreview.RenderContent()
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The cell tab box and the border tab box of the same side both write that side's padding.
    ''' Example: cmbPaddingSelectLeft and cmbBorderPaddingLeft both write Left. Neither box updates
    ''' the other.
    ''' </summary>
    Private Sub cmbPadding_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPaddingSelectTop.TextChanged, cmbPaddingSelectBottom.TextChanged, cmbPaddingSelectLeft.TextChanged, cmbPaddingSelectRight.TextChanged, cmbBorderPaddingTop.TextChanged, cmbBorderPaddingBottom.TextChanged, cmbBorderPaddingLeft.TextChanged, cmbBorderPaddingRight.TextChanged
        Dim lPadding As Integer
        ' Text that ReadValue rejects, such as an empty box while typing, writes nothing.
        If Me.mInitializing OrElse Not ReadValue(CType(sender, ComboBox), lPadding) Then
            Exit Sub
        End If
        DefineSide(sender, RDCellStyle.eBorderStyle.None, 0, lPadding, False, False, True)
    End Sub

    Private Sub cmbBorderWidth_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbBorderWidthTop.TextChanged, cmbBorderWidthBottom.TextChanged, cmbBorderWidthLeft.TextChanged, cmbBorderWidthRight.TextChanged
        Dim lWidth As Integer
        If Me.mInitializing OrElse Not ReadValue(CType(sender, ComboBox), lWidth) Then
            Exit Sub
        End If
        DefineSide(sender, RDCellStyle.eBorderStyle.None, lWidth, 0, False, True, False)
    End Sub

    Private Sub cmbBorderStyle_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbBorderStyleTop.SelectedIndexChanged, cmbBorderStyleBottom.SelectedIndexChanged, cmbBorderStyleLeft.SelectedIndexChanged, cmbBorderStyleRight.SelectedIndexChanged
        Dim lIndex As Integer = CType(sender, ComboBox).SelectedIndex
        If Me.mInitializing OrElse lIndex < 0 Then
            Exit Sub
        End If
        ' The style is index plus one, so the first entry, None, is written as eBorderStyle.None.
        DefineSide(sender, CType(lIndex + 1, RDCellStyle.eBorderStyle), 0, 0, True, False, False)
    End Sub

    ''' <summary>
    ''' The All group sets the four side boxes, whose handlers write each side.
    ''' </summary>
    Private Sub cmbBorderStyleAll_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbBorderStyleAll.SelectedIndexChanged
        ' Setting each side box raises that side's own handler. The result is one DefineSide call
        ' and one preview render per side. An All index of -1 clears the side boxes, and their
        ' handlers then exit.
        If Me.mInitializing Then
            Exit Sub
        End If
        For Each lBox As ComboBox In New ComboBox() {cmbBorderStyleTop, cmbBorderStyleBottom, cmbBorderStyleLeft, cmbBorderStyleRight}
            lBox.SelectedIndex = cmbBorderStyleAll.SelectedIndex
        Next
    End Sub

    Private Sub cmbBorderWidthAll_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbBorderWidthAll.TextChanged
        If Me.mInitializing Then
            Exit Sub
        End If
        For Each lBox As ComboBox In New ComboBox() {cmbBorderWidthTop, cmbBorderWidthBottom, cmbBorderWidthLeft, cmbBorderWidthRight}
            ' Each copied text raises the side box's TextChanged handler, which writes only if
            ' ReadValue accepts the text.
            lBox.Text = cmbBorderWidthAll.Text
        Next
    End Sub

    Private Sub cmbBorderPaddingAll_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbBorderPaddingAll.TextChanged
        If Me.mInitializing Then
            Exit Sub
        End If
        For Each lBox As ComboBox In New ComboBox() {cmbBorderPaddingTop, cmbBorderPaddingBottom, cmbBorderPaddingLeft, cmbBorderPaddingRight}
            lBox.Text = cmbBorderPaddingAll.Text
        Next
    End Sub

    ''' <summary>
    ''' The panels and names are in the order of eBorderOrientation (Left, Right, Top, Bottom, All);
    ''' a colour picked for All is shown on every side.
    ''' </summary>
    Private Sub btnBorderColorSelectSide_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBorderColorSelectLeft.Click, btnBorderColorSelectRight.Click, btnBorderColorSelectTop.Click, btnBorderColorSelectBottom.Click, btnBorderColorSelectAll.Click
        If Me.mInitializing Then
            Exit Sub
        End If
        Try
            ' Both arrays are indexed with the side minus one, so All uses the last slot.
            Dim lPanels() As Panel = {pnlBorderColorLeft, pnlBorderColorRight, pnlBorderColorTop, pnlBorderColorBottom, pnlBorderColorAll}
            Dim lNames() As TextBox = {txtBorderColorLeftName, txtBorderColorRightName, txtBorderColorTopName, txtBorderColorBottomName, txtBorderColorAllName}
            Dim lSide As RDReportCommon.eBorderOrientation = SideOf(sender)
            ' The picker starts from the colour panel of the clicked side.
            Dim lColor As Color = lPanels(lSide - 1).BackColor
            If RDCommon.StartColorDialogCellBackground(lColor) Then
                For i As Integer = 0 To lPanels.Length - 1
                    ' A colour picked for a single side updates only that side's panel and leaves
                    ' the All panel unchanged.
                    If lSide = RDReportCommon.eBorderOrientation.All OrElse i = lSide - 1 Then
                        ShowColor(lPanels(i), lNames(i), lColor)
                    End If
                Next
                ' Only the colour flag is True, so style, width and padding of the side, or of
                ' All, stay as they are.
                Format.DefineBorder(lSide, RDCellStyle.eBorderStyle.None, 0, lColor, 0, False, False, True, False)
                pnlPreview.RenderContent()
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

#End Region

End Class
