' Stands in for the maker's theme services (dramevel.bi.et.common BExThemes, BExTheme,
' BExSemanticStyle): the portal themes with their semantic cell and text styles, loaded from the
' backend store or from / to the file <dir>BExThemes.xml, which has the same format:
' <BExThemes default="NAME"><Theme name="NAME"><Style name="Header" backColor="#RRGGBB" hAlign="Left"
' vAlign="Middle" fontName="Arial" fontSize="10" bold="true" italic="false" foreColor="#RRGGBB"/>...
Imports System.IO
Imports System.Xml
Imports dramevel.bi.et.Communication

Namespace dramevel.bi.et.common

    Public Class BExColor
        Public Property SystemColor As Color = Color.Empty
    End Class

    Public Class BExFont
        ''' <summary>Nothing when the theme names no font.</summary>
        Public Property FontName As String
        Public Property Size As Single
        Public Property Bold As Boolean
        Public Property Italic As Boolean
        Public Property ForeColor As New BExColor
    End Class

    Public Class BExSemanticStyle
        Public Enum BExHorizontalAlignment
            Left
            Center
            Right
        End Enum

        Public Enum BExVerticalAlignment
            Top
            Middle
            Bottom
        End Enum

        Public Property BackColor As New BExColor
        Public Property Font As New BExFont
        Public Property HorizontalAlignment As BExHorizontalAlignment
        Public Property VerticalAlignment As BExVerticalAlignment
    End Class

    Public Class BExTheme
        Public Enum BExStyle
            Header
            Detail
            Footer
            ReportHeader1Cell
            ReportDetailCell
            WebTemplateCell
            sbxHeaderRow
            sbxFooterRow
            Input
        End Enum

        Private ReadOnly mStyles As New Dictionary(Of BExStyle, BExSemanticStyle)

        Friend Sub New(ByVal iName As String)
            Name = iName
        End Sub

        Public ReadOnly Property Name As String

        ''' <summary>A style the theme does not define comes back empty (no font name).</summary>
        Public ReadOnly Property Styles(ByVal iStyle As BExStyle) As BExSemanticStyle
            Get
                Dim lStyle As BExSemanticStyle = Nothing
                Return If(mStyles.TryGetValue(iStyle, lStyle), lStyle, New BExSemanticStyle)
            End Get
        End Property

        Friend ReadOnly Property Defined As Dictionary(Of BExStyle, BExSemanticStyle)
            Get
                Return mStyles
            End Get
        End Property
    End Class

    Public NotInheritable Class BExThemes
        Private Shared pThemes As New List(Of BExTheme)

        ''' <summary>The theme names in file order; Nothing while none is loaded.</summary>
        Public Shared ReadOnly Property Themes As IEnumerable(Of String)
            Get
                If pThemes.Count = 0 Then Return Nothing
                Return pThemes.ConvertAll(Function(t) t.Name)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultTheme As String

        Public Shared Function Theme(ByVal iName As String) As BExTheme
            Return pThemes.Find(Function(t) t.Name = iName)
        End Function

        ''' <summary>Reads the backend's themes (BExThemes.xml in the store); nothing when not connected.</summary>
        Public Shared Sub LoadFromBackend()
            If CommunicationFactory.Connected Then LoadFromFile(CommunicationFactory.StoreFolder)
        End Sub

        Public Shared Function LoadFromFile(ByVal iDir As String) As Boolean
            Dim lFile As String = Path.Combine(NormPath(iDir), "BExThemes.xml")
            If Not File.Exists(lFile) Then Return False
            Dim lRoot As XmlElement = LoadXml(lFile, "BExThemes").DocumentElement
            Dim lThemes As New List(Of BExTheme)
            For Each lThemeNode As XmlElement In Children(lRoot, "Theme")
                Dim lTheme As New BExTheme(lThemeNode.GetAttribute("name"))
                For Each lNode As XmlElement In Children(lThemeNode, "Style")
                    Dim lStyle As New BExSemanticStyle
                    lStyle.BackColor.SystemColor = ToColor(lNode.GetAttribute("backColor"))
                    lStyle.HorizontalAlignment = CType([Enum].Parse(GetType(BExSemanticStyle.BExHorizontalAlignment), If(lNode.HasAttribute("hAlign"), lNode.GetAttribute("hAlign"), "Left")), BExSemanticStyle.BExHorizontalAlignment)
                    lStyle.VerticalAlignment = CType([Enum].Parse(GetType(BExSemanticStyle.BExVerticalAlignment), If(lNode.HasAttribute("vAlign"), lNode.GetAttribute("vAlign"), "Top")), BExSemanticStyle.BExVerticalAlignment)
                    With lStyle.Font
                        .FontName = If(lNode.HasAttribute("fontName"), lNode.GetAttribute("fontName"), Nothing)
                        .Size = If(lNode.HasAttribute("fontSize"), Single.Parse(lNode.GetAttribute("fontSize"), Globalization.CultureInfo.InvariantCulture), 0)
                        .Bold = lNode.GetAttribute("bold") = "true"
                        .Italic = lNode.GetAttribute("italic") = "true"
                        .ForeColor.SystemColor = ToColor(lNode.GetAttribute("foreColor"))
                    End With
                    lTheme.Defined(CType([Enum].Parse(GetType(BExTheme.BExStyle), lNode.GetAttribute("name")), BExTheme.BExStyle)) = lStyle
                Next
                lThemes.Add(lTheme)
            Next
            pThemes = lThemes
            _DefaultTheme = lRoot.GetAttribute("default")
            Return True
        End Function

        Public Shared Sub SaveToFile(ByVal iDir As String)
            Dim lDoc As New XmlDocument
            Dim lRoot As XmlElement = AddElement(lDoc, "BExThemes", "default", DefaultTheme)
            For Each lTheme As BExTheme In pThemes
                Dim lThemeNode As XmlElement = AddElement(lRoot, "Theme", "name", lTheme.Name)
                For Each lEntry As KeyValuePair(Of BExTheme.BExStyle, BExSemanticStyle) In lTheme.Defined
                    Dim lStyle As BExSemanticStyle = lEntry.Value
                    Dim lNode As XmlElement = AddElement(lThemeNode, "Style", "name", lEntry.Key.ToString, "backColor", ColorTranslator.ToHtml(lStyle.BackColor.SystemColor),
                        "hAlign", lStyle.HorizontalAlignment.ToString, "vAlign", lStyle.VerticalAlignment.ToString,
                        "fontSize", lStyle.Font.Size.ToString(Globalization.CultureInfo.InvariantCulture), "bold", lStyle.Font.Bold.ToString.ToLower,
                        "italic", lStyle.Font.Italic.ToString.ToLower, "foreColor", ColorTranslator.ToHtml(lStyle.Font.ForeColor.SystemColor))
                    If lStyle.Font.FontName IsNot Nothing Then lNode.SetAttribute("fontName", lStyle.Font.FontName)
                Next
            Next
            SaveXml(lDoc, Path.Combine(NormPath(iDir), "BExThemes.xml"))
        End Sub

        Private Shared Function ToColor(ByVal iValue As String) As Color
            Return If(iValue = "", Color.Empty, ColorTranslator.FromHtml(iValue))
        End Function
    End Class

End Namespace
