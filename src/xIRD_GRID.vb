''' <summary>
''' Holds shared grid state. RDGridGlobals carries a drag-copy flag and two shared events.
''' RDGridRepository maps element Guids to grid coordinates and finds elements by position,
''' resolving Guids back to objects through RDReportCommon.Elements.
''' </summary>
Public Class RDGridGlobals
    Public Shared DragModeCopy As Boolean

    Public Shared Event ComponentClicked(ByVal iElement As IRD_Element)
    Public Shared Event ElementChanged(ByVal RedrawNecessary As RDCommon.RedrawMode, ByVal iElement As IRD_Element)

    ''' <summary>
    ''' Shared events can only be raised inside their class, so these methods are how other code
    ''' fires them.
    ''' </summary>
    Public Shared Sub RaiseEventComponentClicked(ByVal iElement As IRD_Element)
        RaiseEvent ComponentClicked(iElement)
    End Sub
    Public Shared Sub OnElementChanged(ByVal redrawNeccessary As RDCommon.RedrawMode, ByVal iElement As IRD_Element)
        RaiseEvent ElementChanged(redrawNeccessary, iElement)
    End Sub
End Class
Public Class RDGridRepository
    ''' <summary>
    ''' Keyed by element Guid, holding GridCordinates, and shared by all callers until Clear.
    ''' </summary>
    Private Shared pCoords As New Hashtable

    Public Shared Sub addItem(ByVal iElement As IRD_Element, ByVal iCoordinates As RDCommon.GridCordinates)
        ' Hashtable.Add throws if the element's Guid is already registered.
        pCoords.Add(iElement.Guid, iCoordinates)
    End Sub
    Public Shared Function ReadCoordinates(ByVal iElement As IRD_Element) As RDCommon.GridCordinates
        Dim lCoordinates As Object = pCoords.Item(iElement.Guid)
        If lCoordinates Is Nothing Then
            Return Nothing
        End If
        Return CType(lCoordinates, RDCommon.GridCordinates)
    End Function
    Public Shared Sub DeleteItem(ByVal iElement As IRD_Element)
        pCoords.Remove(iElement.Guid)
    End Sub
    Public Shared Function GetRDbElement(ByVal iTop As Integer, ByVal iLeft As Integer, ByVal iBottom As Integer, ByVal iRight As Integer) As Hashtable
        Dim lReturn As New Hashtable
        Try
            Dim lObj As IRD_Element
            Dim lCoords As RDCommon.GridCordinates
            For Each lKey As String In pCoords.Keys
                lCoords = pCoords.Item(lKey)
                ' Matches elements whose stored box contains the query box. A stored box of Top 0,
                ' Bottom 10, Left 0, Right 10 matches a query of Top 2, Left 3, Bottom 5, Right 6,
                ' but not one with Bottom 12.
                If iTop >= lCoords.Top And iBottom <= lCoords.Bottom And iLeft >= lCoords.Left And iRight <= lCoords.Right Then
                    lObj = RDReportCommon.Elements.Item(lKey)
                    If Not lObj Is Nothing Then
                        lReturn.Add(lObj.Guid, lObj)
                    End If
                End If
            Next
        Catch ex As Exception
            ' The error is logged, and the matches gathered so far are still returned.
            dramevel.bi.et.common.appl.Log.Trace.Exception(ex, Nothing)
        End Try
        Return lReturn
    End Function
    Public Shared Sub Clear()
        pCoords.Clear()
    End Sub
End Class
