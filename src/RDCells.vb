' Sums the widths of the leading cells whose top matches that of the item keyed 1.
Option Strict Off
Option Explicit On
Public Class RDCells
    Inherits RDbElements


    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property GetTotalWidth() As Integer
        Get
            Dim width As Integer
            Dim objCell As RDCell
            Dim top As Integer
            ' The reference top comes from the item keyed 1, not the first value enumerated.
            top = RDReportCommon.cRDCell(Me.Item(CObj(1))).GetCoordinates.Top
            For Each objCell In Me.Values
                If objCell.GetCoordinates.Top = top Then
                    width = width + objCell.Width
                Else
                    ' Summing stops at the first differing top, so later matching cells are
                    ' ignored.
                    GetTotalWidth = width
                    Exit Property
                End If
            Next objCell
            GetTotalWidth = width
        End Get
    End Property
End Class
