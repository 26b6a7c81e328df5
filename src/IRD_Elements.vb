' Declares an ICollection of IRD_Element items that can be added singly or from another
' collection, inserted by position, and appended under a parent XML node.
Imports Syncfusion.Windows.Forms.Tools

Public Interface IRD_Elements
    Inherits System.Collections.ICollection

    Event Item_added(ByVal iItem As IRD_Element)

    Overloads Sub Add(ByVal iElement As IRD_Element)
    Overloads Sub Add(ByVal iElements As IRD_Elements)
    Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As System.Xml.XmlElement)
    Sub InsertAt(ByVal iElement As IRD_Element, ByVal iPosition As Integer)
    Function Item(ByVal iCount As Integer) As IRD_Element
    Sub Remove(ByVal iKey As Object)
    Sub Clear()
    ''' <summary>
    ''' Its Object result has the same type as the key that Remove accepts.
    ''' </summary>
    Function GetKeyByGuid(ByVal iGuid As String) As Object
End Interface
