' Property page for a chart cell component, letting the user edit its image size, data provider
' and display options. Initialize copies the component's values into the controls while
' InitializingJustNow is True, so the change handlers ignore those assignments. After that, each
' handler writes one control's value back to the component and calls
' RDReportCommon.OnElementChanged with a redraw mode that fits the change. The width and height
' handlers set the same flag for a moment so that keeping the ratio does not make them trigger
' each other. The data-provider combo lists queries in QueryCollection order, and its selected
' index plus one is treated as the query's id.
Partial Public Class RDPropertyChartComp
    Inherits RDPropertyRDbElement

#Region "Fields and Constructor/Initialization"
    ''' <summary>
    ''' The element passed to Initialize, cast once to RDCellComponent so the handlers can reach
    ''' chart-specific properties without casting again.
    ''' </summary>
    Private pChartComp As RDCellComponent

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für Windows Form-Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Public Overrides Sub Initialize(ByVal iRDbElement As IRD_Element)
        Dim dataprovider As Integer
        ' The flag stays True for the whole fill-in so that each control's Changed/CheckedChanged
        ' handler returns at once instead of writing the values back. It is reset after the
        ' Try/Catch, so an exception partway through still leaves the page editable.
        InitializingJustNow = True
        Try
            InitializeBase(iRDbElement)
            pChartComp = CType(iRDbElement, RDCellComponent)
            nmcHeight.Value = pChartComp.ImageHeight
            nmcWidth.Value = pChartComp.ImageWidth
            chkKeepRatio.Checked = pChartComp.KeepRatio
            grpSpecificChart.Text = RDCommon.GetTextFromBW("936", "Chart")
            lblDataProviderChart.Text = RDCommon.GetTextFromBW("937", "Data Provider")
            lblAddDataprovider.Text = RDCommon.GetTextFromBW("938", "Add Dataprovider")
            cmdChangeDataProvider.Text = "..."
            lblCustomizing.Text = RDCommon.GetTextFromBW("917", "Edit Chart")
            cmbDataProvider.Items.Clear()
            ' Each entry looks like "{id} text [name]". Entries are added in the order of
            ' QueryCollection.Values, and that order is what turns a provider id into a combo
            ' index below.
            For Each query As RDQuery In dramevel.bi.et.ReportDesigner.RDReportCommon.QueryCollection.Values
                cmbDataProvider.Items.Add("{" & query.QueryID & "} " & query.QueryText & " [" & query.QueryName & "]")
            Next
            dataprovider = iRDbElement.DataProviderId
            ' A provider id of 2 selects the second entry (index 1). With no provider (zero or
            ' less), an extra "Not Assigned" entry is added after all the queries and selected.
            If dataprovider > 0 Then
                cmbDataProvider.SelectedIndex = dataprovider - 1
            Else
                cmbDataProvider.Items.Add(RDCommon.GetTextFromBW("939", "Not Assigned"))
                cmbDataProvider.SelectedIndex = cmbDataProvider.Items.Count - 1
            End If
            lblWidth.Text = RDCommon.GetTextFromBW("405", "Width")
            lblHeight.Text = RDCommon.GetTextFromBW("406", "Height")
            chkKeepRatio.Text = RDCommon.GetTextFromBW("407", "Keep Ratio")
            grpImg.Text = RDCommon.GetTextFromBW("408", "Image")


            ' The position can go up to the number of components in the parent cell, so a cell
            ' with 3 components allows positions up to 3.
            numPosition.Maximum = RDReportCommon.cRDCell(pChartComp.Parent).Components.Count
            chkContextSensitive.Text = RDCommon.GetTextFromBW("500", "Context Sensitive")
            chkContextSensitive.Checked = pChartComp.GrpLvlChart
            chkSwapAxes.Text = RDCommon.GetTextFromBW("502", "Swap Axes")
            chkSwapAxes.Checked = pChartComp.SwapAxes
            chkResultVisible.Text = RDCommon.GetTextFromBW("501", "Results Visible")
            chkResultVisible.Checked = pChartComp.ResultVisible
            chkExceptions.Text = RDCommon.GetTextFromBW("504", "Display Exceptions")
            chkExceptions.Checked = pChartComp.ShowExceptions
            chkHierNodes.Text = RDCommon.GetTextFromBW("503", "Show Expanded Hierarchy Nodes")
            chkHierNodes.Checked = pChartComp.ShowExpHierNodes
            ' The backend check decides whether the five option checkboxes are enabled, and
            ' whether the chart group box is collapsed.
            EnableEHPFeatures(Info.Backend.isEHPMinSP("70118"))
        Catch ex As Exception
            dramevel.bi.et.common.appl.Log.Trace.Exception(ex)
        End Try
        InitializingJustNow = False
    End Sub

    Private Sub btnChart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChart.Click
        Try
            RDReportCommon.cRDCellComponent(pRDbElement).LaunchChartEditior()
        Catch ex As Exception
            dramevel.bi.et.common.appl.Log.Trace.Exception(ex)
        End Try
    End Sub

    Private Sub nmcWidth_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmcWidth.ValueChanged
        Try
            If InitializingJustNow Then
                Return
            End If
            Dim myRDCellComponent As RDCellComponent = CType(pRDbElement, RDCellComponent)
            ' The scale factor is new width over stored width. For example, going from 200 to 300
            ' gives 1.5. If the stored width is 0, the Decimal division throws, the exception is
            ' logged, and nothing is changed.
            Dim ratio As Double = Convert.ToDouble(nmcWidth.Value / myRDCellComponent.ImageWidth)
            ' The stored width is an Int32, so a fractional spinner value is rounded.
            myRDCellComponent.ImageWidth = Convert.ToInt32(nmcWidth.Value)
            'set target height only in case of keeping ratio
            If chkKeepRatio.Checked Then
                ' The flag is set while the height spinner is changed here, so
                ' nmcHeight_ValueChanged does not run and scale the width back. Finally clears it
                ' even if the new value is outside the spinner's range.
                InitializingJustNow = True
                Try
                    ' With the ratio of 1.5 and a height of 100, the height becomes 150 and is
                    ' then stored as 150.
                    nmcHeight.Value = nmcHeight.Value * CDec(ratio)
                Finally
                    InitializingJustNow = False
                End Try
                myRDCellComponent.ImageHeight = Convert.ToInt32(nmcHeight.Value)
            End If
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.EndToEnd, pRDbElement)
        Catch exc As Exception
            dramevel.bi.et.common.appl.Log.Debug.Exception(exc)
        End Try
    End Sub

    Private Sub nmcHeight_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmcHeight.ValueChanged
        Try
            If InitializingJustNow Then
                Return
            End If
            Dim myRDCellComponent As RDCellComponent = CType(pRDbElement, RDCellComponent)
            ' This mirrors the width handler. The height ratio, for example 50 to 100 giving 2,
            ' scales the width when Keep Ratio is checked, and a stored height of 0 makes the
            ' division throw.
            Dim ratio As Double = Convert.ToDouble(nmcHeight.Value / myRDCellComponent.ImageHeight)
            myRDCellComponent.ImageHeight = Convert.ToInt32(nmcHeight.Value)
            'set target width only in case of keeping ratio
            If chkKeepRatio.Checked Then
                ' This suppresses nmcWidth_ValueChanged so the two spinners do not keep rescaling
                ' each other.
                InitializingJustNow = True
                Try
                    nmcWidth.Value = nmcWidth.Value * CDec(ratio)
                Finally
                    InitializingJustNow = False
                End Try
                myRDCellComponent.ImageWidth = Convert.ToInt32(nmcWidth.Value)
            End If
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.EndToEnd, pRDbElement)
        Catch exc As Exception
            dramevel.bi.et.common.appl.Log.Debug.Exception(exc)
        End Try
    End Sub

    Private Sub chkKeepRatio_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkKeepRatio.CheckedChanged
        If Not InitializingJustNow Then
            Try
                ' Only the flag is stored here. The sizes are left as they are until one of the
                ' spinners next changes.
                pChartComp.KeepRatio = chkKeepRatio.Checked
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.NoProperties, pRDbElement)
            Catch exc As Exception
                dramevel.bi.et.common.appl.Log.Debug.Exception(exc)
            End Try
        End If
    End Sub

    Private Sub cmdChangeDataProvider_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdChangeDataProvider.Click
        If Not InitializingJustNow Then
            Try
                ' Only BWChart components can get a provider here. Any other type is only traced
                ' as not supported.
                If pChartComp.Type = RDCellComponent.eComponentType.BWChart Then
                    If pChartComp.InsertDataProviderForChart() Then
                        ' A repaint with a new size is requested only when
                        ' InsertDataProviderForChart returns True. This call passes no element,
                        ' unlike the other handlers.
                        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.RepaintAndNewSize)
                    End If
                Else
                    dramevel.bi.et.common.appl.Log.Trace.Fail("not supported")
                End If
            Catch ex As Exception
                dramevel.bi.et.common.appl.Log.Trace.Exception(ex)
            End Try
        End If
    End Sub

    Private Sub cmbDataProvider_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDataProvider.SelectedIndexChanged
        Try
            If InitializingJustNow Then
                Return
            End If
            If pChartComp.Type = RDCellComponent.eComponentType.BWChart Then
                ' Adding one to the index reverses the id-to-index mapping in Initialize, so index
                ' 0 asks for query 1. When nothing comes back, as may happen for the "Not
                ' Assigned" entry, the component is left unchanged.
                Dim q As RDQuery = RDReportCommon.getFromQueryCollection(cmbDataProvider.SelectedIndex + 1)
                If Not q Is Nothing Then
                    ' A new context holding only the chosen QueryID replaces the component's whole
                    ' CellContext.
                    Dim colContext As New RDResultSetContext
                    colContext.QueryID = q.QueryID
                    pChartComp.CellContext = colContext
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.NoProperties, pChartComp)
                End If
            Else
                dramevel.bi.et.common.appl.Log.Trace.Fail("not supported")
            End If
        Catch ex As Exception
            dramevel.bi.et.common.appl.Log.Trace.Exception(ex)
        End Try
    End Sub

    Private Sub chkContextSensitive_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkContextSensitive.CheckedChanged
        If Not InitializingJustNow Then
            Try
                ' Each of the five option checkboxes copies its state to one component property
                ' and asks for a NoProperties redraw.
                pChartComp.GrpLvlChart = chkContextSensitive.Checked
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.NoProperties, pRDbElement)
            Catch exc As Exception
                dramevel.bi.et.common.appl.Log.Debug.Exception(exc)
            End Try
        End If
    End Sub

    Private Sub chkSwapAxes_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSwapAxes.CheckedChanged
        If Not InitializingJustNow Then
            Try
                pChartComp.SwapAxes = chkSwapAxes.Checked
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.NoProperties, pRDbElement)
            Catch exc As Exception
                dramevel.bi.et.common.appl.Log.Debug.Exception(exc)
            End Try
        End If
    End Sub

    Private Sub chkResultVisible_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkResultVisible.CheckedChanged
        If Not InitializingJustNow Then
            Try
                pChartComp.ResultVisible = chkResultVisible.Checked
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.NoProperties, pRDbElement)
            Catch exc As Exception
                dramevel.bi.et.common.appl.Log.Debug.Exception(exc)
            End Try
        End If
    End Sub

    Private Sub chkExceptions_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkExceptions.CheckedChanged
        If Not InitializingJustNow Then
            Try
                pChartComp.ShowExceptions = chkExceptions.Checked
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.NoProperties, pRDbElement)
            Catch exc As Exception
                dramevel.bi.et.common.appl.Log.Debug.Exception(exc)
            End Try
        End If
    End Sub

    Private Sub chkHierNodes_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkHierNodes.CheckedChanged
        If Not InitializingJustNow Then
            Try
                pChartComp.ShowExpHierNodes = chkHierNodes.Checked
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.NoProperties, pRDbElement)
            Catch exc As Exception
                dramevel.bi.et.common.appl.Log.Debug.Exception(exc)
            End Try
        End If
    End Sub

    Private Sub EnableEHPFeatures(ByVal iEnabled As Boolean)
        'Enable/Disable EHP features in UI
        Dim vIncrease As Integer = 0

        chkContextSensitive.Enabled = iEnabled
        chkSwapAxes.Enabled = iEnabled
        chkResultVisible.Enabled = iEnabled
        chkHierNodes.Enabled = iEnabled
        chkExceptions.Enabled = iEnabled

        If iEnabled = False Then
            ' When the features are off, the group box is cut back to end at the top of
            ' lblSpacer2, which hides the disabled checkboxes. For example, a height of 200 with
            ' the spacer at 120 removes 80.
            vIncrease = Me.grpSpecificChart.Height - Me.lblSpacer2.Top

            Me.grpSpecificChart.Height -= vIncrease
            ' The outer panel shrinks by the same amount and the panel below moves up by it, so no
            ' gap is left where the checkboxes were.
            Me.pnlMainSpecific.Height -= vIncrease
            Me.pnlMainComponent.Top -= vIncrease

        End If
    End Sub
#End Region

End Class
