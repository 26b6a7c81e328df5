' Turns a three-by-three grid of buttons into an alignment picker. Each button's Click handler
' stores one ContentAlignment value in a private field and then raises AlignmentChanged, passing
' the control itself. Listeners read the choice back through Alignment, or get its horizontal and
' vertical parts from HorizontalAlignment and VerticalAlignment, which map the nine combined
' values onto the RDCellStyle enumerations. The field is the only state, and only the click
' handlers write it.
Option Strict On
Option Explicit On
Imports System.Windows.Forms

Imports dramevel.bi.et.common.appl

Partial Public Class RDAlignmentCtl
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Holds zero until the first click, and zero matches none of the nine ContentAlignment members
    ''' tested below.
    ''' </summary>
    Private pSelectedAlignment As ContentAlignment    'the currently selected alignment

    ''' <summary>
    ''' Passes the control rather than a value, so each handler reads whichever form of the
    ''' alignment it needs from the properties.
    ''' </summary>
    Public Event AlignmentChanged(ByVal eAlignment As RDAlignmentCtl)

    Private Sub BtnTopLeft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnTopLeft.Click
        ' The field is set before the event is raised, so any handler that reads the properties
        ' already sees the new choice.
        pSelectedAlignment = ContentAlignment.TopLeft
        RaiseEvent AlignmentChanged(Me)
    End Sub

    Private Sub BtnTopCenter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnTopCenter.Click
        pSelectedAlignment = ContentAlignment.TopCenter
        RaiseEvent AlignmentChanged(Me)
    End Sub

    Private Sub BtnTopRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnTopRight.Click
        pSelectedAlignment = ContentAlignment.TopRight
        RaiseEvent AlignmentChanged(Me)
    End Sub

    Private Sub BtnCenterLeft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCenterLeft.Click
        ' The middle row uses the Middle members of ContentAlignment even though the buttons are
        ' named Center.
        pSelectedAlignment = ContentAlignment.MiddleLeft
        RaiseEvent AlignmentChanged(Me)
    End Sub

    Private Sub BtnCenterCenter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCenterCenter.Click
        pSelectedAlignment = ContentAlignment.MiddleCenter
        RaiseEvent AlignmentChanged(Me)
    End Sub

    Private Sub BtnCenterRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCenterRight.Click
        pSelectedAlignment = ContentAlignment.MiddleRight
        RaiseEvent AlignmentChanged(Me)
    End Sub

    Private Sub BtnBottomLeft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnBottomLeft.Click
        pSelectedAlignment = ContentAlignment.BottomLeft
        RaiseEvent AlignmentChanged(Me)
    End Sub

    Private Sub BtnBottomCenter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnBottomCenter.Click
        pSelectedAlignment = ContentAlignment.BottomCenter
        RaiseEvent AlignmentChanged(Me)
    End Sub

    Private Sub BtnBottomRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnBottomRight.Click
        pSelectedAlignment = ContentAlignment.BottomRight
        RaiseEvent AlignmentChanged(Me)
    End Sub

    Public ReadOnly Property HorizontalAlignment() As RDCellStyle.eHAlignVal
        Get
            ' Picks out the grid column only: MiddleRight, for example, falls in the third case
            ' and gives Right, whatever its row.
            Select Case pSelectedAlignment
                Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                    Return RDCellStyle.eHAlignVal.Left
                Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                    Return RDCellStyle.eHAlignVal.Center
                Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                    Return RDCellStyle.eHAlignVal.Right
                Case Else
                    ' Reached while the field still holds zero, before any button has been
                    ' clicked; no Return runs on this path.
                    Log.Debug.Fail("Case Else", "")
            End Select
        End Get
    End Property

    Public ReadOnly Property VerticalAlignment() As RDCellStyle.eVAlignVal
        Get
            ' Picks out the grid row only: BottomLeft, for example, gives Bottom, whatever its
            ' column.
            Select Case pSelectedAlignment
                Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                    Return RDCellStyle.eVAlignVal.Bottom
                Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                    Return RDCellStyle.eVAlignVal.Middle
                Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight
                    Return RDCellStyle.eVAlignVal.Top
                Case Else
                    Log.Debug.Fail("Case Else", "")
            End Select
        End Get
    End Property

    Public ReadOnly Property Alignment() As ContentAlignment
        Get
            ' Returns the combined value unchanged, which is zero before any click.
            Return pSelectedAlignment
        End Get
    End Property
End Class
