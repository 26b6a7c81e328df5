' Holds the formatting of a report cell: horizontal and vertical alignment, wrapping, background
' color, and for each of the four sides a border color, style, width and padding. Every formatting
' setter also raises a matching UserDefined flag, but only while UserChangesActive is True. The
' constructor, Clone, SwitchTheme and the deserializers therefore switch tracking off while they
' assign values and back on afterwards. A style may name another format through DefaultStyle; the
' XML writers then emit only the values that differ from it, and the short-notation reader fills
' missing values back in from it. Text, Description and ToString render the values, and
' getContextMenu builds an editing menu.
Option Explicit On
Option Strict On
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.BExTypeConversions
Partial Public Class RDCellStyle
    Inherits RDbFormat

    Private Const cBorderWidth As Integer = 2

    ''' <summary>
    ''' Values start at 1, so an uninitialised field holding 0 matches no member; Text and
    ''' Description then reach their Case Else and only log a debug failure. Member names are
    ''' written to XML through ToString and read back with Enum.Parse, so renaming a member breaks
    ''' reading stored styles.
    ''' </summary>
    Public Enum eHAlignVal
        ''' <summary>
        ''' Constructor default for every new style.
        ''' </summary>
        BeginOfLine = 1
        EndOfLine = 2
        Center = 3
        ''' <summary>
        ''' Left and Right are separate from BeginOfLine and EndOfLine: SwitchTheme maps a theme's
        ''' left and right alignment to BeginOfLine and EndOfLine, never to these two members, and
        ''' the context menu offers both pairs as distinct choices.
        ''' </summary>
        Left = 4
        Right = 5
    End Enum

    ''' <summary>
    ''' Same numbering and serialization rule as eHAlignVal. SwitchTheme maps the theme's Top,
    ''' Middle and Bottom one to one onto these members, in both directions of its comparison.
    ''' </summary>
    Public Enum eVAlignVal
        ''' <summary>
        ''' Constructor default.
        ''' </summary>
        Middle = 1
        Top = 2
        Bottom = 3
    End Enum

    ''' <summary>
    ''' Only Solid counts as a drawn border in Text, while Description lists every side whose style
    ''' is anything other than None. The names are stored through ToString, lower-cased by
    ''' appendPropXml and unchanged by Serialize, and read back with Enum.Parse.
    ''' </summary>
    Public Enum eBorderStyle
        ''' <summary>
        ''' Constructor default for all four sides, so a new style shows no borders until one is
        ''' set.
        ''' </summary>
        None = 1
        Solid = 2
        Dashed = 3
        Dotted = 4
    End Enum

    ''' <summary>
    ''' Passes the default flag, context and name to RDbFormat, then assigns the initial values
    ''' while UserChangesActive is False, so none of them counts as user-defined. BackgroundColor is
    ''' never assigned here and stays at the structure default, Color.Empty, which Description
    ''' treats as no background. The parameterless call used by Clone yields a non-default, Custom,
    ''' unnamed style.
    ''' </summary>
    Public Sub New(Optional ByVal iDefault As Boolean = False, Optional ByVal iContext As RDbFormat.eStyleContext = RDbFormat.eStyleContext.Custom, Optional ByVal iName As String = "")
        MyBase.New(iDefault, iContext, iName)
        UserChangesActive = False
        pHorizontalAlign = eHAlignVal.BeginOfLine
        pVerticalAlign = eVAlignVal.Middle
        ' Read from the shared settings each time an instance is constructed, so the starting
        ' wrapping value follows that setting at construction time rather than a fixed constant.
        pWrapping = RDReportCommon.Settings.DefaultCellWrapping
        pBorderStyleTop = eBorderStyle.None
        pBorderStyleBottom = eBorderStyle.None
        pBorderStyleLead = eBorderStyle.None
        pBorderStyleTrail = eBorderStyle.None
        ' Borders start black with width 1 even though their style is None, so switching a side on
        ' with SetBorder shows a thin black solid line.
        pBorderColorTop = System.Drawing.Color.Black
        pBorderColorBottom = System.Drawing.Color.Black
        pBorderColorLead = System.Drawing.Color.Black
        pBorderColorTrail = System.Drawing.Color.Black
        pBorderWidthTop = 1
        pBorderWidthBottom = 1
        pBorderWidthLead = 1
        pBorderWidthTrail = 1
        ' Padding starts at 3 above and below and 6 at lead and trail; DefineBorder replaces these
        ' together with the border side they belong to.
        pPaddingTop = 3
        pPaddingBottom = 3
        pPaddingLead = 6
        pPaddingTrail = 6
        ' From here on every outside assignment through a formatting property also marks that
        ' property as user-defined.
        UserChangesActive = True
    End Sub

    ''' <summary>
    ''' Backing field. SwitchTheme goes through the property, but the deserializers write this field
    ''' directly and ToString, Equals and the serializers read it directly, so those paths never
    ''' touch the UserDefined bookkeeping.
    ''' </summary>
    Private pHorizontalAlign As eHAlignVal
    ''' <summary>
    ''' The setter stores the value and then, only while UserChangesActive is True, sets
    ''' UserDefinedHorizontalAlign. It never clears the flag; only a direct assignment of the flag,
    ''' as ClearUserChanges does, resets it. Every formatting property in this class follows this
    ''' same pattern with its own flag.
    ''' </summary>
    Public Property HorizontalAlign() As eHAlignVal
        Get
            Return pHorizontalAlign
        End Get
        Set(ByVal Value As eHAlignVal)
            pHorizontalAlign = Value
            If UserChangesActive Then
                UserDefinedHorizontalAlign = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backing field for vertical alignment. SwitchTheme compares it with the old theme's alignment
    ''' to decide whether it still holds the theme's value and may be replaced.
    ''' </summary>
    Private pVerticalAlign As eVAlignVal
    Public Property VerticalAlign() As eVAlignVal
        Get
            Return pVerticalAlign
        End Get
        Set(ByVal Value As eVAlignVal)
            pVerticalAlign = Value
            If UserChangesActive Then
                UserDefinedVerticalAlign = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backing field for wrapping. Text adds WR only when it is True, and both XML notations store
    ''' it as a Boolean name.
    ''' </summary>
    Private pWrapping As Boolean
    Public Property Wrapping() As Boolean
        Get
            Return pWrapping
        End Get
        Set(ByVal Value As Boolean)
            pWrapping = Value
            If UserChangesActive Then
                UserDefinedWrapping = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not assigned by the constructor, so it stays Color.Empty until set. SwitchTheme replaces it
    ''' when no old theme is given or when its text form still matches the old theme's background.
    ''' </summary>
    Private pBackgroundColor As System.Drawing.Color
    ''' <summary>
    ''' Same setter pattern as HorizontalAlign, raising UserDefinedBackgroundColor while tracking is
    ''' on.
    ''' </summary>
    Public Property BackgroundColor() As System.Drawing.Color
        Get
            Return pBackgroundColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            pBackgroundColor = Value
            If UserChangesActive Then
                UserDefinedBackgroundColor = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Per-side border colors. Lead and Trail are the sides shown as Left and Right in Text,
    ''' Description, DefineBorder and SetBorder, and written with the letters l and r in the short
    ''' XML notation.
    ''' </summary>
    Private pBorderColorTop As System.Drawing.Color
    Private pBorderColorBottom As System.Drawing.Color
    Private pBorderColorLead As System.Drawing.Color
    Private pBorderColorTrail As System.Drawing.Color

    ''' <summary>
    ''' Per-side border styles. A side at None is left out of Description, and Text leaves out any
    ''' side that is not exactly Solid.
    ''' </summary>
    Private pBorderStyleTop As eBorderStyle
    Private pBorderStyleBottom As eBorderStyle
    Private pBorderStyleLead As eBorderStyle
    Private pBorderStyleTrail As eBorderStyle

    ''' <summary>
    ''' Per-side border widths. The setters accept any Integer, including zero or negative values;
    ''' Description prints the number followed by px.
    ''' </summary>
    Private pBorderWidthTop As Integer
    Private pBorderWidthBottom As Integer
    Private pBorderWidthLead As Integer
    Private pBorderWidthTrail As Integer

    ''' <summary>
    ''' Per-side padding. DefineBorder sets each one together with the border of the same side, and
    ''' only when its padding flag argument is True.
    ''' </summary>
    Private pPaddingTop As Integer
    Private pPaddingBottom As Integer
    Private pPaddingLead As Integer
    Private pPaddingTrail As Integer

    ''' <summary>
    ''' Each border and padding property below follows the HorizontalAlign setter pattern with its
    ''' own UserDefined flag, so one side can be user-defined for color but not for style or width.
    ''' </summary>
    Public Property BorderColorTop() As System.Drawing.Color
        Get
            Return pBorderColorTop
        End Get
        Set(ByVal Value As System.Drawing.Color)
            pBorderColorTop = Value
            If UserChangesActive Then
                UserDefinedBorderColorTop = True
            End If
        End Set
    End Property
    Public Property BorderColorBottom() As System.Drawing.Color
        Get
            Return pBorderColorBottom
        End Get
        Set(ByVal Value As System.Drawing.Color)
            pBorderColorBottom = Value
            If UserChangesActive Then
                UserDefinedBorderColorBottom = True
            End If
        End Set
    End Property
    Public Property BorderColorLead() As System.Drawing.Color
        Get
            Return pBorderColorLead
        End Get
        Set(ByVal Value As System.Drawing.Color)
            pBorderColorLead = Value
            If UserChangesActive Then
                UserDefinedBorderColorLead = True
            End If
        End Set
    End Property
    Public Property BorderColorTrail() As System.Drawing.Color
        Get
            Return pBorderColorTrail
        End Get
        Set(ByVal Value As System.Drawing.Color)
            pBorderColorTrail = Value
            If UserChangesActive Then
                UserDefinedBorderColorTrail = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' SetBorder only ever assigns None or Solid here; DefineBorder and the deserializers can also
    ''' place Dashed or Dotted.
    ''' </summary>
    Public Property BorderStyleTop() As eBorderStyle
        Get
            Return pBorderStyleTop
        End Get
        Set(ByVal Value As eBorderStyle)
            pBorderStyleTop = Value
            If UserChangesActive Then
                UserDefinedBorderStyleTop = True
            End If
        End Set
    End Property
    Public Property BorderStyleBottom() As eBorderStyle
        Get
            Return pBorderStyleBottom
        End Get
        Set(ByVal Value As eBorderStyle)
            pBorderStyleBottom = Value
            If UserChangesActive Then
                UserDefinedBorderStyleBottom = True
            End If
        End Set
    End Property
    Public Property BorderStyleLead() As eBorderStyle
        Get
            Return pBorderStyleLead
        End Get
        Set(ByVal Value As eBorderStyle)
            pBorderStyleLead = Value
            If UserChangesActive Then
                UserDefinedBorderStyleLead = True
            End If
        End Set
    End Property
    Public Property BorderStyleTrail() As eBorderStyle
        Get
            Return pBorderStyleTrail
        End Get
        Set(ByVal Value As eBorderStyle)
            pBorderStyleTrail = Value
            If UserChangesActive Then
                UserDefinedBorderStyleTrail = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Written with Integer.ToString in every XML notation and read back with CInt, so only whole
    ''' numbers survive a round trip.
    ''' </summary>
    Public Property BorderWidthTop() As Integer
        Get
            Return pBorderWidthTop
        End Get
        Set(ByVal Value As Integer)
            pBorderWidthTop = Value
            If UserChangesActive Then
                UserDefinedBorderWidthTop = True
            End If
        End Set
    End Property
    Public Property BorderWidthBottom() As Integer
        Get
            Return pBorderWidthBottom
        End Get
        Set(ByVal Value As Integer)
            pBorderWidthBottom = Value
            If UserChangesActive Then
                UserDefinedBorderWidthBottom = True
            End If
        End Set
    End Property
    Public Property BorderWidthLead() As Integer
        Get
            Return pBorderWidthLead
        End Get
        Set(ByVal Value As Integer)
            pBorderWidthLead = Value
            If UserChangesActive Then
                UserDefinedBorderWidthLead = True
            End If
        End Set
    End Property
    Public Property BorderWidthTrail() As Integer
        Get
            Return pBorderWidthTrail
        End Get
        Set(ByVal Value As Integer)
            pBorderWidthTrail = Value
            If UserChangesActive Then
                UserDefinedBorderWidthTrail = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Besides direct assignment, DefineBorder changes this only when its padding flag argument is
    ''' True.
    ''' </summary>
    Public Property PaddingTop() As Integer
        Get
            Return pPaddingTop
        End Get
        Set(ByVal Value As Integer)
            pPaddingTop = Value
            If UserChangesActive Then
                UserDefinedPaddingTop = True
            End If
        End Set
    End Property
    Public Property PaddingBottom() As Integer
        Get
            Return pPaddingBottom
        End Get
        Set(ByVal Value As Integer)
            pPaddingBottom = Value
            If UserChangesActive Then
                UserDefinedPaddingBottom = True
            End If
        End Set
    End Property
    Public Property PaddingLead() As Integer
        Get
            Return pPaddingLead
        End Get
        Set(ByVal Value As Integer)
            pPaddingLead = Value
            If UserChangesActive Then
                UserDefinedPaddingLead = True
            End If
        End Set
    End Property
    Public Property PaddingTrail() As Integer
        Get
            Return pPaddingTrail
        End Get
        Set(ByVal Value As Integer)
            pPaddingTrail = Value
            If UserChangesActive Then
                UserDefinedPaddingTrail = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Joins all twenty formatting values, each preceded by a pipe, so the result starts with a
    ''' separator and has no trailing one. Name, Guid, DefaultStyle and the UserDefined flags are
    ''' not included, so two styles that differ only in those give the same string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim lRethVal As String = ""
        ' Enum values appear by member name, for example BeginOfLine, and Wrapping appears as True
        ' or False.
        lRethVal = lRethVal & "|" & pHorizontalAlign.ToString
        lRethVal = lRethVal & "|" & pVerticalAlign.ToString
        lRethVal = lRethVal & "|" & pWrapping.ToString
        lRethVal = lRethVal & "|" & pBackgroundColor.ToString
        ' Colors appear in System.Drawing.Color's own text form; a black top border, for example,
        ' contributes |Color [Black].
        lRethVal = lRethVal & "|" & pBorderColorTop.ToString
        lRethVal = lRethVal & "|" & pBorderColorBottom.ToString
        lRethVal = lRethVal & "|" & pBorderColorLead.ToString
        lRethVal = lRethVal & "|" & pBorderColorTrail.ToString
        lRethVal = lRethVal & "|" & pBorderStyleTop.ToString
        lRethVal = lRethVal & "|" & pBorderStyleBottom.ToString
        lRethVal = lRethVal & "|" & pBorderStyleLead.ToString
        lRethVal = lRethVal & "|" & pBorderStyleTrail.ToString
        lRethVal = lRethVal & "|" & pBorderWidthTop.ToString
        lRethVal = lRethVal & "|" & pBorderWidthBottom.ToString
        lRethVal = lRethVal & "|" & pBorderWidthLead.ToString
        lRethVal = lRethVal & "|" & pBorderWidthTrail.ToString
        lRethVal = lRethVal & "|" & pPaddingTop.ToString
        lRethVal = lRethVal & "|" & pPaddingBottom.ToString
        lRethVal = lRethVal & "|" & pPaddingLead.ToString
        lRethVal = lRethVal & "|" & pPaddingTrail.ToString
        Return lRethVal
    End Function


#Region "clone and equals"

    ''' <summary>
    ''' Builds a fresh style with the parameterless constructor and copies the twenty values through
    ''' the setters while UserChangesActive is off. The UserDefined flags are then copied one by
    ''' one, so the copy reports exactly the flags of the source. Equals compares the same twenty
    ''' values, so a clone always compares equal to its source.
    ''' </summary>
    Public Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As RDCellStyle
        Dim lRethvalue As New RDCellStyle

        ' Keeps the setters below from raising flags on the copy; the flags are set explicitly
        ' after the values.
        lRethvalue.UserChangesActive = False

        'Format properties
        lRethvalue.HorizontalAlign = pHorizontalAlign
        ' Values are copied in the same order as ToString lists them.
        lRethvalue.VerticalAlign = pVerticalAlign
        lRethvalue.Wrapping = pWrapping
        lRethvalue.BackgroundColor = pBackgroundColor
        lRethvalue.BorderColorTop = pBorderColorTop
        lRethvalue.BorderColorBottom = pBorderColorBottom
        lRethvalue.BorderColorLead = pBorderColorLead
        lRethvalue.BorderColorTrail = pBorderColorTrail
        lRethvalue.BorderStyleTop = pBorderStyleTop
        lRethvalue.BorderStyleBottom = pBorderStyleBottom
        lRethvalue.BorderStyleLead = pBorderStyleLead
        lRethvalue.BorderStyleTrail = pBorderStyleTrail
        lRethvalue.BorderWidthTop = pBorderWidthTop
        lRethvalue.BorderWidthBottom = pBorderWidthBottom
        lRethvalue.BorderWidthLead = pBorderWidthLead
        lRethvalue.BorderWidthTrail = pBorderWidthTrail
        lRethvalue.PaddingTop = pPaddingTop
        lRethvalue.PaddingBottom = pPaddingBottom
        lRethvalue.PaddingLead = pPaddingLead
        lRethvalue.PaddingTrail = pPaddingTrail

        'UserDefined
        lRethvalue.UserDefinedHorizontalAlign = UserDefinedHorizontalAlign
        ' Each flag is copied as is, so a property that was never edited on the source is also not
        ' user-defined on the copy.
        lRethvalue.UserDefinedVerticalAlign = UserDefinedVerticalAlign
        lRethvalue.UserDefinedWrapping = UserDefinedWrapping
        lRethvalue.UserDefinedBackgroundColor = UserDefinedBackgroundColor
        lRethvalue.UserDefinedBorderColorTop = UserDefinedBorderColorTop
        lRethvalue.UserDefinedBorderColorBottom = UserDefinedBorderColorBottom
        lRethvalue.UserDefinedBorderColorLead = UserDefinedBorderColorLead
        lRethvalue.UserDefinedBorderColorTrail = UserDefinedBorderColorTrail
        lRethvalue.UserDefinedBorderStyleTop = UserDefinedBorderStyleTop
        lRethvalue.UserDefinedBorderStyleBottom = UserDefinedBorderStyleBottom
        lRethvalue.UserDefinedBorderStyleLead = UserDefinedBorderStyleLead
        lRethvalue.UserDefinedBorderStyleTrail = UserDefinedBorderStyleTrail
        lRethvalue.UserDefinedBorderWidthTop = UserDefinedBorderWidthTop
        lRethvalue.UserDefinedBorderWidthBottom = UserDefinedBorderWidthBottom
        lRethvalue.UserDefinedBorderWidthLead = UserDefinedBorderWidthLead
        lRethvalue.UserDefinedBorderWidthTrail = UserDefinedBorderWidthTrail
        lRethvalue.UserDefinedPaddingTop = UserDefinedPaddingTop
        lRethvalue.UserDefinedPaddingBottom = UserDefinedPaddingBottom
        lRethvalue.UserDefinedPaddingLead = UserDefinedPaddingLead
        lRethvalue.UserDefinedPaddingTrail = UserDefinedPaddingTrail

        ' A clone never inherits the source's name. When the source is itself a default format,
        ' the clone points back to it by its Guid, so the clone's serialized form is a difference
        ' against that source whenever RDReportCommon.RDFormats can resolve that key. Otherwise
        ' the clone reuses the source's DefaultStyle if one is set.
        lRethvalue.Name = ""
        If isDefaultFormat Then
            lRethvalue.DefaultStyle = Me.Guid
        Else
            If DefaultStyle <> String.Empty Then
                lRethvalue.DefaultStyle = DefaultStyle
            End If
        End If
        ' Switched on only after all copying, so later edits on the clone count as user-defined.
        lRethvalue.UserChangesActive = True
        Return lRethvalue
    End Function
    ''' <summary>
    ''' Resets all twenty UserDefined flags without touching any formatting value. The style keeps
    ''' its look, but no property counts as user-defined until a setter runs again with
    ''' UserChangesActive on.
    ''' </summary>
    Public Sub ClearUserChanges()
        UserDefinedHorizontalAlign = False
        UserDefinedVerticalAlign = False
        UserDefinedWrapping = False
        UserDefinedBackgroundColor = False
        UserDefinedBorderColorTop = False
        UserDefinedBorderColorBottom = False
        UserDefinedBorderColorLead = False
        UserDefinedBorderColorTrail = False
        UserDefinedBorderStyleTop = False
        UserDefinedBorderStyleBottom = False
        UserDefinedBorderStyleLead = False
        UserDefinedBorderStyleTrail = False
        UserDefinedBorderWidthTop = False
        UserDefinedBorderWidthBottom = False
        UserDefinedBorderWidthLead = False
        UserDefinedBorderWidthTrail = False
        UserDefinedPaddingTop = False
        UserDefinedPaddingBottom = False
        UserDefinedPaddingLead = False
        UserDefinedPaddingTrail = False
    End Sub

