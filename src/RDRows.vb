''' <summary>
''' Holds RDRow items and reports column counts across them, and clears the content of every row in
''' the collection.
''' </summary>
Public Class RDRows
    Inherits RDbElements

#Region "Properties"

    Public ReadOnly Property ColumnsCount() As Integer
        Get
            If Count = 0 Then
                Return 0
            Else
                ' Only the row returned by Me(1) is measured, so rows with other cell counts are
                ' not reflected here; MaximumColumnsCount scans every row.
                Return cRDRow(Me(1)).getCells.Count
            End If
        End Get
    End Property

    Public ReadOnly Property MaximumColumnsCount() As Integer
        Get
            ' Starting at 0 makes an empty collection return 0; rows with 3, 5 and 4 cells give 5.
            Dim iColumnsCount As Integer = 0
            Dim i As Integer

            For Each lRow As RDRow In Values
                i = lRow.getCells.Count
                If i > iColumnsCount Then iColumnsCount = i
            Next

            Return iColumnsCount
        End Get
    End Property

#End Region

#Region "Methods"

    Public Sub DeleteContent()
        For Each lRow As RDRow In Values
            lRow.DeleteContent()
        Next
    End Sub

#End Region

End Class
