' Shows one RDCell as a rendered image and swaps that image for an RDCellButtonBar editing control
' when the cell is clicked, activated, double-clicked or receives F2. Assigning Cell attaches this
' label's handlers to the cell's events, so the cell's own Activate, DeActivate, KeyDown and
' selection events drive the same paths as mouse input. A selection is passed on in three steps:
' RDReportCommon.OnElementChanged, this label's CellSelected event and
' RDGridGlobals.RaiseEventComponentClicked. When editing finishes, a grid redraw is requested.
' KillControls detaches every handler while events are suppressed.
Imports dramevel.bi.et.common.appl

Partial Public Class RDHierCellLabel

    ''' <summary>
    ''' All event wiring is bound to this cell; replace it only through the Cell property so
    ''' handlers move with it.
    ''' </summary>
    Private pCell As RDCell
    Private pRenderBorders As Boolean = True

    'Erzeugung
    Public Sub New(ByVal iRdcell As RDCell, ByVal iWidth As Integer, ByVal iHeight As Integer, _
    Optional ByVal iRenderBorders As Boolean = True)

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()
        ' Must come before RenderMe, which renders from pCell.
        Cell = iRdcell
        pRenderBorders = iRenderBorders
        'RenderMe
        RenderMe()

    End Sub

#Region " Event Handling"
    Public Event CellSelected(ByVal iCell As RDCell)
    Public Event CellDeselected(ByVal iCell As RDCell)
    Public Event CellRerender(ByVal iCell As RDCell)

#Region " Process EventCellSelected"

    ''' <summary>
    ''' The redraw flags are combined with Or, so one OnElementChanged call covers mode, fields and
    ''' forms adaption before listeners hear of the selection.
    ''' </summary>
    Private Sub MyRaiseEventCellSelected()
        'Changed for Web (from RDReportCommon.OnElementChanged to setting the modus, fields and formsadaption)
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Modus Or RDCommon.RedrawMode.Fields Or RDCommon.RedrawMode.FormsAdaption, pCell, Nothing)
        RaiseEvent CellSelected(pCell)
        RDGridGlobals.RaiseEventComponentClicked(pCell)
    End Sub

#End Region

#Region " Process Event CellDeSelected"

    Private Sub MyRaiseEventCellDeselected()
        RaiseEvent CellDeselected(pCell)
    End Sub

#End Region

#Region " Event CellRerender"

    Private Sub MyRaiseEventCellRerender()
        RaiseEvent CellRerender(pCell)
    End Sub

#End Region

