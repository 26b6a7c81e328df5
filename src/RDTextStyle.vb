' Holds the text formatting of a report style (font family, size, italic, bold, text and
' background color, wrapping) and turns it into System.Drawing fonts, display strings, two XML
' serializations, a second "textstyle" XML form and a context menu. Each value setter marks its
' value as user-defined while the base class's UserChangesActive is true. The constructor, Clone,
' SwitchTheme and both Deserialize methods switch that off around their writes so their
' assignments don't count as user changes, and they switch it back on afterwards. A style may
' point through DefaultStyle to a prototype format held in RDReportCommon.RDFormats. The short XML
' notation and appendXML write only values that differ from that prototype, and reading the short
' notation fills missing values back from it. Serialize and Deserialize both choose their notation
' from RDReportCommon.Version, so writing and reading must run under the same version setting.
Option Explicit On 
Option Strict On
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl

Imports System.Drawing
Imports System.Xml
Imports Syncfusion.Windows.Forms.Tools.XPMenus

''' <summary>
''' Contains all data about a formated Text (Font, Fontsize, Bold, ...)
''' </summary>
Partial Public Class RDTextStyle
    Inherits RDbFormat

#Region "private variables, settings and initialize"


    ''' <summary>
    ''' Italic and Normal are 1 and 2 with no zero member, so an unassigned eFontStyle (0) matches
    ''' neither. Text and Description log a failure for it, and Font treats it as not italic.
    ''' </summary>
    Public Enum eFontStyle
        Italic = 1
        Normal = 2
    End Enum
    ''' <summary>
    ''' Same layout as eFontStyle: an unassigned value of 0 is neither Bold nor Normal, and Font
    ''' treats it as not bold.
    ''' </summary>
    Public Enum eFontWeight
        Bold = 1
        Normal = 2
    End Enum
    ''' <summary>
    ''' Size arguments of Font: Original is the style's own FontSize.
    ''' </summary>
    Public Enum eFontSizeEx As Short
        ''' <summary>
        ''' The value -1 is the sentinel that Font, CanGenerateFont and GenerateRestrictedFont use
        ''' as their iSize default.
        ''' </summary>
        Original = -1
    End Enum
    ''' <summary>
    ''' Kinds of text drawn with the style (see Item). LeftText is text laid out from the
    ''' leading edge, as in a grid cell.
    ''' </summary>
    Public Enum RDTextStyleType
        LeftText = 1
    End Enum


    Dim pFontFamily As String                       ' Family of a Font (Arial, ...)
    Dim pFontSize As Short                          ' Font Size
    Dim pFontStyle As eFontStyle                    ' Style of the Font (italic, normal)
    Dim pFontWeight As eFontWeight                  ' Weight (Bold, normal)
    Dim pTextColor As Color                         ' Textcolor
    Dim pBackgroundColor As Color                   ' Background Color
    Dim pWrapping As Boolean                        ' Wrapping Text?


    Dim mUserDefinedFontFamily As Boolean           ' Value defined by User (prevents overwrite by default style)
    Dim mUserDefinedFontSize As Boolean             ' Value defined by User (prevents overwrite by default style)
    Dim mUserDefinedFontStyle As Boolean            ' Value defined by User (prevents overwrite by default style)
    Dim mUserDefinedFontWeight As Boolean           ' Value defined by User (prevents overwrite by default style)
    Dim mUserDefinedTextColor As Boolean            ' Value defined by User (prevents overwrite by default style)
    Dim mUserDefinedBackgroundColor As Boolean      ' Value defined by User (prevents overwrite by default style)
    Dim mUserDefinedWrapping As Boolean             ' Value defined by User (prevents overwrite by default style)
    ''' <summary>
    ''' Stored and returned only through OwnerElementCreatedManually; no other member of this class
    ''' reads it.
    ''' </summary>
    Private mOwnerElementCreatedManually As Boolean = False
    ''' <summary>
    ''' iDefault, iContext and iName go straight to the base format. TextColor and BackgroundColor
    ''' are not set here, so they keep the default Color value, which reports IsEmpty; Description
    ''' and appendPropXml then skip them.
    ''' </summary>
    Public Sub New(Optional ByVal iDefault As Boolean = False, Optional ByVal iContext As eStyleContext = eStyleContext.Head, Optional ByVal iName As String = "")
        MyBase.New(iDefault, iContext, iName)
        ' Switched off so the default values below are stored without raising any UserDefined
        ' flag; a freshly built style therefore has every flag False.
        MyBase.UserChangesActive = False

        pFontFamily = RDReportCommon.Settings.DefaultFontFamily
        pFontStyle = RDReportCommon.Settings.DefaultFontStyle
        pFontWeight = RDReportCommon.Settings.DefaultFontWeight
        pFontSize = RDReportCommon.Settings.DefaultFontSize
        pWrapping = RDReportCommon.Settings.DefaultWordWrapping

        ' Must be restored, otherwise later setter calls would leave the UserDefined flags
        ' untouched.
        MyBase.UserChangesActive = True
    End Sub


#End Region

#Region "properties and methods for handling style data"

#Region " private variables, Properties and validation rules"

    ''' <summary>
    ''' Property Font with Validation
    ''' </summary>
    Public Property FontFamily() As String
        Get
            Return pFontFamily
        End Get
        Set(ByVal Value As String)
            pFontFamily = Value
            ' Each of the seven value setters follows this pattern: the value is always stored,
            ' and the matching UserDefined flag is raised only while UserChangesActive is true. A
            ' setter never lowers a flag; flags go down only when the UserDefined properties are
            ' assigned directly, as ClearUserChanges, Clone and DeserializeFullTags do.
            If UserChangesActive Then
                Me.UserDefinedFontFamily = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Property FontSize with validation
    ''' </summary>
    Public Property FontSize() As Short
        Get
            Return pFontSize
        End Get
        Set(ByVal Value As Short)
            ' No range check is made, so 0 or a negative size is stored as given. Font then fails
            ' to build a System.Drawing.Font and falls back to GenerateRestrictedFont, which
            ' replaces a size of 0 by the configured default size. With a negative size every
            ' probe there fails as well.
            pFontSize = Value
            If UserChangesActive Then
                Me.UserDefinedFontSize = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Property Style (italic) with validation
    ''' </summary>
    Public Property FontStyle() As eFontStyle
        Get
            Return pFontStyle
        End Get
        Set(ByVal Value As eFontStyle)
            pFontStyle = Value
            If UserChangesActive Then
                Me.UserDefinedFontStyle = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Property Weight (bold) with validation
    ''' </summary>
    Public Property FontWeight() As eFontWeight
        Get
            Return pFontWeight
        End Get
        Set(ByVal Value As eFontWeight)
            pFontWeight = Value
            If UserChangesActive Then
                Me.UserDefinedFontWeight = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Property TextColor with Validation
    ''' </summary>
    Public Property TextColor() As Color
        Get
            Return pTextColor
        End Get
        Set(ByVal Value As Color)
            ' Colors are compared elsewhere with Color.Equals, so a named color and the same ARGB
            ' value count as different.
            pTextColor = Value
            If UserChangesActive Then
                Me.UserDefinedTextColor = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Property BackgroundColor with Validation
    ''' </summary>
    Public Property BackgroundColor() As Color
        Get
            Return pBackgroundColor
        End Get
        Set(ByVal Value As Color)
            pBackgroundColor = Value
            If UserChangesActive Then
                Me.UserDefinedBackgroundColor = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Property Wrapping with validation
    ''' </summary>
    Public Property Wrapping() As Boolean
        Get
            Return pWrapping
        End Get
        Set(ByVal Value As Boolean)
            pWrapping = Value
            If UserChangesActive Then
                Me.UserDefinedWrapping = True
            End If
        End Set
    End Property
#End Region

