''' <summary>
''' Collection of RDGroup items, which Add keys by consecutive one-based position.
''' </summary>
Public Class RDGroups
    Inherits RDbElements

    Public Overloads Sub Add(ByVal iGroup As RDGroup)
        Me.Add(Me.Count + 1, iGroup)
    End Sub

End Class