#End Region


    ''' <summary>
    ''' Handler for the button bar's CellSelected; it reports pCell and, unlike
    ''' MyRaiseEventCellSelected, does not call OnElementChanged.
    ''' </summary>
    Private Sub RaiseEventCellSelected(ByVal iCell As RDCell)
        RaiseEvent CellSelected(pCell)
        RDGridGlobals.RaiseEventComponentClicked(pCell)
    End Sub
    ''' <summary>
    ''' Nothing while the label shows its image; once set, it receives every key press.
    ''' </summary>
    Dim pCellButtonBar As RDCellButtonBar

    '--Property Cell
    Public Property Cell() As RDCell
        Get
            Return pCell
        End Get
        Set(ByVal iValue As RDCell)
            ' Unhooks the previous cell so it stops driving this label; on first assignment pCell
            ' is still Nothing.
            If Not pCell Is Nothing Then
                RemoveHandler pCell.KeyDown, AddressOf ProcessEventKeyDown
                RemoveHandler pCell.CellSelected, AddressOf MyRaiseEventCellSelected
                RemoveHandler pCell.CellDeselected, AddressOf MyRaiseEventCellDeselected
                RemoveHandler pCell.Activate, AddressOf ActivateCell
                RemoveHandler pCell.DeActivate, AddressOf DeActivateCell
                RemoveHandler pCell.DoubleClick, AddressOf DoubleClickCell
            End If

            ' iValue must not be Nothing, because handlers are attached to it straight away.
            pCell = iValue
            AddHandler pCell.KeyDown, AddressOf ProcessEventKeyDown
            AddHandler pCell.CellSelected, AddressOf MyRaiseEventCellSelected
            AddHandler pCell.CellDeselected, AddressOf MyRaiseEventCellDeselected
            AddHandler pCell.Activate, AddressOf ActivateCell
            AddHandler pCell.DeActivate, AddressOf DeActivateCell
            AddHandler pCell.DoubleClick, AddressOf DoubleClickCell
        End Set
    End Property

    Public ReadOnly Property ExternalWidth() As Integer
        Get
            ' Uses the cell's merged size, not the control's own size.
            Return Cell.MergedWidth
        End Get
    End Property

    Public ReadOnly Property ExternalHeight() As Integer
        Get
            Return Cell.MergedHeight

        End Get
    End Property

#Region " RenderMe"

    ''' <summary>
    ''' Any exception is only logged, which can leave the label with its controls cleared and no
    ''' image.
    ''' </summary>
    Public Sub RenderMe()
        Try
            ' for textedit-controls we want to save the current values
            If Not pCellButtonBar Is Nothing Then pCellButtonBar.SaveTextEdit()
            ' Destroy Buttonbar, etc
            If Not pCellButtonBar Is Nothing Then
                RemoveHandler pCellButtonBar.CellSelected, AddressOf RaiseEventCellSelected
                RemoveHandler pCellButtonBar.EditingFinished, AddressOf ProcessEditingFinished
                ' Detached before Dispose so the cell's EditText no longer targets the disposed
                ' bar.
                RemoveHandler pCell.EditText, AddressOf pCellButtonBar.ActivateTextControl
                pCellButtonBar.Dispose()
            End If
            pCellButtonBar = Nothing
            ' Removes the bar or the previous picture box before the fresh image is added.
            Me.Controls.Clear()

            Dim lImage As Image

            lImage = RDReportCommon.RenderImageForCell(pCell, False)

            ' The label and picture box take the image's size, e.g. an 80x20 image gives an 80x20
            ' label.
            Me.Width = lImage.Width
            Me.Height = lImage.Height
            pctContent.Width = lImage.Width
            pctContent.Height = lImage.Height
            pctContent.Visible = True
            pctContent.Image = lImage
            Me.Controls.Add(pctContent)
        Catch lException As Exception
            Log.Debug.Exception(lException, Nothing)
        End Try
    End Sub

    Private Sub setWidth(ByVal iwidth As Integer)
        ' RenderMe then resizes the label to the rendered image, which replaces this width.
        Me.Width = iwidth
        RenderMe()

    End Sub

    Private Sub setHeight(ByVal iheight As Integer)
        Me.Height = iheight
        RenderMe()
    End Sub
#End Region

#Region "Event/Eventhandler"
    Private Sub RDHierCellLabel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pctContent.MouseDown
        Try
            Log.Push(Log.Level.Debug, "RDHierCellLabel_Mousedown Button= " & e.Button.ToString & ", Clicks=" & e.Clicks, Nothing)

            'check if shift or control is pressed. 
            If (Control.ModifierKeys And Keys.Shift) = Keys.Shift OrElse (Control.ModifierKeys And Keys.Control) = Keys.Control Then
                ' Clicks with Shift or Ctrl are ignored here: no button bar opens and nothing is
                ' selected.
                Return
            End If
            If e.Clicks = 1 AndAlso e.Button = MouseButtons.Left Then
                ' The bar is built first so a click landing on one of its buttons can be passed on
                ' to it.
                ActivateCellButtonBar()
                'Check if the event has been forwarded to the button as well
                If Not pCellButtonBar.ForwardedEventOnButton(sender, e) Then

                    ' Selection is raised only when the bar did not take the click as a button
                    ' press.
                    MyRaiseEventCellSelected()
                End If

            ElseIf e.Clicks = 2 AndAlso e.Button = MouseButtons.Left Then
                ' A double click always selects and then opens the text component in the cell.
                ActivateCellButtonBar()
                MyRaiseEventCellSelected()
                pCellButtonBar.InsertTextComponentIntoCell()
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try

    End Sub

    Private Sub ActivateCell()
        ActivateCellButtonBar()
    End Sub

    Private Sub DeActivateCell()
        ' The cell is rerendered before listeners learn it was deselected.
        MyRaiseEventCellRerender()
        MyRaiseEventCellDeselected()

    End Sub

    Private Sub DoubleClickCell()
        ActivateCellButtonBar()
        pCellButtonBar.InsertTextComponentIntoCell()
    End Sub

    Private Sub ActivateCellButtonBar()
        Try
            ' A fresh bar is always built, even when one already exists; the old one is unhooked
            ' and disposed first.
            Me.Controls.Clear()
            If Not pCellButtonBar Is Nothing Then
                RemoveHandler pCellButtonBar.CellSelected, AddressOf RaiseEventCellSelected
                RemoveHandler pCellButtonBar.EditingFinished, AddressOf ProcessEditingFinished
                RemoveHandler pCell.EditText, AddressOf pCellButtonBar.ActivateTextControl
                pCellButtonBar.Dispose()
            End If
            pCellButtonBar = Nothing
            pCellButtonBar = New RDCellButtonBar(pCell)

            'Register Events
            AddHandler pCellButtonBar.CellSelected, AddressOf RaiseEventCellSelected
            AddHandler pCellButtonBar.EditingFinished, AddressOf ProcessEditingFinished
            AddHandler pCell.EditText, AddressOf pCellButtonBar.ActivateTextControl
            ' Tag carries the cell so code holding only the bar can reach it.
            pCellButtonBar.Tag = pCell
            Me.Controls.Add(pCellButtonBar)
            Me.Refresh()
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try

    End Sub

    Private Sub ProcessEditingFinished()
        ' Finishing an edit asks for a grid redraw of this cell.
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Grid, pCell, Nothing)
    End Sub

    Public Sub KillControls()
        ' The previous flag is restored at the end, so a caller that had already suppressed events
        ' keeps that state.
        Dim lSuppressEvents As Boolean
        lSuppressEvents = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True

        RemoveHandler pCell.KeyDown, AddressOf ProcessEventKeyDown
        RemoveHandler pCell.CellSelected, AddressOf MyRaiseEventCellSelected
        RemoveHandler pCell.CellDeselected, AddressOf MyRaiseEventCellDeselected
        RemoveHandler pCell.Activate, AddressOf ActivateCell
        RemoveHandler pCell.DeActivate, AddressOf DeActivateCell
        RemoveHandler pCell.DoubleClick, AddressOf DoubleClickCell
        If Not pCellButtonBar Is Nothing Then
            RemoveHandler pCellButtonBar.CellSelected, AddressOf RaiseEventCellSelected
            RemoveHandler pCellButtonBar.EditingFinished, AddressOf ProcessEditingFinished
            RemoveHandler pCell.EditText, AddressOf pCellButtonBar.ActivateTextControl
        End If
        pCellButtonBar = Nothing
        RDCommon.SuppressEvents = lSuppressEvents

    End Sub

    Public Sub ProcessEventKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Keys are ignored while events are suppressed, e.g. during KillControls.
        If RDCommon.SuppressEvents Then Exit Sub

        If Not pCellButtonBar Is Nothing Then
            pCellButtonBar.ProcessKeyDown(sender, e)
            ' With the bar active, every key goes to it and is marked handled.
            e.Handled = True
            Exit Sub
        End If
        ' Without a bar, only F2 opens editing; other keys stay unhandled.
        If e.KeyCode = Keys.F2 Then
            ActivateCellButtonBar()
            MyRaiseEventCellSelected()

        End If

    End Sub
#End Region


End Class
