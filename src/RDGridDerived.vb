Option Strict Off
Option Explicit On

Partial Public Class RDGridDerived

    Public Event DerivedDragOver(ByRef drgevent As System.Windows.Forms.DragEventArgs)

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        BorderStyle = BorderStyle.FixedSingle

    End Sub

    ''' <summary>
    ''' Drag-over is raised as DerivedDragOver instead, and the base handler is not called.
    ''' </summary>
    Protected Overrides Sub OnDragOver(ByVal drgevent As DragEventArgs)
        RaiseEvent DerivedDragOver(drgevent)
    End Sub
    ''' <summary>
    ''' Double clicks never reach the base grid's mouse-down handling.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Clicks <> 2 Then
            MyBase.OnMouseDown(e)
        End If

    End Sub
End Class
