Imports dramevel.bi.et.common.appl

Namespace RDRulerControl

    ''' <summary>
    ''' The order of these members is the order of the unit items in the context menu. The
    ''' constructor adds one item for each value that Enum.GetValues returns.
    ''' </summary>
    Public Enum enumScaleMode
        Centimeter
        Inches
        Pixels
        Points
    End Enum

    ''' <summary>
    ''' Horizontal makes X and the width the ruler's axis and length, with the height as its
    ''' thickness. Vertical swaps them (see AxisPosition, Length and Thickness).
    ''' </summary>
    Public Enum enumOrientation
        eoHorizontal
        eoVertical
    End Enum

    ''' <summary>The edge the marks grow from: top or left edge, middle, bottom or right edge.</summary>
    Public Enum enumRulerAlignment
        ''' <summary>
        ''' With eraTop the marks start at coordinate 0 and DrawNumber puts the numbers at the
        ''' opposite edge. With either other alignment the numbers go to the top or left edge.
        ''' </summary>
        eraTop
        eraMiddle
        eraBottom
    End Enum

    ''' <summary>
    ''' A ruler above or beside the report page. It draws marks and numbers in the chosen unit
    ''' (96 pixels per inch, times ZoomFactor), starting with StartValue at its left or top edge.
    ''' One major interval is MajorInterval units (of 100 pixels or 72 points in those units), split
    ''' into Divisions marks. It follows the mouse over the whole application (a line and
    ''' HooverValue), and its context menu switches the unit (ScaleModeChanged).
    ''' </summary>
    Public Class RulerControl
        Inherits Control
        Implements IMessageFilter

        ''' <summary>
        ''' The Windows message id of a mouse move. PreFilterMessage compares every queued message
        ''' of the application against it.
        ''' </summary>
        Private Const WM_MOUSEMOVE As Integer = &H200

        Private mScaleMode As enumScaleMode = enumScaleMode.Centimeter
        ''' <summary>
        ''' The pointer's offset along the axis, in client pixels. It is -1 until the first tracked
        ''' move, so OnPaint draws no tracking line before then. Offsets outside 0..Length are
        ''' stored but not drawn.
        ''' </summary>
        Private mMousePosition As Integer = -1
        ''' <summary>
        ''' Set while the control is registered as an application message filter. A recreated handle
        ''' then does not register it twice, and Dispose removes it at most once.
        ''' </summary>
        Private mFilterAdded As Boolean

        Public Event ScaleModeChanged(ByVal sender As Object, ByVal e As ScaleModeChangedEventArgs)
        ''' <summary>
        ''' Raised by TrackMouse only when the pointer's axis offset has changed and lies within
        ''' 0..Length.
        ''' </summary>
        Public Event HooverValue(ByVal sender As Object, ByVal e As HooverValueEventArgs)

        Public Class ScaleModeChangedEventArgs
            Inherits EventArgs
            Private mMode As enumScaleMode
            Public Sub New(ByVal iMode As enumScaleMode)
                mMode = iMode
            End Sub
            Public ReadOnly Property Mode() As enumScaleMode
                Get
                    Return mMode
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Value is in the ruler's current unit, computed as StartValue plus the pixel offset
        ''' divided by PixelsPerUnit.
        ''' </summary>
        Public Class HooverValueEventArgs
            Inherits EventArgs
            Private mValue As Double
            Public Sub New(ByVal iValue As Double)
                mValue = iValue
            End Sub
            Public ReadOnly Property Value() As Double
                Get
                    Return mValue
                End Get
            End Property
        End Class

        Public Sub New()
            ' All painting happens in OnPaint, and double buffering keeps the per-move
            ' invalidation of the tracking strip from flickering. ResizeRedraw repaints everything
            ' on a resize, because the number of marks depends on Length.
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            BackColor = SystemColors.Window
            Font = New System.Drawing.Font(SystemFonts.DefaultFont.FontFamily, 7)
            ' The menu is built once from the enum, so every scale mode gets one item whose text
            ' is the member name.
            ContextMenuStrip = New ContextMenuStrip
            For Each lMode As enumScaleMode In [Enum].GetValues(GetType(enumScaleMode))
                Dim lItem As New ToolStripMenuItem(lMode.ToString)
                ' The Tag holds the mode itself, so UnitMenu_Click and UnitMenu_Opening read it
                ' back without parsing the item text.
                lItem.Tag = lMode
                AddHandler lItem.Click, AddressOf UnitMenu_Click
                ContextMenuStrip.Items.Add(lItem)
            Next
            ' The checkmark is recomputed each time the menu opens, so it follows changes made
            ' through the ScaleMode property as well.
            AddHandler ContextMenuStrip.Opening, AddressOf UnitMenu_Opening
        End Sub

#Region "Properties"

        ''' <summary>The unit; a change redraws the ruler and raises ScaleModeChanged.</summary>
        Public Property ScaleMode() As enumScaleMode
            Get
                Return mScaleMode
            End Get
            Set(ByVal value As enumScaleMode)
                ' Assigning the current unit returns here, before Invalidate and before the event.
                ' Clicking the already checked menu item therefore raises nothing.
                If value = mScaleMode Then Exit Property
                mScaleMode = value
                Invalidate()
                RaiseEvent ScaleModeChanged(Me, New ScaleModeChangedEventArgs(value))
            End Set
        End Property

        ''' <summary>
        ''' These auto-properties only store their value and do not invalidate the control. A change
        ''' shows at the next paint.
        ''' </summary>
        Public Property Orientation() As enumOrientation = enumOrientation.eoHorizontal
        Public Property RulerAlignment() As enumRulerAlignment = enumRulerAlignment.eraBottom
        Public Property BorderStyle() As Border3DStyle = Border3DStyle.Flat
        ''' <summary>Small marks are 1/DivisionMarkFactor of the ruler's thickness.</summary>
        Public Property DivisionMarkFactor() As Integer = 5
        ''' <summary>The mark in the middle of an interval is 1/MiddleMarkFactor of the thickness.</summary>
        Public Property MiddleMarkFactor() As Integer = 3
        ''' <summary>
        ''' OnPaint treats values below 1 as 1.
        ''' </summary>
        Public Property Divisions() As Integer = 5
        ''' <summary>
        ''' MajorStep treats values below 1 as 1.
        ''' </summary>
        Public Property MajorInterval() As Integer = 1
        ''' <summary>
        ''' The unit value at the leading edge. OnPaint draws marks from the first multiple of the
        ''' mark step at or after this value.
        ''' </summary>
        Public Property StartValue() As Double
        ''' <summary>
        ''' PixelsPerUnit treats zero or negative zoom as 1.
        ''' </summary>
        Public Property ZoomFactor() As Double = 1
        ''' <summary>
        ''' Turning this off stops both the reaction to mouse messages and the drawing of the
        ''' tracking line.
        ''' </summary>
        Public Property MouseTrackingOn() As Boolean = True
        ''' <summary>Numbers of a vertical ruler are written top to bottom.</summary>
        Public Property VerticalNumbers() As Boolean

        ''' <summary>The value in the ruler's unit under the mouse pointer.</summary>
        Public ReadOnly Property ScaleValue() As Double
            Get
                ' Without a window handle no pointer position can be mapped, so the value at the
                ' leading edge is returned.
                If Not IsHandleCreated Then Return StartValue
                ' Example: Centimeter, zoom 1, StartValue 0 and the pointer 189 px in gives 189 /
                ' 37.795 ≈ 5.0.
                Return StartValue + AxisPosition(PointToClient(Control.MousePosition)) / PixelsPerUnit()
            End Get
        End Property

#End Region

#Region "Scale"

        ''' <summary>
        ''' Screen pixels per unit at a fixed 96 pixels per inch, times the zoom. Example:
        ''' Centimeter at zoom 2 gives 96 / 2.54 × 2 ≈ 75.59. Pixels mode returns the zoom itself.
        ''' </summary>
        Private Function PixelsPerUnit() As Double
            Dim lZoom As Double = If(ZoomFactor > 0, ZoomFactor, 1)
            Select Case mScaleMode
                Case enumScaleMode.Centimeter
                    Return 96 / 2.54 * lZoom
                Case enumScaleMode.Inches
                    Return 96 * lZoom
                Case enumScaleMode.Points
                    Return 96 / 72 * lZoom
                Case Else
                    Return lZoom
            End Select
        End Function

        ''' <summary>Units between two numbered marks.</summary>
        Private Function MajorStep() As Double
            ' Example: MajorInterval 1 gives 100 units between numbers in Pixels mode, 72 in
            ' Points mode (one inch), and 1 in centimetres or inches.
            Dim lInterval As Integer = Math.Max(1, MajorInterval)
            Select Case mScaleMode
                Case enumScaleMode.Pixels
                    Return lInterval * 100
                Case enumScaleMode.Points
                    Return lInterval * 72
                Case Else
                    Return lInterval
            End Select
        End Function

        Private Function AxisPosition(ByVal iPoint As Point) As Integer
            If Orientation = enumOrientation.eoHorizontal Then Return iPoint.X
            Return iPoint.Y
        End Function

        Private Function Length() As Integer
            If Orientation = enumOrientation.eoHorizontal Then Return Width
            Return Height
        End Function

        Private Function Thickness() As Integer
            If Orientation = enumOrientation.eoHorizontal Then Return Height
            Return Width
        End Function

#End Region

#Region "Drawing"

        ''' <summary>
        ''' Marks are walked by an integer index, where mark i sits at value i × step. This avoids
        ''' accumulating rounding errors from repeated addition. Example: centimetres with 5
        ''' divisions gives a step of 0.2. StartValue 0.5 gives a first index of 3, value 0.6, at
        ''' about 4 px, and 3 mod 5 = 3 makes it a small mark.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Try
                Dim g As Graphics = e.Graphics
                Dim lDivisions As Integer = Math.Max(1, Divisions)
                Dim lStep As Double = MajorStep() / lDivisions
                Dim lPixelsPerUnit As Double = PixelsPerUnit()
                ' Ceiling picks the first mark at or after StartValue, so no mark falls at a
                ' negative offset.
                Dim lIndex As Long = CLng(Math.Ceiling(StartValue / lStep))
                Using lPen As New Pen(ForeColor), lBrush As New SolidBrush(ForeColor)
                    Do
                        Dim lValue As Double = lIndex * lStep
                        Dim lPos As Integer = CInt((lValue - StartValue) * lPixelsPerUnit)
                        ' A mark exactly at Length is still drawn. The loop stops at the first
                        ' mark past the far edge.
                        If lPos > Length() Then Exit Do
                        ' The double Mod keeps the remainder non-negative when StartValue is
                        ' negative. Example: index -3 with 5 divisions gives -3 + 5 = 2, then 2
                        ' mod 5 = 2.
                        Dim lDivision As Long = ((lIndex Mod lDivisions) + lDivisions) Mod lDivisions
                        Dim lMark As Integer
                        If lDivision = 0 Then
                            lMark = Thickness() \ 2
                        ElseIf lDivisions Mod 2 = 0 AndAlso lDivision = lDivisions \ 2 Then
                            lMark = Thickness() \ Math.Max(1, MiddleMarkFactor)
                        Else
                            lMark = Thickness() \ Math.Max(1, DivisionMarkFactor)
                        End If
                        DrawMark(g, lPen, lPos, lMark)
                        ' Only major marks are numbered. Rounding to two decimals turns values
                        ' such as 0.6000000000000001 into "0.6", and ToString uses the current
                        ' culture.
                        If lDivision = 0 Then DrawNumber(g, lBrush, lPos, Math.Round(lValue, 2).ToString)
                        lIndex += 1
                    Loop
                End Using
                ' The tracking line spans the full thickness and is drawn after the marks so it
                ' lies on top of them.
                If MouseTrackingOn AndAlso mMousePosition >= 0 AndAlso mMousePosition <= Length() Then
                    DrawMark(g, SystemPens.Highlight, mMousePosition, Thickness())
                End If
                ControlPaint.DrawBorder3D(g, ClientRectangle, BorderStyle)
            Catch ex As Exception
                ' An exception while painting is logged and not rethrown, which leaves whatever
                ' had been drawn so far.
                Log.Debug.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' lStart shifts the mark across the thickness according to RulerAlignment. Example:
        ''' thickness 20 and length 4 gives 0..4 at the top, 8..12 in the middle, and 16..20 at the
        ''' bottom (any other value).
        ''' </summary>
        Private Sub DrawMark(ByVal g As Graphics, ByVal iPen As Pen, ByVal iPos As Integer, ByVal iLength As Integer)
            Dim lStart As Integer
            Select Case RulerAlignment
                Case enumRulerAlignment.eraTop
                    lStart = 0
                Case enumRulerAlignment.eraMiddle
                    lStart = (Thickness() - iLength) \ 2
                Case Else
                    lStart = Thickness() - iLength
            End Select
            If Orientation = enumOrientation.eoHorizontal Then
                g.DrawLine(iPen, iPos, lStart, iPos, lStart + iLength)
            Else
                g.DrawLine(iPen, lStart, iPos, lStart + iLength, iPos)
            End If
        End Sub

        ''' <summary>The number of a major mark, on the side away from the marks.</summary>
        Private Sub DrawNumber(ByVal g As Graphics, ByVal iBrush As Brush, ByVal iPos As Integer, ByVal iText As String)
            Dim lSize As SizeF = g.MeasureString(iText, Font)
            ' Numbers go to the top or left edge unless the marks grow from that edge, as with
            ' eraTop. With eraMiddle they also sit at the top or left.
            Dim lFromTop As Boolean = RulerAlignment <> enumRulerAlignment.eraTop
            If Orientation = enumOrientation.eoHorizontal Then
                g.DrawString(iText, Font, iBrush, iPos + 1, If(lFromTop, 1, Height - lSize.Height - 1))
            ElseIf VerticalNumbers Then
                ' Saving and restoring the graphics state keeps the rotation from affecting the
                ' marks and border drawn afterwards.
                Dim lState As System.Drawing.Drawing2D.GraphicsState = g.Save()
                ' After a 90° rotation the text runs downward and extends to the left of its
                ' origin. Shifting by the text height therefore keeps it inside the left edge, and
                ' Width - 1 keeps it inside the right edge.
                g.TranslateTransform(If(lFromTop, lSize.Height + 1, Width - 1), iPos + 1)
                g.RotateTransform(90)
                g.DrawString(iText, Font, iBrush, 0, 0)
                g.Restore(lState)
            Else
                ' At the right edge, the text is placed so that it ends 1 px before the border.
                g.DrawString(iText, Font, iBrush, If(lFromTop, 1, Width - lSize.Width - 1), iPos + 1)
            End If
        End Sub

#End Region

#Region "Mouse tracking and unit menu"

        ''' <summary>
        ''' The filter is added once a handle exists, so mouse moves over any window of the
        ''' application reach PreFilterMessage. The flag prevents a second registration if the
        ''' handle is recreated.
        ''' </summary>
        Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
            MyBase.OnHandleCreated(e)
            If Not mFilterAdded Then
                Application.AddMessageFilter(Me)
                mFilterAdded = True
            End If
        End Sub

        ''' <summary>
        ''' The filter is removed before the base disposal, so a disposed control no longer receives
        ''' the application's messages.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If mFilterAdded Then
                Application.RemoveMessageFilter(Me)
                mFilterAdded = False
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>Sees every mouse move of the application; lets all messages pass.</summary>
        Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements IMessageFilter.PreFilterMessage
            ' The message may belong to any window. A hidden ruler, or one without a handle, does
            ' no tracking.
            If m.Msg = WM_MOUSEMOVE AndAlso MouseTrackingOn AndAlso Visible AndAlso IsHandleCreated Then
                TrackMouse()
            End If
            ' Returning False passes every message on unchanged.
            Return False
        End Function

        Private Sub TrackMouse()
            ' The cursor's screen position is used rather than the message's coordinates, which
            ' are relative to whichever window got the message. It is then mapped to this
            ' control's client area.
            Dim lPos As Integer = AxisPosition(PointToClient(Control.MousePosition))
            If lPos = mMousePosition Then Exit Sub
            ' Only the 3-pixel strips at the old and new offsets are repainted. The initial -1
            ' yields a strip just outside the left or top edge.
            InvalidateMark(mMousePosition)
            mMousePosition = lPos
            InvalidateMark(lPos)
            ' Offsets outside the ruler are still stored, so the line disappears, but no value is
            ' reported for them.
            If lPos >= 0 AndAlso lPos <= Length() Then
                RaiseEvent HooverValue(Me, New HooverValueEventArgs(StartValue + lPos / PixelsPerUnit()))
            End If
        End Sub

        Private Sub InvalidateMark(ByVal iPos As Integer)
            If Orientation = enumOrientation.eoHorizontal Then
                ' A strip 3 pixels wide centred on the offset, across the full thickness.
                Invalidate(New Rectangle(iPos - 1, 0, 3, Height))
            Else
                Invalidate(New Rectangle(0, iPos - 1, Width, 3))
            End If
        End Sub

        Private Sub UnitMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
            For Each lItem As ToolStripMenuItem In ContextMenuStrip.Items
                lItem.Checked = CType(lItem.Tag, enumScaleMode) = mScaleMode
            Next
        End Sub

        Private Sub UnitMenu_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' Going through the property applies its same-value check, its redraw and its event.
            ScaleMode = CType(CType(sender, ToolStripMenuItem).Tag, enumScaleMode)
        End Sub

#End Region

    End Class

End Namespace