#End Region


    ''' <summary>
    ''' Builds a compact code string. Example: Center, Top, wrapping on, Solid top and lead borders
    ''' and a Dashed bottom give HA=C VA=T WR BR=TL. Only Solid sides are listed, in the order top,
    ''' bottom, lead as L and trail as R. An alignment value outside the enum adds nothing after HA=
    ''' or VA= and only logs a debug failure.
    ''' </summary>
    Public ReadOnly Property Text() As String
        Get
            Dim lRetVal As String = ""
            lRetVal = lRetVal & "HA="
            Select Case HorizontalAlign
                Case eHAlignVal.BeginOfLine
                    lRetVal = lRetVal & "BoL"
                Case eHAlignVal.Center
                    lRetVal = lRetVal & "C"
                Case eHAlignVal.EndOfLine
                    lRetVal = lRetVal & "EoL"
                Case eHAlignVal.Left
                    lRetVal = lRetVal & "L"
                Case eHAlignVal.Right
                    lRetVal = lRetVal & "R"
                Case Else
                    Log.Debug.Fail("Align?", "")
            End Select
            lRetVal = lRetVal & " VA="
            Select Case VerticalAlign
                Case eVAlignVal.Bottom
                    lRetVal = lRetVal & "B"
                Case eVAlignVal.Middle
                    lRetVal = lRetVal & "M"
                Case eVAlignVal.Top
                    lRetVal = lRetVal & "T"
                Case Else
                    Log.Debug.Fail("Align?", "")
            End Select
            ' WR appears only when wrapping is on; nothing is written for off.
            If Wrapping Then
                lRetVal = lRetVal & " WR"
            End If
            Dim lSBorder As String = ""
            If BorderStyleTop = eBorderStyle.Solid Then
                lSBorder = lSBorder + "T"
            End If
            If BorderStyleBottom = eBorderStyle.Solid Then
                lSBorder = lSBorder + "B"
            End If
            If BorderStyleLead = eBorderStyle.Solid Then
                lSBorder = lSBorder + "L"
            End If
            If BorderStyleTrail = eBorderStyle.Solid Then
                lSBorder = lSBorder + "R"
            End If
            ' The BR part is dropped entirely when no side is Solid, so a style without borders
            ' ends right after its alignment or WR code.
            If lSBorder.Length > 0 Then
                lRetVal = lRetVal & " BR=" & lSBorder
            End If
            Return lRetVal
        End Get
    End Property

    ''' <summary>
    ''' Builds a readable description; every label comes from RDCommon.GetTextFromBW, called with a
    ''' numeric key and an English text. The parts follow in the order background, horizontal
    ''' alignment, vertical alignment, wrapping and borders, separated by commas.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Dim lRetVal As String = ""
            lRetVal = lRetVal & RDCommon.GetTextFromBW("018", "Cell", "", "", "", "") & ": "
            ' Color.Empty, the unset state left by the constructor, skips the background part
            ' entirely. Any other color is shown in the form produced by
            ' ColorConversion.ColorToHTMLColor.
            If Not BackgroundColor.IsEmpty Then
                lRetVal = lRetVal & RDCommon.GetTextFromBW("360", "BackgroundColor", "", "", "", "") & ": "
                lRetVal = lRetVal & ColorConversion.ColorToHTMLColor(BackgroundColor, False) & ", "
            End If

            lRetVal = lRetVal & RDCommon.GetTextFromBW("364", "Horizontal Alignment", "", "", "", "") & ": "
            ' Same five alignments as Text, but each with its own label; an unknown value adds no
            ' label and logs a debug failure.
            Select Case HorizontalAlign
                Case eHAlignVal.BeginOfLine
                    lRetVal = lRetVal & RDCommon.GetTextFromBW("366", "Begin of Line", "", "", "", "")
                Case eHAlignVal.Center
                    lRetVal = lRetVal & RDCommon.GetTextFromBW("337", "Center", "", "", "", "")
                Case eHAlignVal.EndOfLine
                    lRetVal = lRetVal & RDCommon.GetTextFromBW("367", "End of Line", "", "", "", "")
                Case eHAlignVal.Left
                    lRetVal = lRetVal & RDCommon.GetTextFromBW("447", "Left", "", "", "", "")
                Case eHAlignVal.Right
                    lRetVal = lRetVal & RDCommon.GetTextFromBW("448", "Right", "", "", "", "")
                Case Else
                    Log.Debug.Fail("Align?", "")
            End Select

            lRetVal = lRetVal & ", " & RDCommon.GetTextFromBW("365", ", Vertical Alignment", "", "", "", "") & ": "
            Select Case VerticalAlign
                Case eVAlignVal.Bottom
                    lRetVal = lRetVal & RDCommon.GetTextFromBW("450", "Bottom", "", "", "", "")
                Case eVAlignVal.Middle
                    lRetVal = lRetVal & RDCommon.GetTextFromBW("340", "Middle", "", "", "", "")
                Case eVAlignVal.Top
                    lRetVal = lRetVal & RDCommon.GetTextFromBW("449", "Top", "", "", "", "")
                Case Else
                    Log.Debug.Fail("Align?", "")
            End Select

            lRetVal = lRetVal & ", " & RDCommon.GetTextFromBW("368", "Word Wrapping", "", "", "", "") & ": "
            ' Wrapping is always reported, as one of two labels for on and off.
            If Wrapping Then
                lRetVal = lRetVal & RDCommon.GetTextFromBW("371", "on", "", "", "", "")
            Else
                lRetVal = lRetVal & RDCommon.GetTextFromBW("372", "off", "", "", "", "")
            End If

            ' Each side whose style is not None contributes its label followed by style, width in
            ' px and color name in parentheses. Example: a Dotted lead border of width 2 in red
            ' gives the lead label followed by (Dotted, 2 px, Red).
            Dim lSBorder As String = ""
            If BorderStyleTop <> eBorderStyle.None Then
                lSBorder = lSBorder & RDCommon.GetTextFromBW("449", "Top", "", "", "", "") & " (" & BorderStyleTop.ToString & ", " & BorderWidthTop.ToString & " px, " & BorderColorTop.Name & ")"
            End If
            If BorderStyleBottom <> eBorderStyle.None Then
                ' The separator goes in front of a side only when an earlier side has already been
                ' written, so the list has no leading comma.
                If lSBorder.Length > 0 Then lSBorder = lSBorder + ", "
                lSBorder = lSBorder & RDCommon.GetTextFromBW("450", "Bottom", "", "", "", "") & " (" & BorderStyleBottom.ToString & ", " & BorderWidthBottom.ToString & " px, " & BorderColorBottom.Name & ")"
            End If
            If BorderStyleLead <> eBorderStyle.None Then
                If lSBorder.Length > 0 Then lSBorder = lSBorder + ", "
                lSBorder = lSBorder & RDCommon.GetTextFromBW("447", "Left", "", "", "", "") & " (" & BorderStyleLead.ToString & ", " & BorderWidthLead.ToString & " px, " & BorderColorLead.Name & ")"
            End If
            If BorderStyleTrail <> eBorderStyle.None Then
                If lSBorder.Length > 0 Then lSBorder = lSBorder + ", "
                lSBorder = lSBorder & RDCommon.GetTextFromBW("448", "Right", "", "", "", "") & " (" & BorderStyleTrail.ToString & ", " & BorderWidthTrail.ToString & " px, " & BorderColorTrail.Name & ")"
            End If
            ' When all four sides are None the whole Borders section is left out.
            If lSBorder.Length > 0 Then
                lRetVal = lRetVal & ", " & RDCommon.GetTextFromBW("344", "Borders", "", "", "", "") & ": " & lSBorder
            End If
            Return lRetVal
        End Get
    End Property

    ''' <summary>
    ''' Moves the style from theme iOldStyle to iNewStyle while UserChangesActive is off, so the
    ''' adjustments are not recorded as user choices. A value is replaced only while it still equals
    ''' what the old theme supplied, which keeps values that differ from the old theme. With no old
    ''' theme every theme-driven value is taken from the new theme. iNewStyle is read without a
    ''' check, so it must not be Nothing.
    ''' </summary>
    Public Overrides Sub SwitchTheme(ByVal iOldStyle As BExSemanticStyle, ByVal iNewStyle As BExSemanticStyle)
        UserChangesActive = False

        ' OrElse makes sure iOldStyle is not read when it is Nothing. Otherwise the text forms of
        ' the current background and the old theme's system color are compared; when they match,
        ' the background is replaced by the new theme's color, and a different background is left
        ' as it is.
        If iOldStyle Is Nothing OrElse BackgroundColor.ToString = iOldStyle.BackColor.SystemColor.ToString Then 'default value relative to the current theme
            BackgroundColor = iNewStyle.BackColor.SystemColor
        End If
        If iOldStyle IsNot Nothing Then
            Log.Debug.Assert(iOldStyle.VerticalAlignment = BExSemanticStyle.BExVerticalAlignment.Bottom Or _
            iOldStyle.VerticalAlignment = BExSemanticStyle.BExVerticalAlignment.Top Or _
            iOldStyle.VerticalAlignment = BExSemanticStyle.BExVerticalAlignment.Middle, "No information provided", "")

        End If
        ' True when the current vertical alignment equals the old theme's, or when there is no old
        ' theme. Example: old theme Bottom and style Bottom give True, so the new theme's
        ' alignment is applied; old theme Bottom and style Top give False, so Top is kept.
        Dim lVerticalAlignmentIsDefaultValue As Boolean = False
        If iOldStyle IsNot Nothing Then
            If VerticalAlign = eVAlignVal.Bottom And iOldStyle.VerticalAlignment = BExSemanticStyle.BExVerticalAlignment.Bottom Then
                lVerticalAlignmentIsDefaultValue = True
            ElseIf VerticalAlign = eVAlignVal.Top And iOldStyle.VerticalAlignment = BExSemanticStyle.BExVerticalAlignment.Top Then
                lVerticalAlignmentIsDefaultValue = True
            ElseIf VerticalAlign = eVAlignVal.Middle And iOldStyle.VerticalAlignment = BExSemanticStyle.BExVerticalAlignment.Middle Then
                lVerticalAlignmentIsDefaultValue = True
            End If
        Else
            lVerticalAlignmentIsDefaultValue = True
        End If

        ' Maps the new theme's alignment one to one; any other value logs a debug failure and
        ' leaves VerticalAlign unchanged.
        If lVerticalAlignmentIsDefaultValue Then 'default value relative to the current theme
            Select Case iNewStyle.VerticalAlignment
                Case BExSemanticStyle.BExVerticalAlignment.Top
                    VerticalAlign = eVAlignVal.Top
                Case BExSemanticStyle.BExVerticalAlignment.Middle
                    VerticalAlign = eVAlignVal.Middle
                Case BExSemanticStyle.BExVerticalAlignment.Bottom
                    VerticalAlign = eVAlignVal.Bottom
                Case Else
                    Log.Debug.Fail("not supported", "")
            End Select
        End If

        ' Only on first application, when there is no old theme: the theme's left alignment
        ' becomes BeginOfLine, right becomes EndOfLine and center becomes Center. With an old
        ' theme the horizontal alignment is never changed here, whatever its value.
        If iOldStyle Is Nothing Then
            Select Case iNewStyle.HorizontalAlignment
                Case BExSemanticStyle.BExHorizontalAlignment.Left
                    HorizontalAlign = eHAlignVal.BeginOfLine
                Case BExSemanticStyle.BExHorizontalAlignment.Center
                    HorizontalAlign = eHAlignVal.Center
                Case BExSemanticStyle.BExHorizontalAlignment.Right
                    HorizontalAlign = eHAlignVal.EndOfLine
                Case Else
                    Log.Debug.Fail("not supported", "")
            End Select
        End If
        ' Tracking is switched back on only at the end of the switch, so edits made afterwards
        ' count as user-defined again.
        UserChangesActive = True
    End Sub


    ''' <summary>
    ''' Applies style, width, color and padding to one side, each part only when its flag argument
    ''' is True, so a caller can, for example, update only the color. All assignments go through the
    ''' public setters, so while UserChangesActive is on each part written is also marked
    ''' user-defined.
    ''' </summary>
    Public Sub DefineBorder(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        Select Case iBorderType
            Case RDReportCommon.eBorderOrientation.Top
                ' Example: DefineBorder(Top, Dashed, 2, Red, 4, True, False, True, False) sets the
                ' top style to Dashed and the top color to Red but keeps the top width and
                ' padding.
                If lUserDefinedBorderStyle Then
                    BorderStyleTop = lStyle
                End If
                If lUserDefinedBorderWidth Then
                    BorderWidthTop = lWidth
                End If
                If lUserDefinedBorderColor Then
                    BorderColorTop = lColor
                End If
                If lUserDefinedPadding Then
                    PaddingTop = lPadding
                End If
            Case RDReportCommon.eBorderOrientation.Bottom
                If lUserDefinedBorderStyle Then
                    BorderStyleBottom = lStyle
                End If
                If lUserDefinedBorderWidth Then
                    BorderWidthBottom = lWidth
                End If
                If lUserDefinedBorderColor Then
                    BorderColorBottom = lColor
                End If
                If lUserDefinedPadding Then
                    PaddingBottom = lPadding
                End If
            Case RDReportCommon.eBorderOrientation.Left
                If lUserDefinedBorderStyle Then
                    BorderStyleLead = lStyle
                End If
                If lUserDefinedBorderWidth Then
                    BorderWidthLead = lWidth
                End If
                If lUserDefinedBorderColor Then
                    BorderColorLead = lColor
                End If
                If lUserDefinedPadding Then
                    PaddingLead = lPadding
                End If
            Case RDReportCommon.eBorderOrientation.Right
                If lUserDefinedBorderStyle Then
                    BorderStyleTrail = lStyle
                End If
                If lUserDefinedBorderWidth Then
                    BorderWidthTrail = lWidth
                End If
                If lUserDefinedBorderColor Then
                    BorderColorTrail = lColor
                End If
                If lUserDefinedPadding Then
                    PaddingTrail = lPadding
                End If
            ' None and All both apply the same arguments to the four sides, in the order top,
            ' bottom, left, right. Unlike in SetBorder, None does not remove borders here; the
            ' lStyle argument decides what each side gets.
            Case RDReportCommon.eBorderOrientation.None, RDReportCommon.eBorderOrientation.All
                DefineBorder(RDReportCommon.eBorderOrientation.Top, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                DefineBorder(RDReportCommon.eBorderOrientation.Bottom, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                DefineBorder(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                DefineBorder(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
            Case Else
                Log.Debug.Fail("Case Else", "")
        End Select
    End Sub

    ''' <summary>
    ''' Turns one side's border on as Solid or off as None; width, color and padding stay as they
    ''' are. All recurses into the four sides with the same iRemove. None recurses into All with
    ''' iRemove forced to True, so SetBorder(None) clears every side whatever iRemove says.
    ''' </summary>
    Public Sub SetBorder(ByVal iBorderType As RDReportCommon.eBorderOrientation, Optional ByVal iRemove As Boolean = False)
        Select Case iBorderType
            ' The setters raise the matching UserDefinedBorderStyle flag while tracking is on,
            ' even when the side already had that style.
            Case RDReportCommon.eBorderOrientation.Top
                If iRemove Then
                    BorderStyleTop = eBorderStyle.None
                Else
                    BorderStyleTop = eBorderStyle.Solid
                End If
            Case RDReportCommon.eBorderOrientation.Bottom
                If iRemove Then
                    BorderStyleBottom = eBorderStyle.None
                Else
                    BorderStyleBottom = eBorderStyle.Solid
                End If
            Case RDReportCommon.eBorderOrientation.Left
                If iRemove Then
                    BorderStyleLead = eBorderStyle.None
                Else
                    BorderStyleLead = eBorderStyle.Solid
                End If
            Case RDReportCommon.eBorderOrientation.Right
                If iRemove Then
                    BorderStyleTrail = eBorderStyle.None
                Else
                    BorderStyleTrail = eBorderStyle.Solid
                End If
            Case RDReportCommon.eBorderOrientation.All
                SetBorder(RDReportCommon.eBorderOrientation.Top, iRemove)
                SetBorder(RDReportCommon.eBorderOrientation.Bottom, iRemove)
                SetBorder(RDReportCommon.eBorderOrientation.Left, iRemove)
                SetBorder(RDReportCommon.eBorderOrientation.Right, iRemove)
            Case RDReportCommon.eBorderOrientation.None
                SetBorder(RDReportCommon.eBorderOrientation.All, True)
            Case Else
                Log.Trace.Fail("else?", "")
        End Select
    End Sub

    Public Sub appendXML(ByVal iXMLParent As System.Xml.XmlElement, Optional ByVal iStyleRef As Boolean = False)

        ' The element is created in RDReportCommon.RIXMLDocument, so iXMLParent must belong to
        ' that same document; XmlNode.AppendChild throws ArgumentException for a node created by
        ' another document.
        Dim lRDCellStyleNode As System.Xml.XmlElement = RDReportCommon.RIXMLDocument.CreateElement("cellstyle")
        iXMLParent.AppendChild(lRDCellStyleNode)

        ' With iStyleRef False the element carries the style's name and its property children.
        If iStyleRef = False Then
            lRDCellStyleNode.SetAttribute("name", Name)
            appendPropXml(lRDCellStyleNode)
        Else
            ' With iStyleRef True a default format is written only as a ref to its name without
            ' any properties, and any other style is written as property children with no name
            ' attribute.
            If isDefaultFormat Then
                lRDCellStyleNode.SetAttribute("ref", Name)
            Else
                appendPropXml(lRDCellStyleNode)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes the properties as child elements, each with a value attribute. For a non-default
    ''' style whose DefaultStyle resolves to a cell style, the element gets a ref to that style's
    ''' name and only the properties that differ from it. Otherwise every property is written.
    ''' Example: a style that differs from its default only by PaddingTop 8 produces the ref plus a
    ''' single paddingtop element with value 8.
    ''' </summary>
    Private Sub appendPropXml(ByVal iXMLParent As System.Xml.XmlElement)

        Dim lRDCellStyleDetNode As System.Xml.XmlElement  'To which the color configuration is appended.
        Dim lRDAlignNode As System.Xml.XmlElement  'To which the alignment configuration is appended.

        ' tarstyle stays Nothing for default formats and for styles without DefaultStyle, which
        ' sends both to the full write further down.
        Dim tarstyle As RDCellStyle
        If isDefaultFormat = False Then
            If DefaultStyle <> String.Empty Then
                tarstyle = RDReportCommon.cRDCellStyle(RDReportCommon.RDFormats(DefaultStyle))
                ' If the lookup yields Nothing the failure is logged, and the style is then
                ' written in full and without a ref.
                If tarstyle Is Nothing Then
                    Log.Debug.Fail("default is nothing", "")
                End If
            Else
                tarstyle = Nothing
            End If
        Else
            tarstyle = Nothing
        End If


        ' Child elements are created in the same shared document that appendXML used for the
        ' parent element.
        Dim l As System.Xml.XmlDocument = RDReportCommon.RIXMLDocument

        If isDefaultFormat = False Then
            If tarstyle IsNot Nothing Then
                iXMLParent.SetAttribute("ref", tarstyle.Name)
            End If
        End If

        ' tarstyle exists only for non-default styles, so inside this branch each isDefaultFormat
        ' test passes and every property is compared on its own; a value equal to the referenced
        ' style's produces no element.
        If tarstyle IsNot Nothing Then
            If isDefaultFormat = False Then
                ' Colors are compared with Color.Equals here and written with
                ' ColorConversion.ColorToHTMLColor, the same call Description uses but with True
                ' as the second argument.
                If BackgroundColor.Equals(tarstyle.BackgroundColor) = False Then
                    lRDCellStyleDetNode = l.CreateElement("backgroundcolor")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", ColorConversion.ColorToHTMLColor(BackgroundColor, True))
                End If
            End If

            If isDefaultFormat = False Then
                If BorderColorTop.Equals(tarstyle.BorderColorTop) = False Then
                    lRDCellStyleDetNode = l.CreateElement("bordercolortop")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", ColorConversion.ColorToHTMLColor(BorderColorTop, True))
                End If
            End If
            If isDefaultFormat = False Then
                If BorderColorBottom.Equals(tarstyle.BorderColorBottom) = False Then
                    lRDCellStyleDetNode = l.CreateElement("bordercolorbottom")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", ColorConversion.ColorToHTMLColor(BorderColorBottom, True))
                End If
            End If
            If isDefaultFormat = False Then
                If BorderColorLead.Equals(tarstyle.BorderColorLead) = False Then
                    lRDCellStyleDetNode = l.CreateElement("bordercolorlead")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", ColorConversion.ColorToHTMLColor(BorderColorLead, True))
                End If
            End If
            If isDefaultFormat = False Then
                If BorderColorTrail.Equals(tarstyle.BorderColorTrail) = False Then
                    lRDCellStyleDetNode = l.CreateElement("bordercolortrail")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", ColorConversion.ColorToHTMLColor(BorderColorTrail, True))
                End If
            End If

            If isDefaultFormat = False Then
                ' Enum names are lower-cased, so Dashed is written as dashed, unlike Serialize,
                ' which keeps the original casing.
                If BorderStyleTop.Equals(tarstyle.BorderStyleTop) = False Then
                    lRDCellStyleDetNode = l.CreateElement("borderstyletop")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", BorderStyleTop.ToString.ToLower)
                End If
            End If
            If isDefaultFormat = False Then
                If BorderStyleBottom.Equals(tarstyle.BorderStyleBottom) = False Then
                    lRDCellStyleDetNode = l.CreateElement("borderstylebottom")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", BorderStyleBottom.ToString.ToLower)
                End If

            End If
            If isDefaultFormat = False Then
                If BorderStyleLead.Equals(tarstyle.BorderStyleLead) = False Then
                    lRDCellStyleDetNode = l.CreateElement("borderstylelead")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", BorderStyleLead.ToString.ToLower)
                End If
            End If
            If isDefaultFormat = False Then
                If BorderStyleTrail.Equals(tarstyle.BorderStyleTrail) = False Then
                    lRDCellStyleDetNode = l.CreateElement("borderstyletrail")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", BorderStyleTrail.ToString.ToLower)
                End If
            End If


            If isDefaultFormat = False Then
                ' Widths and paddings are compared as integers and written with Integer.ToString.
                If BorderWidthTop.Equals(tarstyle.BorderWidthTop) = False Then
                    lRDCellStyleDetNode = l.CreateElement("borderwidthtop")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", BorderWidthTop.ToString)
                End If

            End If
            If isDefaultFormat = False Then

                If BorderWidthBottom.Equals(tarstyle.BorderWidthBottom) = False Then
                    lRDCellStyleDetNode = l.CreateElement("borderwidthbottom")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", BorderWidthBottom.ToString)
                End If
            End If
            If isDefaultFormat = False Then

                If BorderWidthLead.Equals(tarstyle.BorderWidthLead) = False Then
                    lRDCellStyleDetNode = l.CreateElement("borderwidthlead")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", BorderWidthLead.ToString)
                End If
            End If
            If isDefaultFormat = False Then

                If BorderWidthTrail.Equals(tarstyle.BorderWidthTrail) = False Then
                    lRDCellStyleDetNode = l.CreateElement("borderwidthtrail")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", BorderWidthTrail.ToString)
                End If
            End If


            If isDefaultFormat = False Then
                If PaddingTop.Equals(tarstyle.PaddingTop) = False Then
                    lRDCellStyleDetNode = l.CreateElement("paddingtop")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", PaddingTop.ToString)
                End If
            End If
            If isDefaultFormat = False Then
                If PaddingBottom.Equals(tarstyle.PaddingBottom) = False Then
                    lRDCellStyleDetNode = l.CreateElement("paddingbottom")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", PaddingBottom.ToString)
                End If
            End If
            If isDefaultFormat = False Then
                If PaddingLead.Equals(tarstyle.PaddingLead) = False Then
                    lRDCellStyleDetNode = l.CreateElement("paddinglead")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", PaddingLead.ToString)
                End If
            End If
            If isDefaultFormat = False Then
                If PaddingTrail.Equals(tarstyle.PaddingTrail) = False Then
                    lRDCellStyleDetNode = l.CreateElement("paddingtrail")
                    iXMLParent.AppendChild(lRDCellStyleDetNode)
                    lRDCellStyleDetNode.SetAttribute("value", PaddingTrail.ToString)
                End If
            End If

            If isDefaultFormat = False Then
                ' Alignment names are lower-cased in the same way as border styles, for example
                ' beginofline.
                If HorizontalAlign.Equals(tarstyle.HorizontalAlign) = False Then
                    lRDAlignNode = l.CreateElement("horizontalalign")
                    iXMLParent.AppendChild(lRDAlignNode)
                    lRDAlignNode.SetAttribute("value", HorizontalAlign.ToString.ToLower)
                End If
            End If
            If isDefaultFormat = False Then
                If VerticalAlign.Equals(tarstyle.VerticalAlign) = False Then
                    lRDAlignNode = l.CreateElement("verticalalign")
                    iXMLParent.AppendChild(lRDAlignNode)
                    lRDAlignNode.SetAttribute("value", VerticalAlign.ToString.ToLower)
                End If

            End If
            If isDefaultFormat = False Then
                If Wrapping.Equals(tarstyle.Wrapping) = False Then
                    lRDAlignNode = l.CreateElement("wrapping")
                    iXMLParent.AppendChild(lRDAlignNode)
                    ' Booleans are written in lower case, true or false.
                    lRDAlignNode.SetAttribute("value", Wrapping.ToString.ToLower)

                End If
            End If

        Else
            'append all properties
            lRDCellStyleDetNode = l.CreateElement("backgroundcolor")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            ' In the full write the background is written even when it is Color.Empty, so every
            ' style written this way carries all twenty values, in the same order as the
            ' difference branch above.
            lRDCellStyleDetNode.SetAttribute("value", ColorConversion.ColorToHTMLColor(BackgroundColor, True))

            'Border Color
            lRDCellStyleDetNode = l.CreateElement("bordercolortop")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", ColorConversion.ColorToHTMLColor(BorderColorTop, True))

            lRDCellStyleDetNode = l.CreateElement("bordercolorbottom")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", ColorConversion.ColorToHTMLColor(BorderColorBottom, True))

            lRDCellStyleDetNode = l.CreateElement("bordercolorlead")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", ColorConversion.ColorToHTMLColor(BorderColorLead, True))

            lRDCellStyleDetNode = l.CreateElement("bordercolortrail")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", ColorConversion.ColorToHTMLColor(BorderColorTrail, True))

            'Border Style
            lRDCellStyleDetNode = l.CreateElement("borderstyletop")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", BorderStyleTop.ToString.ToLower)

            lRDCellStyleDetNode = l.CreateElement("borderstylebottom")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", BorderStyleBottom.ToString.ToLower)

            lRDCellStyleDetNode = l.CreateElement("borderstylelead")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", BorderStyleLead.ToString.ToLower)

            lRDCellStyleDetNode = l.CreateElement("borderstyletrail")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", BorderStyleTrail.ToString.ToLower)


            'Width
            lRDCellStyleDetNode = l.CreateElement("borderwidthtop")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", BorderWidthTop.ToString)

            lRDCellStyleDetNode = l.CreateElement("borderwidthbottom")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", BorderWidthBottom.ToString)

            lRDCellStyleDetNode = l.CreateElement("borderwidthlead")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", BorderWidthLead.ToString)

            lRDCellStyleDetNode = l.CreateElement("borderwidthtrail")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", BorderWidthTrail.ToString)

            'padding Distances
            lRDCellStyleDetNode = l.CreateElement("paddingtop")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", PaddingTop.ToString)

            lRDCellStyleDetNode = l.CreateElement("paddingbottom")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", PaddingBottom.ToString)

            lRDCellStyleDetNode = l.CreateElement("paddinglead")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", PaddingLead.ToString)

            lRDCellStyleDetNode = l.CreateElement("paddingtrail")
            iXMLParent.AppendChild(lRDCellStyleDetNode)
            lRDCellStyleDetNode.SetAttribute("value", PaddingTrail.ToString)

            lRDAlignNode = l.CreateElement("horizontalalign")
            iXMLParent.AppendChild(lRDAlignNode)
            lRDAlignNode.SetAttribute("value", HorizontalAlign.ToString.ToLower)

            lRDAlignNode = l.CreateElement("verticalalign")
            iXMLParent.AppendChild(lRDAlignNode)
            lRDAlignNode.SetAttribute("value", VerticalAlign.ToString.ToLower)

            lRDAlignNode = l.CreateElement("wrapping")
            iXMLParent.AppendChild(lRDAlignNode)
            lRDAlignNode.SetAttribute("value", Wrapping.ToString.ToLower)
        End If

        ' Clears only the local reference; the shared RIXMLDocument itself is left untouched.
        l = Nothing
    End Sub

    ''' <summary>
    ''' Compares only the twenty formatting values; Name, Guid, DefaultStyle, the default flag and
    ''' the UserDefined flags are ignored. Nothing, or any object that is not an RDCellStyle, gives
    ''' False. The comparison stops at the first differing value.
    ''' </summary>
    Public Overloads Function Equals(ByVal iObject As Object) As Boolean
        If iObject Is Nothing Then
            Return False
        ElseIf TypeOf iObject Is RDCellStyle Then
            Dim iNavigationSetting As RDCellStyle = CType(iObject, RDCellStyle)
            If pHorizontalAlign <> iNavigationSetting.HorizontalAlign Then
                Return False
            ElseIf pVerticalAlign <> iNavigationSetting.VerticalAlign Then
                Return False
            ElseIf pWrapping <> iNavigationSetting.Wrapping Then
                Return False
            ElseIf pBackgroundColor.Name.Equals(iNavigationSetting.BackgroundColor.Name) = False Then
                Return False
            ElseIf pBorderColorTop.Equals(iNavigationSetting.BorderColorTop) = False Then
                Return False
            ElseIf pBorderColorBottom.Equals(iNavigationSetting.BorderColorBottom) = False Then
                Return False
            ElseIf pBorderColorLead.Equals(iNavigationSetting.BorderColorLead) = False Then
                Return False
            ElseIf pBorderColorTrail.Equals(iNavigationSetting.BorderColorTrail) = False Then
                Return False
            ElseIf pBorderStyleTop <> iNavigationSetting.BorderStyleTop Then
                Return False
            ElseIf pBorderStyleBottom <> iNavigationSetting.BorderStyleBottom Then
                Return False
            ElseIf pBorderStyleLead <> iNavigationSetting.BorderStyleLead Then
                Return False
            ElseIf pBorderStyleTrail <> iNavigationSetting.BorderStyleTrail Then
                Return False
            ElseIf pBorderWidthTop <> iNavigationSetting.BorderWidthTop Then
                Return False
            ElseIf pBorderWidthBottom <> iNavigationSetting.BorderWidthBottom Then
                Return False
            ElseIf pBorderWidthLead <> iNavigationSetting.BorderWidthLead Then
                Return False
            ElseIf pBorderWidthTrail <> iNavigationSetting.BorderWidthTrail Then
                Return False
            ElseIf pPaddingTop <> iNavigationSetting.PaddingTop Then
                Return False
            ElseIf pPaddingBottom <> iNavigationSetting.PaddingBottom Then
                Return False
            ElseIf pPaddingLead <> iNavigationSetting.PaddingLead Then
                Return False
            ElseIf pPaddingTrail <> iNavigationSetting.PaddingTrail Then
                Return False
            Else
                Return True
            End If
        End If
        ' Reached only when iObject is not an RDCellStyle.
        Return False
    End Function