#Region "Read only properties, functions generating System.Drawing.Font objects, analising Fonts"
    ''' <summary>
    ''' Provides a font object which is compatible to all printer devices
    ''' </summary>
    Public ReadOnly Property Font(Optional ByVal iSize As Short = -1) As Font
        Get
            ' iSize follows eFontSizeEx: -1 takes the style's own FontSize, and any positive value
            ' overrides it for this one font without changing the style. If construction throws,
            ' the fallback picks the first creatable style combination but leaves FontWeight and
            ' FontStyle unchanged, because iAdjust stays False.
            Try
                Log.Trace.Assert(iSize = -1 OrElse iSize > 0, "No information provided")
                Dim tFont As System.Drawing.Font = Nothing
                Dim tFontStyle As System.Drawing.FontStyle
                ' tFontStyle starts at 0, which is FontStyle.Regular, and these two lines set or
                ' clear the Bold and Italic bits. Example: FontWeight Bold with FontStyle Normal
                ' gives FontStyle.Bold; Normal weight with Italic style gives FontStyle.Italic.
                If Me.FontWeight = eFontWeight.Bold Then tFontStyle = tFontStyle Or System.Drawing.FontStyle.Bold Else tFontStyle = tFontStyle And Not System.Drawing.FontStyle.Bold
                If Me.FontStyle = eFontStyle.Italic Then tFontStyle = tFontStyle Or System.Drawing.FontStyle.Italic Else tFontStyle = tFontStyle And Not System.Drawing.FontStyle.Italic
                If iSize = -1 Then
                    ' System.Drawing.Font throws when the family cannot be created in that style
                    ' or the size is not positive; that exception is caught below.
                    tFont = New System.Drawing.Font(Me.FontFamily, Me.FontSize, tFontStyle)
                Else
                    tFont = New System.Drawing.Font(Me.FontFamily, iSize, tFontStyle)
                End If

                ' A new Font is created on every read, and the returned object belongs to the
                ' caller, who has to dispose it.
                Font = tFont
            Catch ex As Exception
                '' in the old implemenation the font was created without checking the style.
                '' this create font for styles not supported.
                '' anyhow, lets keep sdk/old syn compatible, try an other create call

                Font = GenerateRestrictedFont(iSize)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Font for the given kind of text; every kind uses the style's font at its own size.
    ''' </summary>
    Public ReadOnly Property Item(ByVal iType As RDTextStyleType) As Font
        Get
            Return Me.Font()
        End Get
    End Property
    ''' <summary>
    ''' checks wether a font can be created
    ''' </summary>
    Public ReadOnly Property CanGenerateFont(Optional ByVal iSize As Short = -1) As Exception
        Get
            ' Runs the same construction as Font but does not fall back. Nothing means the current
            ' family, size and style can be created; otherwise the caller receives the exception
            ' that Font would have caught. The trial font is disposed at once.
            Try
                Dim tFontStyle As System.Drawing.FontStyle
                Dim tFont As System.Drawing.Font
                Log.Trace.Assert(iSize = -1 OrElse iSize > 0, "No information provided")
                If Me.FontWeight = eFontWeight.Bold Then tFontStyle = tFontStyle Or System.Drawing.FontStyle.Bold Else tFontStyle = tFontStyle And Not System.Drawing.FontStyle.Bold
                If Me.FontStyle = eFontStyle.Italic Then tFontStyle = tFontStyle Or System.Drawing.FontStyle.Italic Else tFontStyle = tFontStyle And Not System.Drawing.FontStyle.Italic
                If iSize = -1 Then
                    tFont = New System.Drawing.Font(Me.FontFamily, Me.FontSize, tFontStyle)
                Else
                    tFont = New System.Drawing.Font(Me.FontFamily, iSize, tFontStyle)
                End If
                tFont.Dispose()

                Return Nothing
            Catch ex As Exception
                Return ex
            End Try

        End Get
    End Property

    ''' <summary>
    ''' returns the styles wich can be created (Regular, Bold, Italic, Bold Italic) for the current font combination
    ''' </summary>
    Public ReadOnly Property GetSupportedStyles() As String
        Get
            ' Probes the four style combinations at the style's own FontSize, each in its own Try
            ' so one failure does not stop the others. Each success appends a space and its label,
            ' fetched through RDCommon.GetTextFromBW, in single quotes. If no combination can be
            ' created, the result is an empty string.
            Try
                Dim tS As String = ""
                Try
                    Dim f As Font
                    f = New System.Drawing.Font(Me.FontFamily, Me.FontSize)
                    f.Dispose()
                    tS = tS & " '" & RDCommon.GetTextFromBW("310", "Regular", "", "", "", "") & "'"
                Catch ex As Exception

                End Try

                Try
                    Dim f As Font
                    f = New System.Drawing.Font(Me.FontFamily, Me.FontSize, System.Drawing.FontStyle.Bold)
                    f.Dispose()
                    tS = tS & " '" & RDCommon.GetTextFromBW("333", "Bold", "", "", "", "") & "'"
                Catch ex As Exception

                End Try

                Try
                    Dim f As Font
                    f = New System.Drawing.Font(Me.FontFamily, Me.FontSize, System.Drawing.FontStyle.Italic)
                    f.Dispose()

                    tS = tS & " '" & RDCommon.GetTextFromBW("334", "Italic", "", "", "", "") & "'"
                Catch ex As Exception

                End Try

                Try
                    Dim f As Font
                    f = New System.Drawing.Font(Me.FontFamily, Me.FontSize, System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic)
                    f.Dispose()
                    ' The bold italic entry joins the two separate labels with a space inside one
                    ' pair of quotes.
                    tS = tS & " '" & RDCommon.GetTextFromBW("333", "Bold", "", "", "", "") & " " & RDCommon.GetTextFromBW("334", "Italic", "", "", "", "") & "'"
                Catch ex As Exception

                End Try

                GetSupportedStyles = tS
            Catch ex As Exception
                ' The outer Catch returns an empty string, which is the same result as no
                ' supported style at all.
                GetSupportedStyles = ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Generates a restricted Font by demand (size, bold, italic) based from the Style Options
    ''' </summary>
    Public Function GenerateRestrictedFont(Optional ByVal iSize As Short = -1, _
                                           Optional ByVal iAdjust As Boolean = False, _
                                           Optional ByRef iFontStyle As eFontStyle = Nothing, _
                                           Optional ByRef iFontWeight As eFontWeight = Nothing) As Font

        ' Go for a font based on the settings of the style (size, bold, italic)

        Dim t_Font As Font = Nothing
        ' One flag per probed combination. The first True in the order Regular, Bold, Italic, Bold
        ' Italic decides the returned font.
        Dim tRegular As Boolean = False
        Dim tBold As Boolean = False
        Dim tItalic As Boolean = False
        Dim tBoldItalic As Boolean = False


        ' A positive iSize wins; otherwise the style's FontSize is used, and a size of 0 is
        ' replaced by the configured default. Example: iSize -1 with FontSize 0 and a default of
        ' 10 probes at 10, while iSize 14 probes at 14 whatever FontSize holds.
        Dim tSize As Short = FontSize

        Log.Trace.Assert(iSize = -1 OrElse iSize > 0, "No information provided")

        If iSize > 0 Then
            tSize = iSize
        End If
        If tSize = 0 Then tSize = RDReportCommon.Settings.DefaultFontSize


        Dim tS As String = ""
        ' check which fonts can be created
        Try
            ' regular
            t_Font = New System.Drawing.Font(Me.FontFamily, tSize)
            ' Probe fonts are disposed immediately; only the font built after all probes is
            ' returned.
            t_Font.Dispose()
            tRegular = True
            tS = tS & " '" & RDCommon.GetTextFromBW("310", "Regular", "", "", "", "") & "'"
        Catch ex As Exception

        End Try

        Try

            ' bold
            t_Font = New System.Drawing.Font(Me.FontFamily, tSize, System.Drawing.FontStyle.Bold)
            t_Font.Dispose()
            tBold = True
            tS = tS & " '" & RDCommon.GetTextFromBW("333", "Bold", "", "", "", "") & "'"
        Catch ex As Exception

        End Try

        Try

            ' italic
            t_Font = New System.Drawing.Font(Me.FontFamily, tSize, System.Drawing.FontStyle.Italic)
            t_Font.Dispose()
            tItalic = True
            tS = tS & " '" & RDCommon.GetTextFromBW("334", "Italic", "", "", "", "") & "'"
        Catch ex As Exception

        End Try

        Try

            ' bold italic
            t_Font = New System.Drawing.Font(Me.FontFamily, tSize, System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic)
            t_Font.Dispose()
            tBoldItalic = True
            tS = tS & " '" & RDCommon.GetTextFromBW("333", "Bold", "", "", "", "") & " " & RDCommon.GetTextFromBW("334", "Italic", "", "", "", "") & "'"
        Catch ex As Exception

        End Try

        ' Regular is preferred, so a family that supports Regular yields a plain font even when
        ' the style asks for bold or italic. Example: a family that offers only Bold returns a
        ' bold font, with iFontWeight Bold and iFontStyle Normal.
        If tRegular Then
            t_Font = New System.Drawing.Font(Me.FontFamily, tSize)
            iFontWeight = eFontWeight.Normal
            iFontStyle = eFontStyle.Normal
        ElseIf tBold Then
            t_Font = New System.Drawing.Font(FontFamily, tSize, System.Drawing.FontStyle.Bold)
            iFontWeight = eFontWeight.Bold
            iFontStyle = eFontStyle.Normal
        ElseIf tItalic Then
            t_Font = New System.Drawing.Font(FontFamily, tSize, System.Drawing.FontStyle.Italic)
            iFontWeight = eFontWeight.Normal
            iFontStyle = eFontStyle.Italic
        ElseIf tBoldItalic Then
            t_Font = New System.Drawing.Font(FontFamily, tSize, System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic)
            iFontWeight = eFontWeight.Bold
            iFontStyle = eFontStyle.Italic
        Else
            ' When no combination can be created, no constructor succeeded, so t_Font is still
            ' Nothing and Nothing is returned. The ByRef outputs keep what the caller passed in.
            Log.Debug.Fail("GenerateRestrictedFont", "")
        End If
        ' With iAdjust, the chosen weight and style are written through the public setters, so
        ' while UserChangesActive is true they are also marked user-defined.
        If iAdjust Then
            Me.FontWeight = iFontWeight
            Me.FontStyle = iFontStyle
        End If
        Return t_Font
    End Function

#End Region

#Region "IRD_Element"
    ''' <summary>
    ''' Shadows the base member and stores the value in the base class field mOwnerElement.
    ''' </summary>
    Shadows Property OwnerElement() As IRD_Element
        Get
            OwnerElement = MyBase.mOwnerElement
        End Get
        Set(ByVal Value As IRD_Element)
            MyBase.mOwnerElement = Value
        End Set
    End Property

    Property OwnerElementCreatedManually() As Boolean
        Get
            OwnerElementCreatedManually = mOwnerElementCreatedManually
        End Get
        Set(ByVal Value As Boolean)
            mOwnerElementCreatedManually = Value
        End Set
    End Property
