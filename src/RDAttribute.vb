' Holds one report attribute's settings (position, visibility, caption text, technical name and
' its presentation lists) and converts them to and from XML. The XmlNode constructor reads the
' scalar children and then chooses a presentation format from the shared Version value.
' GetSerializedNode writes the same data back through SerializeXMLDocument, switching on Version
' in the same way, so both values must be set before either path runs. Before version 24,
' presentations are stored as one byte code; the two private converter functions map between that
' code and an ordered presentation collection.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.ReportDesigner.RDReportCommon

Public Class RDAttribute
#Region "Private members"
    ''' <summary>
    ''' Active presentations in display order. The choice list below stays empty unless a version
    ''' 26+ node or the setter fills it, and an empty choice list is left out when serializing.
    ''' </summary>
    Private pPresentations As New Microsoft.VisualBasic.Collection
    Private pPresentationsChoice As New Microsoft.VisualBasic.Collection
    Private pVisible As Boolean
    Private pPosit As Integer
    Dim pAttributeName As String
    Dim pText As String
#End Region
#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(ByVal iSerializedNode As XmlNode)
        ' Each of Position, Visible, Text and TechName must exist: a missing child makes
        ' SelectSingleNode return Nothing and InnerText throw. CBool accepts the "True"/"False"
        ' text that GetSerializedNode writes.
        pPosit = CInt(iSerializedNode.SelectSingleNode("Position").InnerText)
        pVisible = CBool(iSerializedNode.SelectSingleNode("Visible").InnerText)
        pText = iSerializedNode.SelectSingleNode("Text").InnerText
        pAttributeName = iSerializedNode.SelectSingleNode("TechName").InnerText

        ' Presentations are read last; if no branch assigns them, the empty collections from the
        ' field initializers remain.
        DeserializePresentationsByReportVersion(iSerializedNode)
    End Sub

    Private Sub DeserializePresentationsByReportVersion(ByVal iSerializedNode As XmlNode)
        ' In legacy nodes the Presentation element is optional; without it the attribute keeps no
        ' presentations.
        If Version < 24 Then
            If iSerializedNode.SelectSingleNode("Presentation") IsNot Nothing Then
                Log.Debug.Assert(Version < 24, "Version Inconsistency", "unexpected Attribute Presentation")
                ' CByte throws if the stored code does not fit in a byte.
                pPresentations = ConvertAttributeToPresentation(CByte(iSerializedNode.SelectSingleNode("Presentation").InnerText))
            End If
        Else
            If Version >= 24 And Version < 26 Then  'Support Versions 24-25
                Dim lXmnNdePresentations As XmlNode = iSerializedNode.SelectSingleNode("Presentations")
                pPresentations = DeserializePresentations_v24(lXmnNdePresentations)
            Else  'Version >= 26
                ' The choice list must be deserialized first because it is passed to
                ' ExtractActivePresentations as input.
                pPresentationsChoice = DeserializePresentationsChoice(iSerializedNode)
                pPresentations = ExtractActivePresentations(iSerializedNode, pPresentationsChoice, False)
            End If
        End If
    End Sub
#End Region
#Region "Properties"
    Public Property Visible() As Boolean
        Get
            Visible = pVisible
        End Get
        Set(ByVal value As Boolean)
            pVisible = value
        End Set
    End Property

    Public Property Presentations() As Microsoft.VisualBasic.Collection
        'RDPresentation
        Get
            ' Returns the stored collection itself, so callers that add or remove items change
            ' this attribute directly.
            Presentations = pPresentations
        End Get
        Set(ByVal value As Microsoft.VisualBasic.Collection)
            'RDPresentation
            pPresentations = value
        End Set
    End Property

    Public Property PresentationsChoice() As Microsoft.VisualBasic.Collection
        Get
            PresentationsChoice = pPresentationsChoice
        End Get
        Set(ByVal value As Microsoft.VisualBasic.Collection)
            pPresentationsChoice = value
        End Set
    End Property

    Public Property Position() As Integer
        Get
            Position = pPosit
        End Get
        Set(ByVal value As Integer)
            pPosit = value
        End Set
    End Property

    Public Property AttributeName() As String
        Get
            AttributeName = pAttributeName
        End Get
        Set(ByVal value As String)
            pAttributeName = value
        End Set
    End Property

    Public Property Text() As String
        Get
            Text = pText
        End Get
        Set(ByVal value As String)
            pText = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new Attribute element on each read, so changes to the properties show up in the
    ''' next call. The constructor finds children by name, so their order here does not matter when
    ''' reading back.
    ''' </summary>
    Public ReadOnly Property GetSerializedNode() As XmlElement
        Get
            Dim lChldElmnt As XmlElement
            Dim lPresentations As XmlElement
            Dim lPresentationsChoice As XmlElement
            Dim lPresenation As XmlElement
            Dim lElmnt As XmlElement
            lElmnt = SerializeXMLDocument.CreateElement("Attribute")

            If Version < 24 Then
                lChldElmnt = SerializeXMLDocument.CreateElement("Presentation")
                lElmnt.AppendChild(lChldElmnt)
                ' The byte code is written as decimal text, for example a single TEXT presentation
                ' becomes "1".
                lChldElmnt.InnerText = CStr(ConvertToAttributeKeyTextPresentation(pPresentations))
            Else 'Version >= 24
                lPresentations = SerializeXMLDocument.CreateElement("Presentations")
                lElmnt.AppendChild(lPresentations)

                ' PresentationsChoice is nested inside Presentations. Each choice is serialized in
                ' full by RDPresentation, while active presentations below are stored only by
                ' Name.
                If pPresentationsChoice.Count > 0 Then
                    lPresentationsChoice = SerializeXMLDocument.CreateElement("PresentationsChoice")
                    lPresentations.AppendChild(lPresentationsChoice)

                    For Each lPresRD As RDPresentation In pPresentationsChoice
                        lPresentationsChoice.AppendChild(lPresRD.GetSerializedNode)
                    Next
                End If
                For Each lPresRD As RDPresentation In pPresentations
                    lPresenation = SerializeXMLDocument.CreateElement("Presentation")
                    lPresenation.InnerText = lPresRD.Name
                    lPresentations.AppendChild(lPresenation)
                Next
            End If

            lChldElmnt = SerializeXMLDocument.CreateElement("Visible")
            lChldElmnt.InnerText = pVisible.ToString()
            lElmnt.AppendChild(lChldElmnt)

            lChldElmnt = SerializeXMLDocument.CreateElement("Position")
            lChldElmnt.InnerText = pPosit.ToString()
            lElmnt.AppendChild(lChldElmnt)

            lChldElmnt = SerializeXMLDocument.CreateElement("TechName")
            lChldElmnt.InnerText = pAttributeName
            lElmnt.AppendChild(lChldElmnt)

            lChldElmnt = SerializeXMLDocument.CreateElement("Text")
            lChldElmnt.InnerText = pText
            lElmnt.AppendChild(lChldElmnt)

            Return lElmnt
        End Get
    End Property

    ''' <summary>
    ''' Encodes the ordered presentation list as the legacy byte: empty gives 6; a single TEXT,
    ''' DISPLAY_KEY, LONG_TEXT or MIDDLE_TEXT gives 1, 2, 4 or 5; DISPLAY_KEY then TEXT gives 0;
    ''' TEXT first in a pair gives 3. Other shapes are logged through StopHere and the function
    ''' falls back to 1.
    ''' </summary>
    Private Function ConvertToAttributeKeyTextPresentation(ByVal iPres As Collection) As Byte
        'RDPresentation
        ConvertToAttributeKeyTextPresentation = 1 'Default to TEXT
        ' Collection is 1-based, so the first item is iPres(1).
        If iPres.Count = 0 Then
            ConvertToAttributeKeyTextPresentation = 6
        ElseIf iPres.Count = 1 Then
            'RDPresentation
            Select Case cRDPresentation(iPres(1)).Type
                Case RDPresentation.ePresentation.TEXT
                    ConvertToAttributeKeyTextPresentation = 1
                Case RDPresentation.ePresentation.DISPLAY_KEY
                    ConvertToAttributeKeyTextPresentation = 2
                Case RDPresentation.ePresentation.LONG_TEXT
                    ConvertToAttributeKeyTextPresentation = 4
                Case RDPresentation.ePresentation.MIDDLE_TEXT
                    ConvertToAttributeKeyTextPresentation = 5
                Case Else
                    Log.Debug.StopHere("Inconsistent Value: Attribute Presentation conversion")
            End Select
        ElseIf iPres.Count = 2 Then
            'RDPresentation
            Dim lFirstPres As RDPresentation = cRDPresentation(iPres(1))
            Dim lSndPres As RDPresentation = cRDPresentation(iPres(2))
            Select Case lFirstPres.Type
                Case RDPresentation.ePresentation.DISPLAY_KEY
                    If lSndPres.Type <> RDPresentation.ePresentation.TEXT Then
                        Log.Debug.StopHere("Inconsistent Value: Attribute Presentation conversion")
                    End If
                    ' 0 is returned even after the mismatch is logged. Decoding 0 rebuilds
                    ' DISPLAY_KEY then TEXT, so this order survives a round trip.
                    ConvertToAttributeKeyTextPresentation = 0
                Case RDPresentation.ePresentation.TEXT
                    If lSndPres.Type <> 0 Then
                        Log.Debug.StopHere("Inconsistent Value: Attribute Presentation conversion")
                    End If
                    ' For example, [TEXT, DISPLAY_KEY] encodes to 3, and
                    ' ConvertAttributeToPresentation(3) rebuilds that same order.
                    ConvertToAttributeKeyTextPresentation = 3
                Case Else
                    Log.Debug.StopHere("Inconsistent Value: Attribute Presentation conversion")
            End Select
        Else
            Log.Debug.StopHere("Inconsistent Value: Attribute Presentation conversion")
        End If
    End Function

    ''' <summary>
    ''' Reverses the byte encoding by creating new RDPresentation objects in the order the code
    ''' implies. Unknown codes are logged and produce an empty collection.
    ''' </summary>
    Private Function ConvertAttributeToPresentation(ByVal iPres As Byte) As Collection
        Dim lLastUsedPrsentatons As New Collection
        Select Case iPres
            Case 0
                lLastUsedPrsentatons.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))
                lLastUsedPrsentatons.Add(New RDPresentation(RDPresentation.ePresentation.TEXT))
            Case 1
                lLastUsedPrsentatons.Add(New RDPresentation(RDPresentation.ePresentation.TEXT))
            Case 2
                lLastUsedPrsentatons.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))
            Case 3
                lLastUsedPrsentatons.Add(New RDPresentation(RDPresentation.ePresentation.TEXT))
                lLastUsedPrsentatons.Add(New RDPresentation(RDPresentation.ePresentation.DISPLAY_KEY))
            Case 4
                lLastUsedPrsentatons.Add(New RDPresentation(RDPresentation.ePresentation.LONG_TEXT))
            Case 5
                lLastUsedPrsentatons.Add(New RDPresentation(RDPresentation.ePresentation.MIDDLE_TEXT))
            ' Code 6 means no presentations, which matches the encoder's empty-list case.
            Case 6
            Case Else
                Log.Debug.StopHere("Inconsistent Value: Attribute Presentation conversion")
        End Select
        Return lLastUsedPrsentatons
    End Function
#End Region
End Class
