' Edits the text of one cell component, either as a language-independent string or as one of three
' language-dependent sources: a report-local text, a BEx text-pool entry or a text read from an
' ABAP program. Initialize reads the component's CustomTextType, sets the radio buttons and tab
' page to match, and fills that source's controls. Radio, tab, combo, key-box and button handlers
' then write keys and texts back through SetLanguageText and SaveComponentText, which notifies
' RDReportCommon.OnElementChanged only when a control differs from the component. Three shared
' flags steer the handlers: InitializingJustNow silences them during setup,
' pSuppressComboboxEvents silences the combo handlers while their text is set from code, and
' mDoNotProcessPress swallows the key press that follows a handled Enter.
#Region "Imports directives"
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.BExTextsServices
Imports dramevel.bi.et.Communication

#End Region

Partial Public Class RDPropertyCellCompText
    Inherits RDPropertyRDbElement

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' InitializeComponent must run here, before Initialize, because Initialize and every handler
    ''' use the designer's controls.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()
    End Sub

#End Region

#Region "Variables and Constants"

    ''' <summary>
    ''' Indices of the three pages in sTabLanguageTextType; they are used both to hide pages and to
    ''' map the selected page to a CustomTextType, so they must match the designer's page order.
    ''' </summary>
    Private Const cTabReport As Byte = 0
    Private Const cTabBEx As Byte = 1
    Private Const cTabABAPProgram As Byte = 2

    ''' <summary>
    ''' Component being edited, set in Initialize; every handler dereferences it, so Initialize has
    ''' to run before any user event.
    ''' </summary>
    Private pComp As RDCellComponent
    ''' <summary>
    ''' Tab count taken in Initialize after the version-dependent hiding; the tab handlers act only
    ''' while TabCount is at least this value.
    ''' </summary>
    Private pNumTabs As Byte

#End Region

    ''' <summary>
    ''' True only inside SetComboBoxText, so that setting a combo's Text from code does not run the
    ''' selection handlers, which would save again.
    ''' </summary>
    Private pSuppressComboboxEvents As Boolean = False

    ''' <summary>
    ''' Set by the KeyDown handlers after Enter has committed the input; the next KeyPress clears
    ''' it, and txtText_Leave skips its save while it is still set.
    ''' </summary>
    Private mDoNotProcessPress As Boolean = False


#Region "Initializing"

    ''' <summary>
    ''' InitializingJustNow is raised first so that setting Checked and SelectedIndex below does not
    ''' run the handlers that write into pComp.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal iRDbElement As IRD_Element)
        InitializingJustNow = True
        MyBase.InitializeBase(iRDbElement)

        InitTexts()

        pComp = iRDbElement

        ' Below SP10 the language-dependent radio button is disabled, leaving only independent
        ' text; from SP10 up to the 70118 level only the BEx page stays visible and selected, and
        ' the stored type must be 0 or BExText.
        If Not Info.Backend.isMinimumSP10 Then
            rbtBExText.Enabled = False '1.1.0
        Else
            If Not Info.Backend.isEHPMinSP("70118") Then
                'at this time only Programm is supported if backend version is between 10 and appropriate SP/Version for 70118.SPD 24/EHP4 for 7.0/SPD 18/EHP1 for 7.01
                sTabLanguageTextType.TabPages(cTabReport).TabVisible = False '1.1.0 need texts
                sTabLanguageTextType.TabPages(cTabABAPProgram).TabVisible = False '1.1.0
                sTabLanguageTextType.SelectedIndex = cTabBEx
                Log.Debug.Assert((pComp.CustomTextType = 0) Or _
                           (pComp.CustomTextType = RDCellComponent.eCustomTextType.BExText), _
                           "Custom Text type not valid in current SP", "")
            End If
        End If

        ' Taken after the pages were hidden, so it is the count the tab handlers later compare
        ' against.
        pNumTabs = CByte(sTabLanguageTextType.TabCount())
        ' Each type sets a radio button, shows or hides the tab control and fills that source's
        ' fields; for example ProgramText checks rbtBExText, selects page 2 and loads program
        ' name, key and text.
        Select Case pComp.CustomTextType
            Case RDCellComponent.eCustomTextType.CustomText
                rbtIndependent.Checked = True
                ToggleTextInput(False)
                ShowCustomTextProperties()
            Case RDCellComponent.eCustomTextType.ReportText
                rbtBExText.Checked = True
                ToggleTextInput(True)
                ShowReportTextProperties()
            Case RDCellComponent.eCustomTextType.BExText
                rbtBExText.Checked = True
                ToggleTextInput(True)
                ShowBExTextProperties()
            Case RDCellComponent.eCustomTextType.ProgramText
                rbtBExText.Checked = True
                ToggleTextInput(True)
                ShowProgramTextProperties()

            Case Else
                Log.Trace.Fail("not supported", "")
        End Select

        ' The position spinner is bounded by the parent cell's component count, so a cell with 3
        ' components allows positions up to 3.
        numPosition.Maximum = RDReportCommon.cRDCell(pComp.Parent).Components.Count

        InitializingJustNow = False
    End Sub

    ''' <summary>
    ''' Each caption is fetched by RDCommon.GetTextFromBW with a numeric id and an English text; the
    ''' info labels join two or three such texts with a space, and the BEx page label is fixed.
    ''' </summary>
    Private Sub InitTexts()
        grpText.Text = RDCommon.GetTextFromBW("916", "Text", "", "", "", "")
        rbtIndependent.Text = RDCommon.GetTextFromBW("914", "Language Independent", "", "", "", "")
        rbtBExText.Text = RDCommon.GetTextFromBW("913", "Language Dependent", "", "", "", "")
        sTabLanguageTextType.TabPages(cTabReport).Text = RDCommon.GetTextFromBW("510", "Local", "", "", "", "")
        sTabLanguageTextType.TabPages(cTabBEx).Text = "BEx"
        sTabLanguageTextType.TabPages(cTabABAPProgram).Text = RDCommon.GetTextFromBW("511", "Program", "", "", "", "")
        lblInfoLocal.Text = RDCommon.GetTextFromBW("512", "Text can only be used in this Enterprise Report.", "", "", "", "") & " " & _
                            RDCommon.GetTextFromBW("513", "Text can be translated and transported automatically.", "", "", "", "")
        lblInfoCentral.Text = RDCommon.GetTextFromBW("514", "Text can can be used in Web Templates and Enterprise Reports.", "", "", "", "") & " " & _
                              RDCommon.GetTextFromBW("515", "Translation and Transport needs to be done manually.", "", "", "", "")
        lblInfoBW3x.Text = RDCommon.GetTextFromBW("514", "Text can can be used in Web Templates and Enterprise Reports.", "", "", "", "") & " " & _
                           RDCommon.GetTextFromBW("515", "Translation and Transport needs to be done manually.", "", "", "", "") & " " & _
                           RDCommon.GetTextFromBW("516", "The editing of texts requires special authorisation (ABAP program).", "", "", "", "")

        lblKeyLocal.Text = RDCommon.GetTextFromBW("941", "Key", "", "", "", "")
        lblKeyCentral.Text = RDCommon.GetTextFromBW("941", "Key", "", "", "", "")
        lblKeyBW3x.Text = RDCommon.GetTextFromBW("941", "Key", "", "", "", "")
        btnEditCentralText.Text = RDCommon.GetTextFromBW("517", "Edit Texts...", "", "", "", "")
        btnGetBW3xText.Text = RDCommon.GetTextFromBW("518", "Get Text", "", "", "", "")

        lblABAPReport.Text = RDCommon.GetTextFromBW("519", "ABAP Program", "", "", "", "")
    End Sub

