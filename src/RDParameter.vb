''' <summary>query variable, attribute variable, general parameters </summary>
Public Class RDParameter

    ''' <summary>
    ''' Plain holder with public fields; nothing checks that Value matches Type.
    ''' </summary>
    Public Name As String
    Public Value As Object
    Public Type As System.Type

End Class
