Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports System.Xml
Imports dramevel.bi.et.common.BExXMLServices

Partial Public Class RDfChartDialog : Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Starts at 0. After Next or Back it holds the page the control reports, not the page that was
    ''' asked for.
    ''' </summary>
    Private mWizardPage As Integer
    ' Steps through the WizardPages has to be reduced if Series- or Point Settings are on Customizing-Tab
    Const cWizardPages As Integer = 6
    Private lCustomizingXml As String = Nothing
    Private mDeliberateClosing As Boolean = False

    ''' <summary>
    ''' Shared, so the mode the user left (wizard or free settings) carries over to the next dialog
    ''' opened in this process.
    ''' </summary>
    Private Shared mWizardActive As Boolean = True


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' changed text from "Chart" to generic name "Edit Chart"
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Run() As MsgBoxResult
        cmdBack.Text() = RDCommon.GetTextFromBW("921", "Back", "", "", "", "")
        cmdNext.Text() = RDCommon.GetTextFromBW("922", "Next", "", "", "", "")
        cmdFinish.Text() = RDCommon.GetTextFromBW("923", "Finish", "", "", "", "")
        cmdCancel.Text() = RDCommon.GetTextFromBW("924", "Cancel", "", "", "", "")
        Me.Text = RDCommon.GetTextFromBW("917", "Edit Chart", "", "", "", "")

        ocxChartControl.SetProperty("Control", "UseNewCustomizing", "true")
        ocxChartControl.SetProperty("GlobalSettings", "ColorPalette", "Tradeshow")

        Call setChartLanguage()

        'Hide Extensions-Tab, Variable Categories and Tab "Control" property "Label"
        ocxChartControl.SetProperty("Control", "HideProperties", "Extension|VariableCategories|Label|CuID|CenteredPointCu")

        'hide Tab "Characteristics"
        'hide property "Units"
        ocxChartControl.SetProperty("Control", "HidePoints", "true")

        ' Create a Multiseries Chart
        Try
            ' If the XML document is empty, the most likely the pass-in of
            ' CustomizingXML failed or TM_RDCom_Chart is not implemented yet for
            ' this report app. Then, we will just pop up an empty chart dialog.
            If lCustomizingXml IsNot Nothing Then
                Dim oCustXML As New BExXMLDoc

                ' Right now the chart xml is blob carrier. That means the orignal XML
                ' could have been something else, e.g. delivered by the app.
                ' Check for this errorcase
                Dim lIsXML As Boolean = True
                Try
                    oCustXML.LoadXml(lCustomizingXml)
                Catch ex As Exception
                    ' Input that is not XML is not loaded. If the user saves, the stored value is
                    ' replaced by the control's settings.
                    Log.Trace.Exception(ex, "Chart Customizing is NOT XML. Chart data is lost.")
                    lIsXML = False
                End Try

                If lIsXML Then
                    Dim lNumSeries As Integer = oCustXML.SelectNodes("//Series[@id]").Count
                    Dim lNumDataPoint As Integer = oCustXML.SelectNodes("//Point[@id]").Count
                    ' With no Point ids in the XML, the control's category count is used instead.
                    If lNumDataPoint <> 0 Then
                        ' Somehow we always will get as many ROWs as the query delivers
                        ' The ChartStrategy will remove unwanted ROWs later
                        ' It is better ask the Control for the Category count

                        If ocxChartControl.DataCategoryCount = lNumDataPoint Then
                            lNumDataPoint = ocxChartControl.DataCategoryCount
                        Else
                            ' No Problem it will be handled by ChartStrategy
                        End If
                    Else
                        ' No Points set take DataCategiories 
                        lNumDataPoint = ocxChartControl.DataCategoryCount
                    End If


                    'Remove all Umlaute and other non-ASCII chars from the XML. The chart customizing format assumes ASCII XML, not UTF8 or something else.
                    Dim lStrCustXML As String = BExCAServices.UCChars2UCNumberEntities(lCustomizingXml)
                    ' lCustomizingXml must start at the root element. Input that already carries a
                    ' declaration would end up with two.
                    Dim lStrCustXMLFull As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & lStrCustXML

                    ' Set inital settings
                    ocxChartControl.SetCustomizing(lStrCustXMLFull)

                    ' Tell chart about shape to be sure (This needs be called with any
                    ' big change condition in the chart shape because chart will not
                    ' resize)
                    Log.Push(Log.Level.Info, "ChartFormN:Create Data " & " NumDP=" & lNumDataPoint & " Series=" & lNumSeries, Nothing)
                    ' CShort throws on counts above 32767. The outer Catch logs it, and the dialog
                    ' still opens without CreateData.
                    ocxChartControl.CreateData(CShort(lNumSeries), CShort(lNumDataPoint))
                End If
            End If
        Catch ex As Exception
            ' Any failure while loading is only logged. The dialog still opens with whatever the
            ' control already holds.
            Log.Trace.Exception(ex, Nothing)
        End Try

        Call ActivateWizard(mWizardActive)
        Call UpdateWizardButtons()
        ' In unit test mode the dialog is never shown. The current settings are saved and Ok is
        ' returned.
        Run = MsgBoxResult.Cancel
        If Log.Trace.UnitTestsMode Then
            ' For unit test purposes/test environment without full screen the dialog
            ' will be auto closed if a a special file exists.
            SaveBlobToXML()
            Run = MsgBoxResult.Ok
        Else
            ' Finish and Cancel carry DialogResult OK and Cancel. These match MsgBoxResult Ok (1)
            ' and Cancel (2) by number.
            Run = Me.ShowDialog(RDReportCommon.Controller.RDControl)
        End If
        Me.Close()
    End Function

    Public Property CustomizingXML() As String
        Get
            Return lCustomizingXml
        End Get
        Set(ByVal Value As String)
            lCustomizingXml = Value
        End Set
    End Property

    ''' <summary>
    ''' Fires on every close. Finish and Cancel skip the prompt: they set mDeliberateClosing, and
    ''' their DialogResult, which on Mono closes the dialog before their Click handlers run.
    ''' Otherwise Yes saves, No closes without saving, and Cancel keeps the dialog open.
    ''' </summary>
    Private Sub PubChartFormN_Closing(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not mDeliberateClosing AndAlso Me.DialogResult = DialogResult.None Then
            ' Make sure every other case than the explicit cancel or OK button
            ' press will also save all data and leave the dialog.
            Dim lQuestionText As String = Communication.BExTextPool.R3Text("ID_DLG_PUB_FQUESTSAVEITEM_LABEL2", "Do you want to save changes?")
            Dim lAnswer As MsgBoxResult = Message.QuestionWithCancel(Me.Text(), lQuestionText)
            If lAnswer = MsgBoxResult.Yes Then
                SaveBlobToXML()
            ElseIf lAnswer = MsgBoxResult.Cancel Then
                eventArgs.Cancel = True
                Exit Sub
            End If

            Log.Push("ChartFormN:Form_QueryUnload Hide")
            mDeliberateClosing = True
            Me.Close()
        End If
    End Sub

    Private Sub SaveBlobToXML()
        Dim lXmlDoc As New System.Xml.XmlDocument
        Dim getCustParam As Object = False
        Dim setCustParam As Object = "utf-8"

        ' Passed as Object because the control takes these arguments as variants.
        Dim bIgnoreChartDefaults As Object = True
        Dim retBlob() As Byte = ocxChartControl.GetCustomizing(getCustParam, setCustParam, bIgnoreChartDefaults)

        ' Decoded as UTF-8 to match the encoding requested in setCustParam.
        Dim sEncoding As String = (New System.Text.UTF8Encoding).GetString(retBlob)
        lXmlDoc.LoadXml(sEncoding)
        ' Only the root element is kept, so the stored string has no declaration. That matches the
        ' form the loader expects when it prepends one.
        lCustomizingXml = lXmlDoc.DocumentElement.OuterXml
    End Sub

    Private Sub cmdFinish_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFinish.Click
        mDeliberateClosing = True
        Call ExitDialog()
    End Sub

    Private Sub cmdToggle_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdToggle.Click
        Log.Push("Chart:cmdToggle_Click() change to " & Not mWizardActive)
        Call ActivateWizard(Not mWizardActive)
        Call UpdateWizardButtons()
    End Sub

    Private Sub cmdNext_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNext.Click
        Log.Push("Chart:cmdNext_Click() change to " & mWizardPage + 1)
        ' The page the control returns is stored, so the buttons follow the control if it lands
        ' elsewhere than requested.
        mWizardPage = ocxChartControl.PageWizard(mWizardPage + 1)
        Call UpdateWizardButtons()
        ' Next is now disabled, so focus goes to Finish.
        If (mWizardPage = cWizardPages) Then
            ' set focus to the only button with remaining focus
            Call cmdFinish.Focus()
        End If
    End Sub

    Private Sub cmdBack_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBack.Click
        Log.Push("Chart:cmdBack_Click() change to " & mWizardPage - 1)
        mWizardPage = ocxChartControl.PageWizard(mWizardPage - 1)
        Call UpdateWizardButtons()
        ' Back is now disabled, so focus goes to Next.
        If (mWizardPage = 1) Then
            ' set focus to the only button with remaining focus
            Call cmdNext.Focus()
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        mDeliberateClosing = True
        Me.Close()
    End Sub

    Private Sub ExitDialog()
        SaveBlobToXML()
        Me.Close()
    End Sub

    Private Sub ActivateWizard(ByVal iActivate As Boolean)
        If iActivate Then
            ocxChartControl.RaiseWizard()
            ' On a new dialog mWizardPage is 0, and the page the control returns here is not
            ' stored.
            ocxChartControl.PageWizard(mWizardPage)
            cmdToggle.Text() = RDCommon.GetTextFromBW("926", "Refine", "", "", "", "")
        Else
            ocxChartControl.FinishWizard()
            cmdToggle.Text = RDCommon.GetTextFromBW("925", "Wizard", "", "", "", "")
        End If
        ' Set after the control calls, so UpdateWizardButtons sees the new mode.
        mWizardActive = iActivate
    End Sub

    Private Sub UpdateWizardButtons()
        If mWizardActive Then
            ' Back works only past page 1 and Next only below cWizardPages. Both are off in free
            ' settings mode.
            cmdBack.Enabled = (mWizardPage > 1)
            cmdNext.Enabled = (mWizardPage < cWizardPages)
        Else
            cmdNext.Enabled = False
            cmdBack.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Set the chart logon language so that the chart control will use this language to interpet dialog text entities
    ''' Most obvously not every language could be handled because a TADIR translation object must be present
    ''' </summary>
    Private Sub setChartLanguage()
        If Not (Communication.CommunicationFactory.SAPConnection Is Nothing) Then
            Dim lLanguage As String = Communication.CommunicationFactory.SAPConnection.BWLanguage
            ' Check if a language was defined at all
            If lLanguage = String.Empty Then
                ' An empty logon language falls back to EN. Without a connection the control keeps
                ' its own language.
                lLanguage = "EN"
            End If
            ocxChartControl.Language = lLanguage
        End If
    End Sub

    Private Sub PubChartFormN_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every Load, so a reused instance prompts again.
        mDeliberateClosing = False
    End Sub
End Class
