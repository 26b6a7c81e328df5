''' <summary>
''' Holds rdBlock items in the inherited Values collection and answers two queries over them: blocks
''' of a given type, returned in a new RDBlocks, and the widest block's width.
''' </summary>
Public Class RDBlocks
    Inherits RDbElements

    Default Overloads ReadOnly Property GetBlocks(ByVal iType As RDConstants.RDBlocktypes) As RDBlocks
        Get
            Dim retval As rdBlock
            Dim newcol As New RDBlocks
            ' Returns as soon as one match is added, so the result holds one block, or Nothing
            ' when none match.
            For Each retval In Values
                If retval.BlockType Is iType Then
                    newCol.Add(retval)
                    Return newCol
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property GetMaxReportWidth() As Integer
        Get
            ' Starts at zero, so an empty collection, or one with only negative widths, yields 0.
            Dim maxReportWidth As Integer
            Dim tempWidth As Integer
            For Each retval As rdBlock In Values
                tempWidth = retval.Width

                If tempWidth > maxReportWidth Then
                    maxReportWidth = tempWidth
                End If
            Next
            Return maxReportWidth
        End Get
    End Property

End Class
