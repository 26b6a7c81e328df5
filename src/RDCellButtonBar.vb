' Shows one grid cell as a row of clickable fields, one per cell component that has a text style,
' framed by thin panels in the cell's background colour. A process-wide switch, read once in the
' shared constructor, decides whether fields are labels or flat buttons. Mouse handlers on the
' fields select them, show the component's context menu, report clicks through RDGridGlobals,
' start drag-and-drop, and on double click open an in-place text box or a chart editor. The text
' box replaces the fields while editing, ProcessKeyDown drives its caret and selection keys, and
' SaveTextEdit writes the text back with an undo command. The selected field lives in a shared
' field, so it is common to every bar, and Delete checks that it belongs to this one.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl

''' <summary>
''' Class RDCellButtonbar.
''' </summary>
Partial Public Class RDCellButtonBar
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

#Region " Constructor "
    ''' <summary>
    ''' The cell is stored before UpdateButtons runs, because that method reads the cell's format,
    ''' merged size and components; with Nothing the bar keeps only its designer layout.
    ''' </summary>
    Public Sub New(ByVal iCell As RDCell)
        MyBase.New()
        InitializeComponent()
        pCell = iCell
        UpdateButtons()
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' The cell this bar shows; it is set only by the constructor and read by every handler below.
    ''' </summary>
    Private pCell As RDCell

    Public Event CellSelected(ByVal iCell As RDCell)
    ''' <summary>
    ''' Raises CellSelected with this bar's cell, the same payload the frame panels send.
    ''' </summary>
    Private Sub MyRaiseEventCellSelected()
        RaiseEvent CellSelected(pCell)
    End Sub

#Region " Design Stuff"

    ''' <summary>
    ''' Raised by SaveTextEdit after a tagged component got its text back; a save with no component
    ''' in the text box's Tag does not raise it.
    ''' </summary>
    Public Event EditingFinished()

    ''' <summary>
    ''' Shared by all bars; the shared constructor swaps in a fixed RGB colour when label mode is
    ''' on, so fields of every bar look alike.
    ''' </summary>
    Private Shared cFieldBackColor As Color = Color.LightGray
    ''' <summary>
    ''' Passed unchanged as the same argument to every RenderFieldBackgroundImage call in this
    ''' class.
    ''' </summary>
    Private Shared cLeftSelectionWidth As Integer = 5

#End Region

#Region "Expand/Collapse Image Stuff"

    ''' <summary>
    ''' Process-wide mode switch: it picks labels or buttons in GenerateField, the cast in
    ''' CastField, and whether frame and field images are drawn.
    ''' </summary>
    Private Shared cRenderCellAsLabel As Boolean = False

    ''' <summary>
    ''' Runs once before the class is first used, so the setting is not re-read while the process
    ''' runs. Label mode is on when the registry flag is true or the RD_CELLRENDER environment
    ''' variable equals LABEL; OrElse reads the variable only when the registry flag is false.
    ''' </summary>
    Shared Sub New()
        cRenderCellAsLabel = BExRegistryServices.RegistryGetBool("RD", "CELLRENDER_LABEL", False) OrElse
                             Environment.GetEnvironmentVariable("RD_CELLRENDER") = "LABEL"
        If cRenderCellAsLabel Then
            cFieldBackColor = Color.FromArgb(190, 215, 240)
        End If
    End Sub

#End Region

