' Edits one table row's properties. Initialize captions the controls, caps the position spinner at
' the number of rows in the parent row pattern, and loads the row's current height.
' InitializingJustNow stays true during setup, so the ValueChanged handler ignores the values set
' there. Afterwards, each height change gets a height command from the row before writing the new
' height. It then reports the change with that command and the row's block for a row redraw.
Partial Public Class RDPropertyRow
    Inherits dramevel.bi.et.ReportDesigner.RDPropertyRDbElement

#Region " Members "

#End Region

#Region " Startup Methods "

    Public Overrides Sub Initialize(ByVal iRDbElement As IRD_Element)

        Me.InitializingJustNow = True

        Me.InitializeBase(iRDbElement)

        Me.grpRow.Text = RDCommon.GetTextFromBW("015", "Row", "", "", "", "")

        Me.lblHeight.Text = RDCommon.GetTextFromBW("406", "Height", "", "", "", "")

        Dim numberOfRowsInTable As RDRowpattern = RDReportCommon.cRDRowPattern(iRDbElement.Parent)
        Me.numPosition.Maximum = New Decimal(numberOfRowsInTable.GetRows.Count)
        Me.numHeight.Value = CType(RDReportCommon.cRDRow(Me.pRDbElement).Height, System.Decimal)
        Me.numHeight.Increment = CType(1, System.Decimal)
        Me.numHeight.Minimum = CType(1, System.Decimal)

        Me.InitializingJustNow = False

    End Sub

#End Region

#Region " Properties "

#End Region

#Region " Event Handlers "

    Private Sub numHeight_ValueChanged1(ByVal sender As Object, ByVal e As System.EventArgs) Handles numHeight.ValueChanged
        If Me.InitializingJustNow Then
            Return
        End If

        Dim lCommand As RDCommandObject = RDReportCommon.cRDRow(Me.pRDbElement).SetHeightCommand(Convert.ToInt32(Me.numHeight.Value))
        RDReportCommon.cRDRow(Me.pRDbElement).Height = Convert.ToInt32(Me.numHeight.Value)
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.RedrawRows, Me.pRDbElement.GetCorrespondingBlock, lCommand)
    End Sub

#End Region

#Region " Public Methods "
#End Region

End Class
