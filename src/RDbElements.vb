' Holds IRD_Element objects in a sorted list whose integer keys serve as positions counted from 1,
' kept contiguous by the add, insert and remove methods. Appends use Count + 1 as the key.
' InsertAt shifts later elements up by one, and removing by an integer key shifts later elements
' down. When an element moves, its stored position is updated along with its key.
Option Explicit On
Imports dramevel.bi.et.common.appl

Public MustInherit Class RDbElements
    Inherits SortedList
    Implements IRD_Elements

#Region "Events"
    Public Event Item_added As IRD_Elements.Item_addedEventHandler Implements IRD_Elements.Item_added
#End Region

#Region "Interface Implementation"
    ''' <summary>
    ''' This method adds an IRD_Element to the end of the collection
    ''' </summary>
    Public Overloads Sub Add(ByVal iElement As IRD_Element) Implements IRD_Elements.Add
        ' With keys 1 to 3 the new element gets key 4. If the keys are not contiguous from 1, this
        ' key can already exist, and SortedList.Add then throws.
        Add(Me.Count + 1, iElement)
    End Sub

    Public Overloads Sub Add(ByVal iElements As IRD_Elements) Implements IRD_Elements.Add
        Dim lCount As Integer
        Dim lcurrent As IRD_Element

        For lCount = 1 To iElements.Count
            lcurrent = iElements.Item(lCount)
            Add(Me.Count + 1, lcurrent)
        Next
    End Sub

    Public Overridable Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As System.Xml.XmlElement) Implements IRD_Elements.Append_XML
        ' Values enumerate in sorted key order, so the XML is written in position order.
        For Each lElement As IRD_Element In Me.Values
            Call lElement.Append_XML(lVersion, iParentNode)
        Next
    End Sub

    Function Item(ByVal iCount As Integer) As IRD_Element Implements IRD_Elements.Item
        Return CType(Me(iCount), IRD_Element)
    End Function

    Public Overridable Overloads Sub [InsertAt](ByVal iElement As IRD_Element, ByVal iPosition As Integer) Implements IRD_Elements.InsertAt

        Dim CurrentElement As IRD_Element
        ' Walks down from the last key so each element moves into a slot already freed. For keys 1
        ' to 3 and an insert at 2, key 3 becomes 4, then 2 becomes 3, then the new element takes
        ' 2.
        For Count As Integer = Me.Count To iPosition Step -1
            CurrentElement = CType(Me(Count), IRD_Element)
            If CurrentElement IsNot Nothing Then
                ' Removing by the stored position only works while that position equals the
                ' element's key.
                MyBase.Remove(CurrentElement.PositionInCollection)
                CurrentElement.SetPositionInCollection(CurrentElement.PositionInCollection + 1)
                Add(CurrentElement.PositionInCollection, CurrentElement)
            End If
        Next

        iElement.SetPositionInCollection(iPosition)
        Add(iElement.PositionInCollection, iElement)
    End Sub

    ''' <summary>
    ''' This method deletes an IRD_Element as well as reorganize of the current collection
    ''' </summary>
    Sub RemoveKey(ByVal iPosition As Integer)
        Try

            Dim lCurrent As IRD_Element
            Dim lCount As Integer
            Dim lNumberOfElements As Integer = Me.Count

            'First delete the element
            MyBase.Remove(iPosition)

            ' Walks upward so each target key is already free. After removing key 2 from keys 1 to
            ' 4, keys 3 and 4 become 2 and 3.
            For lCount = iPosition + 1 To lNumberOfElements
                lCurrent = CType(Me(lCount), IRD_Element)
                MyBase.Remove(lCount)
                lCurrent.SetPositionInCollection(lCount - 1)
                Add(lCount - 1, lCurrent)
            Next

        Catch ex As Exception
            ' Exceptions are logged and swallowed, so a failure leaves the keys renumbered only as
            ' far as the loop got.
            Call Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Overloads Sub Remove(ByVal iKey As Object) Implements IRD_Elements.Remove
        ' Only boxed Integer keys trigger renumbering. Any other key is removed without shifting.
        If TypeOf iKey Is Integer Then
            Call RemoveKey(CInt(iKey))
        Else
            MyBase.Remove(iKey)
        End If
    End Sub

    Overloads Sub Clear() Implements IRD_Elements.Clear
        MyBase.Clear()
    End Sub


    Public Function GetKeyByGuid(ByVal iGuid As String) As Object Implements IRD_Elements.GetKeyByGuid
        ' Scans the keys in sorted order and returns the first match, or Nothing if no element has
        ' that Guid.
        For Each Key As Object In Me.Keys
            Dim Element As IRD_Element = CType(MyBase.Item(Key), IRD_Element)
            If iGuid = Element.Guid Then
                Return Key
            End If
        Next
        Return Nothing
    End Function

#End Region
End Class