#Region "Serialization Layer"
    ''' <summary>
    ''' Picks the notation from the shared RDReportCommon.Version: 26 or higher gives the
    ''' attribute-based short notation, any lower value the element-per-property full notation.
    ''' Deserialize applies the same test, so a stored style is read with the matching reader only
    ''' while that value selects the same branch.
    ''' </summary>
    Public Overrides Function Serialize() As System.Xml.XmlElement
        If RDReportCommon.Version >= 26 Then
            Return SerializeShortNotation()
        Else
            Return SerializeFullTags()
        End If
    End Function

    ''' <summary>
    ''' Writes a CellStyle element with a Guid child and the values as short attributes: hAl, vAl
    ''' and wr; bgc; bc, bs and bw followed by t, b, l or r for the per-side color, style and width;
    ''' and pt, pb, pl and pr for padding. When the default style resolves, a DefSt child names it
    ''' and only differing values are written; otherwise all values are written. UserDefined flags
    ''' are not stored in this notation.
    ''' </summary>
    Private Function SerializeShortNotation() As System.Xml.XmlElement
        Dim lRessource As System.Xml.XmlElement
        lRessource = RDReportCommon.CreateXmlNode("CellStyle", "")
        ' The Guid is always a child element, never an attribute, and DeserializeShortNotation
        ' requires it.
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("Guid", Guid))
        ' name and isDef are written only when set; DeserializeShortNotation reads their absence
        ' as an empty name and a non-default format.
        If Name <> String.Empty Then
            lRessource.SetAttribute("name", Name)
        End If
        If isDefaultFormat Then
            lRessource.SetAttribute("isDef", isDefaultFormat.ToString)
        End If
        ' A DefaultStyle key missing from RDFormats leaves lDefaultStyle as Nothing, and so does
        ' an exception during the conversion, which is logged instead of thrown. Either way all
        ' values are written in full.
        Dim lDefaultStyle As RDCellStyle = Nothing
        If DefaultStyle <> String.Empty AndAlso RDReportCommon.RDFormats.ContainsKey(DefaultStyle) Then
            Try
                lDefaultStyle = RDReportCommon.cRDCellStyle(RDReportCommon.RDFormats(DefaultStyle))
            Catch ex As Exception
                Log.Trace.Exception(ex, "Inconsistency in Cell Styles")
            End Try
        End If

        ' lDefaultStyle is only set for a non-empty key, so DefSt is always written in this
        ' branch. For a default format that still resolves a default style, this branch writes
        ' DefSt and no value attributes, because every test below requires isDefaultFormat to be
        ' False.
        If lDefaultStyle IsNot Nothing Then
            If DefaultStyle <> String.Empty Then
                lRessource.AppendChild(RDReportCommon.CreateXmlNode("DefSt", DefaultStyle))
            End If
            ' hAl holds the member name as written by ToString, for example EndOfLine, which
            ' Enum.Parse reads back.
            If isDefaultFormat = False AndAlso HorizontalAlign <> lDefaultStyle.HorizontalAlign Then
                lRessource.SetAttribute("hAl", pHorizontalAlign.ToString)
            End If
            ' Example: with a default at Middle and this style at Top, vAl=Top is written; at
            ' Middle nothing is written and the reader copies Middle from the default.
            If isDefaultFormat = False AndAlso VerticalAlign <> lDefaultStyle.VerticalAlign Then
                lRessource.SetAttribute("vAl", pVerticalAlign.ToString)
            End If
            If isDefaultFormat = False Then
                ' Colors are compared with Color.Equals, not by the name comparison used in
                ' Equals, and written with RDReportCommon.ColorToHTML, whose output the reader
                ' passes to ColorFromHTML.
                If BackgroundColor.Equals(lDefaultStyle.BackgroundColor) = False Then
                    lRessource.SetAttribute("bgc", RDReportCommon.ColorToHTML(pBackgroundColor))
                End If
            End If
            If isDefaultFormat = False Then
                If BorderColorTop.Equals(lDefaultStyle.BorderColorTop) = False Then
                    lRessource.SetAttribute("bct", RDReportCommon.ColorToHTML(pBorderColorTop))
                End If
            End If
            If isDefaultFormat = False Then
                If BorderColorBottom.Equals(lDefaultStyle.BorderColorBottom) = False Then
                    lRessource.SetAttribute("bcb", RDReportCommon.ColorToHTML(pBorderColorBottom))
                End If
            End If
            If isDefaultFormat = False Then
                If BorderColorLead.Equals(lDefaultStyle.BorderColorLead) = False Then
                    lRessource.SetAttribute("bcl", RDReportCommon.ColorToHTML(pBorderColorLead))
                End If
            End If
            If isDefaultFormat = False Then
                If BorderColorTrail.Equals(lDefaultStyle.BorderColorTrail) = False Then
                    lRessource.SetAttribute("bcr", RDReportCommon.ColorToHTML(pBorderColorTrail))
                End If
            End If
            ' Border styles keep their original casing here, for example Solid, as Enum.Parse in
            ' the reader expects.
            If isDefaultFormat = False AndAlso BorderStyleTop <> lDefaultStyle.BorderStyleTop Then
                lRessource.SetAttribute("bst", pBorderStyleTop.ToString)
            End If
            If isDefaultFormat = False AndAlso BorderStyleBottom <> lDefaultStyle.BorderStyleBottom Then
                lRessource.SetAttribute("bsb", pBorderStyleBottom.ToString)
            End If
            If isDefaultFormat = False AndAlso BorderStyleLead <> lDefaultStyle.BorderStyleLead Then
                lRessource.SetAttribute("bsl", pBorderStyleLead.ToString)
            End If
            If isDefaultFormat = False AndAlso BorderStyleTrail <> lDefaultStyle.BorderStyleTrail Then
                lRessource.SetAttribute("bsr", pBorderStyleTrail.ToString)
            End If
            If isDefaultFormat = False AndAlso BorderWidthTop <> lDefaultStyle.BorderWidthTop Then
                lRessource.SetAttribute("bwt", pBorderWidthTop.ToString)
            End If
            If isDefaultFormat = False AndAlso BorderWidthBottom <> lDefaultStyle.BorderWidthBottom Then
                lRessource.SetAttribute("bwb", pBorderWidthBottom.ToString)
            End If
            If isDefaultFormat = False AndAlso BorderWidthLead <> lDefaultStyle.BorderWidthLead Then
                lRessource.SetAttribute("bwl", pBorderWidthLead.ToString)
            End If
            If isDefaultFormat = False AndAlso BorderWidthTrail <> lDefaultStyle.BorderWidthTrail Then
                lRessource.SetAttribute("bwr", pBorderWidthTrail.ToString)
            End If
            If isDefaultFormat = False AndAlso PaddingTop <> lDefaultStyle.PaddingTop Then
                lRessource.SetAttribute("pt", pPaddingTop.ToString)
            End If
            If isDefaultFormat = False AndAlso PaddingBottom <> lDefaultStyle.PaddingBottom Then
                lRessource.SetAttribute("pb", pPaddingBottom.ToString)
            End If
            If isDefaultFormat = False AndAlso PaddingLead <> lDefaultStyle.PaddingLead Then
                lRessource.SetAttribute("pl", pPaddingLead.ToString)
            End If
            If isDefaultFormat = False AndAlso PaddingTrail <> lDefaultStyle.PaddingTrail Then
                lRessource.SetAttribute("pr", pPaddingTrail.ToString)
            End If
            ' Wrapping is written as True or False; the reader accepts only the exact text True as
            ' on.
            If isDefaultFormat = False AndAlso Wrapping <> lDefaultStyle.Wrapping Then
                lRessource.SetAttribute("wr", pWrapping.ToString)
            End If
        Else
            ' Without a resolvable default every value is written, so the reader needs no other
            ' format to rebuild the style.
            lRessource.SetAttribute("hAl", pHorizontalAlign.ToString)
            lRessource.SetAttribute("vAl", pVerticalAlign.ToString)
            lRessource.SetAttribute("bgc", RDReportCommon.ColorToHTML(pBackgroundColor))
            lRessource.SetAttribute("bct", RDReportCommon.ColorToHTML(pBorderColorTop))
            lRessource.SetAttribute("bcb", RDReportCommon.ColorToHTML(pBorderColorBottom))
            lRessource.SetAttribute("bcl", RDReportCommon.ColorToHTML(pBorderColorLead))
            lRessource.SetAttribute("bcr", RDReportCommon.ColorToHTML(pBorderColorTrail))
            lRessource.SetAttribute("bst", pBorderStyleTop.ToString)
            lRessource.SetAttribute("bsb", pBorderStyleBottom.ToString)
            lRessource.SetAttribute("bsl", pBorderStyleLead.ToString)
            lRessource.SetAttribute("bsr", pBorderStyleTrail.ToString)
            lRessource.SetAttribute("bwt", pBorderWidthTop.ToString)
            lRessource.SetAttribute("bwb", pBorderWidthBottom.ToString)
            lRessource.SetAttribute("bwl", pBorderWidthLead.ToString)
            lRessource.SetAttribute("bwr", pBorderWidthTrail.ToString)
            lRessource.SetAttribute("pt", pPaddingTop.ToString)
            lRessource.SetAttribute("pb", pPaddingBottom.ToString)
            lRessource.SetAttribute("pl", pPaddingLead.ToString)
            lRessource.SetAttribute("pr", pPaddingTrail.ToString)
            lRessource.SetAttribute("wr", pWrapping.ToString)
        End If

        If RDReportCommon.UseMergedFormating Then
            Log.Trace.Fail("not implemented!", "")
        End If
        Return lRessource
    End Function

    ''' <summary>
    ''' Writes one child element per value, named after its property, plus DefaultStyle, Name, Guid
    ''' and IsDefaultFormat. DefaultStyle, Name and Guid are written even when empty, unlike in the
    ''' short notation. DeserializeFullTags needs every one of these elements.
    ''' </summary>
    Private Function SerializeFullTags() As System.Xml.XmlElement
        Dim lRessource As System.Xml.XmlElement
        lRessource = RDReportCommon.CreateXmlNode("CellStyle", "")
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("DefaultStyle", DefaultStyle))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("Name", Name))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("Guid", Guid))
        ' Written as True or False; the reader treats only the exact text True as a default
        ' format.
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("IsDefaultFormat", isDefaultFormat.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("HorizontalAlign", pHorizontalAlign.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("VerticalAlign", pVerticalAlign.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("Wrapping", pWrapping.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BackgroundColor", RDReportCommon.ColorToHTML(pBackgroundColor)))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BorderColorTop", RDReportCommon.ColorToHTML(pBorderColorTop)))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BorderColorBottom", RDReportCommon.ColorToHTML(pBorderColorBottom)))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BorderColorLead", RDReportCommon.ColorToHTML(pBorderColorLead)))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BorderColorTrail", RDReportCommon.ColorToHTML(pBorderColorTrail)))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BorderStyleTop", pBorderStyleTop.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BorderStyleBottom", pBorderStyleBottom.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BorderStyleLead", pBorderStyleLead.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BorderStyleTrail", pBorderStyleTrail.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BorderWidthTop", pBorderWidthTop.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BorderWidthBottom", pBorderWidthBottom.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BorderWidthLead", pBorderWidthLead.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("BorderWidthTrail", pBorderWidthTrail.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("PaddingTop", pPaddingTop.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("PaddingBottom", pPaddingBottom.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("PaddingLead", pPaddingLead.ToString))
        lRessource.AppendChild(RDReportCommon.CreateXmlNode("PaddingTrail", pPaddingTrail.ToString))

        ' With merged formatting on, each property element gets a UD attribute carrying its
        ' UserDefined flag. The elements are found again by SelectSingleNode on their names, so
        ' each name here must match the element created above; a mismatch yields Nothing and a
        ' NullReferenceException.
        If RDReportCommon.UseMergedFormating Then
            lRessource.SelectSingleNode("HorizontalAlign").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedHorizontalAlign.ToString))
            lRessource.SelectSingleNode("VerticalAlign").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedVerticalAlign.ToString))
            lRessource.SelectSingleNode("Wrapping").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedWrapping.ToString))
            lRessource.SelectSingleNode("BackgroundColor").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBackgroundColor.ToString))
            lRessource.SelectSingleNode("BorderColorTop").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBorderColorTop.ToString))
            lRessource.SelectSingleNode("BorderColorBottom").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBorderColorBottom.ToString))
            lRessource.SelectSingleNode("BorderColorLead").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBorderColorLead.ToString))
            lRessource.SelectSingleNode("BorderColorTrail").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBorderColorTrail.ToString))
            lRessource.SelectSingleNode("BorderStyleTop").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBorderStyleTop.ToString))
            lRessource.SelectSingleNode("BorderStyleBottom").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBorderStyleBottom.ToString))
            lRessource.SelectSingleNode("BorderStyleLead").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBorderStyleLead.ToString))
            lRessource.SelectSingleNode("BorderStyleTrail").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBorderStyleTrail.ToString))
            lRessource.SelectSingleNode("BorderWidthTop").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBorderWidthTop.ToString))
            lRessource.SelectSingleNode("BorderWidthBottom").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBorderWidthBottom.ToString))
            lRessource.SelectSingleNode("BorderWidthLead").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBorderWidthLead.ToString))
            lRessource.SelectSingleNode("BorderWidthTrail").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedBorderWidthTrail.ToString))
            lRessource.SelectSingleNode("PaddingTop").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedPaddingTop.ToString))
            lRessource.SelectSingleNode("PaddingBottom").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedPaddingBottom.ToString))
            lRessource.SelectSingleNode("PaddingLead").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedPaddingLead.ToString))
            lRessource.SelectSingleNode("PaddingTrail").Attributes.Append(RDReportCommon.CreateXmlAttribute("UD", UserDefinedPaddingTrail.ToString))
        End If
        Return lRessource
    End Function

    ''' <summary>
    ''' Uses the same version test as Serialize to pick the reader for iNode.
    ''' </summary>
    Public Overrides Sub Deserialize(ByVal iNode As System.Xml.XmlNode)
        If RDReportCommon.Version >= 26 Then
            DeserializeShortNotation(iNode)
        Else
            DeserializeFullTags(iNode)
        End If
    End Sub

    ''' <summary>
    ''' Restores a style written by SerializeShortNotation. Identity and default settings are read
    ''' first, because the default style they name supplies any value whose attribute is missing.
    ''' Values go straight into the backing fields, then every UserDefined flag is set to True
    ''' whatever was stored, and tracking is switched back on at the end.
    ''' </summary>
    Private Sub DeserializeShortNotation(ByVal iNode As System.Xml.XmlNode)
        UserChangesActive = False
        ' The format is removed from RDReportCommon.RDFormats under its current Guid before the
        ' stored Guid is applied.
        RDReportCommon.RDFormats.RemoveFormat(Guid)
        ' The Guid child is required: without it SelectSingleNode returns Nothing and reading
        ' InnerText throws.
        SetGuid(iNode.SelectSingleNode("Guid").InnerText)
        If iNode.Attributes.GetNamedItem("name") IsNot Nothing Then
            SetName(iNode.Attributes.GetNamedItem("name").Value)
        Else
            SetName("")
        End If
        Dim lStr As String
        If iNode.Attributes.GetNamedItem("isDef") IsNot Nothing Then
            ' isDef marks a default format only when its value is exactly True.
            If iNode.Attributes.GetNamedItem("isDef").Value = "True" Then
                SetDefaultFormat(True)
                ' A default format gets its context from its name: DefaultHeadCell gives Head,
                ' DefaultDetailCell gives Detail and DefaultFootCell gives Foot. Any other name
                ' logs a debug failure and leaves StyleContext as it was.
                Select Case Name
                    Case "DefaultHeadCell"
                        StyleContext = eStyleContext.Head

                    Case "DefaultDetailCell"
                        StyleContext = eStyleContext.Detail

                    Case "DefaultFootCell"
                        StyleContext = eStyleContext.Foot

                    Case Else
                        Log.Debug.Fail("Case Else", "")
                End Select
            Else
                ' An isDef attribute with any value other than True is handled like a missing one:
                ' a Custom, non-default style that may name a default style through DefSt.
                SetDefaultFormat(False)
                StyleContext = eStyleContext.Custom
                ' DefaultStyle is assigned only when DefSt exists and has text; otherwise the
                ' value the object already held stays.
                If iNode.SelectSingleNode("DefSt") IsNot Nothing AndAlso iNode.SelectSingleNode("DefSt").InnerText <> String.Empty Then
                    DefaultStyle = iNode.SelectSingleNode("DefSt").InnerText
                End If
            End If
        Else
            SetDefaultFormat(False)
            StyleContext = eStyleContext.Custom
            If iNode.SelectSingleNode("DefSt") IsNot Nothing AndAlso iNode.SelectSingleNode("DefSt").InnerText <> String.Empty Then
                DefaultStyle = iNode.SelectSingleNode("DefSt").InnerText
            End If
        End If

        ' Resolved after DefaultStyle has been set, so the fallbacks below use the stored
        ' reference; a missing or unconvertible entry leaves it Nothing and the conversion failure
        ' is only logged.
        Dim lDefaultStyle As RDCellStyle = Nothing
        If DefaultStyle <> String.Empty AndAlso RDReportCommon.RDFormats.ContainsKey(DefaultStyle) Then
            Try
                lDefaultStyle = RDReportCommon.cRDCellStyle(RDReportCommon.RDFormats(DefaultStyle))
            Catch ex As Exception
                Log.Trace.Exception(ex, "Inconsistency in Cell Styles")
            End Try
        End If


        ' Every value follows one pattern: a present attribute wins; otherwise the default style's
        ' value is copied; with neither, a trace failure is logged and the field keeps its current
        ' value, which on a new instance is the constructor default. Example: no vAl and a default
        ' at Bottom give Bottom.
        If iNode.Attributes.GetNamedItem("hAl") IsNot Nothing Then
            lStr = iNode.Attributes.GetNamedItem("hAl").Value
            ' For a name that is not a member, Enum.Parse throws ArgumentException and the
            ' remaining values are not read.
            pHorizontalAlign = CType([Enum].Parse(GetType(eHAlignVal), lStr), eHAlignVal)
        Else
            If lDefaultStyle IsNot Nothing Then
                pHorizontalAlign = lDefaultStyle.HorizontalAlign
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("vAl") IsNot Nothing Then
            lStr = iNode.Attributes.GetNamedItem("vAl").Value
            pVerticalAlign = CType([Enum].Parse(GetType(eVAlignVal), lStr), eVAlignVal)
        Else
            If lDefaultStyle IsNot Nothing Then
                pVerticalAlign = lDefaultStyle.VerticalAlign
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("wr") IsNot Nothing Then
            ' Exact comparison with True, so true in lower case or any other text reads as False.
            pWrapping = (iNode.Attributes.GetNamedItem("wr").Value = "True")
        Else
            If lDefaultStyle IsNot Nothing Then
                pWrapping = lDefaultStyle.Wrapping
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("bgc") IsNot Nothing Then
            ' RDReportCommon.ColorFromHTML turns the stored text back into a color, the reverse of
            ' the ColorToHTML call in SerializeShortNotation.
            pBackgroundColor = RDReportCommon.ColorFromHTML(iNode.Attributes.GetNamedItem("bgc").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBackgroundColor = lDefaultStyle.BackgroundColor
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("bct") IsNot Nothing Then
            pBorderColorTop = RDReportCommon.ColorFromHTML(iNode.Attributes.GetNamedItem("bct").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBorderColorTop = lDefaultStyle.BorderColorTop
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("bcb") IsNot Nothing Then
            pBorderColorBottom = RDReportCommon.ColorFromHTML(iNode.Attributes.GetNamedItem("bcb").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBorderColorBottom = lDefaultStyle.BorderColorBottom
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("bcl") IsNot Nothing Then
            pBorderColorLead = RDReportCommon.ColorFromHTML(iNode.Attributes.GetNamedItem("bcl").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBorderColorLead = lDefaultStyle.BorderColorLead
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("bcr") IsNot Nothing Then
            pBorderColorTrail = RDReportCommon.ColorFromHTML(iNode.Attributes.GetNamedItem("bcr").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBorderColorTrail = lDefaultStyle.BorderColorTrail
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("bst") IsNot Nothing Then
            lStr = iNode.Attributes.GetNamedItem("bst").Value
            ' Border styles are parsed from the member names written by Serialize, for example
            ' Dotted.
            pBorderStyleTop = CType([Enum].Parse(GetType(eBorderStyle), lStr), eBorderStyle)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBorderStyleTop = lDefaultStyle.BorderStyleTop
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("bsb") IsNot Nothing Then
            lStr = iNode.Attributes.GetNamedItem("bsb").Value
            pBorderStyleBottom = CType([Enum].Parse(GetType(eBorderStyle), lStr), eBorderStyle)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBorderStyleBottom = lDefaultStyle.BorderStyleBottom
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("bsl") IsNot Nothing Then
            lStr = iNode.Attributes.GetNamedItem("bsl").Value
            pBorderStyleLead = CType([Enum].Parse(GetType(eBorderStyle), lStr), eBorderStyle)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBorderStyleLead = lDefaultStyle.BorderStyleLead
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("bsr") IsNot Nothing Then
            lStr = iNode.Attributes.GetNamedItem("bsr").Value
            pBorderStyleTrail = CType([Enum].Parse(GetType(eBorderStyle), lStr), eBorderStyle)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBorderStyleTrail = lDefaultStyle.BorderStyleTrail
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If

        If iNode.Attributes.GetNamedItem("bwt") IsNot Nothing Then
            ' CInt throws InvalidCastException for text that is not a number, which ends the read
            ' at this value.
            pBorderWidthTop = CInt(iNode.Attributes.GetNamedItem("bwt").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBorderWidthTop = lDefaultStyle.BorderWidthTop
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("bwb") IsNot Nothing Then
            pBorderWidthBottom = CInt(iNode.Attributes.GetNamedItem("bwb").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBorderWidthBottom = lDefaultStyle.BorderWidthBottom
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("bwl") IsNot Nothing Then
            pBorderWidthLead = CInt(iNode.Attributes.GetNamedItem("bwl").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBorderWidthLead = lDefaultStyle.BorderWidthLead
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("bwr") IsNot Nothing Then
            pBorderWidthTrail = CInt(iNode.Attributes.GetNamedItem("bwr").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pBorderWidthTrail = lDefaultStyle.BorderWidthTrail
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If

        If iNode.Attributes.GetNamedItem("pt") IsNot Nothing Then
            pPaddingTop = CInt(iNode.Attributes.GetNamedItem("pt").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pPaddingTop = lDefaultStyle.PaddingTop
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("pb") IsNot Nothing Then
            pPaddingBottom = CInt(iNode.Attributes.GetNamedItem("pb").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pPaddingBottom = lDefaultStyle.PaddingBottom
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("pl") IsNot Nothing Then
            pPaddingLead = CInt(iNode.Attributes.GetNamedItem("pl").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pPaddingLead = lDefaultStyle.PaddingLead
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        If iNode.Attributes.GetNamedItem("pr") IsNot Nothing Then
            pPaddingTrail = CInt(iNode.Attributes.GetNamedItem("pr").Value)
        Else
            If lDefaultStyle IsNot Nothing Then
                pPaddingTrail = lDefaultStyle.PaddingTrail
            Else
                Log.Trace.Fail("Missing Property", "")
            End If
        End If
        ' All twenty flags become True regardless of the data, because this notation does not
        ' carry them; a style read this way reports every property as user-defined until
        ' ClearUserChanges runs.
        UserDefinedHorizontalAlign = True
        UserDefinedVerticalAlign = True
        UserDefinedWrapping = True
        UserDefinedBackgroundColor = True
        UserDefinedBorderColorTop = True
        UserDefinedBorderColorBottom = True
        UserDefinedBorderColorLead = True
        UserDefinedBorderColorTrail = True
        UserDefinedBorderStyleTop = True
        UserDefinedBorderStyleBottom = True
        UserDefinedBorderStyleLead = True
        UserDefinedBorderStyleTrail = True
        UserDefinedBorderWidthTop = True
        UserDefinedBorderWidthBottom = True
        UserDefinedBorderWidthLead = True
        UserDefinedBorderWidthTrail = True
        UserDefinedPaddingTop = True
        UserDefinedPaddingBottom = True
        UserDefinedPaddingLead = True
        UserDefinedPaddingTrail = True

        ' Switched on only after the flags are set, so edits made later are tracked as usual.
        UserChangesActive = True
    End Sub

    ''' <summary>
    ''' Restores a style written by SerializeFullTags. Every property element is required: a missing
    ''' one makes SelectSingleNode return Nothing and reading its InnerText throws. There is no
    ''' fallback to a default style here; the stored values are taken as they are, and UD attributes
    ''' decide the flags.
    ''' </summary>
    Private Sub DeserializeFullTags(ByVal iNode As System.Xml.XmlNode)
        UserChangesActive = False
        ' As in the short reader, the format is removed from RDFormats under its current Guid
        ' before the stored Guid replaces it.
        RDReportCommon.RDFormats.RemoveFormat(Guid)
        ' Name is set before the context lookup below, which switches on it.
        SetName(iNode.SelectSingleNode("Name").InnerText)
        SetGuid(iNode.SelectSingleNode("Guid").InnerText)
        ' Exact text True marks a default format.
        If iNode.SelectSingleNode("IsDefaultFormat").InnerText = "True" Then
            SetDefaultFormat(True)
            Select Case Name
                Case "DefaultHeadCell"
                    StyleContext = eStyleContext.Head

                Case "DefaultDetailCell"
                    StyleContext = eStyleContext.Detail

                Case "DefaultFootCell"
                    StyleContext = eStyleContext.Foot

                Case Else
                    Log.Debug.Fail("Case Else", "")
            End Select
        Else
            SetDefaultFormat(False)
            StyleContext = eStyleContext.Custom
            ' Only non-default formats take DefaultStyle from the data; for a default format the
            ' element is ignored, and an empty element leaves the current DefaultStyle in place.
            If iNode.SelectSingleNode("DefaultStyle") IsNot Nothing AndAlso iNode.SelectSingleNode("DefaultStyle").InnerText <> String.Empty Then
                DefaultStyle = iNode.SelectSingleNode("DefaultStyle").InnerText
            End If
        End If

        Dim lStr As String
        ' Values go into the backing fields, so the setters' marking does not run; the flags are
        ' read separately below.
        lStr = iNode.SelectSingleNode("HorizontalAlign").InnerText
        pHorizontalAlign = CType([Enum].Parse(GetType(eHAlignVal), lStr), eHAlignVal)
        lStr = iNode.SelectSingleNode("VerticalAlign").InnerText
        pVerticalAlign = CType([Enum].Parse(GetType(eVAlignVal), lStr), eVAlignVal)
        ' Any text other than exactly True reads as False.
        pWrapping = (iNode.SelectSingleNode("Wrapping").InnerText = "True")
        pBackgroundColor = RDReportCommon.ColorFromHTML(iNode.SelectSingleNode("BackgroundColor").InnerText)
        pBorderColorTop = RDReportCommon.ColorFromHTML(iNode.SelectSingleNode("BorderColorTop").InnerText)
        pBorderColorBottom = RDReportCommon.ColorFromHTML(iNode.SelectSingleNode("BorderColorBottom").InnerText)
        pBorderColorLead = RDReportCommon.ColorFromHTML(iNode.SelectSingleNode("BorderColorLead").InnerText)
        pBorderColorTrail = RDReportCommon.ColorFromHTML(iNode.SelectSingleNode("BorderColorTrail").InnerText)
        lStr = iNode.SelectSingleNode("BorderStyleTop").InnerText
        pBorderStyleTop = CType([Enum].Parse(GetType(eBorderStyle), lStr), eBorderStyle)
        lStr = iNode.SelectSingleNode("BorderStyleBottom").InnerText
        pBorderStyleBottom = CType([Enum].Parse(GetType(eBorderStyle), lStr), eBorderStyle)
        lStr = iNode.SelectSingleNode("BorderStyleLead").InnerText
        pBorderStyleLead = CType([Enum].Parse(GetType(eBorderStyle), lStr), eBorderStyle)
        lStr = iNode.SelectSingleNode("BorderStyleTrail").InnerText
        pBorderStyleTrail = CType([Enum].Parse(GetType(eBorderStyle), lStr), eBorderStyle)
        ' CInt throws InvalidCastException for text that is not a number.
        pBorderWidthTop = CInt(iNode.SelectSingleNode("BorderWidthTop").InnerText)
        pBorderWidthBottom = CInt(iNode.SelectSingleNode("BorderWidthBottom").InnerText)
        pBorderWidthLead = CInt(iNode.SelectSingleNode("BorderWidthLead").InnerText)
        pBorderWidthTrail = CInt(iNode.SelectSingleNode("BorderWidthTrail").InnerText)
        pPaddingTop = CInt(iNode.SelectSingleNode("PaddingTop").InnerText)
        pPaddingBottom = CInt(iNode.SelectSingleNode("PaddingBottom").InnerText)
        pPaddingLead = CInt(iNode.SelectSingleNode("PaddingLead").InnerText)
        pPaddingTrail = CInt(iNode.SelectSingleNode("PaddingTrail").InnerText)

        'Userdefined Flags
        If iNode.SelectSingleNode("HorizontalAlign").Attributes.GetNamedItem("UD") IsNot Nothing Then
            ' A UD attribute is present when the data was written with merged formatting on; its
            ' exact text True sets the flag and any other text clears it.
            UserDefinedHorizontalAlign = (iNode.SelectSingleNode("HorizontalAlign").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedHorizontalAlign = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("VerticalAlign").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedVerticalAlign = (iNode.SelectSingleNode("VerticalAlign").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedVerticalAlign = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("Wrapping").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedWrapping = (iNode.SelectSingleNode("Wrapping").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedWrapping = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BackgroundColor").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBackgroundColor = (iNode.SelectSingleNode("BackgroundColor").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBackgroundColor = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BorderColorTop").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBorderColorTop = (iNode.SelectSingleNode("BorderColorTop").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBorderColorTop = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BorderColorBottom").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBorderColorBottom = (iNode.SelectSingleNode("BorderColorBottom").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBorderColorBottom = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BorderColorLead").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBorderColorLead = (iNode.SelectSingleNode("BorderColorLead").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBorderColorLead = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BorderColorTrail").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBorderColorTrail = (iNode.SelectSingleNode("BorderColorTrail").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBorderColorTrail = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BorderStyleTop").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBorderStyleTop = (iNode.SelectSingleNode("BorderStyleTop").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBorderStyleTop = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BorderStyleBottom").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBorderStyleBottom = (iNode.SelectSingleNode("BorderStyleBottom").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBorderStyleBottom = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BorderStyleLead").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBorderStyleLead = (iNode.SelectSingleNode("BorderStyleLead").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBorderStyleLead = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BorderStyleTrail").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBorderStyleTrail = (iNode.SelectSingleNode("BorderStyleTrail").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBorderStyleTrail = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BorderWidthTop").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBorderWidthTop = (iNode.SelectSingleNode("BorderWidthTop").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBorderWidthTop = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BorderWidthBottom").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBorderWidthBottom = (iNode.SelectSingleNode("BorderWidthBottom").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBorderWidthBottom = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BorderWidthLead").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBorderWidthLead = (iNode.SelectSingleNode("BorderWidthLead").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBorderWidthLead = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("BorderWidthTrail").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedBorderWidthTrail = (iNode.SelectSingleNode("BorderWidthTrail").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedBorderWidthTrail = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("PaddingTop").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedPaddingTop = (iNode.SelectSingleNode("PaddingTop").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedPaddingTop = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("PaddingBottom").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedPaddingBottom = (iNode.SelectSingleNode("PaddingBottom").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedPaddingBottom = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("PaddingLead").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedPaddingLead = (iNode.SelectSingleNode("PaddingLead").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedPaddingLead = True 'legacy: not set before
        End If
        If iNode.SelectSingleNode("PaddingTrail").Attributes.GetNamedItem("UD") IsNot Nothing Then
            UserDefinedPaddingTrail = (iNode.SelectSingleNode("PaddingTrail").Attributes.GetNamedItem("UD").Value = "True")
        Else
            UserDefinedPaddingTrail = True 'legacy: not set before
        End If

        ' Tracking is switched back on only after values and flags are both restored.
        UserChangesActive = True
    End Sub
#End Region

    ''' <summary>
    ''' When True, getContextMenu leaves out the border submenu even if the owner element supports
    ''' borders.
    ''' </summary>
    Private mOwnerElementCreatedManually As Boolean = False
    ''' <summary>
    ''' Replaced with a new menu on every read of getContextMenu.
    ''' </summary>
    Private pContextMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu = Nothing
    ''' <summary>
    ''' Builds a new popup menu on each access, with one Cell Format entry holding a background
    ''' item, horizontal and vertical alignment submenus, an optional outer-border submenu and a
    ''' wrapping toggle. Check marks mirror the values at build time, so the menu must be fetched
    ''' again to show a later change. Click handlers are attached to the new items on every build.
    ''' </summary>
    Public Overrides ReadOnly Property getContextMenu() As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
        Get
            pContextMenu = New Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
            pContextMenu.ParentBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem("")

            ' The Cell Format entry is stored in pContextMenuItem and overwritten by each build.
            pContextMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
            pContextMenuItem.Text = RDCommon.GetTextFromBW("451", "Cell Format", "", "", "", "")
            Dim pb As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
            Dim b As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            b.Text = RDCommon.GetTextFromBW("360", "Background Color...", "", "", "", "")
            b.ImageList = RDCommon.GlobalImageList
            b.ImageIndex = 169
            AddHandler b.Click, AddressOf contextMenuSetBackground
            pContextMenuItem.Items.Add(b)

            'Horizontal alignment
            pb = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
            pb.Text = RDCommon.GetTextFromBW("364", "Horizontal Alignment", "", "", "", "")
            b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            b.Text = RDCommon.GetTextFromBW("336", "Left", "", "", "", "")
            b.ImageList = RDCommon.GlobalImageList
            b.ImageIndex = 166
            AddHandler b.Click, AddressOf contextMenuHorizontalAlignemntLeft
            ' Checked only on an exact match; Left here means the Left member, while BeginOfLine
            ' and EndOfLine get their own items below the separator.
            b.Checked = (HorizontalAlign = eHAlignVal.Left)
            pb.Items.Add(b)
            b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            b.Text = RDCommon.GetTextFromBW("337", "Center", "", "", "", "")
            b.ImageList = RDCommon.GlobalImageList
            b.ImageIndex = 167
            AddHandler b.Click, AddressOf contextMenuHorizontalAlignemntCenter
            b.Checked = (HorizontalAlign = eHAlignVal.Center)
            pb.Items.Add(b)
            b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            b.Text = RDCommon.GetTextFromBW("338", "Right", "", "", "", "")
            b.ImageList = RDCommon.GlobalImageList
            b.ImageIndex = 168
            AddHandler b.Click, AddressOf contextMenuHorizontalAlignemntRight
            b.Checked = (HorizontalAlign = eHAlignVal.Right)
            pb.Items.Add(b)
            ' An item with the text - divides Left, Center and Right from the begin-of-line and
            ' end-of-line choices.
            pb.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))
            b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            b.Text = RDCommon.GetTextFromBW("366", "Begin Of Line", "", "", "", "")
            AddHandler b.Click, AddressOf contextMenuHorizontalAlignemntBeginOfLine
            b.Checked = (HorizontalAlign = eHAlignVal.BeginOfLine)
            pb.Items.Add(b)
            b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            b.Text = RDCommon.GetTextFromBW("367", "End Of Line", "", "", "", "")
            AddHandler b.Click, AddressOf contextMenuHorizontalAlignemntEndOfLine
            b.Checked = (HorizontalAlign = eHAlignVal.EndOfLine)
            pb.Items.Add(b)

            pContextMenuItem.Items.Add(pb)

            'Vertical alignment
            pb = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
            pb.Text = RDCommon.GetTextFromBW("365", "Vertical Alignment", "", "", "", "")
            b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            b.Text = RDCommon.GetTextFromBW("339", "Top", "", "", "", "")
            b.ImageList = RDCommon.GlobalImageList
            b.ImageIndex = 172
            AddHandler b.Click, AddressOf contextMenuVerticalAlignemntTop
            ' Exactly one of the three vertical items is checked for any valid value.
            b.Checked = (VerticalAlign = eVAlignVal.Top)
            pb.Items.Add(b)
            b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            b.Text = RDCommon.GetTextFromBW("340", "Middle", "", "", "", "")
            b.ImageList = RDCommon.GlobalImageList
            b.ImageIndex = 173
            AddHandler b.Click, AddressOf contextMenuVerticalAlignemntMiddle
            b.Checked = (VerticalAlign = eVAlignVal.Middle)
            pb.Items.Add(b)
            b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            b.Text = RDCommon.GetTextFromBW("341", "Bottom", "", "", "", "")
            b.ImageList = RDCommon.GlobalImageList
            b.ImageIndex = 171
            AddHandler b.Click, AddressOf contextMenuVerticalAlignemntBottom
            b.Checked = (VerticalAlign = eVAlignVal.Bottom)
            pb.Items.Add(b)
            pContextMenuItem.Items.Add(pb)

            'Borders
            If OwnerElementCreatedManually = False AndAlso OwnerElement IsNot Nothing AndAlso OwnerElement.CanBorder Then
                pb = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
                pb.Text = RDCommon.GetTextFromBW("344", "Outer Borders", "", "", "", "")
                b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                b.Text = RDCommon.GetTextFromBW("350", "Top", "", "", "", "")
                b.ImageList = RDCommon.GlobalImageList
                b.ImageIndex = 180
                AddHandler b.Click, AddressOf contextMenuOuterBordersTop
                pb.Items.Add(b)
                b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                b.Text = RDCommon.GetTextFromBW("349", "Bottom", "", "", "", "")
                b.ImageList = RDCommon.GlobalImageList
                b.ImageIndex = 174
                AddHandler b.Click, AddressOf contextMenuOuterBordersBottom
                pb.Items.Add(b)
                b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                b.Text = RDCommon.GetTextFromBW("348", "Left", "", "", "", "")
                b.ImageList = RDCommon.GlobalImageList
                b.ImageIndex = 176
                AddHandler b.Click, AddressOf contextMenuOuterBordersLeft
                pb.Items.Add(b)
                b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                b.Text = RDCommon.GetTextFromBW("347", "Right", "", "", "", "")
                b.ImageList = RDCommon.GlobalImageList
                b.ImageIndex = 179
                AddHandler b.Click, AddressOf contextMenuOuterBordersRight
                pb.Items.Add(b)
                b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                b.Text = RDCommon.GetTextFromBW("346", "All", "", "", "", "")
                b.ImageList = RDCommon.GlobalImageList
                b.ImageIndex = 178
                AddHandler b.Click, AddressOf contextMenuOuterBordersAll
                pb.Items.Add(b)
                b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                b.Text = RDCommon.GetTextFromBW("345", "None", "", "", "", "")
                b.ImageList = RDCommon.GlobalImageList
                b.ImageIndex = 177
                AddHandler b.Click, AddressOf contextMenuOuterBordersNone
                pb.Items.Add(b)
                pContextMenuItem.Items.Add(pb)
            End If

            'Wrapping
            b = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            b.Text = RDCommon.GetTextFromBW("369", "Field Wrapping", "", "", "", "")
            ' The check mark follows the current Wrapping value.
            If Wrapping Then
                b.Checked = True
            Else
                b.Checked = False
            End If
            AddHandler b.Click, AddressOf contextMenuWrappingCell
            pContextMenuItem.Items.Add(b)

            ' The Cell Format entry is the only item placed under the popup's parent item.
            pContextMenu.ParentBarItem.Items.Add(pContextMenuItem)

            Return pContextMenu
        End Get
    End Property
    ''' <summary>
    ''' The Cell Format entry, rebuilt together with pContextMenu on each access.
    ''' </summary>
    Private pContextMenuItem As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem = Nothing


    ''' <summary>
    ''' Stored as given with no checks; getContextMenu reads it to decide whether to offer the
    ''' border submenu.
    ''' </summary>
    Public Property OwnerElement() As IRD_Element
        Get
            Return mOwnerElement
        End Get
        Set(ByVal value As IRD_Element)
            mOwnerElement = value
        End Set
    End Property
    ''' <summary>
    ''' Read by getContextMenu together with OwnerElement.
    ''' </summary>
    Public Property OwnerElementCreatedManually() As Boolean
        Get
            Return mOwnerElementCreatedManually
        End Get
        Set(ByVal value As Boolean)
            mOwnerElementCreatedManually = value
        End Set
    End Property

