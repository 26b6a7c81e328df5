' Stand-in for the maker's status bar (dramevel.bi.et.common.BExSB.BExStatusBar): a message panel
' (Panels(0)) on the left, followed by the panels added with AddPanel, in the order added.
Imports System.ComponentModel
Imports Syncfusion.Windows.Forms.Tools

Namespace dramevel.bi.et.common.BExSB

    Public Class BExStatusBar
        Inherits Panel
        Implements ISupportInitialize

        Public Enum EnumBEXSBType
            NonScoreCard = 0
        End Enum

        Private ReadOnly mPanels As New List(Of StatusBarAdvPanel)

        Public Sub New()
            mPanels.Add(New MessagePanel())
            Controls.Add(mPanels(0))
        End Sub

        Public Property BExStatusBarType() As EnumBEXSBType
        Public Property BackgroundColor() As Syncfusion.Drawing.BrushInfo
        Public Property Border3DStyle() As Border3DStyle = Border3DStyle.Flat
        Public Property BorderColor() As Color
        Public Property BorderSides() As Border3DSide = Border3DSide.Top
        Public Property CustomLayoutBounds() As Rectangle
        Public Property Spacing() As Size

        ''' <summary>Panels(0) is the message panel; the added panels follow.</summary>
        Public ReadOnly Property Panels() As List(Of StatusBarAdvPanel)
            Get
                Return mPanels
            End Get
        End Property

        Public Sub AddPanel(ByVal iPanel As StatusBarAdvPanel)
            mPanels.Add(iPanel)
            Controls.Add(iPanel)
            AddHandler iPanel.VisibleChanged, Sub() PerformLayout()
            PerformLayout()
        End Sub

        ''' <summary>Removes and releases the panels (called when the window is disposed).</summary>
        Public Sub Terminate()
            For Each lPanel As StatusBarAdvPanel In mPanels.GetRange(1, mPanels.Count - 1)
                Controls.Remove(lPanel)
                lPanel.Dispose()
            Next
            mPanels.RemoveRange(1, mPanels.Count - 1)
        End Sub

        Protected Overrides Sub OnLayout(ByVal e As LayoutEventArgs)
            MyBase.OnLayout(e)
            Dim lArea As Rectangle = DisplayRectangle
            Dim lRight As Integer = lArea.Right
            For i As Integer = mPanels.Count - 1 To 1 Step -1
                If Not mPanels(i).Visible Then Continue For
                lRight -= mPanels(i).Width
                mPanels(i).SetBounds(lRight, lArea.Top, mPanels(i).Width, lArea.Height)
                lRight -= Spacing.Width
            Next
            mPanels(0).SetBounds(lArea.Left, lArea.Top, Math.Max(0, lRight - lArea.Left), lArea.Height)
        End Sub

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            MyBase.OnPaintBackground(e)
            If BackgroundColor IsNot Nothing Then BackgroundColor.Fill(e.Graphics, ClientRectangle)
            ControlPaint.DrawBorder3D(e.Graphics, ClientRectangle, Border3DStyle, BorderSides)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            SuspendLayout()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ResumeLayout(True)
        End Sub

        ''' <summary>The message panel: shows its Text.</summary>
        Private Class MessagePanel
            Inherits StatusBarAdvPanel

            Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
                MyBase.OnTextChanged(e)
                Invalidate()
            End Sub

            Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
                MyBase.OnPaint(e)
                TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
            End Sub
        End Class
    End Class

End Namespace