#Region "Updating Methods"

    ''' <summary>
    ''' Sizes the bar to the cell's merged size, sets up the frame panels in the cell's background
    ''' colour and adds one field per component. lNumExpander counts only the expander images met so
    ''' far, so the width divisor of a field depends on where expanders stand in the component
    ''' order.
    ''' </summary>
    Private Sub UpdateButtons()
        Dim lNumExpander As Integer
        If pCell IsNot Nothing Then
            lNumExpander = 0
            Me.BackColor = pCell.VisibleFormat.CellStyle.BackgroundColor
            Me.Width = pCell.MergedWidth
            Me.Height = pCell.MergedHeight

            ' The top and bottom strips are one pixel high; in label mode they get a rendered
            ' image with Gold as its first colour.
            pnlTop.Height = 1
            pnlTop.BackColor = pCell.VisibleFormat.CellStyle.BackgroundColor
            pnlTop.Dock = DockStyle.Top
            If cRenderCellAsLabel Then
                pnlTop.BackgroundImage = RDReportCommon.RenderFieldBackgroundImage(Color.Gold, pnlTop.BackColor, pnlTop.BackColor, cLeftSelectionWidth, pnlTop.Width, pnlTop.Height, False)
            End If

            pnlBottom.Height = 1
            pnlBottom.BackColor = pCell.VisibleFormat.CellStyle.BackgroundColor
            pnlBottom.Dock = DockStyle.Bottom
            If cRenderCellAsLabel Then
                pnlBottom.BackgroundImage = RDReportCommon.RenderFieldBackgroundImage(Color.Gold, pnlBottom.BackColor, pnlBottom.BackColor, cLeftSelectionWidth, pnlBottom.Width, pnlBottom.Height, False)
            End If

            ' The left panel is 10 pixels wide and the right one 4; GenerateFieldAsLabel and
            ' GenerateFieldAsButton subtract both widths before sharing out the rest.
            pnlLeft.Width = 10
            pnlLeft.BackColor = pCell.VisibleFormat.CellStyle.BackgroundColor
            pnlLeft.Dock = DockStyle.Left
            If cRenderCellAsLabel Then
                pnlLeft.BackgroundImage = RDReportCommon.RenderFieldBackgroundImage(Color.Gold, pnlLeft.BackColor, pnlLeft.BackColor, cLeftSelectionWidth, pnlLeft.Width, pnlLeft.Height, False)
            End If

            pnlRight.Width = 4
            pnlRight.BackColor = pCell.VisibleFormat.CellStyle.BackgroundColor
            pnlRight.Dock = DockStyle.Left

            Me.Controls.Add(pnlBottom)
            Me.Controls.Add(pnlLeft)
            Me.Controls.Add(pnlRight)

            ' With no components, the right panel fills the whole inner area, so an empty cell
            ' still has a surface whose MouseDown selects the cell and, on a left double click,
            ' inserts a text component.
            If pCell.Components.Count = 0 Then
                pnlRight.Dock = DockStyle.Fill
            Else
                For Each lComp As RDCellComponent In pCell.Components.Values
                    ' Expander images get no field but are counted, which takes them out of the
                    ' divisor for later fields. Components without a text style get no field and
                    ' are not counted, so they still take a share in the divisor.
                    If lComp.Type <> RDCellComponent.eComponentType.ExpanderImage Then
                        If lComp.VisibleFormat.HasTextStyle Then
                            Dim lField As Control = GenerateField(lComp, lNumExpander)
                            Me.Controls.Add(lField)
                            ' Docking is laid out from the back of the z-order, so bringing each
                            ' new field to the front places the fields left to right in component
                            ' order after pnlLeft.
                            lField.BringToFront()
                        End If
                    Else
                        lNumExpander = lNumExpander + 1
                    End If
                Next
            End If
            ' Brought to the front last, the right panel docks after all fields, sitting to their
            ' right, or filling the inner area when it was set to Fill above.
            pnlRight.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Both builders return a control whose Tag holds the component and which carries the same six
    ''' handlers that KillControls later detaches.
    ''' </summary>
    Private Function GenerateField(ByVal lComp As RDCellComponent, ByVal lNumExpander As Integer) As Control
        Dim lField As Control
        If cRenderCellAsLabel Then
            lField = GenerateFieldAsLabel(lComp, lNumExpander)
        Else
            lField = GenerateFieldAsButton(lComp, lNumExpander)
        End If
        Return lField
    End Function

    Private Function GenerateFieldAsLabel(ByVal lComp As RDCellComponent, ByVal lNumExpander As Integer) As Control
        Dim lLabel As New Label
        lLabel.Font = lComp.VisibleFormat.TextStyle.Font(7)
        lLabel.BackColor = cFieldBackColor
        lLabel.Text = lComp.DisplayString
        ' Worked example: bar width 114 with panels 10 and 4 leaves 100; with three components and
        ' one expander met earlier the width is CInt(100 / 2) = 50, and with no expander met yet
        ' it is CInt(100 / 3) = 33.
        lLabel.Width = CInt((Me.Width - (pnlLeft.Width + pnlRight.Width)) / (pCell.Components.Count - lNumExpander))
        ' Labels get an explicit height between the two strips; the background image is drawn one
        ' pixel taller than that.
        lLabel.Height = Me.Height - pnlTop.Height - pnlBottom.Height
        lLabel.Dock = DockStyle.Left
        ' Every handler reads the component back from this Tag, so it must not be reused for
        ' anything else.
        lLabel.Tag = lComp
        lLabel.FlatStyle = FlatStyle.Flat
        lLabel.BorderStyle = BorderStyle.None
        lLabel.TextAlign = ContentAlignment.MiddleCenter
        lLabel.BackgroundImage = RDReportCommon.RenderFieldBackgroundImage(cFieldBackColor, cFieldBackColor, Me.BackColor, cLeftSelectionWidth, lLabel.Width, lLabel.Height + 1, True)
        ' Each field carries its own component's context menu; the right-click path in
        ' Button1_MouseDown also sets it on the bar before showing it.
        RDReportCommon.Controller.RDControl.SetXPContextMenu(lLabel, lComp.getContextMenu)
        AddHandler lLabel.DoubleClick, AddressOf Button1_doubleClick
        AddHandler lLabel.MouseUp, AddressOf Button1_MouseUp
        AddHandler lLabel.MouseDown, AddressOf Button1_MouseDown
        AddHandler lLabel.MouseMove, AddressOf Button1_MouseMove
        AddHandler lLabel.LostFocus, AddressOf Button1_LostFocus
        AddHandler lLabel.Leave, AddressOf Button1_Leave
        Return lLabel
    End Function

    ''' <summary>
    ''' Same layout and handlers as the label version, without explicit height, background image or
    ''' alignment; Dock Left stretches the button to the bar's inner height.
    ''' </summary>
    Private Function GenerateFieldAsButton(ByVal lComp As RDCellComponent, ByVal lNumExpander As Integer) As Control
        Dim lButton As New Button
        lButton.Font = lComp.VisibleFormat.TextStyle.Font(7)
        lButton.BackColor = cFieldBackColor
        lButton.Text = lComp.DisplayString
        lButton.Width = CInt((Me.Width - (pnlLeft.Width + pnlRight.Width)) / (pCell.Components.Count - lNumExpander))
        lButton.Dock = DockStyle.Left
        lButton.Tag = lComp
        lButton.FlatStyle = FlatStyle.Flat
        RDReportCommon.Controller.RDControl.SetXPContextMenu(lButton, lComp.getContextMenu)
        AddHandler lButton.DoubleClick, AddressOf Button1_doubleClick
        AddHandler lButton.MouseUp, AddressOf Button1_MouseUp
        AddHandler lButton.MouseDown, AddressOf Button1_MouseDown
        AddHandler lButton.MouseMove, AddressOf Button1_MouseMove
        AddHandler lButton.LostFocus, AddressOf Button1_LostFocus
        AddHandler lButton.Leave, AddressOf Button1_Leave
        Return lButton
    End Function

    ''' <summary>
    ''' Casts the sender to the type that the current mode creates for fields; a sender of the other
    ''' type throws, and callers that wrap it in Try only log the exception.
    ''' </summary>
    Private Function CastField(ByVal sender As Object) As Control
        Dim lField As Control
        If cRenderCellAsLabel Then
            lField = CType(sender, Label)
        Else
            lField = CType(sender, Button)
        End If
        Return lField
    End Function

