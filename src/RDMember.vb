' Describes one member of a dimension: its position, display text and technical value. Four
' constructors fill these three fields from an analyzer BExMember, a serialized XML node, plain
' text and value, or a backend RRX_MEM row. GetSerializedNode writes Position, Text and TechName,
' which the XML constructor reads back, so the two form a round trip.
Imports COMMON = dramevel.bi.et.common
Imports DIMENSION = dramevel.bi.et.analyzer.api
Imports RZX0 = dramevel.bi.et.Communication.RZX0
Imports System.Xml

Public Class RDMember

#Region " Declarations"

    Private pDimension As RDDimension
    Private pPosit As Integer
    Private pText As String
    Private pChavl As String

#End Region

#Region " --- 2b --- Constructors"

    Public Sub New(ByVal iDimension As RDDimension, ByVal iMember As DIMENSION.BExMember)
        pDimension = iDimension
        pPosit = iMember.Position
        pText = iMember.Text
        pChavl = iMember.Member
    End Sub

    Public Sub New(ByVal iDimension As RDDimension, ByVal iSerializedNode As XmlNode)
        ' Only this constructor accepts a missing dimension, leaving Dimension as Nothing.
        If iDimension IsNot Nothing Then Me.pDimension = iDimension
        ' Converts the text implicitly to Integer; a non-numeric value throws, as does a missing
        ' element.
        pPosit = iSerializedNode.SelectSingleNode("Position").InnerText
        pText = iSerializedNode.SelectSingleNode("Text").InnerText
        pChavl = iSerializedNode.SelectSingleNode("TechName").InnerText
    End Sub

    Public Sub New(ByVal iDimension As RDDimension, ByVal iText As String, ByVal iChavl As String)
        pDimension = iDimension
        pText = iText
        pChavl = iChavl
        ' Assumes the member will be appended next, so three existing members give position 4. Two
        ' members built before either is added get the same position. Needs a non-Nothing
        ' dimension.
        pPosit = pDimension.Members.Count + 1
    End Sub

    Public Sub New(ByVal iDimension As RDDimension, ByVal iMem As RZX0.RRX_MEM)
        pDimension = iDimension
        pPosit = iMem.POSIT
        pText = iMem.CHAVLTXT
        pChavl = iMem.CHAVL
    End Sub

#End Region

#Region " --- 2a --- Properties"

    Public ReadOnly Property Dimension() As RDDimension
        Get
            Return pDimension
        End Get
    End Property

    Public ReadOnly Property Position() As Integer
        Get
            Return pPosit
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return pText
        End Get
    End Property

    Public ReadOnly Property Member() As String
        Get
            Return pChavl
        End Get
    End Property


    ''' <summary>
    ''' iContext only prefixes the outer element name, so "Selected" gives SelectedMember. The child
    ''' names are fixed, so the XML constructor can read any prefixed form.
    ''' </summary>
    Public ReadOnly Property GetSerializedNode(Optional ByVal iContext As String = "") As XmlElement
        Get
            Dim iXMLMember As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement(iContext & "Member")
            Dim iXMLElement As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Position")
            iXMLElement.InnerText = pPosit.ToString
            iXMLMember.AppendChild(iXMLElement)
            iXMLElement = RDReportCommon.SerializeXMLDocument.CreateElement("Text")
            iXMLElement.InnerText = Me.pText
            iXMLMember.AppendChild(iXMLElement)
            iXMLElement = RDReportCommon.SerializeXMLDocument.CreateElement("TechName")
            iXMLElement.InnerText = Me.pChavl
            iXMLMember.AppendChild(iXMLElement)
            Return iXMLMember
        End Get
    End Property

#End Region

End Class
