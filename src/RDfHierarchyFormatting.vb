Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
''' -----------------------------------------------------------------------------
''' Project	 : ReportDesigner
''' Class	 : RDfHierarchyFormatting
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Dialog for selecting the required Hierarchy Formatting option
''' </summary>
''' -----------------------------------------------------------------------------
Partial Public Class RDfHierarchyFormatting

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " Private Variables "
    ' keeps state of the selected option
    Private pHierFormatOptionLevel As Boolean
    Private pInfoObject As RDDimension
#End Region

#Region " Properties/Methods "
    ''' <summary>
    ''' Load dereferences this value and its Hierarchy, so both must be set before the form is
    ''' shown.
    ''' </summary>
    Public WriteOnly Property InfoObject() As RDDimension
        Set(ByVal Value As RDDimension)
            pInfoObject = Value
        End Set
    End Property

    ''' <summary>
    ''' Return the selected option, true if Hierarchy Level option is selected, false if the Node Type is selected
    ''' </summary>
    Public ReadOnly Property HierFormatOption() As Boolean
        Get
            ' False until OK is clicked, and False also means the node-type option was chosen, so
            ' read it only after ShowDialog returns OK.
            Return pHierFormatOptionLevel
        End Get
    End Property

    ''' <summary>
    ''' Internationalization of the form elements, sets the text for all the form elements
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub RDfHierarchyFormatting_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = RDCommon.GetTextFromBW("487", "Format Hierarchy", "", "", "", "")
        Me.btnOK.Text = RDCommon.GetTextFromBW("469", "OK", "", "", "", "")

        Log.Debug.Assert(Me.pInfoObject IsNot Nothing, "Set InfoObject for Hierarchy Format Option Dialog", "")
        Log.Debug.Assert(Me.pInfoObject.Hierarchy IsNot Nothing, "Set InfoObject.Hierarchy for Hierarchy Format Option Dialog", "")
        Me.lblChooseOption.Text = RDCommon.GetTextFromBW("488", "Dataprovider contains active hierarchy", "", "", "", "") + vbCrLf + RDCommon.GetTextFromBW("293", "Hierarchy", "", "", "", "") + ": " + _
                                  Me.pInfoObject.Hierarchy.Name + " (" + Me.pInfoObject.Text + ")" + vbCrLf + vbCrLf + _
                                  RDCommon.GetTextFromBW("489", "Select an option", "", "", "", "")
        Me.grpOptions.Text = RDCommon.GetTextFromBW("490", "Formatting based on:", "", "", "", "")
        ' Level is preselected on every load, so clicking OK without a change selects the level
        ' option.
        Me.rdbHierLevel.Checked = True
        Me.rdbHierLevel.Text = RDCommon.GetTextFromBW("491", "Levels of Hierarchy", "", "", "", "")
        Me.rdbHierNodeType.Text = RDCommon.GetTextFromBW("492", "Type of Hierarchy Nodes", "", "", "", "")
    End Sub

    '''<summary>
    '''Set the corresponding flag value based on the option selected
    '''</summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Determine which radio button was selected. Stores this info in a member variable such that
        'it can be checked by the dialog holder and act appropriately
        If rdbHierLevel.Checked Then
            pHierFormatOptionLevel = True
        Else
            pHierFormatOptionLevel = False
        End If
        OkButtonClicked = True
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Set only by OK. Until then the Closing handler cancels every close, so the title-bar button
    ''' and Alt+F4 do nothing and ShowDialog returns only through OK.
    ''' </summary>
    Private OkButtonClicked As Boolean = False
    Private Sub RDfHierarchyFormatting_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not OkButtonClicked Then
            e.Cancel = True
        End If
    End Sub
#End Region
End Class