#End Region

#Region "EventHandlers"

    ''' <summary>
    ''' Runs on both check and uncheck; unchecking means the language-dependent button was chosen.
    ''' Below the 70118 level only BEx texts are possible, so that type is set and its list filled;
    ''' otherwise the Local report text is the default.
    ''' </summary>
    Private Sub rbtIndependent_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rbtIndependent.CheckedChanged
        If InitializingJustNow Then
            Return
        End If
        If rbtIndependent.Checked = True Then
            pComp.CustomTextType = RDCellComponent.eCustomTextType.CustomText
            ToggleTextInput(False)
            ShowCustomTextProperties()
        Else
            If Not Info.Backend.isEHPMinSP("70118") Then
                'at this time only Programm is supported if backend version is between 10 and appropriate SP/Version for 70118.SPD 24/EHP4 for 7.0/SPD 18/EHP1 for 7.01
                pComp.CustomTextType = RDCellComponent.eCustomTextType.BExText
                ToggleTextInput(True)
                FillBExTexts()
                ShowBExTextProperties()
            Else
                pComp.CustomTextType = RDCellComponent.eCustomTextType.ReportText
                ToggleTextInput(True)
                ShowReportTextProperties()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Enter alone commits the text; Shift+Enter and Ctrl+Enter are left to the text box.
    ''' </summary>
    Private Sub txtText_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtTextLocal.KeyDown, txtTextInput.KeyDown
        If e.KeyCode = Keys.Enter And Not ((ModifierKeys And Keys.Shift) = Keys.Shift Or (ModifierKeys And Keys.Control) = Keys.Control) Then
            SaveComponentText()
            mDoNotProcessPress = True
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Consumes the key press that follows an Enter already handled in KeyDown, then clears the
    ''' flag so later keys behave normally.
    ''' </summary>
    Private Sub txtText_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtTextLocal.KeyPress, txtTextInput.KeyPress, txtKeyLocal.KeyPress, txtKeyCentral.KeyPress, txtKeyBW3x.KeyPress, txtABAPReport.KeyPress
        If mDoNotProcessPress = True Then
            mDoNotProcessPress = False
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Skips the save when an Enter has just saved and its key press has not yet been consumed.
    ''' </summary>
    Private Sub txtText_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtTextLocal.Leave, txtTextInput.Leave
        If Not mDoNotProcessPress Then
            SaveComponentText()
        End If
    End Sub

    ''' <summary>
    ''' Enter in a key or program box runs the same logic as leaving the box.
    ''' </summary>
    Private Sub txtKey_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtKeyLocal.KeyDown, txtKeyCentral.KeyDown, txtKeyBW3x.KeyDown, txtABAPReport.KeyDown
        If e.KeyCode = Keys.Enter Then
            txtKey_Leave(sender, e)
            mDoNotProcessPress = True
            e.Handled = True
        End If


    End Sub


    ''' <summary>
    ''' Acts only for the active text type and only when the typed key differs from the stored one.
    ''' </summary>
    Private Sub txtKey_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtKeyLocal.Leave, txtKeyCentral.Leave, txtKeyBW3x.Leave, txtABAPReport.Leave
        Dim lBExText As String = ""

        Select Case pComp.CustomTextType
            Case RDCellComponent.eCustomTextType.ReportText
                If Not pComp.LangTextLocal.Key.Equals(txtKeyLocal.Text) Then
                    ' Combo indices match ReportTexts indices because FillReportTexts adds items
                    ' in Values order; selecting the index runs the combo handler, which copies
                    ' key and text and saves. An unknown key changes nothing.
                    If RDReportCommon.ReportTexts.IndexOfKey(txtKeyLocal.Text) > -1 Then
                        cmbTextListLocal.SelectedIndex = RDReportCommon.ReportTexts.IndexOfKey(txtKeyLocal.Text)
                    End If
                End If
            Case RDCellComponent.eCustomTextType.BExText
                If Not pComp.LangTextCentral.Key.Equals(txtKeyCentral.Text) Then
                    ' When the lookup reports failure, the text it returned is still added to the
                    ' list so that the combo can show it; the text is then set without combo
                    ' events and saved.
                    If Not pComp.GetBExTextFromTable(txtKeyCentral.Text, lBExText) Then
                        If Not cmbTextListCentral.Items.Contains(lBExText) Then
                            cmbTextListCentral.Items.Add(lBExText)
                        End If
                    End If
                    SetComboBoxText(lBExText)
                    SaveComponentText()
                End If
            Case RDCellComponent.eCustomTextType.ProgramText
                If Not pComp.LangTextABAPReport.Key.Equals(txtKeyBW3x.Text) Then
                    If Not txtKeyBW3x.Text = "" Then
                        If Not txtABAPReport.Text = "" Then
                            'If empty Key is written into string, all entries in table (telnr,Redefinition) would be deleted by SaveComponentText (siehe Bug 1722940)
                            btnGetBW3xText_Click(Nothing, Nothing)
                        End If
                    End If
                End If


        End Select

    End Sub

    ''' <summary>
    ''' Fires after a page switch; the new page decides the component's type. For the Local page
    ''' CheckReportTextKey runs first, so a duplicate key is renumbered before it is shown.
    ''' </summary>
    Private Sub sTabLanguageTextType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles sTabLanguageTextType.SelectedIndexChanged
        If InitializingJustNow Then
            Return
        End If
        If Not sTabLanguageTextType.SelectedIndex = -1 Then
            If sTabLanguageTextType.TabCount >= pNumTabs Then
                Select Case sTabLanguageTextType.SelectedIndex
                    Case cTabReport
                        pComp.CustomTextType = RDCellComponent.eCustomTextType.ReportText
                        CheckReportTextKey()
                        ShowReportTextProperties()
                    Case cTabBEx
                        pComp.CustomTextType = RDCellComponent.eCustomTextType.BExText
                        ShowBExTextProperties()
                    Case cTabABAPProgram
                        pComp.CustomTextType = RDCellComponent.eCustomTextType.ProgramText
                        ShowProgramTextProperties()
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fires before the switch, while SelectedIndex is still the old page, and stores that page's
    ''' controls into the component if its type still belongs to that page. For the Local page the
    ''' component's key is also removed from the shared ReportTexts list.
    ''' </summary>
    Private Sub sTabLanguageTextType_SelectedIndexChanging(ByVal sender As Object, ByVal args As Syncfusion.Windows.Forms.Tools.SelectedIndexChangingEventArgs) Handles sTabLanguageTextType.SelectedIndexChanging
        If InitializingJustNow Then
            Return
        End If
        If Not args.NewSelectedIndex = -1 Then
            If sTabLanguageTextType.TabCount >= pNumTabs Then
                Select Case sTabLanguageTextType.SelectedIndex
                    Case cTabReport
                        If pComp.CustomTextType = RDCellComponent.eCustomTextType.ReportText Then
                            pComp.SetLanguageText(txtKeyLocal.Text, _
                                                  txtTextLocal.Text, "")
                            If RDReportCommon.ReportTexts.Contains(pComp.LangTextLocal.Key) Then
                                RDReportCommon.ReportTexts.Remove(pComp.LangTextLocal.Key)
                            End If
                        End If
                    Case cTabBEx
                        If pComp.CustomTextType = RDCellComponent.eCustomTextType.BExText Then
                            pComp.SetLanguageText(txtKeyCentral.Text, _
                                                  cmbTextListCentral.Text, "")
                        End If
                    Case cTabABAPProgram
                        If pComp.CustomTextType = RDCellComponent.eCustomTextType.ProgramText Then
                            pComp.SetLanguageText(txtKeyBW3x.Text, txtTextBW3x.Text, txtABAPReport.Text)
                        End If
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' GetKey uses the combo index as a ReportTexts index, which holds because FillReportTexts
    ''' fills the combo in ReportTexts order.
    ''' </summary>
    Private Sub cmbTextListLocal_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTextListLocal.SelectedIndexChanged
        If InitializingJustNow Then Return

        If pSuppressComboboxEvents Then Return

        txtKeyLocal.Text = RDReportCommon.ReportTexts.GetKey(cmbTextListLocal.SelectedIndex).ToString
        txtTextLocal.Text = cmbTextListLocal.Items(cmbTextListLocal.SelectedIndex).ToString
        SaveComponentText()
    End Sub

    ''' <summary>
    ''' Looks up the key for the chosen text; on success the component is saved from the key box and
    ''' combo text, and a missing key is only logged.
    ''' </summary>
    Private Sub cmbTextListCentral_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTextListCentral.SelectedIndexChanged
        If InitializingJustNow Then Return

        If pSuppressComboboxEvents Then Return

        If pComp.GetBExKeyFromTable(cmbTextListCentral.Text, txtKeyCentral.Text) Then
            SaveComponentText()
        Else
            Log.Debug.Fail("Key not found", "")
        End If
    End Sub

    ''' <summary>
    ''' Acts only with a backend connection; the text-pool dialog returns the chosen key, or an
    ''' empty string when nothing is chosen.
    ''' </summary>
    Private Sub btnEditCentralText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEditCentralText.Click
        If CommunicationFactory.Connected Then
            Dim lBExKey As String
            Dim lBExText As String = ""
            lBExKey = BExdlgTextpoolMaintenance.MaintainBExTextpool(Nothing) '1.1.0
            If lBExKey <> String.Empty Then
                txtKeyCentral.Text = lBExKey
                pComp.GetBExTextFromTable(lBExKey, lBExText)
                ' The item is added first because a DropDownList combo can only display texts
                ' that are among its items; a text just added to the pool is not listed yet.
                If Not cmbTextListCentral.Items.Contains(lBExText) Then
                    cmbTextListCentral.Items.Add(lBExText)
                End If
                SetComboBoxText(lBExText)
                SaveComponentText()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads the text for the program name and key from the backend, passing FormatUntranslatedText
    ''' of the key and an empty argument array, then saves. txtKey_Leave also calls this with
    ''' Nothing arguments.
    ''' </summary>
    Private Sub btnGetBW3xText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetBW3xText.Click
        txtTextBW3x.Text = BExTextPool.BWTextReport(txtABAPReport.Text, _
                                                    txtKeyBW3x.Text, _
                                                    pComp.FormatUntranslatedText(txtKeyBW3x.Text), _
                                                    New String() {})
        SaveComponentText()
    End Sub

#End Region

    ''' <summary>
    ''' Swaps the single text box for the tab control. Outside Initialize, setting SelectedIndex
    ''' also runs the tab handlers; because callers set CustomTextType first, those handlers map the
    ''' page back to the same type.
    ''' </summary>
    Private Sub ToggleTextInput(ByVal iLanguageDependent As Boolean)
        txtTextInput.Visible = Not iLanguageDependent
        sTabLanguageTextType.Visible = iLanguageDependent
        If iLanguageDependent Then
            Select Case pComp.CustomTextType
                Case RDCellComponent.eCustomTextType.ReportText
                    sTabLanguageTextType.SelectedIndex = cTabReport
                Case RDCellComponent.eCustomTextType.BExText
                    sTabLanguageTextType.SelectedIndex = cTabBEx
                Case RDCellComponent.eCustomTextType.ProgramText
                    sTabLanguageTextType.SelectedIndex = cTabABAPProgram
                Case Else
                    Log.Debug.StopHere("not supported")
            End Select
        End If
    End Sub

    ''' <summary>
    ''' A language-independent text is just the component's display string.
    ''' </summary>
    Private Sub ShowCustomTextProperties()
        txtTextInput.Text = pComp.DisplayString
    End Sub

    ''' <summary>
    ''' A component without a local key first gets a fresh key one above the report's highest, with
    ''' the current independent text as its text; the list is then rebuilt and the controls filled
    ''' without combo events.
    ''' </summary>
    Private Sub ShowReportTextProperties()
        If pComp.LangTextLocal.Key Is Nothing OrElse pComp.LangTextLocal.Key = "" Then
            SetLangTextKeyPlus1(txtTextInput.Text)
        End If
        FillReportTexts()
        txtKeyLocal.Text = pComp.LangTextLocal.Key
        txtTextLocal.Text = pComp.LangTextLocal.Text
        SetComboBoxText(pComp.LangTextLocal.Text)
    End Sub

    ''' <summary>
    ''' A component without a central key gets the placeholder key "..." with the current
    ''' independent text.
    ''' </summary>
    Private Sub ShowBExTextProperties()
        If pComp.LangTextCentral.Key Is Nothing OrElse pComp.LangTextCentral.Key = "" Then
            pComp.SetLanguageText("...", txtTextInput.Text, "")
        End If
        FillBExTexts()
        txtKeyCentral.Text = pComp.LangTextCentral.Key
        SetComboBoxText(pComp.LangTextCentral.Text)
    End Sub

    ''' <summary>
    ''' Refreshes the shared report texts, then rebuilds the combo in ReportTexts.Values order,
    ''' which keeps combo indices equal to ReportTexts indices for GetKey and IndexOfKey.
    ''' </summary>
    Private Sub FillReportTexts()
        RDReportCommon.UpdateReportTexts()
        cmbTextListLocal.Items.Clear()
        For Each lRDCell As RDCellComponent In RDReportCommon.ReportTexts.Values
            cmbTextListLocal.Items.Add(lRDCell.LangTextLocal.Text)
        Next
    End Sub


    ''' <summary>
    ''' Lists only pool rows in the connection's BW language and remembers the index of the row
    ''' whose key equals the component's key; for example, if the second listed row matches, lTextId
    ''' is 1. Without a match, FormatUntranslatedText of the key is appended and selected. Without a
    ''' connection the list stays as it was.
    ''' </summary>
    Private Sub FillBExTexts()
        Dim lIndex As Integer
        Dim lTextId As Integer = -1

        If CommunicationFactory.Connected Then
            cmbTextListCentral.BeginUpdate()
            cmbTextListCentral.Items.Clear()
            For Each pBW3xTextRow As dtsBExTextPoolTexts.DTABEXTEXTPOOLRow In BExdlgTextpoolMaintenance.DTABEXTexts
                If pBW3xTextRow.LANGU = CommunicationFactory.SAPConnection.BWLanguage Then
                    lIndex = cmbTextListCentral.Items.Add(pBW3xTextRow.TEXT)
                    If pBW3xTextRow.KEY = pComp.LangTextCentral.Key Then
                        lTextId = lIndex
                    End If
                End If
            Next
            If lTextId < 0 Then
                lTextId = cmbTextListCentral.Items.Add(pComp.FormatUntranslatedText(pComp.LangTextCentral.Key))
            End If
            ' Outside initialization this assignment runs cmbTextListCentral_SelectedIndexChanged,
            ' since pSuppressComboboxEvents is not raised here.
            cmbTextListCentral.SelectedIndex = lTextId
            cmbTextListCentral.EndUpdate()
        End If

    End Sub


    ''' <summary>
    ''' A component without a program key gets "..." as both key and program name.
    ''' </summary>
    Private Sub ShowProgramTextProperties()
        If pComp.LangTextABAPReport.Key Is Nothing OrElse pComp.LangTextABAPReport.Key = "" Then
            pComp.SetLanguageText("...", txtTextInput.Text, "...")
        End If
        txtABAPReport.Text = pComp.LangTextABAPReport.ReportName
        txtKeyBW3x.Text = pComp.LangTextABAPReport.Key
        txtTextBW3x.Text = pComp.LangTextABAPReport.Text
    End Sub

    ''' <summary>
    ''' Each branch compares the controls with the component and returns without notifying when they
    ''' are equal; otherwise it stores the values and reports a TextChanged redraw.
    ''' </summary>
    Private Sub SaveComponentText()
        Dim lCommand As RDCommandObject = Nothing
        Select Case pComp.CustomTextType
            Case RDCellComponent.eCustomTextType.CustomText
                If Not pComp.DisplayString.Equals(txtTextInput.Text) Then
                    ' A custom text is only its display string, so the change can be undone.
                    lCommand = New RDCommandObject(pComp, RDCommon.GetTextFromBW("252", "Text"), "set_DisplayString", "set_DisplayString", New RDCommand.SetDisplayString(pComp.DisplayString, txtTextInput.Text).GetParams)
                    ' The command is built before this call, so it still captures the old display
                    ' string.
                    pComp.SetLanguageText("", txtTextInput.Text, "")
                Else
                    Return
                End If
            Case RDCellComponent.eCustomTextType.ReportText
                If Not (pComp.LangTextLocal.Key.Equals(txtKeyLocal.Text) AndAlso _
                        pComp.LangTextLocal.Text.Equals(txtTextLocal.Text)) Then
                    pComp.SetLanguageText(txtKeyLocal.Text, txtTextLocal.Text, "")
                    ' Rebuilds the local list so the stored text appears in it, and selects it
                    ' without combo events.
                    AddReportText(txtTextLocal.Text)
                Else
                    Return
                End If
            Case RDCellComponent.eCustomTextType.BExText
                If Not (pComp.LangTextCentral.Key.Equals(txtKeyCentral.Text) AndAlso _
                        pComp.LangTextCentral.Text.Equals(cmbTextListCentral.Text)) Then
                    pComp.SetLanguageText(txtKeyCentral.Text, cmbTextListCentral.Text, "")
                Else
                    Return
                End If
            Case RDCellComponent.eCustomTextType.ProgramText
                ' Only program name and key are compared, so a change of text alone, with the same
                ' program and key, is not stored.
                If Not (pComp.LangTextABAPReport.ReportName.Equals(txtABAPReport.Text) AndAlso _
                        pComp.LangTextABAPReport.Key.Equals(txtKeyBW3x.Text)) Then
                    pComp.SetLanguageText(txtKeyBW3x.Text, txtTextBW3x.Text, txtABAPReport.Text)
                Else
                    Return
                End If
            Case Else
                Log.Debug.Fail("not supported", "")
        End Select
        ' lCommand is set only for a language-independent text; every other type passes Nothing.
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.TextChanged, pComp, lCommand)
    End Sub

    ''' <summary>
    ''' Raises pSuppressComboboxEvents around the assignment so the combo handlers do not save
    ''' again; the program type has no combo, so nothing is set for it.
    ''' </summary>
    Private Sub SetComboBoxText(ByVal iText As String)
        pSuppressComboboxEvents = True
        Select Case pComp.CustomTextType
            Case RDCellComponent.eCustomTextType.ReportText
                cmbTextListLocal.Text = iText
            Case RDCellComponent.eCustomTextType.BExText
                cmbTextListCentral.Text = iText
            Case RDCellComponent.eCustomTextType.ProgramText
            Case Else
                Log.Debug.StopHere("No information provided")
        End Select
        pSuppressComboboxEvents = False
    End Sub

    Private Sub AddReportText(ByVal iText As String)
        FillReportTexts()
        SetComboBoxText(iText)
    End Sub

    Private Sub CheckReportTextKey()
        ' Only a non-empty key can collide with the report's existing texts.
        If Not pComp.LangTextLocal.Key Is Nothing AndAlso Not pComp.LangTextLocal.Key = "" Then
            If RDReportCommon.ReportTexts.Contains(pComp.LangTextLocal.Key) Then
                'text exists already -> take next higher key
                'this case can only happen when loading an old report and changing the type of the text to LocalText
                Log.Push("duplicate Report Text key: ", pComp.LangTextLocal.Key)
                SetLangTextKeyPlus1(pComp.LangTextLocal.Text)
            End If
        End If
    End Sub


    ''' <summary>
    ''' The new key is one above MaxReportTextKey, formatted with three digits; for example a
    ''' maximum of 7 gives "008" and a maximum of 41 gives "042".
    ''' </summary>
    Private Sub SetLangTextKeyPlus1(ByVal iText As String)
        Dim lText As String
        lText = (RDReportCommon.MaxReportTextKey + 1).ToString("000")
        pComp.SetLanguageText(lText, iText, "")
    End Sub


End Class
