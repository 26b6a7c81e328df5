''' <summary>
''' Collection of elements on ROW level.
''' </summary>
''' <remarks></remarks>
Public Class RDColumns
    Inherits RDbElements


    ''' <summary>
    ''' Returns the smallest cell count over the rows in Values; with no rows it returns the
    ''' starting value 999999999 unchanged.
    ''' </summary>
    Public ReadOnly Property MinimumRowsCount() As Integer
        Get
            Dim lMin As Integer = 999999999
            Dim lCurrentCount As Integer
            For Each Row As RDRow In Me.Values
                lCurrentCount = Row.getCells.Count
                If lCurrentCount < lMin Then lMin = lCurrentCount
            Next Row
            Return lMin
        End Get
    End Property

End Class
