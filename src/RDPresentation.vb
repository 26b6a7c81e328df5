' Describes how a dimension's values are shown: by key, by text or in a custom way, with IsKey,
' IsText and IsDisplay flags and a label. For any type other than CUSTOM,
' CreateStandardPresentation derives the name, label and flags from the enum value alone. CUSTOM
' takes all of them from the caller. GetSerializedNode stores every field as text and Deserialize
' restores them as stored, so custom presentations survive a save and reload.
Imports COMMON = dramevel.bi.et.common.appl
''' <summary>
'''  new central data structure to define a presentation 
''' </summary>
Public Class RDPresentation

    Private pName As String
    Private pText As String
    ''' <summary>
    ''' Starts as TEXT with all flags False; CreateStandardPresentation only sets the flags that
    ''' apply.
    ''' </summary>
    Private pType As ePresentation = ePresentation.TEXT
    Private pIsKey As Boolean = False
    Private pIsText As Boolean = False
    Private pIsDisplay As Boolean = False

    Public ReadOnly Property Name() As String
        Get
            Return pName
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return pText
        End Get
    End Property

    Public ReadOnly Property Type() As ePresentation
        Get
            Return pType
        End Get
    End Property

    Public ReadOnly Property IsKey() As Boolean
        Get
            Return pIsKey
        End Get
    End Property
    Public ReadOnly Property IsText() As Boolean
        Get
            Return pIsText
        End Get
    End Property
    Public ReadOnly Property IsDisplay() As Boolean
        Get
            Return pIsDisplay
        End Get
    End Property

    ''' <summary>
    ''' use existing presentation by name
    ''' </summary>
    Public Sub New(ByVal iType As ePresentation)
        ' Given CUSTOM, only the type and name are set and the text stays Nothing.
        Me.CreateStandardPresentation(iType)
    End Sub

    ''' <summary>
    ''' to create a presentation create the parent dimension first and ask them for the appropriate presentation
    ''' </summary>
    Public Sub New(ByVal iName As String, ByVal iText As String, ByVal iType As ePresentation, _
Optional ByVal iIsKey As Boolean = False, Optional ByVal iIsText As Boolean = False, Optional ByVal iIsDisplay As Boolean = False)

        ' For every type but CUSTOM, the name, text and flag arguments are ignored.
        Select Case iType
            Case ePresentation.CUSTOM
                pType = ePresentation.CUSTOM
                Me.pName = iName
                Me.pText = iText
                Me.pIsKey = iIsKey
                Me.pIsText = iIsText
                Me.pIsDisplay = iIsDisplay
            Case Else
                Me.CreateStandardPresentation(iType)
        End Select
    End Sub

    ''' <summary>
    ''' The name is the enum member's name, so SHORT_TEXT gives "SHORT_TEXT". Each displayed
    ''' standard type sets IsDisplay and exactly one of IsKey or IsText. INTERNAL sets IsKey with
    ''' IsDisplay False.
    ''' </summary>
    Private Sub CreateStandardPresentation(ByVal iType As ePresentation)
        pType = iType
        pName = iType.ToString
        Select Case pType
            Case ePresentation.DISPLAY_KEY
                pIsDisplay = True
                pIsKey = True
                ' The label comes from RDCommon.GetTextFromBW, called with a text number and an
                ' English text.
                pText = RDCommon.GetTextFromBW("477", "Key", "", "", "", "")
            Case ePresentation.DISPLAY_KEY_MIXED_COMPOUNDMENT
                pIsDisplay = True
                pIsKey = True
                pText = RDCommon.GetTextFromBW("478", "Partially Compounded Key", "", "", "", "")
            Case ePresentation.DISPLAY_KEY_NOT_COMPOUND
                pIsDisplay = True
                pIsKey = True
                pText = RDCommon.GetTextFromBW("479", "Not Compounded Key", "", "", "", "")
            Case ePresentation.TEXT
                pIsDisplay = True
                pIsText = True
                pText = RDCommon.GetTextFromBW("030", "Standard", "", "", "", "")
            Case ePresentation.SHORT_TEXT
                pIsDisplay = True
                pIsText = True
                pText = RDCommon.GetTextFromBW("474", "Short Text", "", "", "", "")
            Case ePresentation.MIDDLE_TEXT
                pIsDisplay = True
                pIsText = True
                pText = RDCommon.GetTextFromBW("475", "Middle Text", "", "", "", "")
            Case ePresentation.LONG_TEXT
                pIsDisplay = True
                pIsText = True
                pText = RDCommon.GetTextFromBW("476", "Long Text", "", "", "", "")
            Case ePresentation.INTERNAL
                pIsDisplay = False
                pIsKey = True
                ' A fixed literal, not fetched through GetTextFromBW.
                pText = "internal, non-display presentation like KEY"
            Case ePresentation.CUSTOM
                COMMON.appl.Log.Debug.StopHere("do not use this constructor for custom presentation")
            Case Else
                COMMON.appl.Log.Debug.StopHere("unhandled presentation")
        End Select
    End Sub

    ''' <summary>
    ''' Writes six child elements. The type is written by enum name, which Deserialize parses back.
    ''' </summary>
    Public Function GetSerializedNode() As Xml.XmlElement
        Dim iRetval As Xml.XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Presentation")
        Dim iXMLElement As Xml.XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Name")
        iXMLElement.InnerText = pName.ToString
        iRetval.AppendChild(iXMLElement)
        iXMLElement = RDReportCommon.SerializeXMLDocument.CreateElement("Text")
        iXMLElement.InnerText = pText.ToString
        iRetval.AppendChild(iXMLElement)
        iXMLElement = RDReportCommon.SerializeXMLDocument.CreateElement("Type")
        iXMLElement.InnerText = pType.ToString
        iRetval.AppendChild(iXMLElement)
        iXMLElement = RDReportCommon.SerializeXMLDocument.CreateElement("IsDisplay")
        iXMLElement.InnerText = pIsDisplay.ToString
        iRetval.AppendChild(iXMLElement)
        iXMLElement = RDReportCommon.SerializeXMLDocument.CreateElement("IsKey")
        iXMLElement.InnerText = pIsKey.ToString
        iRetval.AppendChild(iXMLElement)
        iXMLElement = RDReportCommon.SerializeXMLDocument.CreateElement("IsText")
        iXMLElement.InnerText = pIsText.ToString
        iRetval.AppendChild(iXMLElement)
        Return iRetval
    End Function

    Public Sub Deserialize(ByVal iNode As Xml.XmlNode)
        Dim iString As String = iNode.SelectSingleNode("Type").InnerText
        ' IsDefined on a string is an exact, case-sensitive name match, so "short_text" is
        ' rejected. On an unknown name the failure is logged and pType keeps its current value.
        If [Enum].IsDefined(GetType(ePresentation), iString) Then
            pType = [Enum].Parse(GetType(ePresentation), iString)
        Else
            COMMON.appl.Log.Debug.Fail("undefined Presentation Type: " & iString, "")
        End If
        ' Name, text and flags are taken as stored, not derived from the type again.
        pName = iNode.SelectSingleNode("Name").InnerText
        pText = iNode.SelectSingleNode("Text").InnerText
        ' "True" or "False" is converted implicitly to Boolean; any other text throws.
        pIsDisplay = iNode.SelectSingleNode("IsDisplay").InnerText
        pIsKey = iNode.SelectSingleNode("IsKey").InnerText
        pIsText = iNode.SelectSingleNode("IsText").InnerText
    End Sub


    ''' <summary>
    ''' Saved XML holds these names, not their numbers, so reordering the members keeps old files
    ''' readable, but renaming a member does not.
    ''' </summary>
    Enum ePresentation
        DISPLAY_KEY
        DISPLAY_KEY_MIXED_COMPOUNDMENT
        DISPLAY_KEY_NOT_COMPOUND
        TEXT
        SHORT_TEXT
        MIDDLE_TEXT
        LONG_TEXT
        CUSTOM
        INTERNAL
    End Enum

    ''' <summary>
    ''' Returns the label, so lists that display presentation objects show their text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return pText
    End Function

End Class
