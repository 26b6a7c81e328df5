''' <summary>
''' Holds RDRowpattern items and writes them to XML inside a single rowpatternrules element. It also
''' passes merge-information updates on to each pattern in turn.
''' </summary>
Public Class RDRowpatterns
    Inherits RDbElements

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub Append_XML(ByVal iVersion As RDReportCommon.RIVersion, ByVal iParentNode As Xml.XmlElement)
        Dim lXMLRowpatternRules As Xml.XmlElement = RIXMLDocument.CreateElement("rowpatternrules")

        For Each lRowpattern As RDRowpattern In Values
            ' Patterns with no rows are skipped, so they add nothing to the XML.
            If lRowpattern.GetRows.Count > 0 Then
                lRowpattern.Append_XML(iVersion, lXMLRowpatternRules)
            End If
        Next

        ' The wrapper is attached only if at least one pattern wrote a child, so a set of empty
        ' patterns leaves the parent node unchanged.
        If lXMLRowpatternRules.HasChildNodes Then
            iParentNode.AppendChild(lXMLRowpatternRules)
        End If
    End Sub

    Public Sub UpdateMergeInformation()
        For Each lRowpattern As RDRowpattern In Values
            lRowpattern.UpdateMergeInformation()
        Next
    End Sub

End Class
