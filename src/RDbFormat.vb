' Abstract base for report formats that gives each instance a generated guid, a name, a style
' context, a default flag, undo text and a reference to a default style, while subclasses supply
' XML serialization, theme switching, text output and their own context menu. The protected
' handlers have the standard sender/EventArgs signature so they can be attached to menu item
' events; each one raises a matching event carrying this format's Guid and mOwnerElement, so
' listeners apply the style change rather than this class. The default indexer reads a section's
' font color from the user's selected theme, and the drag interface hands out the instance itself.
Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Public MustInherit Class RDbFormat
    Implements IRD_Format
    Implements IRD_DragableObject
    Private pName As String
    Private pStyleContext As eStyleContext
    ''' <summary>
    ''' Filled in the constructor and readable only through the read-only Guid property; SetGuid is
    ''' the only other writer.
    ''' </summary>
    Private pGuid As String
    Private pIsDefaultFormat As Boolean
    Private pUndoString As String

    ''' <summary>
    ''' Holds another style's identifier; it stays Nothing until set, and the getter then returns an
    ''' empty string.
    ''' </summary>
    Private pDefaultStyle As String
    ''' <summary>
    ''' Never assigned in this class, so the events below carry Nothing as owner unless a subclass
    ''' sets it before a handler runs.
    ''' </summary>
    Protected mOwnerElement As IRD_Element

    Public MustOverride Function Serialize() As System.Xml.XmlElement Implements IRD_Format.Serialize
    Public MustOverride Sub Deserialize(ByVal iNode As System.Xml.XmlNode) Implements IRD_Format.Deserialize
    ''' <summary>
    ''' Shadows hides Object.ToString instead of overriding it, so a call made through an
    ''' Object-typed reference runs Object.ToString, not the subclass text.
    ''' </summary>
    Public MustOverride Shadows Function ToString() As String Implements IRD_Format.ToString
    Public MustOverride Sub SwitchTheme(ByVal iOldStyle As BExSemanticStyle, ByVal iNewStyle As BExSemanticStyle) Implements IRD_Format.SwitchTheme
    Public MustOverride ReadOnly Property getContextMenu() As PopupMenu Implements IRD_Format.getContextMenu

    Public Event CellStyle_SetBackgroundColor(ByVal iCellFormatGuid As String, ByVal iOwnerElement As IRD_Element)
    Public Event CellStyle_SetHorizontalAlignment(ByVal iCellFormatGuid As String, ByVal iOwnerElement As IRD_Element, ByVal lAlignment As RDCellStyle.eHAlignVal)
    Public Event CellStyle_SetVerticalAlignment(ByVal iCellFormatGuid As String, ByVal iOwnerElement As IRD_Element, ByVal lAlignment As RDCellStyle.eVAlignVal)
    Public Event CellStyle_SetWrappingCell(ByVal iCellFormatGuid As String, ByVal iOwnerElement As IRD_Element)
    Public Event CellStyle_SetBorder(ByVal iOrientation As RDReportCommon.eBorderOrientation, ByVal iStyle As RDCellStyle.eBorderStyle, ByVal iCellFormatGuid As String, ByVal iOwnerElement As IRD_Element)
    Public Event TextStyle_SetTextColor(ByVal iCellFormatGuid As String, ByVal iOwnerElement As IRD_Element)
    Public Event TextStyle_SetTextBackgroundColor(ByVal iCellFormatGuid As String, ByVal iOwnerElement As IRD_Element)
    Public Event TextStyle_SetTextBoldProperty(ByVal iCellFormatGuid As String, ByVal iOwnerElement As IRD_Element)
    Public Event TextStyle_SetTextItalicProperty(ByVal iCellFormatGuid As String, ByVal iOwnerElement As IRD_Element)
    Public Event TextStyle_SetTextSize(ByVal iCellFormatGuid As String, ByVal iOwnerElement As IRD_Element, ByVal iSize As Short)
    Public Event TextStyle_SetWrappingText(ByVal iCellFormatGuid As String, ByVal iOwnerElement As IRD_Element)

    Public Property DefaultStyle() As String Implements IRD_Format.DefaultStyle

        Get
            ' An unset value returns empty here, before the length check, so reading a
            ' never-assigned default style raises no assertion.
            If pDefaultStyle Is Nothing Then
                Return String.Empty
            End If
            ' Reports through Log.Debug.Assert when the stored value is not 25 characters long;
            ' the getter returns the value either way.
            Log.Debug.Assert(pDefaultStyle.Length = 25, "should be guid", "")
            Return pDefaultStyle
        End Get
        'Nicht Thread Safe : muss mit Hilfe des ApplicationMutex erfolgen
        Set(ByVal Value As String)
            ' Value must not be Nothing, because its Length is read before the assignment; a wrong
            ' length is only reported, and the value is still stored.
            Log.Debug.Assert(Value.Length = 25, "should be guid", "")
            pDefaultStyle = Value
        End Set
    End Property

    ''' <summary>
    ''' Members start at 1, so the unassigned value 0 matches none of them; the constructor always
    ''' sets a member, Head by default.
    ''' </summary>
    Enum eStyleContext
        Head = 1
        Detail = 2
        Foot = 3
        Custom = 4
    End Enum

    ''' <summary>
    ''' name of the cell
    ''' </summary>
    Public Property Name() As String Implements IRD_Format.Name
        Get
            Return pName
        End Get
        Set(ByVal Value As String)
            pName = Value
        End Set
    End Property

    ''' <summary>
    ''' the element this formats applies
    ''' </summary>
    Public Property StyleContext() As eStyleContext
        Get
            Return pStyleContext
        End Get
        Set(ByVal Value As eStyleContext)
            pStyleContext = Value
        End Set
    End Property

    ''' <summary>
    ''' unique identification number
    ''' </summary>
    Public ReadOnly Property Guid() As String Implements IRD_Format.Guid
        Get
            Return pGuid
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether this instance is default format.
    ''' </summary>
    ''' <value>
    ''' 	<c>true</c> if this instance is default format; otherwise, <c>false</c>.
    ''' </value>
    Public Overridable Property isDefaultFormat() As Boolean Implements IRD_Format.isDefaultFormat
        Get
            ' SetDefaultFormat writes the same field directly, so an override of this property's
            ' setter is bypassed on that path.
            Return pIsDefaultFormat
        End Get
        Set(ByVal Value As Boolean)
            pIsDefaultFormat = Value
        End Set
    End Property

    Public Property UndoString() As String Implements IRD_Format.UndoString
        Get
            Return pUndoString
        End Get
        Set(ByVal Value As String)
            pUndoString = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the instance, so drag-and-drop code receives the format object and not a copy of its
    ''' data.
    ''' </summary>
    Public ReadOnly Property GetObject() As Object Implements IRD_DragableObject.GetObject
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Always yields the base type RDbFormat, not the runtime subclass type of the instance.
    ''' </summary>
    Public ReadOnly Property GettypeofMe() As System.Type
        Get
            Return GetType(RDbFormat)
        End Get
    End Property

    ''' <summary>
    ''' Always True, which lets drag targets tell formats apart from other draggable objects.
    ''' </summary>
    Public ReadOnly Property isFormat() As Boolean Implements IRD_DragableObject.isFormat
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Only the exact strings "header", "detail" and "footer" select a theme style. Any other
    ''' string, or no selected theme, returns the default Color value, which is Color.Empty. For
    ''' example, "detail" with a theme set gives the Detail style's font fore color.
    ''' </summary>
    Default Public ReadOnly Property GetForeColor(ByVal iSection As String) As System.Drawing.Color
        Get
            Dim lColor As System.Drawing.Color
            If RDReportCommon.userSelectedTheme IsNot Nothing Then
                If iSection = "header" Then
                    lColor = RDReportCommon.userSelectedTheme.Styles(BExTheme.BExStyle.Header).Font.ForeColor.SystemColor
                ElseIf iSection = "detail" Then
                    lColor = RDReportCommon.userSelectedTheme.Styles(BExTheme.BExStyle.Detail).Font.ForeColor.SystemColor
                ElseIf iSection = "footer" Then
                    lColor = RDReportCommon.userSelectedTheme.Styles(BExTheme.BExStyle.Footer).Font.ForeColor.SystemColor
                End If
            End If
            Return lColor
        End Get
    End Property

    Public Sub New(Optional ByVal isDefault As Boolean = False, Optional ByVal iStylecontext As eStyleContext = eStyleContext.Head, Optional ByVal iName As String = "")
        ' The flag is cleared while the fields are initialized and set again at the end; this
        ' class only stores it, and other code decides what to suppress while it is False.
        UserChangesActive = False
        ' Each new instance gets a fresh identifier; a subclass that restores a saved format can
        ' replace it through SetGuid.
        pGuid = BExGUID.GetGuid25
        pIsDefaultFormat = isDefault
        pStyleContext = iStylecontext
        pName = iName
        UserChangesActive = True
    End Sub
    ''' <summary>
    ''' Protected writer with the same effect as the Name setter, for subclasses that set the name
    ''' outside the public property.
    ''' </summary>
    Protected Sub SetName(ByVal iName As String)
        pName = iName
    End Sub

    ''' <summary>
    ''' set a new guid
    ''' </summary>
    ''' <param name="iGuid"></param>
    Protected Sub SetGuid(ByVal iGuid As String)
        pGuid = iGuid
    End Sub

    ''' <summary>
    ''' Public writer that goes straight to the field, even when a subclass overrides
    ''' isDefaultFormat.
    ''' </summary>
    Public Sub SetDefaultFormat(ByVal iIsDefault As Boolean)
        pIsDefaultFormat = iIsDefault
    End Sub

    ''' <summary>
    ''' Each handler only raises an event; sender and e are ignored except in
    ''' contextMenuSetTextSize.
    ''' </summary>
    Protected Sub contextMenuSetBackground(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetBackgroundColor(Me.Guid, mOwnerElement)
    End Sub
    ''' <summary>
    ''' The five horizontal handlers differ only in the eHAlignVal member they pass.
    ''' </summary>
    Protected Sub contextMenuHorizontalAlignemntLeft(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetHorizontalAlignment(Me.Guid, mOwnerElement, RDCellStyle.eHAlignVal.Left)
    End Sub
    Protected Sub contextMenuHorizontalAlignemntCenter(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetHorizontalAlignment(Me.Guid, mOwnerElement, RDCellStyle.eHAlignVal.Center)
    End Sub
    Protected Sub contextMenuHorizontalAlignemntRight(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetHorizontalAlignment(Me.Guid, mOwnerElement, RDCellStyle.eHAlignVal.Right)
    End Sub
    Protected Sub contextMenuHorizontalAlignemntBeginOfLine(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetHorizontalAlignment(Me.Guid, mOwnerElement, RDCellStyle.eHAlignVal.BeginOfLine)
    End Sub
    Protected Sub contextMenuHorizontalAlignemntEndOfLine(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetHorizontalAlignment(Me.Guid, mOwnerElement, RDCellStyle.eHAlignVal.EndOfLine)
    End Sub

    ''' <summary>
    ''' The vertical handlers pass Top, Middle or Bottom in the same way.
    ''' </summary>
    Protected Sub contextMenuVerticalAlignemntTop(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetVerticalAlignment(Me.Guid, mOwnerElement, RDCellStyle.eVAlignVal.Top)
    End Sub
    Protected Sub contextMenuVerticalAlignemntMiddle(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetVerticalAlignment(Me.Guid, mOwnerElement, RDCellStyle.eVAlignVal.Middle)
    End Sub
    Protected Sub contextMenuVerticalAlignemntBottom(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetVerticalAlignment(Me.Guid, mOwnerElement, RDCellStyle.eVAlignVal.Bottom)
    End Sub
    Protected Sub contextMenuWrappingCell(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetWrappingCell(Me.Guid, mOwnerElement)
    End Sub
    ''' <summary>
    ''' Every border handler except None requests a Solid border for the given side, or for all
    ''' sides.
    ''' </summary>
    Protected Sub contextMenuOuterBordersTop(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetBorder(RDReportCommon.eBorderOrientation.Top, RDCellStyle.eBorderStyle.Solid, Me.Guid, mOwnerElement)
    End Sub
    Protected Sub contextMenuOuterBordersBottom(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetBorder(RDReportCommon.eBorderOrientation.Bottom, RDCellStyle.eBorderStyle.Solid, Me.Guid, mOwnerElement)
    End Sub
    Protected Sub contextMenuOuterBordersLeft(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetBorder(RDReportCommon.eBorderOrientation.Left, RDCellStyle.eBorderStyle.Solid, Me.Guid, mOwnerElement)
    End Sub
    Protected Sub contextMenuOuterBordersRight(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetBorder(RDReportCommon.eBorderOrientation.Right, RDCellStyle.eBorderStyle.Solid, Me.Guid, mOwnerElement)
    End Sub
    Protected Sub contextMenuOuterBordersAll(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent CellStyle_SetBorder(RDReportCommon.eBorderOrientation.All, RDCellStyle.eBorderStyle.Solid, Me.Guid, mOwnerElement)
    End Sub
    Protected Sub contextMenuOuterBordersNone(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Removal is signalled by pairing orientation None with border style None.
        RaiseEvent CellStyle_SetBorder(RDReportCommon.eBorderOrientation.None, RDCellStyle.eBorderStyle.None, Me.Guid, mOwnerElement)
    End Sub


    ''' <summary>
    ''' The text handlers pass no value for color, bold or italic, so the listener decides what the
    ''' new setting is.
    ''' </summary>
    Protected Sub contextMenuSetTextColor(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent TextStyle_SetTextColor(Me.Guid, mOwnerElement)
    End Sub
    Protected Sub contextMenuSetTextBackgroundColor(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent TextStyle_SetTextBackgroundColor(Me.Guid, mOwnerElement)
    End Sub
    Protected Sub contextMenuSetTextFontBold(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent TextStyle_SetTextBoldProperty(Me.Guid, mOwnerElement)
    End Sub
    Protected Sub contextMenuSetTextFontItalic(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent TextStyle_SetTextItalicProperty(Me.Guid, mOwnerElement)
    End Sub
    Protected Sub contextMenuSetTextSize(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Falls back to 10 whenever no size can be read from the sender, and the event is still
        ' raised with that value.
        Dim fontSize As Short = 10
        ' The size comes from the clicked bar item's caption. Text "12" gives 12, while "abc" or
        ' "70000" fails the Short conversion, is logged, and 10 is sent.
        If TypeOf sender Is BarItem Then
            Try
                fontSize = CType(CType(sender, BarItem).Text, Short)
            Catch ex As Exception
                Log.Debug.Exception(ex, Nothing)
            End Try
        Else
            ' A sender that is not a BarItem is reported but not rejected, and the default size
            ' goes out.
            Log.Debug.Fail("Unknown type", "")
        End If
        RaiseEvent TextStyle_SetTextSize(Me.Guid, mOwnerElement, fontSize)
    End Sub
    ''' <summary>
    ''' Like the other wrapping and color handlers, this passes only the format guid and owner
    ''' element.
    ''' </summary>
    Protected Sub contextMenuWrappingText(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent TextStyle_SetWrappingText(Me.Guid, mOwnerElement)
    End Sub

    'Disable events for user changes
    Private mUserChangesActive As Boolean
    ''' <summary>
    ''' Used as a switch to suppress handling of changes that do not come from the user, such as
    ''' those made while the constructor fills in fields.
    ''' </summary>
    Public Property UserChangesActive() As Boolean
        Get
            Return mUserChangesActive
        End Get
        Set(ByVal Value As Boolean)
            mUserChangesActive = Value
        End Set
    End Property
End Class