#End Region

#Region "ToString"
    ''' <summary>
    ''' Returns a String containing all property values ( seperated by |)
    ''' </summary>
    Public Overrides Function ToString() As String
        ' The string starts with an empty field, so its first character is always the separator.
        ' Example: Arial, size 10, Normal style, Bold weight, black text, empty background and no
        ' wrapping give "|Arial|10|Normal|Bold|Color [Black]|Color [Empty]|False".
        Return "" & "|" & _
               Me.pFontFamily.ToString() & "|" & _
               Me.pFontSize.ToString() & "|" & _
               Me.pFontStyle.ToString() & "|" & _
               Me.pFontWeight.ToString() & "|" & _
               Me.pTextColor.ToString() & "|" & _
               Me.pBackgroundColor.ToString() & "|" & _
               Me.pWrapping.ToString()
    End Function

#End Region

#Region "create clones"
    Public Function Clone() As RDTextStyle
        Dim tTextStyle As RDTextStyle
        ' The clone starts from the constructor's defaults. Name, Guid and style context are not
        ' copied from this style; only the seven values, the seven UserDefined flags and the
        ' prototype link are.
        tTextStyle = New RDTextStyle()

        ' disable userchanges, so that clone doesn't set to custom
        tTextStyle.UserChangesActive = False
        ' copy text style values
        tTextStyle.FontFamily = Me.pFontFamily
        ' These assignments go through the setters, which is why UserChangesActive was switched
        ' off just before. The flags come from the explicit copy below instead.
        tTextStyle.FontSize = Me.pFontSize
        tTextStyle.FontStyle = Me.pFontStyle
        tTextStyle.FontWeight = Me.pFontWeight
        tTextStyle.TextColor = Me.pTextColor
        tTextStyle.BackgroundColor = Me.pBackgroundColor
        tTextStyle.Wrapping = Me.pWrapping

        ' copy user defined flags
        tTextStyle.UserDefinedFontFamily = Me.UserDefinedFontFamily
        ' Copying the flags after the values makes the clone's user-defined state match this
        ' style's exactly, including flags that are False.
        tTextStyle.UserDefinedFontSize = Me.UserDefinedFontSize
        tTextStyle.UserDefinedFontStyle = Me.UserDefinedFontStyle
        tTextStyle.UserDefinedFontWeight = Me.UserDefinedFontWeight
        tTextStyle.UserDefinedTextColor = Me.UserDefinedTextColor
        tTextStyle.UserDefinedBackgroundColor = Me.UserDefinedBackgroundColor
        tTextStyle.UserDefinedWrapping = Me.UserDefinedWrapping


        ' copy ordinary properties
        If Me.isDefaultFormat Then
            ' A default format becomes the prototype of its own clone, linking the clone to this
            ' style by Guid, and a custom style passes its own prototype on. With neither, the
            ' clone keeps whatever DefaultStyle the constructor left.
            tTextStyle.DefaultStyle = Me.Guid
        ElseIf Me.DefaultStyle <> String.Empty Then
            tTextStyle.DefaultStyle = Me.DefaultStyle
        End If

        ' Re-enabled only after every copy, so later edits to the clone mark its values as
        ' user-defined again.
        tTextStyle.UserChangesActive = True
        Return tTextStyle

    End Function
#End Region
#Region "Defaults Clear"

    ''' <summary>
    ''' Lowers every UserDefined flag without touching the values, so each value again counts as not
    ''' set by the user.
    ''' </summary>
    Public Sub ClearUserChanges()
        Me.UserDefinedFontFamily = False
        Me.UserDefinedFontSize = False
        Me.UserDefinedFontStyle = False
        Me.UserDefinedFontWeight = False
        Me.UserDefinedTextColor = False
        Me.UserDefinedBackgroundColor = False
        Me.UserDefinedWrapping = False
    End Sub
#End Region

#Region "Show Property Values"

    ''' <summary>
    ''' Returns a String which contains all property values
    ''' </summary>
    Public ReadOnly Property Text() As String
        Get
            ' Get the text representing a property value
            Dim rT As String
            ' Compact form with fixed letters and no colors. Example: Arial, size 10, bold, italic
            ' and wrapping give "Arial [10] B I WR"; a normal, non-wrapping style gives just
            ' "Arial [10]".
            rT = pFontFamily & " " & "[" & FontSize & "]"                            ' Fontanme
            Select Case Me.FontWeight                               ' Bold ?
                Case eFontWeight.Bold
                    rT = rT & " " & "B"
                Case eFontWeight.Normal
                Case Else
                    Log.Debug.Fail("Weight?", "")
            End Select
            Select Case Me.FontStyle                              ' Italic ?
                Case eFontStyle.Italic
                    rT = rT & " " & "I"
                Case eFontStyle.Normal
                Case Else
                    Log.Debug.Fail("Style?", "")
            End Select
            If Me.Wrapping Then rT = rT & " " & "WR"                                ' Wrappting
            Return rT
        End Get
    End Property

    ''' <summary>
    ''' Returns a String which contains all property values to be shown for user (up to 2 lines )
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            ' Builds one comma-separated line from fetched labels. It holds the family, then the
            ' size with a fixed "pt" suffix, then bold and italic only when set, then text and
            ' background colors only when not empty, and the wrapping state always last.
            Dim iSeperator As String = ", "
            Dim rD As String = ""


            rD = rD & RDCommon.GetTextFromBW("331", "Font", "", "", "", "") & ": "
            rD = rD & Me.FontFamily
            rD = rD & iSeperator & FontSize & " " & "pt"
            Select Case Me.FontWeight                               ' Bold ?
                Case eFontWeight.Bold
                    rD = rD & iSeperator & RDCommon.GetTextFromBW("333", "Bold", "", "", "", "")
                Case eFontWeight.Normal
                Case Else
                    Log.Debug.Fail("Weight?", "")
            End Select

            Select Case Me.FontStyle                              ' Italic ?
                Case eFontStyle.Italic
                    rD = rD & iSeperator & RDCommon.GetTextFromBW("334", "Italic", "", "", "", "")
                Case eFontStyle.Normal
                Case Else
                    Log.Debug.Fail("Style?", "")
            End Select

            ' An empty color is simply left out rather than shown as a color code.
            If Not TextColor.IsEmpty Then
                rD = rD & iSeperator & RDCommon.GetTextFromBW("362", "Color", "", "", "", "") & ": "
                rD = rD & BExTypeConversions.ColorConversion.ColorToHTMLColor(Me.TextColor, False)
            End If

            If Not BackgroundColor.IsEmpty Then
                rD = rD & iSeperator & RDCommon.GetTextFromBW("378", "Background", "", "", "", "") & ": "
                rD = rD & BExTypeConversions.ColorConversion.ColorToHTMLColor(Me.BackgroundColor, False)
            End If

            rD = rD & iSeperator & RDCommon.GetTextFromBW("369", "Wrapping", "", "", "", "") & ": "
            If Me.Wrapping Then
                rD = rD & RDCommon.GetTextFromBW("371", "on", "", "", "", "")
            Else
                rD = rD & RDCommon.GetTextFromBW("372", "off", "", "", "", "")
            End If

            Return rD

        End Get
    End Property

#End Region

