' Stand-in for Syncfusion.Drawing (Syncfusion Windows Forms): BrushInfo, a solid or two-colour
' gradient fill used for grid cells, trees and tool tips.
Imports System.Drawing.Drawing2D

Namespace Syncfusion.Drawing

    ''' <summary>
    ''' Only three gradient styles exist here. The library's GradientStyle also has diagonal and
    ''' path gradients.
    ''' </summary>
    Public Enum GradientStyle
        None = 0
        Horizontal = 1
        Vertical = 2
    End Enum

    Public Class BrushInfo
        Private mStyle As GradientStyle = GradientStyle.None
        Private mBackColor As Color = Color.Empty
        Private mForeColor As Color = Color.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal iColor As Color)
            mBackColor = iColor
        End Sub

        Public Sub New(ByVal iStyle As GradientStyle, ByVal iFrom As Color, ByVal iTo As Color)
            mStyle = iStyle
            mBackColor = iFrom
            mForeColor = iTo
        End Sub

        Public ReadOnly Property BackColor() As Color
            Get
                Return mBackColor
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return mBackColor.IsEmpty
            End Get
        End Property

        ''' <summary>Fills a rectangle with the brush (nothing for an empty brush).</summary>
        Public Sub Fill(ByVal g As Graphics, ByVal r As Rectangle)
            If mBackColor.IsEmpty OrElse r.Width <= 0 OrElse r.Height <= 0 Then Exit Sub
            If mStyle = GradientStyle.None OrElse mForeColor.IsEmpty Then
                Using b As New SolidBrush(mBackColor)
                    g.FillRectangle(b, r)
                End Using
            Else
                Dim lMode As LinearGradientMode = If(mStyle = GradientStyle.Vertical, LinearGradientMode.Vertical, LinearGradientMode.Horizontal)
                Using b As New LinearGradientBrush(r, mBackColor, mForeColor, lMode)
                    g.FillRectangle(b, r)
                End Using
            End If
        End Sub
    End Class

End Namespace

Namespace Syncfusion.Styles

    ''' <summary>Base of the grid's style objects.</summary>
    Public MustInherit Class StyleInfoBase
        Protected Overridable Function GetDefaultStyle() As StyleInfoBase
            Return Nothing
        End Function
    End Class

End Namespace