#End Region

#Region "ToolBox Item Creation"

    ''' <summary>
    ''' Armed by a left press on a field, consumed by the first MouseMove to start a drag, and
    ''' cleared by MouseUp.
    ''' </summary>
    Private _mouseDown As Boolean = False

    Public Event ComponentDoubleClick(ByVal lComp As RDCellComponent, ByVal Row As Integer, ByVal col As Integer)

    Public Event RDbElementSelected(ByRef iElement As RDSelection)

    Public Event FinishedTextEdit(ByVal iElement As IRD_Element)

    ''' <summary>
    ''' Frame panels of the bar; their MouseDown goes to pnlLeftRight_MouseDown through its Handles
    ''' clause, and they stay in place while the text box is open.
    ''' </summary>
    Friend WithEvents pnlLeft As New System.Windows.Forms.Panel
    Friend WithEvents pnlRight As New System.Windows.Forms.Panel
    Friend WithEvents pnlTop As New System.Windows.Forms.Panel
    Friend WithEvents pnlBottom As New System.Windows.Forms.Panel

    Private Sub Button1_doubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Events are suppressed during editing and restored to their previous value
        ' afterwards, also when the editing throws.
        Dim lsave As Boolean = RDCommon.SuppressEvents
        Try
            Log.Push(Log.Level.Info, "Button1_doubleClick", Nothing)
            ' A Tag that is not an RDCellComponent makes this cast throw, and the catch below
            ' restores SuppressEvents and logs.
            Dim lComp As RDCellComponent = CType(CType(sender, Control).Tag, RDCellComponent)
            If lComp Is Nothing Then
                ' Returns before SuppressEvents is changed, so the saved value needs no restoring
                ' on this path.
                Return
            End If
            RDCommon.SuppressEvents = True
            ' Only custom text opens the in-place text box and only a chart opens the chart
            ' editor; any other component type does nothing on double click.
            If lComp.Type = RDCellComponent.eComponentType.CustomText Then
                ActivateTextControl(lComp)
            ElseIf lComp.Type = RDCellComponent.eComponentType.BWChart Then
                lComp.LaunchChartEditior()
            End If
            RDCommon.SuppressEvents = lsave
        Catch ex As Exception
            RDCommon.SuppressEvents = lsave
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' A press on a field that is not the shared selection repaints it, makes it the selection and
    ''' gives it focus. A press on the field already selected skips this and also skips raising
    ''' ComponentClicked again, so repeated clicks on one field report it only once.
    ''' </summary>
    Private Sub Button1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            Log.Push(Log.Level.Info, "ButtonBar_MouseDown: " & e.Button.ToString(), Nothing)
            Dim lField As Control = CastField(sender)
            Dim lAlreadySelected As Boolean = False
            If lField IsNot CurrentSelectedField Then
                lField.BackColor = cFieldBackColor
                If cRenderCellAsLabel Then
                    ' Clearing the frame panel images removes the cell-level highlight that
                    ' pnlLeftRight_MouseDown draws, so the cell and a field do not both show as
                    ' selected.
                    lField.BackgroundImage = RDReportCommon.RenderFieldBackgroundImage(Color.Gold, cFieldBackColor, Me.BackColor, cLeftSelectionWidth, lField.Width, lField.Height, True)
                    pnlLeft.BackgroundImage = Nothing
                    pnlTop.BackgroundImage = Nothing
                    pnlBottom.BackgroundImage = Nothing
                End If
                CurrentSelectedField = lField
                lField.Select()
                lField.Focus()
                lField.Refresh()
            Else
                lAlreadySelected = True
            End If

            ' A second click goes to the double-click handler and returns at once, so it neither
            ' arms a drag nor opens a menu.
            If e.Clicks = 2 Then
                Button1_doubleClick(sender, New EventArgs())
                Return
            End If

            If e.Button = MouseButtons.Right Then
                If Not lAlreadySelected Then
                    RDGridGlobals.RaiseEventComponentClicked(CType(CastField(sender).Tag, RDCellComponent))
                End If
                RDReportCommon.Controller.RDControl.SetXPContextMenu(Me, CType(CastField(sender).Tag, RDCellComponent).getContextMenu)
                If e.Button = MouseButtons.Right Then
                    ' e.X is relative to the field, while the menu is placed relative to the bar;
                    ' adding the field's Left converts it, for example a click at X 12 in a field
                    ' with Left 60 shows the menu at X 72.
                    Me.ContextMenu.Show(Me, New Point(CastField(sender).Left + e.X, e.Y))
                End If
            ElseIf e.Button = MouseButtons.Left Then
                ' Only a left press arms the drag; the next MouseMove on the field starts it.
                _mouseDown = True
                If Not lAlreadySelected Then
                    RDGridGlobals.RaiseEventComponentClicked(CType(CastField(sender).Tag, RDCellComponent))
                End If
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The drag payload is the component from the field's Tag, offered for copy, move or link so
    ''' the drop target can choose.
    ''' </summary>
    Private Sub Button1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If _mouseDown Then
            _mouseDown = False
            ' The flag is cleared before the drag starts. DoDragDrop blocks until the drop ends,
            ' and further MouseMove events must not start a second drag. DragSource is set before
            ' the drag, as a catalogue drag that ended without a drop leaves its own source.
            RDReportCommon.DragSource = RDReportCommon.eDragSource.Grid
            Me.DoDragDrop(CastField(sender).Tag, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link)
        End If
    End Sub

    ''' <summary>
    ''' Releasing without moving disarms the drag, so a plain click never starts one later.
    ''' </summary>
    Private Sub Button1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        _mouseDown = False
    End Sub

    ''' <summary>
    ''' Restores the unselected look but keeps the shared selection; Button1_Leave clears that,
    ''' after which the Delete path finds no field.
    ''' </summary>
    Private Sub Button1_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lField As Control = CastField(sender)
        If lField IsNot Nothing Then
            lField.BackColor = cFieldBackColor
            If cRenderCellAsLabel Then
                lField.BackgroundImage = RDReportCommon.RenderFieldBackgroundImage(cFieldBackColor, cFieldBackColor, Me.BackColor, cLeftSelectionWidth, lField.Width, lField.Height, True)
            End If
        End If
    End Sub

    Private Sub Button1_Leave(ByVal sender As Object, ByVal e As System.EventArgs)
        CurrentSelectedField = Nothing
    End Sub

    ''' <summary>
    ''' Hit-tests e's coordinates, taken as the bar's client coordinates, against its Button
    ''' children and treats the first hit as a press on that field. The bounds are strict, so for a
    ''' button with Left 10 and Width 50 only X from 11 to 59 hits. Returns False when no button was
    ''' hit.
    ''' </summary>
    Public Function ForwardedEventOnButton(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
        Dim lX As Integer = e.X
        Dim lY As Integer = e.Y
        For Each lControl As Control In Me.Controls
            If TypeOf lControl Is Button AndAlso lControl.Top < lY AndAlso lControl.Top + lControl.Height > lY AndAlso lControl.Left < lX AndAlso lControl.Left + lControl.Width > lX Then
                Button1_MouseDown(lControl, e)
                ' The release of this press goes to the cell's picture, not to the field, so it
                ' arms no drag; a drag starts with a press on the field itself.
                _mouseDown = False
                Return True
            End If
        Next
        Return False
    End Function

#End Region

#Region "SelectedElement"

    ''' <summary>
    ''' Shared by all bars, so only one field in the process is the selected one at a time; a press
    ''' on a field in another bar replaces it.
    ''' </summary>
    Private Shared mSelectedField As Control

    Private Property CurrentSelectedField() As Control
        Get
            Return mSelectedField
        End Get
        Set(ByVal value As Control)
            mSelectedField = value
        End Set
    End Property

#End Region

#Region "Keyboard Handling"

    ''' <summary>
    ''' Direction in which the current Shift selection is being extended, so Shift+Left after
    ''' Shift+Right shrinks the selection from the right instead of growing it to the left. Home,
    ''' End and a mouse press in the text box reset or set it.
    ''' </summary>
    Private mGoing As Going = Going.NoWhere

    ''' <summary>
    ''' Works in two stages: while the text box is visible it handles Enter, arrows, Delete, Home
    ''' and End itself; any key left unhandled then acts on the selected field, where Delete removes
    ''' its component and Insert opens the cell's text for editing.
    ''' </summary>
    Public Sub ProcessKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles pTextbox.KeyDown
        Try
            ' Only an open text box takes the editing keys; a hidden one would swallow Delete.
            If pTextbox IsNot Nothing AndAlso pTextbox.Visible Then
                If e.KeyCode = Keys.Return Or e.KeyCode = Keys.Enter Then
                    ' Shift+Enter inserts a line break at the caret and moves the caret past both
                    ' characters: "abcd" with the caret at 2 becomes "ab", CRLF, "cd" with the
                    ' caret at 4. The selected text is kept, and with the caret at 0 nothing is
                    ' inserted.
                    If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                        If pTextbox.SelectionStart > 0 Then
                            Dim lRestLength As Integer = pTextbox.Text.Length - pTextbox.SelectionStart
                            Dim lNewStart As Integer = pTextbox.SelectionStart + 2
                            pTextbox.Text = pTextbox.Text.Substring(0, pTextbox.SelectionStart) & vbCrLf & pTextbox.Text.Substring(pTextbox.SelectionStart, lRestLength)
                            pTextbox.SelectionStart = lNewStart
                        End If
                    ElseIf Not ((Control.ModifierKeys And Keys.Alt) = Keys.Alt Or (Control.ModifierKeys And Keys.Control) = Keys.Control) Then
                        SaveTextEdit()
                    End If
                ElseIf e.KeyCode = Keys.Left Then
                    If pTextbox.SelectionStart > 0 Then
                        ' Without Shift the caret moves one left and the selection collapses;
                        ' e.Handled stops the text box from moving it a second time.
                        If (Control.ModifierKeys And Keys.Shift) <> Keys.Shift Then
                            pTextbox.SelectionStart = pTextbox.SelectionStart - 1
                            pTextbox.SelectionLength = 0
                        Else
                            Dim lLeftLength As Integer = pTextbox.SelectionLength
                            Select Case mGoing
                                Case Going.NoWhere
                                    pTextbox.SelectionStart = pTextbox.SelectionStart - 1
                                    pTextbox.SelectionLength = lLeftLength + 1
                                    mGoing = Going.Left
                                Case Going.Left
                                    pTextbox.SelectionStart = pTextbox.SelectionStart - 1
                                    pTextbox.SelectionLength = lLeftLength + 1
                                    mGoing = Going.Left
                                ' Shrinking from the right keeps the start: start 3 and length 2
                                ' become start 3 and length 1; at length 0 the direction flips to
                                ' Left and grows instead.
                                Case Going.Right
                                    If pTextbox.SelectionLength > 0 Then
                                        pTextbox.SelectionStart = pTextbox.SelectionStart
                                        pTextbox.SelectionLength = lLeftLength - 1
                                    Else
                                        pTextbox.SelectionStart = pTextbox.SelectionStart - 1
                                        pTextbox.SelectionLength = lLeftLength + 1
                                        mGoing = Going.Left
                                    End If
                            End Select
                        End If
                        e.Handled = True
                    End If
                ElseIf e.KeyCode = Keys.Right Then
                    ' At the end of the text Right is left unhandled and falls through to the
                    ' second stage.
                    If pTextbox.SelectionStart >= 0 AndAlso pTextbox.SelectionStart < pTextbox.Text.Length Then
                        If (Control.ModifierKeys And Keys.Shift) <> Keys.Shift Then
                            pTextbox.SelectionStart = pTextbox.SelectionStart + 1
                            pTextbox.SelectionLength = 0
                        Else
                            Dim lRightLength As Integer = pTextbox.SelectionLength
                            Select Case mGoing
                                Case Going.NoWhere
                                    pTextbox.SelectionStart = pTextbox.SelectionStart
                                    pTextbox.SelectionLength = lRightLength + 1
                                    mGoing = Going.Right
                                ' Shrinking from the left moves the start: start 2 and length 3
                                ' become start 3 and length 2.
                                Case Going.Left
                                    If pTextbox.SelectionLength > 0 Then
                                        pTextbox.SelectionStart = pTextbox.SelectionStart + 1
                                        pTextbox.SelectionLength = lRightLength - 1
                                    Else
                                        pTextbox.SelectionStart = pTextbox.SelectionStart
                                        pTextbox.SelectionLength = lRightLength + 1
                                        mGoing = Going.Right
                                    End If
                                Case Going.Right
                                    pTextbox.SelectionStart = pTextbox.SelectionStart
                                    pTextbox.SelectionLength = lRightLength + 1
                                    mGoing = Going.Right
                            End Select
                        End If
                        e.Handled = True
                    End If
                ElseIf e.KeyCode = Keys.Delete Then
                    If pTextbox.SelectionStart >= 0 AndAlso pTextbox.Text <> String.Empty AndAlso pTextbox.SelectionStart < pTextbox.Text.Length Then
                        ' Removes the selection or the character after the caret and keeps the
                        ' caret where it was: "abcd" with start 1 and length 2 gives a rest of 4 -
                        ' 1 - 2 = 1 and the text "ad" with the caret at 1.
                        If pTextbox.SelectionLength > 0 Then
                            Dim lSelRest As Integer = pTextbox.Text.Length - pTextbox.SelectionStart - pTextbox.SelectionLength
                            Dim lSelStart As Integer = pTextbox.SelectionStart
                            pTextbox.Text = pTextbox.Text.Substring(0, pTextbox.SelectionStart) & pTextbox.Text.Substring(pTextbox.SelectionStart + pTextbox.SelectionLength, lSelRest)
                            pTextbox.SelectionStart = lSelStart
                            pTextbox.SelectionLength = 0
                        Else
                            Dim lCharRest As Integer = pTextbox.Text.Length - pTextbox.SelectionStart - 1
                            Dim lCharStart As Integer = pTextbox.SelectionStart
                            pTextbox.Text = pTextbox.Text.Substring(0, pTextbox.SelectionStart) & pTextbox.Text.Substring(pTextbox.SelectionStart + 1, lCharRest)
                            pTextbox.SelectionStart = lCharStart
                            pTextbox.SelectionLength = 0
                        End If
                    End If
                    ' With the caret at the end or in empty text the key does nothing, and it never
                    ' reaches the field delete below.
                    e.Handled = True
                ElseIf e.KeyCode = Keys.End Then
                    ' End with Shift selects from the current start to the end of the text,
                    ' dropping any earlier selection length; Home with Shift below selects from 0
                    ' up to the current start.
                    If (Control.ModifierKeys And Keys.Shift) <> Keys.Shift Then
                        pTextbox.SelectionStart = pTextbox.Text.Length
                        pTextbox.SelectionLength = 0
                        mGoing = Going.NoWhere
                    Else
                        Dim lEndStart As Integer = pTextbox.SelectionStart
                        pTextbox.SelectionStart = pTextbox.SelectionStart
                        pTextbox.SelectionLength = pTextbox.Text.Length - lEndStart
                        mGoing = Going.Right
                    End If
                    e.Handled = True
                ElseIf e.KeyCode = Keys.Home Then
                    If (Control.ModifierKeys And Keys.Shift) <> Keys.Shift Then
                        pTextbox.SelectionStart = 0
                        pTextbox.SelectionLength = 0
                        mGoing = Going.NoWhere
                    Else
                        Dim lHomeStart As Integer = pTextbox.SelectionStart
                        pTextbox.SelectionStart = 0
                        pTextbox.SelectionLength = lHomeStart
                        mGoing = Going.Left
                    End If
                    e.Handled = True
                End If
            End If

            ' Also reached while editing when the textbox branch left the key unhandled. An
            ' example is Left with the caret at the start of the text.
            If Not e.Handled Then
                If e.KeyCode = Keys.Delete Then
                    Dim lField As Control = CurrentSelectedField
                    ' The selection is shared by all bars; a field of another bar is not this cell's.
                    If lField Is Nothing OrElse lField.Parent IsNot Me Then
                        Return
                    End If
                    ' The question is skipped while Shift is held; answering No marks the key
                    ' handled and keeps the component.
                    If (Control.ModifierKeys And Keys.Shift) <> Keys.Shift AndAlso Message.QuestionYesNo(RDCommon.GetTextFromBW("931", "Delete Element", "", "", "", ""), RDCommon.GetTextFromBW("932", "Do you want to delete selected element?", "", "", "", "") & vbCrLf & RDCommon.GetTextFromBW("933", "Hold Shift button pressed to skip this question.", "", "", "", "")) = MsgBoxResult.No Then
                        e.Handled = True
                        Return
                    End If
                    ' The cell is reported as selected before its component is deleted from it
                    ' with DeleteChild.
                    pCell.RaiseEventCellSelected()
                    pCell.DeleteChild(RDReportCommon.cRDCellComponent(lField.Tag))
                    e.Handled = True
                ElseIf e.KeyCode = Keys.Insert Then
                    ' Insert opens the cell's text for editing, creating a text component first
                    ' when the cell has none.
                    InsertTextComponentIntoCell()
                    e.Handled = True
                ElseIf e.KeyCode <> Keys.F2 Then
                    e.Handled = False
                End If
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Direction of the current Shift selection; NoWhere means no extension is under way.
    ''' </summary>
    Private Enum Going
        Left = 0
        Right = 1
        NoWhere = 2
    End Enum

#End Region

#Region "Textbox/CellCompoment Methods"

    ''' <summary>
    ''' True while SaveTextEdit runs, so the text box's Leave event does not start a second save
    ''' during the first.
    ''' </summary>
    Private mSavingText As Boolean

    ''' <summary>
    ''' Replaces every child control with the text box and the frame panels; the text box spans the
    ''' width left between pnlLeft and pnlRight, and the right panel moves to the right edge. Does
    ''' nothing for Nothing.
    ''' </summary>
    Public Sub ActivateTextControl(ByVal iCellComponent As RDCellComponent)
        If iCellComponent IsNot Nothing Then
            Me.Cursor = Cursors.WaitCursor
            pTextbox.Text = iCellComponent.DisplayString
            pTextbox.Dock = DockStyle.Left
            pnlRight.Dock = DockStyle.Right
            pTextbox.ForeColor = iCellComponent.VisibleFormat.TextStyle.TextColor
            ' SaveTextEdit reads the component back from this Tag to know where the text goes.
            pTextbox.Tag = iCellComponent
            pTextbox.Width = Me.Width - pnlLeft.Width - pnlRight.Width
            Me.Controls.Clear()
            Me.Controls.Add(pTextbox)
            Me.Controls.Add(pnlLeft)
            Me.Controls.Add(pnlRight)
            Me.Controls.Add(pnlBottom)
            pTextbox.Visible = True
            pTextbox.Focus()
            ' The whole text is selected so typing replaces it; ProcessKeyDown then handles the
            ' caret keys.
            pTextbox.SelectAll()
            Me.Cursor = Cursors.Arrow
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Leaving the text box commits the edit, so clicking elsewhere saves just like Enter.
    ''' </summary>
    Private Sub pTextbox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pTextbox.Leave
        If Not mSavingText Then
            SaveTextEdit()
        End If
    End Sub

    Public Sub SaveTextEdit()
        ' Acts only while the text box is visible; it is hidden before the write-back, so a later
        ' call does nothing.
        If pTextbox.Visible Then
            mSavingText = True
            Log.Push(Log.Level.Info, "CellButtonbar: CheckEdits -> SaveTextEdit", Nothing)
            Dim lComp As RDCellComponent
            Dim lsave As Boolean = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True
            lComp = RDReportCommon.cRDCellComponent(pTextbox.Tag)
            pTextbox.Visible = False
            If lComp IsNot Nothing Then
                ' A changed text can be undone.
                Dim lCommand As RDCommandObject = Nothing
                ' An undo command is built only when the text really changed; otherwise
                ' OnElementChanged gets Nothing as the command.
                If lComp.DisplayString <> pTextbox.Text Then lCommand = New RDCommandObject(lComp, RDCommon.GetTextFromBW("252", "Text"), "set_DisplayString", "set_DisplayString", New RDCommand.SetDisplayString(lComp.DisplayString, pTextbox.Text).GetParams)
                lComp.DisplayString = pTextbox.Text
                lComp.Parent = pCell
                ' Events are restored before OnElementChanged, so that call runs with the caller's
                ' suppression state rather than always suppressed.
                RDCommon.SuppressEvents = lsave
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentsTree, pCell, lCommand)
                RaiseEvent EditingFinished()
            Else
                RDCommon.SuppressEvents = lsave
            End If
            mSavingText = False
        End If
    End Sub

    ''' <summary>
    ''' A press on any frame panel selects the panel, which takes focus from a field, and raises
    ''' CellSelected. In label mode it draws the cell-level images on the left, top and bottom
    ''' panels. Without Shift or Ctrl, a left double click inserts or edits text, and any other
    ''' press sets the bar's menu to the cell's context menu.
    ''' </summary>
    Private Sub pnlLeftRight_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlLeft.MouseDown, pnlRight.MouseDown, pnlTop.MouseDown, pnlBottom.MouseDown
        Try
            CType(sender, Panel).Select()
            RaiseEvent CellSelected(pCell)
            If cRenderCellAsLabel Then
                pnlLeft.BackgroundImage = RDReportCommon.RenderFieldBackgroundImage(Color.Gold, pnlLeft.BackColor, pnlLeft.BackColor, cLeftSelectionWidth, pnlLeft.Width, pnlLeft.Height, False)
                pnlTop.BackgroundImage = RDReportCommon.RenderFieldBackgroundImage(Color.Gold, pnlTop.BackColor, pnlTop.BackColor, cLeftSelectionWidth, pnlTop.Width, pnlTop.Height, False)
                pnlBottom.BackgroundImage = RDReportCommon.RenderFieldBackgroundImage(Color.Gold, pnlBottom.BackColor, pnlBottom.BackColor, cLeftSelectionWidth, pnlBottom.Width, pnlBottom.Height, False)
            End If
            If (Control.ModifierKeys And Keys.Shift) <> Keys.Shift AndAlso (Control.ModifierKeys And Keys.Control) <> Keys.Control Then
                If e.Clicks = 2 AndAlso e.Button = MouseButtons.Left Then
                    InsertTextComponentIntoCell()
                Else
                    RDReportCommon.Controller.RDControl.SetXPContextMenu(Me, pCell.getContextMenu)
                End If
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' An empty cell gets a new text component, inserted with its undo command, and the editor
    ''' opens on it. Otherwise each custom text component with CustomTextType 0 opens the editor in
    ''' turn, so with several the last one ends up in the text box; if none match, nothing opens.
    ''' </summary>
    Public Sub InsertTextComponentIntoCell()
        Dim lsave As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True
        If pCell.GetChildCollection.Count = 0 Then
            Dim lNewComp As New RDCellComponent(pCell)
            lNewComp.CreateTextField()
            pCell.InsertField(lNewComp)
            ' Events are suppressed, so this only hands on the undo command.
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, pCell, pCell.CreateComponentCommand(lNewComp, RDCommon.GetTextFromBW("252", "Text")))
            ActivateTextControl(lNewComp)
        Else
            ' The child collection is walked from 1 to Count, matching the 1-based Item indexing
            ' used here.
            For i As Integer = 1 To pCell.GetChildCollection.Count
                Dim lComp As RDCellComponent = RDReportCommon.cRDCellComponent(pCell.GetChildCollection.Item(i))
                If lComp.Type = RDCellComponent.eComponentType.CustomText AndAlso lComp.CustomTextType = 0 Then
                    ActivateTextControl(lComp)
                End If
            Next
        End If
        RDCommon.SuppressEvents = lsave
    End Sub

    Public Sub KillControls()
        Try
            ' Walking from the last index down keeps the indexes still to visit valid while
            ' controls are removed: with five children it visits 4, 3, 2, 1 and 0.
            For i As Integer = Me.Controls.Count To 1 Step -1
                Log.Push(Log.Level.Info, "RDCellButtonBar: Kill Controls", Nothing)
                Dim lControl As Control = Me.Controls(i - 1)
                ' Every child gets the field handlers removed; for panels or the text box, which
                ' never had them, RemoveHandler does nothing.
                RemoveHandler lControl.DoubleClick, AddressOf Button1_doubleClick
                RemoveHandler lControl.MouseUp, AddressOf Button1_MouseUp
                RemoveHandler lControl.MouseDown, AddressOf Button1_MouseDown
                RemoveHandler lControl.MouseMove, AddressOf Button1_MouseMove
                RemoveHandler lControl.LostFocus, AddressOf Button1_LostFocus
                RemoveHandler lControl.Leave, AddressOf Button1_Leave
                lControl.Hide()
                Me.Controls.Remove(lControl)
            Next
        Catch ex As Exception
            ' A failure stops the loop at that control and is only logged at debug level.
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' A press in the text box moves the caret, so the Shift selection direction starts fresh from
    ''' there.
    ''' </summary>
    Private Sub pTextbox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pTextbox.MouseDown
        mGoing = Going.NoWhere
    End Sub

    ''' <summary>
    ''' A press on the bar surface outside the fields and panels selects nothing and only reaches
    ''' this debug hook.
    ''' </summary>
    Private Sub RDCellButtonBar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Log.Debug.StopHere("No information provided")
    End Sub

#End Region

End Class