#Region "Functions for swiching the style"

    ''' <summary>
    ''' A value follows the new theme only when it still equals the old theme's value, which is
    ''' taken as a sign that the user did not change it. A Nothing iOldStyle applies the whole new
    ''' theme. Background color and wrapping are never touched, and because UserChangesActive is off
    ''' throughout, these writes raise no UserDefined flag.
    ''' </summary>
    Public Overrides Sub SwitchTheme(ByVal iOldStyle As BExSemanticStyle, ByVal iNewStyle As BExSemanticStyle)
        MyBase.UserChangesActive = False

        '' update text color
        If iOldStyle Is Nothing OrElse Me.TextColor.ToString() = iOldStyle.Font.ForeColor.SystemColor.ToString() Then
            Me.TextColor = iNewStyle.Font.ForeColor.SystemColor
        End If

        If iOldStyle Is Nothing OrElse Me.FontFamily = iOldStyle.Font.FontName Then
            Me.FontFamily = (iNewStyle.Font.FontName)
        End If

        ' Sizes are compared before conversion. A new theme size of 0 or less leaves the current
        ' size as it is, and a positive one is narrowed with CShort.
        If iOldStyle Is Nothing OrElse Me.FontSize = iOldStyle.Font.Size Then
            If iNewStyle.Font.Size > 0 Then
                Me.FontSize = CShort(iNewStyle.Font.Size)
            End If
        End If


        Dim tupdatestyle As Boolean = False

        ' The current style is matched against the old theme's italic flag: Italic matches an
        ' italic old theme, and Normal matches a non-italic one. Example: a Normal style under a
        ' non-italic old theme becomes Italic when the new theme is italic, while an Italic style
        ' under a non-italic old theme stays Italic.
        If iOldStyle IsNot Nothing Then

            Select Case FontStyle
                Case RDTextStyle.eFontStyle.Italic
                    If Not iOldStyle.Font.Italic Then
                        ' value does not match old theme, customer changed value, do nothing
                    Else
                        ' current value matching old value
                        tupdatestyle = True
                    End If

                Case RDTextStyle.eFontStyle.Normal
                    If iOldStyle.Font.Italic Then
                        ' value does not match old theme, customer changed value, do nothing
                    Else
                        ' current value matching old value
                        tupdatestyle = True
                    End If
                Case Else
                    ' An unassigned value of 0 matches neither case. It is logged and leaves
                    ' tupdatestyle False, so the value is kept.
                    Log.Trace.Fail("ns", "")
            End Select
        Else
            tupdatestyle = True

        End If
        If tupdatestyle Then
            If iNewStyle.Font.Italic Then
                Me.FontStyle = RDTextStyle.eFontStyle.Italic
            Else
                Me.FontStyle = RDTextStyle.eFontStyle.Normal
            End If
        End If

        ' Reset because the weight check below reuses the flag; without this, a matching style
        ' would force the weight update too.
        tupdatestyle = False
        ' Weight follows the same rule as style, using the old and new themes' Bold flags.
        If iOldStyle IsNot Nothing Then

            Select Case FontWeight
                Case RDTextStyle.eFontWeight.Bold
                    If Not iOldStyle.Font.Bold Then
                        ' value does not match old theme, customer changed value, do nothing
                    Else
                        ' current value matching old value
                        tupdatestyle = True
                    End If

                Case RDTextStyle.eFontWeight.Normal
                    If iOldStyle.Font.Bold Then
                        ' value does not match old theme, customer changed value, do nothing
                    Else
                        ' current value matching old value
                        tupdatestyle = True
                    End If
                Case Else
                    Log.Trace.Fail("ns", "")
            End Select
        Else
            tupdatestyle = True

        End If
        If tupdatestyle Then
            If iNewStyle.Font.Bold Then
                Me.FontWeight = RDTextStyle.eFontWeight.Bold
            Else
                Me.FontWeight = RDTextStyle.eFontWeight.Normal
            End If
        End If

        MyBase.UserChangesActive = True
    End Sub

#End Region

