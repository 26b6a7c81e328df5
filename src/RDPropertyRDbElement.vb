' A user control that shows the general properties of one report element: its name, its position
' in its collection, its data provider and a rendered preview of its format. Initialize raises a
' flag and calls InitializeBase, which fills the fields from the element and then calls
' UpdateFormatView to build the preview. The flag stops numPosition_ValueChanged from moving the
' element while the fields are being filled. Name and position edits are written back to the
' element, and PropertiesToXML serializes the values as displayed.
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports System.Windows.Forms
Imports System.Drawing
Imports system.String
Imports Microsoft.VisualBasic.CompilerServices
Imports System.ComponentModel
Imports System
Partial Public Class RDPropertyRDbElement
	Inherits System.Windows.Forms.UserControl

    Private WithEvents treeNode As Syncfusion.Windows.Forms.Tools.TreeViewAdv

    ''' <summary>
    ''' The element currently shown. It is set only by InitializeBase with a non-null element, so a
    ''' later call with Nothing keeps the previous element.
    ''' </summary>
    Friend pRDbElement As IRD_Element
    ''' <summary>
    ''' It starts True, so position events raised while the designer controls are built are ignored;
    ''' only Initialize clears it, and calling InitializeBase directly leaves it unchanged.
    ''' </summary>
    Private pInInitialize As Boolean = True 'Flag for indicating when the class is in initialisation
    ''' <summary>
    ''' Shows the full data provider text, which can be longer than the text box.
    ''' </summary>
    Private pToolTip As New ToolTip()

    Public Sub New()
        MyBase.New()

        InitializeComponent()
        InitDlg()
    End Sub

    Protected Property InitializingJustNow() As Boolean
        Set(ByVal Value As Boolean)
            pInInitialize = Value
        End Set
        Get
            Return pInInitialize
        End Get
    End Property

    Private Sub InitDlg()
        lblName.Text = RDCommon.GetTextFromBW("401", "Name", "", "", "", "")
        lblPosit.Text = RDCommon.GetTextFromBW("402", "Position", "", "", "", "")
        lblFormat.Text = RDCommon.GetTextFromBW("413", "Format", "", "", "", "")

        grpPropertiesGeneral.Text = RDCommon.GetTextFromBW("077", "General", "", "", "", "")

        ' 1,000,000 ms is about 16.7 minutes, so the tooltip effectively stays open while the
        ' mouse rests on the box.
        pToolTip.AutoPopDelay = 1000000
    End Sub

    ''' <summary>
    ''' Setting numPosition.Value inside InitializeBase raises ValueChanged; the flag around the
    ''' call keeps that from calling ChangeCollectionIndex.
    ''' </summary>
    Overridable Sub Initialize(ByVal iRDbElement As IRD_Element)
        'Activate class initialisation
        Me.InitializingJustNow = True
        'Initialise the base class
        InitializeBase(iRDbElement)

        'Finish class Initialisation (if you ever override this procedure)
        'add all initializations in BaseProperty explicitly) 
        Me.InitializingJustNow = False

    End Sub

    Public Sub InitializeBase(ByVal iRDbElement As IRD_Element)
        Dim pQRDId As Integer
        Dim pTmpQuery As RDQuery

        ' A null element hides the whole panel and returns early, leaving every field and the
        ' format preview as they were.
        If iRDbElement Is Nothing Then
            pnlMainPropertiesGeneral.Visible = False
            Exit Sub
        Else
            pnlMainPropertiesGeneral.Visible = True
        End If

        'Handle Element
        pRDbElement = iRDbElement

        ' Columns get a generated label from their position, e.g. the third column reads "Column
        ' 3". Both branches leave the name read-only, so the name handlers do nothing until a
        ' successful position change unlocks it.
        If TypeOf iRDbElement Is RDColumn Then
            txtName.Text = RDCommon.GetTextFromBW("016", "Column", "", "", "", "") & " " & iRDbElement.PositionInCollection.ToString
            txtName.ReadOnly = True
        Else
            txtName.Text = iRDbElement.Name
            txtName.ReadOnly = True
        End If

        ' Movable elements get their own Minimum to Maximum range. Fixed ones are disabled, with a
        ' maximum of 1000 so that their current position can still be displayed.
        If iRDbElement.ChangePosition = True Then
            numPosition.Enabled = True
            numPosition.Maximum = CType(iRDbElement.Maximum, Decimal)
            numPosition.Minimum = CType(iRDbElement.Minimum, Decimal)
        Else
            numPosition.Enabled = False
            numPosition.Maximum = 1000
        End If

        Log.Debug.Assert(iRDbElement.PositionInCollection > 0, "WOW! Found position in Collection = 0", "")
        'Check if maximum is set correctly: (Currently doesn't "work" for RD Elements directly
        'derived from RDbElement :-( (eg RDQuestionComponent, RDCommand, ...)
        If iRDbElement.Parent IsNot Nothing Then
            Log.Debug.Assert(iRDbElement.PositionInCollection <= iRDbElement.Maximum, "WOW! Found position in Collection greater than the Maximum!", "")
        End If

        ' NumericUpDown throws when Value lies outside Minimum to Maximum; the exception is logged
        ' and the control keeps its old value. A position of 0 or less is not shown.
        Try
            If iRDbElement.PositionInCollection > 0 Then
                numPosition.Value = CDec(iRDbElement.PositionInCollection)
            End If
        Catch ex As System.Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

        pQRDId = iRDbElement.DataProviderId
        ' A positive id is looked up in the query collection and shown as "{id} text [name]", e.g.
        ' id 7 gives "{7} <query text> [<query name>]". An id that is not found shows "<missing>"
        ' but stays visible. An id of zero or less hides both the label and the box.
        If pQRDId > 0 Then
            pTmpQuery = RDReportCommon.getFromQueryCollection(pQRDId)
            If Not pTmpQuery Is Nothing Then
                txtDataProvider.Text = "{" & pTmpQuery.QueryID & "} " & pTmpQuery.QueryText & " [" & pTmpQuery.QueryName & "]"
                pToolTip.SetToolTip(txtDataProvider, txtDataProvider.Text)
                txtDataProvider.Enabled = True
            Else
                Log.Debug.Fail("DP is not in the list!", "")
                txtDataProvider.Text = "<missing>"
                pToolTip.SetToolTip(txtDataProvider, txtDataProvider.Text)
            End If
            txtDataProvider.Visible = True
            lblDataProvider.Visible = True
        Else
            txtDataProvider.Text = ""
            txtDataProvider.Visible = False
            lblDataProvider.Visible = False
        End If
        UpdateFormatView()
    End Sub

    Public Sub UpdateFormatView()
        Dim pCel As RDFormatCatalogCell
        Dim pCellFormat As RDFormat
        Dim pLabel As Label

        ' With no element nothing changes. Elements that cannot be formatted get a "Not Defined"
        ' label instead of a preview.
        If Not Me.pRDbElement Is Nothing Then
            If Me.pRDbElement.CanFormat Then
                pCel = New RDFormatCatalogCell()

                If TypeOf pRDbElement Is RDCellComponent Then

                    'If the element is a component, a temporary format must be generated on which the properties are set. 
                    'This format can not be assigned to the component as a local format, 
                    'as in this case change events are fired which lead to problems with the undo concept.
                    'At this point, no copy of the original format of the element is created.
                    'It is up to the user of this control to assign the current format to the element and create the copy or a new format

                    pCellFormat = New RDFormat()

                    ' The temporary format combines the parent's cell style with the element's own
                    ' text style. Each part gets its owner and guid, so the preview reflects both
                    ' levels.
                    pCellFormat.CellStyle = pRDbElement.Parent(True).CellStyle
                    pCellFormat.TextStyle = pRDbElement(True).TextStyle

                    pCellFormat.OwnerElement = pRDbElement
                    pCellFormat.CellStyle.OwnerElement = pRDbElement.Parent
                    pCellFormat.TextStyle.OwnerElement = pRDbElement
                    pCellFormat.AddElementGuid(pRDbElement.Guid)
                    pCellFormat.AddElementGuid(pRDbElement.Parent.Guid)
                    pCellFormat.OwnerElementCreatedManually = True

                    pCellFormat.IsTemporary = True

                    ' Connects the parent to the temporary cell style and the element to the
                    ' temporary text style. Without this, the temporary format would not be
                    ' attached to either.
                    CType(pRDbElement.Parent, RDbElement).AddEventsToCellStyle(pCellFormat)
                    CType(pRDbElement, RDbElement).AddEventsToTextStyle(pCellFormat)

                    pCellFormat.CellFormatIsArtificiallyAttached = True

                    pCel.Format = pCellFormat
                Else
                    pCel.Format = pRDbElement(True)
                End If
                pCel.ShowFormatTypeArea = False
                pCel.Left = 0
                pCel.Top = 0
                ' The width follows the panel, and pnlFormatContent_SizeChanged keeps it in step
                ' later. The height stays fixed at 32.
                pCel.Width = Me.pnlFormatContent.Width
                pCel.Height = 32
                pCel.HighlightBreakLine = False
                pCel.FillImages()
                ' Only cell components pass their display string to the preview. Other elements
                ' render with an empty string.
                If TypeOf pRDbElement Is RDCellComponent Then
                    pCel.DisplayString = pRDbElement.DisplayString
                Else
                    pCel.DisplayString = ""
                End If
                pCel.RestrictBordersAndPadding = True
                pCel.RenderContent()

                If TypeOf pRDbElement Is RDCellComponent Then
                    pCel.setContextMenu(False)
                Else
                    pCel.setContextMenu(False)
                End If

                ' Clearing first keeps exactly one preview or label in the panel.
                ClearFormatContent()
                Me.pnlFormatContent.Controls.Add(pCel)
            Else
                ClearFormatContent()
                pLabel = New Label
                pLabel.Text = RDCommon.GetTextFromBW("912", "Not Defined", "", "", "", "")
                pLabel.Left = 0
                pLabel.Top = 0
                pnlFormatContent.Controls.Add(pLabel)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Disposing a control removes it from its parent's collection. Walking from the end keeps the
    ''' remaining indices valid, and Clear removes anything left over.
    ''' </summary>
    Private Sub ClearFormatContent()
        For i As Integer = Me.pnlFormatContent.Controls.Count - 1 To 0 Step -1
            Me.pnlFormatContent.Controls(i).Dispose()
        Next
        Me.pnlFormatContent.Controls.Clear()
    End Sub

    ''' <summary>
    ''' Enter commits a name edit. The command is built before the assignment so that it records the
    ''' old name alongside the new one.
    ''' </summary>
    Private Sub txtName_KeyDown(ByVal sender As Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles txtName.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode

        If KeyCode = System.Windows.Forms.Keys.Enter Then
            If Not Me.txtName.ReadOnly Then
                If Not Me.txtName.Text = Me.pRDbElement.Name Then
                    Dim lCommand As New RDCommandObject(pRDbElement, RDCommon.GetTextFromBW("401", "Name"), "set_Name", "set_Name", New RDCommand.SetName(pRDbElement.Name, txtName.Text).GetParams)
                    Me.pRDbElement.Name = Me.txtName.Text
                    RDReportCommon.OnElementChanged(CType(256 Or 4 Or 2, RDCommon.RedrawMode), pRDbElement, lCommand)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same commit as on Enter, but skipped while RDCommon.SuppressEvents is set. The Enter handler
    ''' does not check that flag.
    ''' </summary>
    Private Sub txtName_Leave(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles txtName.Leave
        If Not RDCommon.SuppressEvents Then
            If Not Me.txtName.ReadOnly Then
                If Not Me.txtName.Text = Me.pRDbElement.Name Then
                    Dim lCommand As New RDCommandObject(pRDbElement, RDCommon.GetTextFromBW("401", "Name"), "set_Name", "set_Name", New RDCommand.SetName(pRDbElement.Name, txtName.Text).GetParams)
                    Me.pRDbElement.Name = Me.txtName.Text
                    RDReportCommon.OnElementChanged(CType(256 Or 4 Or 2, RDCommon.RedrawMode), pRDbElement, lCommand)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the element to the typed position once initialization is over.
    ''' </summary>
    Private Sub numPosition_ValueChanged(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles numPosition.ValueChanged

        If Not Me.InitializingJustNow Then
            Try
                If Not Me.pRDbElement Is Nothing Then
                    ' If the move is refused, the control is reset to the element's actual
                    ' position. On success, the name is refreshed because a column's label depends
                    ' on its position, and non-column names become editable.
                    If RDReportCommon.cRDbElement(pRDbElement).ChangeCollectionIndex(Convert.ToInt32(numPosition.Value), True) Then

                        If TypeOf pRDbElement Is RDColumn Then
                            txtName.Text = RDCommon.GetTextFromBW("016", "Column", "", "", "", "") & " " & pRDbElement.PositionInCollection.ToString
                            txtName.ReadOnly = True
                        Else
                            txtName.Text = pRDbElement.Name
                            txtName.ReadOnly = False
                        End If
                    Else
                        ' This assignment raises ValueChanged again, but with the element's
                        ' current position.
                        numPosition.Value = CType(RDReportCommon.cRDbElement(pRDbElement).PositionInCollection, Decimal)
                    End If
                Else
                    Log.Debug.Fail("Element is nothing?", "")
                End If
            Catch ex As System.Exception
                Log.Debug.Exception(ex, Nothing)
            End Try
        End If
    End Sub

    Private Sub pnlFormatContent_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles pnlFormatContent.SizeChanged
        ' The preview is re-rendered at the new panel width only while the control is visible.
        If Me.Visible Then
            For Each ctrl As Control In pnlFormatContent.Controls
                If TypeOf ctrl Is RDFormatCatalogCell Then
                    With CType(ctrl, RDFormatCatalogCell)
                        .Width = pnlFormatContent.Width
                        .RenderContent()
                    End With
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds "&lt;PROP&gt;&lt;OBJ type=... pos=... name=... dp=... /&gt;&lt;/PROP&gt;" from the
    ''' displayed texts, or "&lt;PROP&gt;&lt;OBJ&gt;NOTHING&lt;/OBJ&gt;&lt;/PROP&gt;" when no
    ''' element is set. Position, name and data provider pass through SecurityElement.Escape, so
    ''' characters such as &amp; or quotes become entities; the type name is inserted as is.
    ''' </summary>
    Public Function PropertiesToXML() As String
        Dim str_PropertyXML As String = "<PROP>"

        If pRDbElement Is Nothing Then
            str_PropertyXML = str_PropertyXML & "<OBJ>NOTHING</OBJ>"
        Else
            str_PropertyXML = str_PropertyXML & "<OBJ type=""" & Me.pRDbElement.GetTypeofMe.Name & _
                """ pos=""" & System.Security.SecurityElement.Escape(numPosition.Text) & """ name=""" & System.Security.SecurityElement.Escape(txtName.Text) & """ dp=""" & System.Security.SecurityElement.Escape(txtDataProvider.Text) & """ />"
        End If
        str_PropertyXML = str_PropertyXML & "</PROP>"
        PropertiesToXML = str_PropertyXML
    End Function
End Class