#Region "UserDefined"
    ''' <summary>
    ''' The UserDefined flags are plain storage: the formatting setters raise them while
    ''' UserChangesActive is True, ClearUserChanges resets them, Clone copies them,
    ''' SerializeFullTags writes them as UD attributes under merged formatting, and the
    ''' deserializers restore or force them. Assigning a flag never changes the formatting value
    ''' itself.
    ''' </summary>
    Private mUserDefinedHorizontalAlign As Boolean
    Public Property UserDefinedHorizontalAlign() As Boolean
        Get
            Return mUserDefinedHorizontalAlign
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedHorizontalAlign = value
        End Set
    End Property
    Private mUserDefinedVerticalAlign As Boolean
    Public Property UserDefinedVerticalAlign() As Boolean
        Get
            Return mUserDefinedVerticalAlign
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedVerticalAlign = value
        End Set
    End Property
    Private mUserDefinedWrapping As Boolean
    Public Property UserDefinedWrapping() As Boolean
        Get
            Return mUserDefinedWrapping
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedWrapping = value
        End Set
    End Property
    Private mUserDefinedBackgroundColor As Boolean
    Public Property UserDefinedBackgroundColor() As Boolean
        Get
            Return mUserDefinedBackgroundColor
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBackgroundColor = value
        End Set
    End Property

    ''' <summary>
    ''' Per-side flags for border color, raised by the BorderColor setters and written as UD on the
    ''' matching full-notation elements.
    ''' </summary>
    Private mUserDefinedBorderColorTop As Boolean
    Private mUserDefinedBorderColorBottom As Boolean
    Private mUserDefinedBorderColorLead As Boolean
    Private mUserDefinedBorderColorTrail As Boolean

    Public Property UserDefinedBorderColorTop() As Boolean
        Get
            Return mUserDefinedBorderColorTop
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBorderColorTop = value
        End Set
    End Property
    Public Property UserDefinedBorderColorBottom() As Boolean
        Get
            Return mUserDefinedBorderColorBottom
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBorderColorBottom = value
        End Set
    End Property
    Public Property UserDefinedBorderColorLead() As Boolean
        Get
            Return mUserDefinedBorderColorLead
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBorderColorLead = value
        End Set
    End Property
    Public Property UserDefinedBorderColorTrail() As Boolean
        Get
            Return mUserDefinedBorderColorTrail
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBorderColorTrail = value
        End Set
    End Property

    ''' <summary>
    ''' Per-side flags for border style; SetBorder and DefineBorder raise them through the
    ''' BorderStyle setters.
    ''' </summary>
    Private mUserDefinedBorderStyleTop As Boolean
    Private mUserDefinedBorderStyleBottom As Boolean
    Private mUserDefinedBorderStyleLead As Boolean
    Private mUserDefinedBorderStyleTrail As Boolean

    Public Property UserDefinedBorderStyleTop() As Boolean
        Get
            Return mUserDefinedBorderStyleTop
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBorderStyleTop = value
        End Set
    End Property
    Public Property UserDefinedBorderStyleBottom() As Boolean
        Get
            Return mUserDefinedBorderStyleBottom
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBorderStyleBottom = value
        End Set
    End Property
    Public Property UserDefinedBorderStyleLead() As Boolean
        Get
            Return mUserDefinedBorderStyleLead
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBorderStyleLead = value
        End Set
    End Property
    Public Property UserDefinedBorderStyleTrail() As Boolean
        Get
            Return mUserDefinedBorderStyleTrail
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBorderStyleTrail = value
        End Set
    End Property

    ''' <summary>
    ''' Per-side flags for border width, raised by the BorderWidth setters.
    ''' </summary>
    Private mUserDefinedBorderWidthTop As Boolean
    Private mUserDefinedBorderWidthBottom As Boolean
    Private mUserDefinedBorderWidthLead As Boolean
    Private mUserDefinedBorderWidthTrail As Boolean

    Public Property UserDefinedBorderWidthTop() As Boolean
        Get
            Return mUserDefinedBorderWidthTop
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBorderWidthTop = value
        End Set
    End Property
    Public Property UserDefinedBorderWidthBottom() As Boolean
        Get
            Return mUserDefinedBorderWidthBottom
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBorderWidthBottom = value
        End Set
    End Property
    Public Property UserDefinedBorderWidthLead() As Boolean
        Get
            Return mUserDefinedBorderWidthLead
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBorderWidthLead = value
        End Set
    End Property
    Public Property UserDefinedBorderWidthTrail() As Boolean
        Get
            Return mUserDefinedBorderWidthTrail
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedBorderWidthTrail = value
        End Set
    End Property

    ''' <summary>
    ''' Per-side flags for padding, raised by the Padding setters, including the calls made by
    ''' DefineBorder.
    ''' </summary>
    Private mUserDefinedPaddingTop As Boolean
    Private mUserDefinedPaddingBottom As Boolean
    Private mUserDefinedPaddingLead As Boolean
    Private mUserDefinedPaddingTrail As Boolean

    Public Property UserDefinedPaddingTop() As Boolean
        Get
            Return mUserDefinedPaddingTop
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedPaddingTop = value
        End Set
    End Property
    Public Property UserDefinedPaddingBottom() As Boolean
        Get
            Return mUserDefinedPaddingBottom
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedPaddingBottom = value
        End Set
    End Property
    Public Property UserDefinedPaddingLead() As Boolean
        Get
            Return mUserDefinedPaddingLead
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedPaddingLead = value
        End Set
    End Property
    Public Property UserDefinedPaddingTrail() As Boolean
        Get
            Return mUserDefinedPaddingTrail
        End Get
        Set(ByVal value As Boolean)
            mUserDefinedPaddingTrail = value
        End Set
    End Property

#End Region


End Class