#Region "Handle XML"
    ''' <summary>
    ''' Writes a "textstyle" element, a form separate from Serialize that uses lowercase value
    ''' names, and appends it to iXMLTextStyles before filling it. With iStyleRef, a default format
    ''' is reduced to a ref attribute holding its name, while a custom style still writes its
    ''' values. Without iStyleRef, the name attribute and the values are written.
    ''' </summary>
    Public Overloads Sub appendXML(ByVal iXMLTextStyles As XmlElement, Optional ByVal iStyleRef As Boolean = False)
        Dim t_xmlChild As XmlElement

        t_xmlChild = RDReportCommon.RIXMLDocument.CreateElement("textstyle")
        iXMLTextStyles.AppendChild(t_xmlChild)
        If Not iStyleRef Then
            ' Attributes
            t_xmlChild.SetAttribute("name", Me.Name)

            ' Properties
            appendPropXml(t_xmlChild)
        Else
            If Me.isDefaultFormat Then
                t_xmlChild.SetAttribute("ref", Me.Name)
            Else
                ' Properties
                appendPropXml(t_xmlChild)
            End If
        End If

    End Sub

    Private Sub appendPropXml(ByVal iXMLParent As XmlElement)

        Dim t_xmlChild As XmlElement
        Dim t_prototype As RDTextStyle = Nothing
        ' A prototype is looked up only for a custom style that has a DefaultStyle. Default
        ' formats always take the branch that writes every value.
        If Not isDefaultFormat Then
            If DefaultStyle <> String.Empty Then
                ' The DefaultStyle string is the key into RDReportCommon.RDFormats, and the entry
                ' found there is converted with cRDTextStyle. A Nothing result is logged, and the
                ' full value list is written instead.
                t_prototype = RDReportCommon.cRDTextStyle(RDReportCommon.RDFormats(DefaultStyle))
                If t_prototype Is Nothing Then
                    Log.Debug.Fail("default is nothing", "")
                End If
            Else
                t_prototype = Nothing
            End If
        End If
        Dim t_XMLDocument As XmlDocument
        ' Get the root document for creating nodes
        t_XMLDocument = RDReportCommon.RIXMLDocument

        ' Elements
        If Not Me.isDefaultFormat AndAlso t_prototype IsNot Nothing Then
            ' The ref attribute names the prototype by its Name, while DefaultStyle holds the key
            ' used for lookup.
            iXMLParent.SetAttribute("ref", t_prototype.Name)
        End If


        ' With a prototype, only values that differ from it are written, and colors only when they
        ' are also not empty, so a reader must take every missing element from the referenced
        ' prototype. Example: a style that differs only by being bold writes just a fontweight
        ' element with value "bold".
        If t_prototype IsNot Nothing Then

            ' Text Color
            If Not Me.isDefaultFormat AndAlso Not Me.TextColor.Equals(t_prototype.TextColor) Then
                If Not TextColor.IsEmpty Then
                    t_xmlChild = t_XMLDocument.CreateElement("textcolor")
                    iXMLParent.AppendChild(t_xmlChild)
                    t_xmlChild.SetAttribute("value", BExTypeConversions.ColorConversion.ColorToHTMLColor(Me.TextColor, True))
                End If
            End If

            ' Background Color
            If Not Me.isDefaultFormat AndAlso Not Me.BackgroundColor.Equals(t_prototype.BackgroundColor) Then
                If Not BackgroundColor.IsEmpty Then
                    t_xmlChild = t_XMLDocument.CreateElement("backgroundcolor")
                    iXMLParent.AppendChild(t_xmlChild)
                    t_xmlChild.SetAttribute("value", BExTypeConversions.ColorConversion.ColorToHTMLColor(Me.BackgroundColor, True))
                End If
            End If

            ' Font Weight
            If Not Me.isDefaultFormat AndAlso Not Me.FontWeight.Equals(t_prototype.FontWeight) Then
                t_xmlChild = t_XMLDocument.CreateElement("fontweight")
                iXMLParent.AppendChild(t_xmlChild)
                t_xmlChild.SetAttribute("value", Me.FontWeight.ToString().ToLower())
            End If

            ' Font Style
            If Not Me.isDefaultFormat AndAlso Not Me.FontStyle.Equals(t_prototype.FontStyle) Then
                t_xmlChild = t_XMLDocument.CreateElement("fontstyle")
                iXMLParent.AppendChild(t_xmlChild)
                ' Enum names are lowercased here, giving "italic" or "normal", while Serialize
                ' keeps "Italic" and "Normal".
                t_xmlChild.SetAttribute("value", Me.FontStyle.ToString().ToLower())
            End If

            ' Font Size
            If Not Me.isDefaultFormat AndAlso Not Me.FontSize.Equals(t_prototype.FontSize) Then
                ' The size goes through GetFontSizeXML, so its point-or-pixel choice applies in
                ' both branches.
                iXMLParent.AppendChild(GetFontSizeXML())
            End If

            ' Font Family
            If Not Me.isDefaultFormat AndAlso Not Me.FontFamily.Equals(t_prototype.FontFamily) Then
                t_xmlChild = t_XMLDocument.CreateElement("fontfamily")
                iXMLParent.AppendChild(t_xmlChild)
                t_xmlChild.SetAttribute("value", Me.FontFamily)
            End If

            ' Wrapping
            If Not Me.isDefaultFormat AndAlso Not Me.Wrapping.Equals(t_prototype.Wrapping) Then
                t_xmlChild = t_XMLDocument.CreateElement("wrapping")
                iXMLParent.AppendChild(t_xmlChild)
                t_xmlChild.SetAttribute("value", Me.Wrapping.ToString().ToLower())
            End If
        Else
            ' Without a prototype, every value is written except empty colors, in the fixed order
            ' text color, background color, weight, style, size, family, wrapping.
            If Not TextColor.IsEmpty Then
                t_xmlChild = t_XMLDocument.CreateElement("textcolor")
                iXMLParent.AppendChild(t_xmlChild)
                t_xmlChild.SetAttribute("value", BExTypeConversions.ColorConversion.ColorToHTMLColor(Me.TextColor, True))
            End If

            If Not BackgroundColor.IsEmpty Then
                t_xmlChild = t_XMLDocument.CreateElement("backgroundcolor")
                iXMLParent.AppendChild(t_xmlChild)
                t_xmlChild.SetAttribute("value", BExTypeConversions.ColorConversion.ColorToHTMLColor(Me.BackgroundColor, True))
            End If
            t_xmlChild = t_XMLDocument.CreateElement("fontweight")
            iXMLParent.AppendChild(t_xmlChild)
            t_xmlChild.SetAttribute("value", Me.FontWeight.ToString().ToLower())


            ' Font Style
            t_xmlChild = t_XMLDocument.CreateElement("fontstyle")
            iXMLParent.AppendChild(t_xmlChild)
            t_xmlChild.SetAttribute("value", Me.FontStyle.ToString().ToLower())

            ' Font Size
            iXMLParent.AppendChild(GetFontSizeXML())

            ' Font Family
            t_xmlChild = t_XMLDocument.CreateElement("fontfamily")
            iXMLParent.AppendChild(t_xmlChild)
            t_xmlChild.SetAttribute("value", Me.FontFamily)


            ' Wrapping
            t_xmlChild = t_XMLDocument.CreateElement("wrapping")
            iXMLParent.AppendChild(t_xmlChild)
            t_xmlChild.SetAttribute("value", Me.Wrapping.ToString().ToLower())
        End If
        t_XMLDocument = Nothing
    End Sub
    ''' <summary>
    ''' Exports FontSize unchanged, or converted to pixels when Info.Backend.isMinimumSP10 is true.
    ''' Only the exported value changes; FontSize itself is not modified.
    ''' </summary>
    Private Function GetFontSizeXML() As XmlElement
        Dim t_xmlChild As XmlElement
        Dim t_FSize As Short
        t_xmlChild = RDReportCommon.RIXMLDocument.CreateElement("fontsize")
        If Info.Backend.isMinimumSP10 Then
            t_FSize = ConvertPointToPixel(Me.FontSize)
        Else
            t_FSize = Me.FontSize
        End If

        t_xmlChild.SetAttribute("value", t_FSize.ToString())
        Return t_xmlChild
    End Function
    ''' <summary>
    ''' Scales the size by ScreenResolution/72, where 72 is the number of points per inch. Example:
    ''' with a ScreenResolution of 96, 12 gives 16, and 10 gives 13.33, which CShort rounds to 13. A
    ''' result beyond the Short range raises an OverflowException.
    ''' </summary>
    Private Function ConvertPointToPixel(ByVal iFontSize As Short) As Short
        Dim t_ScreenRes As Double = RDReportCommon.ScreenResolution
        Dim t_RelationFactor As Double = t_ScreenRes / 72

        Return CShort(iFontSize * t_RelationFactor)
    End Function

#End Region

    ''' <summary>
    ''' Compares only the seven visual values. Name, Guid, default format state, prototype link and
    ''' UserDefined flags are ignored, so a clone equals its source. Nothing and objects of other
    ''' types give False.
    ''' </summary>
    Public Overloads Function Equals(ByVal iObject As Object) As Boolean
        If iObject Is Nothing Then
            Equals = False
        ElseIf TypeOf iObject Is RDTextStyle Then
            Dim iTextStyle As RDTextStyle = CType(iObject, RDTextStyle)

            If Me.pFontFamily <> iTextStyle.FontFamily Then
                Equals = False
            ElseIf Me.pFontSize <> iTextStyle.FontSize Then
                Equals = False
            ElseIf Me.pFontStyle <> iTextStyle.FontStyle Then
                Equals = False
            ElseIf Me.pFontWeight <> iTextStyle.FontWeight Then
                Equals = False
            ElseIf Not Me.pTextColor.Equals(iTextStyle.TextColor) Then
                Equals = False
            ElseIf Not Me.pBackgroundColor.Equals(iTextStyle.BackgroundColor) Then
                Equals = False
            ElseIf Me.pWrapping <> iTextStyle.Wrapping Then
                Equals = False
            Else
                Equals = True
            End If
        Else
            Equals = False
        End If
    End Function

#End Region

