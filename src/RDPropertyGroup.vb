' Shows a report group's RepeatHeader and KeepGroupTogether flags as two check boxes. Initialize
' sets InitializingJustNow, loads the captions and the group's current values, then clears the
' flag, so the CheckedChanged handlers write back only the user's clicks. Each handler stores its
' box's state on the group through cRDGroup. It then calls OnElementChanged with an element-change
' redraw and no command object.
Partial Public Class RDPropertyGroup
    Inherits RDPropertyRDbElement

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

#End Region

#Region "Own Initialize"

    Public Overrides Sub Initialize(ByVal iRDbElement As IRD_Element)
        InitializingJustNow = True
        InitializeBase(iRDbElement)
        chkRepeatHeader.Text = RDCommon.GetTextFromBW("432", "Repeat Header", "", "", "", "")
        chkKeepGroupTogether.Text = RDCommon.GetTextFromBW("433", "Keep Group together", "", "", "", "")
        chkRepeatHeader.Checked = RDReportCommon.cRDGroup(pRDbElement).RepeatHeader
        ' A detail group still shows its RepeatHeader box, but disabled, so the flag can only be
        ' changed for groups that are not detail groups.
        chkRepeatHeader.Enabled = Not (RDReportCommon.cRDGroup(pRDbElement).isDetail)
        chkKeepGroupTogether.Checked = RDReportCommon.cRDGroup(pRDbElement).KeepGroupTogether

        InitializingJustNow = False
    End Sub

#End Region

#Region "Change Events"

    ' -> can only be RDGroup
    Private Sub chkRepeatHeader_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRepeatHeader.CheckedChanged
        If InitializingJustNow Then Exit Sub

        RDReportCommon.cRDGroup(Me.pRDbElement).RepeatHeader = Me.chkRepeatHeader.Checked
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.rdmElementChange, Me.pRDbElement, Nothing)
    End Sub

    ' -> can only be RDGroup
    Private Sub chkKeepGroupTogether_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkKeepGroupTogether.CheckedChanged
        If InitializingJustNow Then Exit Sub

        RDReportCommon.cRDGroup(Me.pRDbElement).KeepGroupTogether = Me.chkKeepGroupTogether.Checked
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.rdmElementChange, Me.pRDbElement, Nothing)
    End Sub

#End Region

End Class
