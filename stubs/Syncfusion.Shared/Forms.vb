' Stand-in for the shared part of Syncfusion.Windows.Forms: visual style and popup enums, the
' cancelable mouse event arguments of the grid, the popup container of drop-down bar items, the
' tool tip control of trees, and the status-bar panel.
Imports System.ComponentModel

Namespace Syncfusion.Windows.Forms

    Public Enum VisualStyle
        [Default] = 0
        Office2003 = 1
    End Enum

    Public Enum PopupCloseType
        Done = 0
        Canceled = 1
        Deactivated = 2
    End Enum

    Public Class CancelMouseEventArgs
        Inherits CancelEventArgs
        Private mArgs As MouseEventArgs
        Public Sub New(ByVal iArgs As MouseEventArgs)
            mArgs = iArgs
        End Sub
        Public ReadOnly Property MouseEventArgs() As MouseEventArgs
            Get
                Return mArgs
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A panel that is shown as a drop-down below a point of the screen and closed with HidePopup.
    ''' </summary>
    Public Class PopupControlContainer
        Inherits UserControl
        Private mDropDown As ToolStripDropDown
        Public Event PopupClosed As EventHandler

        Public Sub ShowPopup(ByVal iScreenLocation As Point)
            HidePopup(PopupCloseType.Canceled)
            ' A container placed on a form by a designer leaves it, and its place, for the drop-down.
            If Parent IsNot Nothing Then Parent.Controls.Remove(Me)
            Location = Point.Empty
            Dim lHost As New ToolStripControlHost(Me)
            lHost.Margin = Padding.Empty
            lHost.Padding = Padding.Empty
            lHost.AutoSize = False
            lHost.Size = Me.Size
            mDropDown = New ToolStripDropDown()
            mDropDown.Padding = Padding.Empty
            mDropDown.Items.Add(lHost)
            AddHandler mDropDown.Closed, AddressOf DropDownClosed
            Me.Visible = True
            mDropDown.Show(iScreenLocation)
        End Sub

        Public ReadOnly Property IsShowing() As Boolean
            Get
                Return mDropDown IsNot Nothing AndAlso mDropDown.Visible
            End Get
        End Property

        Public Sub HidePopup(ByVal iCloseType As PopupCloseType)
            If mDropDown Is Nothing Then Exit Sub
            Dim lDropDown As ToolStripDropDown = mDropDown
            mDropDown = Nothing
            lDropDown.Close()
        End Sub

        Private Sub DropDownClosed(ByVal sender As Object, ByVal e As ToolStripDropDownClosedEventArgs)
            mDropDown = Nothing
            RaiseEvent PopupClosed(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>A tool tip window of a tree: a label-like control.</summary>
    Public Class ToolTipAdv
        Inherits Label
        Public Property BackgroundColor() As Syncfusion.Drawing.BrushInfo
        Public Property Border3DStyle() As Border3DStyle
        Public Property BorderSingle() As ButtonBorderStyle
        Public Property IgnoreKeys() As Boolean
        Public Property RestrictWidth() As Integer
        Public Sub New()
            Me.Visible = False
        End Sub
    End Class

End Namespace

Namespace Syncfusion.Windows.Forms.Tools

    ''' <summary>A panel of a status bar with a 3-D border.</summary>
    Public Class StatusBarAdvPanel
        Inherits Panel
        Public Property Border3DStyle() As Border3DStyle = Border3DStyle.Flat
        Public Property BorderColor() As Color = SystemColors.ControlDark
        Public Sub New()
            Me.Height = 20
        End Sub
    End Class

End Namespace

Namespace Syncfusion.Windows.Forms.Tools.Enums
    Friend Module EnumsNamespace
    End Module
End Namespace

Namespace Syncfusion.Grid.Windows.Base
    Friend Module BaseNamespace
    End Module
End Namespace
