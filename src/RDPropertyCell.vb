Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.appl.dataconnection

Imports WTFFormel = dramevel.bi.et.ReportDesigner.Worksheet.Formulas

Partial Public Class RDPropertyCell
    Inherits RDPropertyRDbElement

    Public Sub New()

        ' Dieser Auruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Public Overrides Sub Initialize(ByVal iRDbElement As IRD_Element)
        InitializingJustNow = True 'dies sollte hier stehen um zu vermeiden, dass beim konstruieren Events ausgeführt werden

        InitializeBase(iRDbElement)

        Label1.Text = RDCommon.GetTextFromBW("403", "Indent", "", "", "", "")
        GroupBox2.Text = RDCommon.GetTextFromBW("409", "Cell", "", "", "", "")

        ' The cell group stays hidden and its indent input disabled, because changing the
        ' value is not implemented.
        GroupBox2.Visible = False

        NumericUpDownExt2.Enabled = False

        ' Reset this last, so that changes made during the setup above never reach the
        ' value-changed handler, while any later change is reported.
        InitializingJustNow = False
    End Sub

    Private Sub NumericUpDownExt2_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles NumericUpDownExt2.ValueChanged
        If Not InitializingJustNow Then
            Log.Debug.Fail("not implemented", "")
        End If
    End Sub

End Class
