' Hosts the one property panel for whatever is selected in the report designer. When Initialize
' gets the same element again, it refreshes the current panel in place. Otherwise it disposes the
' old panel through ReInitPropertyControl and builds a new one whose type follows the element's
' type, and a Nothing element gets the report-wide panel. Panel width is kept at least
' mMinimumWidth and is narrowed for a scrollbar when the panel is taller than the container.
' PropertiesToXML hands the export to the current panel.
Imports dramevel.bi.et.common.appl
Imports System.Xml

Partial Public Class RdPropertyContainer
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

#End Region

#Region "The Properties Pannels"
    ''' <summary>
    ''' The panel built for an element. It stays Nothing while the report panel is shown or after
    ''' Clear, because that panel is held only in Controls.
    ''' </summary>
    Private pPropertyControl As RDPropertyRDbElement
#End Region

#Region "Init the MainProperty Pannel"
    ' A Minimal width for my list of properties
    Private mMinimumWidth As Integer = 200
    ''' <summary>
    ''' True only inside SetMySize; while it is set, OnResize skips both its resizing and the base
    ''' call.
    ''' </summary>
    Private mSelfChange As Boolean = False

    Public Sub Initialize(ByVal iRDElement As IRD_Element)

        ' Reusing the panel avoids rebuilding it and so keeps its scroll position. Cell components
        ' are excluded and are always rebuilt, even when the same instance is passed.
        If (Not (pPropertyControl Is Nothing)) AndAlso _
        (Object.ReferenceEquals(pPropertyControl.pRDbElement, iRDElement)) AndAlso _
         (Not TypeOf iRDElement Is RDCellComponent) Then
            '' um scrollen zu vermeiden: ############################
            pPropertyControl.UpdateFormatView()
            ''#######################################################
            ' A name that an undo or redo gave back is shown, so leaving the box does not set the
            ' old text again.
            If Not pPropertyControl.txtName.ReadOnly Then pPropertyControl.txtName.Text = iRDElement.Name
            Exit Sub

        End If

        If TypeOf iRDElement Is RDSelection Then
            Dim lSelection As RDSelection = CType(iRDElement, RDSelection)
            ' A single selection, or one that points at a row or column, gets the panel for that
            ' element. Any other selection gets a generic panel initialized with the selection
            ' itself, docked at the top and not sized by SetMySize.
            If lSelection.Type = RDSelection.myType.Singleonly OrElse TypeOf (lSelection.RDElement) Is RDRow Or TypeOf (lSelection.RDElement) Is RDColumn Then
                CreateControlForSpecified(lSelection.RDElement)
            Else
                ReInitPropertyControl()
                pPropertyControl = New RDPropertyRDbElement()
                pPropertyControl.Initialize(CType(iRDElement, RDSelection))
                pPropertyControl.Dock = DockStyle.Top
                Me.Controls.Add(pPropertyControl)
                Me.Validate()
            End If
        Else
            CreateControlForSpecified(iRDElement)
        End If

    End Sub
    Private Sub CreateControlForSpecified(ByVal iRDbElement As IRD_Element)
        ReInitPropertyControl()
        Try
            ' Nothing stands for the report as a whole: its panel fills the container but is not
            ' stored in pPropertyControl.
            If iRDbElement Is Nothing Then
                Dim lPropertyReport As New RDPropertyReport
                lPropertyReport.Dock = DockStyle.Fill
                lPropertyReport.Initialize(RDReportCommon.Report)
                Me.Controls.Add(lPropertyReport)
            Else

                If TypeOf iRDbElement Is RDCellComponent Then
                    Dim lCell As RDCellComponent = RDReportCommon.cRDCellComponent(iRDbElement)
                    Select Case lCell.Type
                        Case RDCellComponent.eComponentType.BWField
                            pPropertyControl = New RDPropertyCellComponentBWField()
                        Case RDCellComponent.eComponentType.CustomText
                            pPropertyControl = New RDPropertyCellCompText()
                        Case RDCellComponent.eComponentType.BWChart
                            pPropertyControl = New RDPropertyChartComp()
                        Case Else
                            pPropertyControl = New RDPropertyCellComp()
                    End Select
                ElseIf TypeOf iRDbElement Is RDRow Then
                    pPropertyControl = New RDPropertyRow()
                ElseIf TypeOf iRDbElement Is RDColumn Then
                    pPropertyControl = New RDPropertyColumn()
                ElseIf TypeOf iRDbElement Is RDCell Then
                    pPropertyControl = New RDPropertyCell()
                ElseIf TypeOf iRDbElement Is RDRowpattern Then
                    pPropertyControl = New RDPropertyRowPattern()
                ElseIf TypeOf iRDbElement Is RDGroup Then
                    pPropertyControl = New RDPropertyGroup()
                Else
                    pPropertyControl = New RDPropertyRDbElement()
                End If
                pPropertyControl.Dock = DockStyle.Fill

                pPropertyControl.Initialize(iRDbElement)

                ' SetMySize runs after Initialize and compares the panel's height with the
                ' container's to decide on the scrollbar allowance.
                SetMySize(pPropertyControl)

                Me.Controls.Add(pPropertyControl)
            End If
            Me.Validate()
        Catch e As Exception
            Log.Debug.Exception(e, "$ Fatal error in CreateControlForSpecified")
        End Try
    End Sub

    ''' <summary>
    ''' Only one panel is expected. Every panel in the container is disposed here.
    ''' </summary>
    Private Sub ReInitPropertyControl()
        ' The assert allows exactly one child, or none with no panel held. The report panel passes
        ' with one child and a Nothing field.
        Log.Debug.Assert((Me.Controls.Count = 1) OrElse ((Me.Controls.Count = 0) AndAlso (pPropertyControl Is Nothing)), "Assuming that only one panel is in the controls. Dispose implemented only for one panel!", "")

        ' The children are copied before Clear so they can be disposed after being removed. With
        ' no children the array is empty and the loop does nothing.
        Dim lOldPanels(Me.Controls.Count - 1) As Control
        Me.Controls.CopyTo(lOldPanels, 0)
        Me.Controls.Clear()
        For Each lOldPanel As Control In lOldPanels
            ' The held panel is skipped here; it is emptied recursively and disposed below.
            If Not Object.ReferenceEquals(lOldPanel, pPropertyControl) Then
                lOldPanel.Dispose()
            End If
        Next
        If Not (pPropertyControl Is Nothing) Then
            ClearControlsRecursive(pPropertyControl)
            pPropertyControl.Dispose()
            pPropertyControl = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Clears depth first: each child is emptied before it is disposed. The loop always takes index
    ''' 0 because disposing a control removes it from its parent's collection. An exception is
    ''' logged and ends the clearing.
    ''' </summary>
    Private Sub ClearControlsRecursive(ByVal lControl As Control)
        Try
            Do While (lControl.Controls.Count > 0)
                Dim lActuallyDisposed As Control = lControl.Controls(0)
                ClearControlsRecursive(lActuallyDisposed)
                If Not (lActuallyDisposed.Disposing Or lActuallyDisposed.IsDisposed) Then
                    lActuallyDisposed.Dispose()
                End If
                lActuallyDisposed = Nothing
            Loop
            lControl.Controls.Clear()
        Catch e As Exception
            Log.Debug.Exception(e, Nothing)
        End Try
    End Sub

    Public Sub Clear()
        ReInitPropertyControl()
    End Sub

    Private Sub SetMySize(ByRef lControl As RDPropertyRDbElement)
        mSelfChange = True
        ' Example: a container 150 wide gives a panel 200 wide. A container 300 wide with a taller
        ' panel gives 281, and otherwise the panel matches the container width. The minimum wins
        ' even when a scrollbar would be needed.
        If Me.Width < mMinimumWidth Then
            lControl.Width = mMinimumWidth
        ElseIf lControl.Height > Me.Height Then
            lControl.Width = Me.Width - 19 ' = 13 + 6 (13 for Scrollbar + 3 for indention + 3 for rims)
        Else
            lControl.Width = Me.Width
        End If
        mSelfChange = False
    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        If Not mSelfChange Then
            Log.Debug.Assert(Me.Controls.Count <= 1, "Many controls?", "")
            ' Applies the same width rule as SetMySize to every child, including the report panel.
            For Each lControl As Control In Me.Controls
                If Me.Width < mMinimumWidth Then
                    lControl.Width = mMinimumWidth
                ElseIf lControl.Height > Me.Height Then
                    lControl.Width = Me.Width - 19 ' = 13 + 6 (13 for Scrollbar + 3 for indention + 3 for rims)
                Else
                    lControl.Width = Me.Width
                End If
            Next
            MyBase.OnResize(e)
        End If
    End Sub
#End Region

#Region "Output as XML"

    Public Function PropertiesToXML() As String
        ' With no panel held, which is also the case while the report panel is shown, a fixed
        ' placeholder with OBJ NOTHING is returned.
        If pPropertyControl Is Nothing Then
            Return "<PROP>" & "<OBJ>NOTHING</OBJ>" & "</PROP>"
        Else
            Return pPropertyControl.PropertiesToXML
        End If

    End Function
#End Region


End Class
