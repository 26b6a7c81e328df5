' Edits one row pattern's page-break settings. Initialize limits the position spinner to the
' parent section's pattern count and loads both checkboxes from the pattern. InitializingJustNow
' blocks the CheckedChanged handlers until setup ends. A pattern whose block is of type
' HeaderFooter has both boxes cleared and locked. Each later checkbox change writes its flag
' straight to the pattern and asks for a section redraw, with no command object.
Imports dramevel.bi.et.common.appl

Partial Public Class RDPropertyRowPattern
    Inherits dramevel.bi.et.ReportDesigner.RDPropertyRDbElement

#Region " Members "

#End Region

#Region " Startup Methods "

    Public Overrides Sub Initialize(ByVal iRDbElement As IRD_Element)

        Me.InitializingJustNow = True

        Me.InitializeBase(iRDbElement)

        ' With no parent, the position maximum keeps whatever value it already had, and only a
        ' debug failure is logged.
        If iRDbElement.Parent IsNot Nothing Then
            Me.numPosition.Maximum = New Decimal(RDReportCommon.cRDSection(iRDbElement.Parent).RowPatterns.Count)
        Else
            Log.Debug.Fail("when?", "")
        End If

        Me.chkPageBreakBefore.Text = RDCommon.GetTextFromBW("411", "Perform Pagebreak before", "", "", "", "")

        Me.chkpagebreakafter.Text = RDCommon.GetTextFromBW("412", "Perform Pagebreak after", "", "", "", "")

        Me.chkpagebreakafter.Checked = RDReportCommon.cRDRowPattern(Me.pRDbElement).PageBreakAfter
        Me.chkPageBreakBefore.Checked = RDReportCommon.cRDRowPattern(Me.pRDbElement).PageBreakBefore

        ' Clearing the boxes here changes only what is shown: the handlers return early during
        ' initialization, so the pattern's stored PageBreakBefore and PageBreakAfter flags stay as
        ' they were.
        If iRDbElement.GetCorrespondingBlock.BlockType = "HeaderFooter" Then
            Me.chkPageBreakBefore.Checked = False
            Me.chkPageBreakBefore.Enabled = False

            Me.chkpagebreakafter.Checked = False

            Me.chkpagebreakafter.Enabled = False

        End If

        Me.InitializingJustNow = False

    End Sub

#End Region

#Region " Properties "

#End Region

#Region " Event Handlers "

    Private Sub chkpagebreakafter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkpagebreakafter.CheckedChanged
        If Me.InitializingJustNow Then
            Return
        End If

        ' The checkbox state is copied directly, so a redundant click that restores the same value
        ' still triggers a section redraw.
        RDReportCommon.cRDRowPattern(Me.pRDbElement).PageBreakAfter = Me.chkpagebreakafter.Checked
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.RedrawSection, Me.pRDbElement, Nothing)

    End Sub

    Private Sub chkPageBreakBefore_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkPageBreakBefore.CheckedChanged
        If (Me.InitializingJustNow) Then
            Return
        End If

        RDReportCommon.cRDRowPattern(Me.pRDbElement).PageBreakBefore = Me.chkPageBreakBefore.Checked
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.RedrawSection, Me.pRDbElement, Nothing)

    End Sub

#End Region

#Region " Public Methods "
#End Region

End Class