#Region "(De)Serialize"

    ''' <summary>
    ''' Version 26 and later use the short notation with attributes, and older versions use one
    ''' element per value. Deserialize makes the same choice, so a node must be read under the
    ''' version it was written with.
    ''' </summary>
    Public Overrides Function Serialize() As XmlElement
        If RDReportCommon.Version >= 26 Then
            Return SerializeShortNotation()
        Else
            Return SerializeFullTags()
        End If
    End Function

    Public Function SerializeShortNotation() As XmlElement
        Dim rXML As XmlElement

        ' TextStyle: Name, DefStY, FontFamily, FontSize, FontStyle, FontWeight, TextColor, BackgroundColor, Wrapping

        rXML = RDReportCommon.CreateXmlNode("TextStyle", "")
        ' The Guid is always a child element rather than an attribute, and
        ' DeserializeShortNotation requires it.
        rXML.AppendChild(RDReportCommon.CreateXmlNode("Guid", Me.Guid))

        If Me.Name <> String.Empty Then
            rXML.SetAttribute("name", Me.Name)
        End If


        If isDefaultFormat Then
            ' isDef is written only for default formats, as "True"; on reading, its absence means
            ' a custom style.
            rXML.SetAttribute("isDef", isDefaultFormat.ToString())            ' default attribute 
        End If

        Dim t_prototype As RDTextStyle = Nothing
        ' ContainsKey guards the lookup and the Try catches a failing conversion. A broken
        ' prototype link therefore only logs, and every value is written.
        If Me.DefaultStyle <> String.Empty AndAlso RDReportCommon.RDFormats.ContainsKey(Me.DefaultStyle) Then
            Try
                t_prototype = RDReportCommon.cRDTextStyle(RDReportCommon.RDFormats(Me.DefaultStyle))
            Catch ex As Exception
                Log.Trace.Exception(ex, "Inconsistency in Text Styles")
            End Try
        End If
        If t_prototype IsNot Nothing Then
            '' if there is a default aka prototye
            ' Attributes 
            If Me.DefaultStyle <> String.Empty Then
                ' The DefSt child carries the prototype key so that DeserializeShortNotation can
                ' find the prototype again and fill the omitted attributes from it.
                rXML.AppendChild(RDReportCommon.CreateXmlNode("DefSt", Me.DefaultStyle))
            End If

            ' Elements 
            If Not Me.isDefaultFormat AndAlso Me.FontFamily <> t_prototype.FontFamily Then rXML.SetAttribute("ff", Me.pFontFamily)                ' Fontanme
            ' Each attribute is written only when this custom style differs from its prototype.
            ' Example: a style equal to its prototype except for size 12 gets only fsi="12",
            ' besides its name, Guid and DefSt.
            If Not Me.isDefaultFormat AndAlso Me.FontSize <> t_prototype.FontSize Then rXML.SetAttribute("fsi", CStr(Me.pFontSize))
            If Not Me.isDefaultFormat AndAlso Me.FontStyle <> t_prototype.FontStyle Then rXML.SetAttribute("fst", Me.pFontStyle.ToString)
            If Not Me.isDefaultFormat AndAlso Me.FontWeight <> t_prototype.FontWeight Then rXML.SetAttribute("fw", Me.pFontWeight.ToString)
            If Not Me.isDefaultFormat AndAlso Not Me.TextColor.Equals(t_prototype.TextColor) Then rXML.SetAttribute("tc", RDReportCommon.ColorToHTML(Me.pTextColor))
            If Not Me.isDefaultFormat AndAlso Not Me.BackgroundColor.Equals(t_prototype.BackgroundColor) Then rXML.SetAttribute("bgc", RDReportCommon.ColorToHTML(Me.pBackgroundColor))
            If Not Me.isDefaultFormat AndAlso Me.Wrapping <> t_prototype.Wrapping Then rXML.SetAttribute("wr", Me.pWrapping.ToString)
        Else
            ' Elements 
            rXML.SetAttribute("ff", Me.pFontFamily)                ' Fontanme
            ' Without a prototype, all seven attributes are written so the node can be read back
            ' on its own.
            rXML.SetAttribute("fsi", CStr(Me.pFontSize))
            rXML.SetAttribute("fst", Me.pFontStyle.ToString)
            rXML.SetAttribute("fw", Me.pFontWeight.ToString)
            ' Empty colors are written too in this notation, whereas appendPropXml leaves them
            ' out.
            rXML.SetAttribute("tc", RDReportCommon.ColorToHTML(Me.pTextColor))
            rXML.SetAttribute("bgc", RDReportCommon.ColorToHTML(Me.pBackgroundColor))
            rXML.SetAttribute("wr", Me.pWrapping.ToString)
        End If


        If RDReportCommon.UseMergedFormating Then
            Log.Trace.Fail("not implemented", "")
        End If

        Return rXML

    End Function

    Public Function SerializeFullTags() As XmlElement

        Dim rXML As XmlElement

        rXML = RDReportCommon.CreateXmlNode("TextStyle", "")
        ' Every identity field and value is written as its own child element whether or not a
        ' prototype exists. DeserializeFullTags reads each of them by name.
        rXML.AppendChild(RDReportCommon.CreateXmlNode("DefaultStyle", Me.DefaultStyle))
        rXML.AppendChild(RDReportCommon.CreateXmlNode("Name", Me.Name))
        rXML.AppendChild(RDReportCommon.CreateXmlNode("Guid", Me.Guid))
        rXML.AppendChild(RDReportCommon.CreateXmlNode("IsDefaultFormat", isDefaultFormat.ToString()))            ' default attribute 

        rXML.AppendChild(RDReportCommon.CreateXmlNode("FontFamily", Me.pFontFamily))                ' Fontanme
        rXML.AppendChild(RDReportCommon.CreateXmlNode("FontSize", CStr(Me.pFontSize)))                ' Fontsize
        rXML.AppendChild(RDReportCommon.CreateXmlNode("FontStyle", Me.pFontStyle.ToString))                ' Style (italic) (Enum)
        rXML.AppendChild(RDReportCommon.CreateXmlNode("FontWeight", Me.pFontWeight.ToString))                ' Weight (bold) (Enum)
        rXML.AppendChild(RDReportCommon.CreateXmlNode("TextColor", RDReportCommon.ColorToHTML(Me.pTextColor)))                ' Text Color (Color)
        rXML.AppendChild(RDReportCommon.CreateXmlNode("BackgroundColor", RDReportCommon.ColorToHTML(Me.pBackgroundColor)))                ' BackgroundColor (Color)
        rXML.AppendChild(RDReportCommon.CreateXmlNode("Wrapping", Me.pWrapping.ToString))                ' Wrapping Text (Boolean)

        If RDReportCommon.UseMergedFormating Then
            ' The RD attribute on each value element records its UserDefined flag as "True" or
            ' "False". SelectSingleNode finds the element just appended, by its name.
            rXML.SelectSingleNode("FontFamily").Attributes.Append(RDReportCommon.CreateXmlAttribute("RD", Me.UserDefinedFontFamily.ToString))
            rXML.SelectSingleNode("FontSize").Attributes.Append(RDReportCommon.CreateXmlAttribute("RD", Me.UserDefinedFontSize.ToString))
            rXML.SelectSingleNode("FontStyle").Attributes.Append(RDReportCommon.CreateXmlAttribute("RD", Me.UserDefinedFontStyle.ToString))
            rXML.SelectSingleNode("FontWeight").Attributes.Append(RDReportCommon.CreateXmlAttribute("RD", Me.UserDefinedFontWeight.ToString))
            rXML.SelectSingleNode("TextColor").Attributes.Append(RDReportCommon.CreateXmlAttribute("RD", Me.UserDefinedTextColor.ToString))
            rXML.SelectSingleNode("BackgroundColor").Attributes.Append(RDReportCommon.CreateXmlAttribute("RD", Me.UserDefinedBackgroundColor.ToString))
            rXML.SelectSingleNode("Wrapping").Attributes.Append(RDReportCommon.CreateXmlAttribute("RD", Me.UserDefinedWrapping.ToString))
        End If

        Return rXML

    End Function
    Public Overrides Sub Deserialize(ByVal iNode As XmlNode)
        If RDReportCommon.Version >= 26 Then
            DeserializeShortNotation(iNode)
        Else
            DeserializeFullTags(iNode)
        End If
    End Sub
    Public Sub DeserializeShortNotation(ByVal iNode As XmlNode)
        ' UserChangesActive is off, and the values below are assigned to the fields directly, so
        ' no setter marks anything. The flags are set explicitly at the end.
        MyBase.UserChangesActive = False

        ' The entry registered under the current Guid is removed before SetGuid replaces the Guid
        ' from the node, so RDFormats keeps no entry under the old key.
        RDReportCommon.RDFormats.RemoveFormat(Me.Guid)

        ' A node without a Guid child makes SelectSingleNode return Nothing, and this read then
        ' raises a NullReferenceException.
        Me.SetGuid(iNode.SelectSingleNode("Guid").InnerText)
        If iNode.Attributes.GetNamedItem("name") IsNot Nothing Then
            Me.SetName(iNode.Attributes.GetNamedItem("name").Value)
        Else
            Me.SetName("")
        End If

        If iNode.Attributes.GetNamedItem("isDef") IsNot Nothing Then
            ' Only the exact text "True" makes a default format. Its context comes from one of
            ' three fixed names, and any other name is logged without changing the context here.
            If iNode.Attributes.GetNamedItem("isDef").Value = "True" Then
                Me.SetDefaultFormat(True)                                    'setdefaultstyle true can set stylecontext, so no need to set it (but for safety ...)
                Select Case Me.Name
                    Case "DefaultHeadText"
                        Me.StyleContext = eStyleContext.Head
                    Case "DefaultDetailText"
                        Me.StyleContext = eStyleContext.Detail
                    Case "DefaultFootText"
                        Me.StyleContext = eStyleContext.Foot
                    Case Else
                        Log.Debug.Fail("Case Else", "")
                End Select
            Else
                Me.SetDefaultFormat(False)
                Me.StyleContext = eStyleContext.Custom
                ' DefSt is read only for custom styles; a missing or empty DefSt leaves
                ' DefaultStyle as it was.
                If iNode.SelectSingleNode("DefSt") IsNot Nothing AndAlso iNode.SelectSingleNode("DefSt").InnerText <> String.Empty Then
                    Me.DefaultStyle = iNode.SelectSingleNode("DefSt").InnerText

                End If
            End If
        Else
            ' no def attribute at all, this must be before custum default
            Me.SetDefaultFormat(False)
            Me.StyleContext = eStyleContext.Custom
            If iNode.SelectSingleNode("DefSt") IsNot Nothing AndAlso iNode.SelectSingleNode("DefSt").InnerText <> String.Empty Then
                Me.DefaultStyle = iNode.SelectSingleNode("DefSt").InnerText
            End If

        End If
        ' The prototype is looked up after DefaultStyle is assigned above, because the lookup is
        ' keyed on it; this mirrors the lookup in SerializeShortNotation.
        Dim tPrototype As RDTextStyle = Nothing
        If Me.DefaultStyle <> String.Empty AndAlso RDReportCommon.RDFormats.ContainsKey(Me.DefaultStyle) Then
            Try
                tPrototype = RDReportCommon.cRDTextStyle(RDReportCommon.RDFormats(Me.DefaultStyle))
            Catch ex As Exception
                Log.Trace.Exception(ex, "Inconsistency in Text Styles")
            End Try
        End If
        ' Each of the seven values takes its attribute when present, or else the prototype's
        ' value; otherwise it logs and the field keeps its previous value. This reverses
        ' SerializeShortNotation, which left out the values equal to the prototype.
        If iNode.Attributes.GetNamedItem("ff") IsNot Nothing Then
            pFontFamily = iNode.Attributes.GetNamedItem("ff").Value

        ElseIf tPrototype IsNot Nothing Then
            pFontFamily = tPrototype.FontFamily
        Else
            Log.Trace.Fail("Missing Property", "")
        End If
        If iNode.Attributes.GetNamedItem("fsi") IsNot Nothing Then
            ' CShort raises an InvalidCastException for non-numeric text and an OverflowException
            ' beyond the Short range.
            pFontSize = CShort(iNode.Attributes.GetNamedItem("fsi").Value)
        ElseIf tPrototype IsNot Nothing Then
            pFontSize = tPrototype.FontSize
        Else
            Log.Trace.Fail("Missing Property", "")
        End If


        If iNode.Attributes.GetNamedItem("fst") IsNot Nothing Then
            Dim tMember As String = iNode.Attributes.GetNamedItem("fst").Value
            ' Enum.IsDefined with a string is case-sensitive, so only "Italic" or "Normal" as
            ' written by Serialize are accepted. The lowercase names written by appendXML would be
            ' logged, and the previous value kept.
            If [Enum].IsDefined(GetType(RDTextStyle.eFontStyle), tMember) Then
                Me.pFontStyle = CType([Enum].Parse(GetType(RDTextStyle.eFontStyle), tMember), RDTextStyle.eFontStyle)
            Else
                Log.Debug.Fail("undfined FontStyle: " & tMember, "")
            End If
        ElseIf tPrototype IsNot Nothing Then
            pFontStyle = tPrototype.FontStyle
        Else
            Log.Trace.Fail("Missing Property", "")
        End If

        If iNode.Attributes.GetNamedItem("fw") IsNot Nothing Then
            Dim tMember As String = iNode.Attributes.GetNamedItem("fw").Value
            If [Enum].IsDefined(GetType(RDTextStyle.eFontWeight), tMember) Then
                Me.pFontWeight = CType([Enum].Parse(GetType(RDTextStyle.eFontWeight), tMember), RDTextStyle.eFontWeight)
            Else
                Log.Debug.Fail("undfined FontWeight: " & tMember, "")
            End If
        ElseIf tPrototype IsNot Nothing Then
            pFontWeight = tPrototype.FontWeight
        Else
            Log.Trace.Fail("Missing Property", "")
        End If

        If iNode.Attributes.GetNamedItem("tc") IsNot Nothing Then
            ' Colors are parsed with RDReportCommon.ColorFromHTML, the counterpart of the
            ' ColorToHTML call in Serialize.
            pTextColor = RDReportCommon.ColorFromHTML(iNode.Attributes.GetNamedItem("tc").Value)
        ElseIf tPrototype IsNot Nothing Then
            pTextColor = tPrototype.TextColor
        Else
            Log.Trace.Fail("Missing Property", "")
        End If

        If iNode.Attributes.GetNamedItem("bgc") IsNot Nothing Then
            pBackgroundColor = RDReportCommon.ColorFromHTML(iNode.Attributes.GetNamedItem("bgc").Value)

        ElseIf tPrototype IsNot Nothing Then
            pBackgroundColor = tPrototype.BackgroundColor
        Else
            Log.Trace.Fail("Missing Property", "")
        End If

        If iNode.Attributes.GetNamedItem("wr") IsNot Nothing Then
            ' Only the exact text "True" gives True; any other present value gives False.
            pWrapping = CBool(iNode.Attributes.GetNamedItem("wr").Value = "True")
        ElseIf tPrototype IsNot Nothing Then
            pWrapping = tPrototype.Wrapping
        Else
            Log.Trace.Fail("Missing Property", "")
        End If

        'when deserialize, all properties are set, they are no local properties given by an deep copy

        Me.UserDefinedFontFamily = True
        Me.UserDefinedFontSize = True
        Me.UserDefinedFontStyle = True
        Me.UserDefinedFontWeight = True
        Me.UserDefinedTextColor = True
        Me.UserDefinedBackgroundColor = True
        Me.UserDefinedWrapping = True

        ' Restored last, after the flags, as in every other method here that switches it off.
        MyBase.UserChangesActive = True
    End Sub
    Public Sub DeserializeFullTags(ByVal iNode As XmlNode)
        MyBase.UserChangesActive = False

        ' The same removal before SetGuid as in DeserializeShortNotation.
        RDReportCommon.RDFormats.RemoveFormat(Me.Guid)

        ' Name, Guid, IsDefaultFormat and all seven value elements must be present. A missing one
        ' makes SelectSingleNode return Nothing and raises a NullReferenceException; only
        ' DefaultStyle is optional.
        Me.SetName(iNode.SelectSingleNode("Name").InnerText)
        Me.SetGuid(iNode.SelectSingleNode("Guid").InnerText)

        ' Default formats get their context from the same three names as in
        ' DeserializeShortNotation, and other styles become Custom.
        If iNode.SelectSingleNode("IsDefaultFormat").InnerText = "True" Then
            Me.SetDefaultFormat(True)                                    'setdefaultstyle true can set stylecontext, so no need to set it (but for safety ...)
            Select Case Me.Name
                Case "DefaultHeadText"
                    Me.StyleContext = eStyleContext.Head
                Case "DefaultDetailText"
                    Me.StyleContext = eStyleContext.Detail
                Case "DefaultFootText"
                    Me.StyleContext = eStyleContext.Foot
                Case Else
                    Log.Debug.Fail("Case Else", "")
            End Select
        Else
            Me.SetDefaultFormat(False)
            Me.StyleContext = eStyleContext.Custom
            If iNode.SelectSingleNode("DefaultStyle") IsNot Nothing AndAlso iNode.SelectSingleNode("DefaultStyle").InnerText <> String.Empty Then
                Me.DefaultStyle = iNode.SelectSingleNode("DefaultStyle").InnerText
            End If
        End If

        ' Elements 
        pFontFamily = iNode.SelectSingleNode("FontFamily").InnerText                ' Fontanme
        ' Values go straight into the fields, bypassing the setters; the UserDefined flags are
        ' taken from the RD attributes below.
        pFontSize = CShort(iNode.SelectSingleNode("FontSize").InnerText)                ' Fontsize

        Dim tMember As String = iNode.SelectSingleNode("FontStyle").InnerText           ' Style (italic) (Enum)
        If [Enum].IsDefined(GetType(RDTextStyle.eFontStyle), tMember) Then
            Me.pFontStyle = CType([Enum].Parse(GetType(RDTextStyle.eFontStyle), tMember), RDTextStyle.eFontStyle)
        Else
            Log.Debug.Fail("undfined FontStyle: " & tMember, "")
        End If

        tMember = iNode.SelectSingleNode("FontWeight").InnerText    ' Weight (bold) (Enum)
        If [Enum].IsDefined(GetType(RDTextStyle.eFontWeight), tMember) Then
            Me.pFontWeight = CType([Enum].Parse(GetType(RDTextStyle.eFontWeight), tMember), RDTextStyle.eFontWeight)
        Else
            Log.Debug.Fail("undfined FontWeight: " & tMember, "")
        End If

        pTextColor = RDReportCommon.ColorFromHTML(iNode.SelectSingleNode("TextColor").InnerText)           ' Text Color (Color)
        pBackgroundColor = RDReportCommon.ColorFromHTML(iNode.SelectSingleNode("BackgroundColor").InnerText)      ' BackgroundColor (Color)

        ' Only the exact text "True" counts as wrapping.
        pWrapping = (iNode.SelectSingleNode("Wrapping").InnerText = "True")                ' Wrapping Text (Boolean)


        ' Without an RD attribute the value counts as user-defined. This matches
        ' DeserializeShortNotation, which always raises every flag.
        If iNode.SelectSingleNode("FontFamily").Attributes.GetNamedItem("RD") IsNot Nothing Then
            Me.UserDefinedFontFamily = (iNode.SelectSingleNode("FontFamily").Attributes.GetNamedItem("RD").Value = "True")
        Else
            Me.UserDefinedFontFamily = True
        End If
        If iNode.SelectSingleNode("FontSize").Attributes.GetNamedItem("RD") IsNot Nothing Then
            Me.UserDefinedFontSize = (iNode.SelectSingleNode("FontSize").Attributes.GetNamedItem("RD").Value = "True")
        Else
            Me.UserDefinedFontSize = True
        End If
        If iNode.SelectSingleNode("FontStyle").Attributes.GetNamedItem("RD") IsNot Nothing Then
            Me.UserDefinedFontStyle = (iNode.SelectSingleNode("FontStyle").Attributes.GetNamedItem("RD").Value = "True")
        Else
            Me.UserDefinedFontStyle = True
        End If
        If iNode.SelectSingleNode("FontWeight").Attributes.GetNamedItem("RD") IsNot Nothing Then
            Me.UserDefinedFontWeight = (iNode.SelectSingleNode("FontWeight").Attributes.GetNamedItem("RD").Value = "True")
        Else
            Me.UserDefinedFontWeight = True
        End If
        If iNode.SelectSingleNode("TextColor").Attributes.GetNamedItem("RD") IsNot Nothing Then
            Me.UserDefinedTextColor = (iNode.SelectSingleNode("TextColor").Attributes.GetNamedItem("RD").Value = "True")
        Else
            Me.UserDefinedTextColor = True
        End If
        If iNode.SelectSingleNode("BackgroundColor").Attributes.GetNamedItem("RD") IsNot Nothing Then
            Me.UserDefinedBackgroundColor = (iNode.SelectSingleNode("BackgroundColor").Attributes.GetNamedItem("RD").Value = "True")
        Else
            Me.UserDefinedBackgroundColor = True
        End If
        If iNode.SelectSingleNode("Wrapping").Attributes.GetNamedItem("RD") IsNot Nothing Then
            Me.UserDefinedWrapping = (iNode.SelectSingleNode("Wrapping").Attributes.GetNamedItem("RD").Value = "True")
        Else
            Me.UserDefinedWrapping = True
        End If
        MyBase.UserChangesActive = True

    End Sub

#End Region

#Region "Get ContextMenu"
    ''' <summary>
    ''' Both fields are replaced on every read of getContextMenu, so they hold only the most
    ''' recently built menu.
    ''' </summary>
    Dim pContextMenu As PopupMenu = Nothing
    Dim pContextMenuItem As ParentBarItem = Nothing

    ''' <summary>
    ''' Builds a new popup menu on every read, containing one submenu with these entries: text
    ''' color, background color, bold and italic toggles checked from the current values, a size
    ''' submenu and a word wrapping toggle. Each entry's Click is wired to the matching contextMenu
    ''' handler.
    ''' </summary>
    Public Overrides ReadOnly Property getContextMenu() As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
        Get
            Dim tBI As BarItem
            Dim tmpBarItemSub As ParentBarItem
            Dim tFontSize As Integer
            Dim tFontSizeFound As Boolean
            Dim tArray As ArrayList

            pContextMenu = New PopupMenu
            pContextMenu.ParentBarItem = New ParentBarItem("")

            pContextMenuItem = New ParentBarItem()
            pContextMenuItem.Text = RDCommon.GetTextFromBW("452", "Text Format", "", "", "", "")

            ' *** Text Color

            tBI = New BarItem
            tBI.Text = RDCommon.GetTextFromBW("362", "Text Color", "", "", "", "") & "..."
            tBI.ImageList = RDCommon.GlobalImageList
            tBI.ImageIndex = SharedImageList.TextColor
            AddHandler tBI.Click, AddressOf contextMenuSetTextColor
            pContextMenuItem.Items.Add(tBI)

            ' *** Text Background Color

            tBI = New BarItem
            tBI.Text = RDCommon.GetTextFromBW("378", "Text Background Color", "", "", "", "") & "..."
            AddHandler tBI.Click, AddressOf contextMenuSetTextBackgroundColor
            pContextMenuItem.Items.Add(tBI)

            ' *** Font (Bold)

            tBI = New BarItem
            tBI.Text = RDCommon.GetTextFromBW("333", "Bold", "", "", "", "")
            tBI.ImageList = RDCommon.GlobalImageList
            tBI.ImageIndex = SharedImageList.FontBold
            If Me.FontWeight = RDTextStyle.eFontWeight.Bold Then
                tBI.Checked = True
            Else
                tBI.Checked = False
            End If
            AddHandler tBI.Click, AddressOf contextMenuSetTextFontBold
            pContextMenuItem.Items.Add(tBI)

            ' *** Font (Italic)

            tBI = New BarItem
            tBI.Text = RDCommon.GetTextFromBW("334", "Italic", "", "", "", "")
            tBI.ImageList = RDCommon.GlobalImageList
            tBI.ImageIndex = SharedImageList.FontItalic
            If Me.FontStyle = RDTextStyle.eFontStyle.Italic Then
                tBI.Checked = True
            Else
                tBI.Checked = False
            End If
            AddHandler tBI.Click, AddressOf contextMenuSetTextFontItalic
            pContextMenuItem.Items.Add(tBI)

            ' *** Font Size
            tmpBarItemSub = New ParentBarItem()
            tmpBarItemSub.Text = RDCommon.GetTextFromBW("332", "Size", "", "", "", "")
            ' Integer copy of FontSize, used to find or insert the current size among the fixed
            ' sizes.
            tFontSize = Me.FontSize

            ' Fontsizes
            tArray = New ArrayList
            tArray.Add(6)
            tArray.Add(8)
            tArray.Add(9)
            tArray.Add(10)
            tArray.Add(11)
            tArray.Add(12)
            tArray.Add(14)
            tArray.Add(16)
            tArray.Add(18)
            tArray.Add(20)
            tArray.Add(22)
            tArray.Add(24)
            tArray.Add(26)
            tArray.Add(28)
            tArray.Add(32)
            tArray.Add(48)
            tArray.Add(72)

            tFontSizeFound = False
            ' The fixed sizes are added in order, and the current size is checked. If it is not in
            ' the list, it is added as a checked item right after the first larger size. Example:
            ' size 13 gives "... 12, 14, 13, 16 ...", while size 10 just checks the existing 10.
            For Each tFSize As Integer In tArray
                tBI = New BarItem
                tBI.Text = CType(tFSize, String)
                AddHandler tBI.Click, AddressOf contextMenuSetTextSize
                tmpBarItemSub.Items.Add(tBI)
                If Not tFontSizeFound Then
                    If tFSize = tFontSize Then
                        tBI.Checked = True
                        tFontSizeFound = True
                    ElseIf tFSize >= tFontSize Then
                        If tFSize > tFontSize Then
                            tBI = New BarItem
                            tBI.Text = CType(tFontSize, String)
                            AddHandler tBI.Click, AddressOf contextMenuSetTextSize
                            tmpBarItemSub.Items.Add(tBI)
                            tBI.Checked = True
                            tFontSizeFound = True
                        End If
                    End If
                End If
            Next

            ' A size above 72 is never reached by the loop and is appended at the end as the
            ' checked item. Example: size 96 adds 96 after 72.
            If Not tFontSizeFound Then
                tBI = New BarItem
                tBI.Text = CType(tFontSize, String)
                AddHandler tBI.Click, AddressOf contextMenuSetTextSize
                tmpBarItemSub.Items.Add(tBI)
                tBI.Checked = True
            End If
            pContextMenuItem.Items.Add(tmpBarItemSub)

            ' *** Wrapping

            tBI = New BarItem
            tBI.Text = RDCommon.GetTextFromBW("368", "Word Wrapping", "", "", "", "")
            If Me.Wrapping Then
                tBI.Checked = True
            Else
                tBI.Checked = False
            End If
            AddHandler tBI.Click, AddressOf contextMenuWrappingText
            pContextMenuItem.Items.Add(tBI)

            ' The submenu sits under the popup's root ParentBarItem, so the returned menu has a
            ' single top-level entry.
            pContextMenu.ParentBarItem.Items.Add(pContextMenuItem)

            Return pContextMenu
        End Get
    End Property
#End Region

#Region "User Defined properties"
    ''' <summary>
    ''' The seven UserDefined properties only store and return their flags. They never change the
    ''' values they describe, and setting one does not consult UserChangesActive.
    ''' </summary>
    Public Property UserDefinedFontFamily() As Boolean
        Get
            Return mUserDefinedFontFamily
        End Get
        Set(ByVal Value As Boolean)
            mUserDefinedFontFamily = Value
        End Set
    End Property
    Public Property UserDefinedFontSize() As Boolean
        Get
            Return mUserDefinedFontSize
        End Get
        Set(ByVal Value As Boolean)
            mUserDefinedFontSize = Value
        End Set
    End Property
    Public Property UserDefinedFontStyle() As Boolean
        Get
            Return mUserDefinedFontStyle
        End Get
        Set(ByVal Value As Boolean)
            mUserDefinedFontStyle = Value
        End Set
    End Property
    Public Property UserDefinedFontWeight() As Boolean
        Get
            Return mUserDefinedFontWeight
        End Get
        Set(ByVal Value As Boolean)
            mUserDefinedFontWeight = Value
        End Set
    End Property
    Public Property UserDefinedTextColor() As Boolean
        Get
            Return mUserDefinedTextColor
        End Get
        Set(ByVal Value As Boolean)
            mUserDefinedTextColor = Value
        End Set
    End Property
    Public Property UserDefinedBackgroundColor() As Boolean
        Get
            Return mUserDefinedBackgroundColor
        End Get
        Set(ByVal Value As Boolean)
            mUserDefinedBackgroundColor = Value
        End Set
    End Property
    Public Property UserDefinedWrapping() As Boolean
        Get
            Return mUserDefinedWrapping
        End Get
        Set(ByVal Value As Boolean)
            mUserDefinedWrapping = Value
        End Set
    End Property

#End Region

End Class
