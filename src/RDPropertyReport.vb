' Shows and edits the general properties of an RDReport in a panel. Label texts are localized once
' at construction, and Initialize copies a report's technical name (read-only) and description
' into the text boxes. Leaving the description box, or pressing Enter in it, writes a changed
' description back to the stored report and raises a remodel-and-redraw notification.
' PropertiesToXML serializes the displayed values. The description handlers rely on a report
' having been stored by Initialize.
Imports System.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.XMLServices

Partial Public Class RDPropertyReport

    Private WithEvents treeNode As TreeViewAdv

    Private pRDReport As RDReport
    ''' <summary>
    ''' Starts true and is set back to false once Initialize has copied a report's values into the
    ''' controls.
    ''' </summary>
    Protected Property InitializingJustNow() As Boolean
        Set(ByVal Value As Boolean)
            pInInitialize = Value
        End Set
        Get
            InitializingJustNow = pInInitialize
        End Get
    End Property
    Private pInInitialize As Boolean = True
    Private pToolTip As New ToolTip

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        InitDlg()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub InitDlg()
        grpPropertiesGeneral.Text = RDCommon.GetTextFromBW("077", "General", "", "", "", "")
        lblName.Text = RDCommon.GetTextFromBW("401", "Name", "", "", "", "")
        lblDescription.Text = BExTextPool.BWTextReport("RSZTEXTS", "270", "Description")
        ' AutoPopDelay is in milliseconds, so tooltips stay up for about 1000 seconds.
        pToolTip.AutoPopDelay = 1000000
    End Sub


    Public Sub Initialize(ByVal iRDReport As RDReport)

        ' With no report the panel is hidden, but the previously stored report is kept.
        If iRDReport Is Nothing Then
            Me.pnlMainPropertiesGeneral.Visible = False
            Exit Sub
        Else
            InitializingJustNow = True
            Me.pnlMainPropertiesGeneral.Visible = True

            pRDReport = iRDReport

            txtName.Text = iRDReport.TechName
            txtName.ReadOnly = True
            txtDescription.Text = iRDReport.Description
            InitializingJustNow = False
        End If

    End Sub

    Private Sub txtDescription_KeyDown(ByVal sender As Object, _
                        ByVal e As System.Windows.Forms.KeyEventArgs) _
                        Handles txtDescription.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Enter commits at once by reusing the leave logic. Nothing is passed because that
            ' handler ignores its event args.
            txtDescription_Leave(sender, Nothing)
        End If
    End Sub
    Private Sub txtDescription_Leave(ByVal sender As Object, _
                        ByVal e As System.EventArgs) _
                        Handles txtDescription.Leave
        If (Me.txtDescription.ReadOnly = False) Then
            ' Only a real change updates the report and triggers the redraw, so tabbing through
            ' unchanged causes none.
            If (txtDescription.Text <> pRDReport.Description) Then
                pRDReport.Description = txtDescription.Text
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.RemodelAndRedraw Or _
                             RDCommon.RedrawMode.UpdateBExViewProperty, Nothing, Nothing)
            End If
        End If
    End Sub

    Public Function PropertiesToXML() As String
        Dim tempXML As String = "<PROP>"
        If (pRDReport Is Nothing) Then
            tempXML += "<OBJ>NOTHING</OBJ>"
        Else
            ' Values come from the text boxes, not the report. Escape turns quotes and markup
            ' characters into entities, so a"b is written as a&quot;b.
            tempXML += "<OBJ type=""RDREPORT"" " + _
                "name=""" & System.Security.SecurityElement.Escape(txtName.Text) & """ " _
                & "description=""" & System.Security.SecurityElement.Escape(txtDescription.Text) & """ " & "/>"
        End If
        tempXML += "</PROP>"
        PropertiesToXML = tempXML
    End Function

End Class
