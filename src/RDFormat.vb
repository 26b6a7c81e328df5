Option Explicit On
Option Strict On

Imports System.Xml
Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl

''' <summary>
''' The format of a report element: a cell style and a text style, either of which may be
''' missing. An element's own format keeps the registered style objects, so changing a property
''' through a format changes the element. Formats merged in with AddFormat (multi-selections,
''' rows, columns, catalogue entries) and the elements named in ElementGuids receive every
''' change made through the pass-through properties, the borders and the context menu of this
''' format.
''' </summary>
Public Class RDFormat
    Inherits RDbFormat

#Region "variables"

    Private pCellStyle As RDCellStyle
    Private pTextStyle As RDTextStyle

    ''' <summary>
    ''' Formats merged in by AddFormat. The setters below write through to them.
    ''' </summary>
    Private pAddedFormats As New ArrayList

    ''' <summary>
    ''' Guids of the cell styles, the text styles and the elements this format stands for.
    ''' </summary>
    Private pCellGuids As New ArrayList
    Private pTextGuids As New ArrayList
    Private pElementGuids As New ArrayList

    Private pOwnerElementCreatedManually As Boolean = False
    Private pCanEditTextStyle As Boolean = True
    Private pCellFormatIsArtificiallyAttached As Boolean = False
    Private pIsCellStyleFromCell As Boolean = False
    Private pIsTextStyleFromComponent As Boolean = False
    Private pIsTemporary As Boolean = False

#End Region

#Region "Constructors"

    ''' <summary>
    ''' An empty format, without cell style and text style.
    ''' </summary>
    Public Sub New()
        MyBase.New(False, eStyleContext.Custom, "")
    End Sub

    ''' <summary>
    ''' The format keeps the given style objects themselves; callers that must not share them
    ''' clone the result. Either style may be Nothing.
    ''' </summary>
    Public Sub New(ByVal iCellStyle As RDCellStyle, ByVal iTextStyle As RDTextStyle)
        Me.New()
        pCellStyle = iCellStyle
        pTextStyle = iTextStyle
    End Sub

    ''' <summary>
    ''' Takes the styles registered in RDReportCommon.RDFormats under the given Guids, as written
    ''' by RDbElement.SerializeBase. Nothing or an empty Guid leaves that style unset.
    ''' </summary>
    Public Sub New(ByVal iCellStyleGuid As String, ByVal iTextStyleGuid As String)
        Me.New()
        If Not String.IsNullOrEmpty(iCellStyleGuid) Then
            pCellStyle = TryCast(RDReportCommon.RDFormats(iCellStyleGuid), RDCellStyle)
            Log.Debug.Assert(pCellStyle IsNot Nothing, "cell style not in the list: " & iCellStyleGuid, "")
        End If
        If Not String.IsNullOrEmpty(iTextStyleGuid) Then
            pTextStyle = TryCast(RDReportCommon.RDFormats(iTextStyleGuid), RDTextStyle)
            Log.Debug.Assert(pTextStyle IsNot Nothing, "text style not in the list: " & iTextStyleGuid, "")
        End If
    End Sub

    ''' <summary>
    ''' Builds a format from a single style or from another format (sharing its styles).
    ''' Nothing gives an empty format, the start of an AddFormat accumulation.
    ''' </summary>
    Public Sub New(ByVal iFormat As IRD_Format)
        Me.New()
        If TypeOf iFormat Is RDFormat Then
            pCellStyle = CType(iFormat, RDFormat).CellStyle
            pTextStyle = CType(iFormat, RDFormat).TextStyle
        ElseIf TypeOf iFormat Is RDCellStyle Then
            pCellStyle = CType(iFormat, RDCellStyle)
        ElseIf TypeOf iFormat Is RDTextStyle Then
            pTextStyle = CType(iFormat, RDTextStyle)
        End If
    End Sub

#End Region

#Region "Styles and flags"

    Public Property CellStyle() As RDCellStyle
        Get
            Return pCellStyle
        End Get
        Set(ByVal Value As RDCellStyle)
            pCellStyle = Value
        End Set
    End Property

    Public Property TextStyle() As RDTextStyle
        Get
            Return pTextStyle
        End Get
        Set(ByVal Value As RDTextStyle)
            pTextStyle = Value
        End Set
    End Property

    Public ReadOnly Property HasCellStyle() As Boolean
        Get
            Return pCellStyle IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property HasTextStyle() As Boolean
        Get
            Return pTextStyle IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' True when the format has neither style. Elements treat an empty format like Nothing.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return Not HasCellStyle AndAlso Not HasTextStyle
        End Get
    End Property

    ''' <summary>
    ''' The element the format belongs to. The context menu hands it to both styles, so the
    ''' commands of the menu name this element.
    ''' </summary>
    Public Property OwnerElement() As IRD_Element
        Get
            Return mOwnerElement
        End Get
        Set(ByVal Value As IRD_Element)
            mOwnerElement = Value
        End Set
    End Property

    ''' <summary>
    ''' True for helper owners that are not part of the report (catalogue and preview cells,
    ''' temporary component formats). Their edits go to this format itself.
    ''' </summary>
    Public Property OwnerElementCreatedManually() As Boolean
        Get
            Return pOwnerElementCreatedManually
        End Get
        Set(ByVal Value As Boolean)
            pOwnerElementCreatedManually = Value
        End Set
    End Property

    Public Property CanEditTextStyle() As Boolean
        Get
            Return pCanEditTextStyle
        End Get
        Set(ByVal Value As Boolean)
            pCanEditTextStyle = Value
        End Set
    End Property

    ''' <summary>
    ''' True when the cell style is the one of the component's cell, attached only for display.
    ''' </summary>
    Public Property CellFormatIsArtificiallyAttached() As Boolean
        Get
            Return pCellFormatIsArtificiallyAttached
        End Get
        Set(ByVal Value As Boolean)
            pCellFormatIsArtificiallyAttached = Value
        End Set
    End Property

    Public Property isCellStyleFromCell() As Boolean
        Get
            Return pIsCellStyleFromCell
        End Get
        Set(ByVal Value As Boolean)
            pIsCellStyleFromCell = Value
        End Set
    End Property

    Public Property isTextStyleFromComponent() As Boolean
        Get
            Return pIsTextStyleFromComponent
        End Get
        Set(ByVal Value As Boolean)
            pIsTextStyleFromComponent = Value
        End Set
    End Property

    ''' <summary>
    ''' A temporary format is never registered in RDReportCommon.RDFormats.
    ''' </summary>
    Public Property IsTemporary() As Boolean
        Get
            Return pIsTemporary
        End Get
        Set(ByVal Value As Boolean)
            pIsTemporary = Value
        End Set
    End Property

    ''' <summary>
    ''' Switched on both styles as well, so values copied in while it is off are not marked as
    ''' user-defined.
    ''' </summary>
    Public Shadows Property UserChangesActive() As Boolean
        Get
            Return MyBase.UserChangesActive
        End Get
        Set(ByVal Value As Boolean)
            MyBase.UserChangesActive = Value
            If HasCellStyle Then pCellStyle.UserChangesActive = Value
            If HasTextStyle Then pTextStyle.UserChangesActive = Value
        End Set
    End Property

#End Region

#Region "Guids"

    Public Property CellGuids() As ArrayList
        Get
            Return pCellGuids
        End Get
        Set(ByVal Value As ArrayList)
            pCellGuids = Value
        End Set
    End Property

    Public Property TextGuids() As ArrayList
        Get
            Return pTextGuids
        End Get
        Set(ByVal Value As ArrayList)
            pTextGuids = Value
        End Set
    End Property

    Public Property ElementGuids() As ArrayList
        Get
            Return pElementGuids
        End Get
        Set(ByVal Value As ArrayList)
            pElementGuids = Value
        End Set
    End Property

    Public Sub AddElementGuid(ByVal iGuid As String)
        If Not pElementGuids.Contains(iGuid) Then pElementGuids.Add(iGuid)
    End Sub

    ''' <summary>
    ''' Empties the three Guid lists. The styles and their own Guids are not touched.
    ''' </summary>
    Public Sub ClearGuids()
        pCellGuids = New ArrayList
        pTextGuids = New ArrayList
        pElementGuids = New ArrayList
    End Sub

#End Region

#Region "Pass-through properties"

    ''' <summary>
    ''' Runs iAction on every format merged in by AddFormat and on the own format of every
    ''' element named in ElementGuids (a format catalogue entry lists the elements using it).
    ''' </summary>
    Private Sub ForAddedFormats(ByVal iAction As Action(Of RDFormat))
        For Each lFormat As RDFormat In pAddedFormats
            iAction(lFormat)
        Next
        For Each lGuid As String In pElementGuids
            Dim lElement As IRD_Element = TryCast(RDReportCommon.Elements(lGuid), IRD_Element)
            If lElement IsNot Nothing Then iAction(lElement.Format)
        Next
    End Sub

    Public Property BackgroundColor() As Color
        Get
            If HasCellStyle Then Return pCellStyle.BackgroundColor
            Return Color.Empty
        End Get
        Set(ByVal Value As Color)
            If HasCellStyle Then pCellStyle.BackgroundColor = Value
            ForAddedFormats(Sub(f) f.BackgroundColor = Value)
        End Set
    End Property

    Public Property HorizontalAlign() As RDCellStyle.eHAlignVal
        Get
            If HasCellStyle Then Return pCellStyle.HorizontalAlign
            Return Nothing
        End Get
        Set(ByVal Value As RDCellStyle.eHAlignVal)
            If HasCellStyle Then pCellStyle.HorizontalAlign = Value
            ForAddedFormats(Sub(f) f.HorizontalAlign = Value)
        End Set
    End Property

    Public Property VerticalAlign() As RDCellStyle.eVAlignVal
        Get
            If HasCellStyle Then Return pCellStyle.VerticalAlign
            Return Nothing
        End Get
        Set(ByVal Value As RDCellStyle.eVAlignVal)
            If HasCellStyle Then pCellStyle.VerticalAlign = Value
            ForAddedFormats(Sub(f) f.VerticalAlign = Value)
        End Set
    End Property

    Public Property CellWrapping() As Boolean
        Get
            Return HasCellStyle AndAlso pCellStyle.Wrapping
        End Get
        Set(ByVal Value As Boolean)
            If HasCellStyle Then pCellStyle.Wrapping = Value
            ForAddedFormats(Sub(f) f.CellWrapping = Value)
        End Set
    End Property

    Public Property TextColor() As Color
        Get
            If HasTextStyle Then Return pTextStyle.TextColor
            Return Color.Empty
        End Get
        Set(ByVal Value As Color)
            If HasTextStyle Then pTextStyle.TextColor = Value
            ForAddedFormats(Sub(f) f.TextColor = Value)
        End Set
    End Property

    Public Property TextBackgroundColor() As Color
        Get
            If HasTextStyle Then Return pTextStyle.BackgroundColor
            Return Color.Empty
        End Get
        Set(ByVal Value As Color)
            If HasTextStyle Then pTextStyle.BackgroundColor = Value
            ForAddedFormats(Sub(f) f.TextBackgroundColor = Value)
        End Set
    End Property

    Public Property TextWrapping() As Boolean
        Get
            Return HasTextStyle AndAlso pTextStyle.Wrapping
        End Get
        Set(ByVal Value As Boolean)
            If HasTextStyle Then pTextStyle.Wrapping = Value
            ForAddedFormats(Sub(f) f.TextWrapping = Value)
        End Set
    End Property

    Public Property FontFamily() As String
        Get
            If HasTextStyle Then Return pTextStyle.FontFamily
            Return Nothing
        End Get
        Set(ByVal Value As String)
            If HasTextStyle Then pTextStyle.FontFamily = Value
            ForAddedFormats(Sub(f) f.FontFamily = Value)
        End Set
    End Property

    Public Property FontSize() As Short
        Get
            If HasTextStyle Then Return pTextStyle.FontSize
            Return 0
        End Get
        Set(ByVal Value As Short)
            If HasTextStyle Then pTextStyle.FontSize = Value
            ForAddedFormats(Sub(f) f.FontSize = Value)
        End Set
    End Property

    Public Property FontStyle() As RDTextStyle.eFontStyle
        Get
            If HasTextStyle Then Return pTextStyle.FontStyle
            Return Nothing
        End Get
        Set(ByVal Value As RDTextStyle.eFontStyle)
            If HasTextStyle Then pTextStyle.FontStyle = Value
            ForAddedFormats(Sub(f) f.FontStyle = Value)
        End Set
    End Property

    Public Property FontWeight() As RDTextStyle.eFontWeight
        Get
            If HasTextStyle Then Return pTextStyle.FontWeight
            Return Nothing
        End Get
        Set(ByVal Value As RDTextStyle.eFontWeight)
            If HasTextStyle Then pTextStyle.FontWeight = Value
            ForAddedFormats(Sub(f) f.FontWeight = Value)
        End Set
    End Property

    ''' <summary>
    ''' Paddings of the cell style; 0 without one.
    ''' </summary>
    Public ReadOnly Property PaddingTop() As Integer
        Get
            If HasCellStyle Then Return pCellStyle.PaddingTop
            Return 0
        End Get
    End Property

    Public ReadOnly Property PaddingBottom() As Integer
        Get
            If HasCellStyle Then Return pCellStyle.PaddingBottom
            Return 0
        End Get
    End Property

    Public ReadOnly Property PaddingLead() As Integer
        Get
            If HasCellStyle Then Return pCellStyle.PaddingLead
            Return 0
        End Get
    End Property

    Public ReadOnly Property PaddingTrail() As Integer
        Get
            If HasCellStyle Then Return pCellStyle.PaddingTrail
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Short form of both styles, cell style first.
    ''' </summary>
    Public ReadOnly Property Text() As String
        Get
            Dim lText As String = ""
            If HasCellStyle Then lText = pCellStyle.Text
            If HasTextStyle Then lText = (lText & " " & pTextStyle.Text).Trim
            Return lText
        End Get
    End Property

    ''' <summary>
    ''' Readable description of both styles, one line each.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Dim lText As String = ""
            If HasCellStyle Then lText = pCellStyle.Description
            If HasTextStyle Then
                If lText <> "" Then lText &= vbCrLf
                lText &= pTextStyle.Description
            End If
            Return lText
        End Get
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' A new format with clones of both styles. Owner, flags, Guid lists and merged formats
    ''' describe where a format is used and are not copied, so a clone stored by an element is
    ''' registered like any own format.
    ''' </summary>
    Public Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As RDFormat
        Dim lFormat As New RDFormat
        If HasCellStyle Then lFormat.CellStyle = pCellStyle.Clone(iWithSubObjects)
        If HasTextStyle Then lFormat.TextStyle = pTextStyle.Clone()
        Return lFormat
    End Function

    ''' <summary>
    ''' Merges iFormat in: from now on every change made through this format is made on iFormat
    ''' too. The styles of this format are not replaced; a caller that starts from an empty
    ''' format assigns the first styles itself. Adding the same format twice has no effect.
    ''' </summary>
    Public Sub AddFormat(ByVal iFormat As RDFormat)
        If iFormat Is Nothing OrElse iFormat Is Me Then Exit Sub
        For Each lFormat As RDFormat In pAddedFormats
            If lFormat Is iFormat Then Exit Sub
        Next
        pAddedFormats.Add(iFormat)
        If iFormat.HasCellStyle AndAlso Not pCellGuids.Contains(iFormat.CellStyle.Guid) Then pCellGuids.Add(iFormat.CellStyle.Guid)
        If iFormat.HasTextStyle AndAlso Not pTextGuids.Contains(iFormat.TextStyle.Guid) Then pTextGuids.Add(iFormat.TextStyle.Guid)
    End Sub

    ''' <summary>
    ''' Sets (or with iRemove clears) a solid border on the cell style; see RDCellStyle.SetBorder.
    ''' </summary>
    Public Sub SetBorder(ByVal iOrientation As RDReportCommon.eBorderOrientation, Optional ByVal iRemove As Boolean = False)
        If HasCellStyle Then pCellStyle.SetBorder(iOrientation, iRemove)
        ForAddedFormats(Sub(f) f.SetBorder(iOrientation, iRemove))
    End Sub

    ''' <summary>
    ''' Same as RDCellStyle.DefineBorder, on this format and the formats merged in.
    ''' </summary>
    Public Sub DefineBorder(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        If HasCellStyle Then pCellStyle.DefineBorder(iBorderType, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
        ForAddedFormats(Sub(f) f.DefineBorder(iBorderType, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding))
    End Sub

    ''' <summary>
    ''' Resets the user-defined flags of both styles.
    ''' </summary>
    Public Sub ClearUserChanges()
        If HasCellStyle Then pCellStyle.ClearUserChanges()
        If HasTextStyle Then pTextStyle.ClearUserChanges()
    End Sub

    ''' <summary>
    ''' Checks that the font family supports the chosen bold and italic setting. If not, the
    ''' user is told which styles the family offers and the text style falls back to one of
    ''' them. The formats merged in are checked as well.
    ''' </summary>
    Public Sub CheckIfAllowedAndInform()
        Try
            If HasTextStyle AndAlso pTextStyle.CanGenerateFont() IsNot Nothing Then
                Message.Info(RDCommon.GetTextFromBW("331", "Font"), _
                             RDCommon.GetTextFromBW("???", "The font does not support this style.") & " " & pTextStyle.FontFamily & ":" & pTextStyle.GetSupportedStyles)
                pTextStyle.GenerateRestrictedFont(-1, True)
            End If
            ForAddedFormats(Sub(f) f.CheckIfAllowedAndInform())
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the format dialog on this format and applies the edits when it ends with OK.
    ''' </summary>
    Public Sub EditWithEditor()
        Try
            Using lDialog As New RDbFormatDialogForm
                lDialog.Format = Me
                If lDialog.Run() Then
                    lDialog.ApplyChanges()
                End If
            End Using
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Registers both styles in RDReportCommon.RDFormats.
    ''' </summary>
    Public Sub RegisterToTheList()
        RDReportCommon.RDFormats.AddFormat(Me)
    End Sub

    ''' <summary>
    ''' Takes both styles out of RDReportCommon.RDFormats. Temporary formats were never in it.
    ''' </summary>
    Public Sub RemoveFromTheList()
        If Not pIsTemporary Then
            RDReportCommon.RDFormats.RemoveFormat(Me)
        End If
    End Sub

#End Region

#Region "Overrides of RDbFormat"

    ''' <summary>
    ''' A "Format" element holding the serialized styles.
    ''' </summary>
    Public Overrides Function Serialize() As XmlElement
        Dim lNode As XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Format")
        If HasCellStyle Then lNode.AppendChild(pCellStyle.Serialize())
        If HasTextStyle Then lNode.AppendChild(pTextStyle.Serialize())
        Return lNode
    End Function

    ''' <summary>
    ''' Reads the styles written by Serialize; a missing style stays unset.
    ''' </summary>
    Public Overrides Sub Deserialize(ByVal iNode As XmlNode)
        Dim lNode As XmlNode = iNode.SelectSingleNode("CellStyle")
        If lNode IsNot Nothing Then
            pCellStyle = New RDCellStyle(False, eStyleContext.Custom, "")
            pCellStyle.Deserialize(lNode)
        End If
        lNode = iNode.SelectSingleNode("TextStyle")
        If lNode IsNot Nothing Then
            pTextStyle = New RDTextStyle(False, eStyleContext.Head, "")
            pTextStyle.Deserialize(lNode)
        End If
    End Sub

    ''' <summary>
    ''' Both style strings joined by "#"; formats that look alike give the same string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim lCell As String = ""
        Dim lText As String = ""
        If HasCellStyle Then lCell = pCellStyle.ToString
        If HasTextStyle Then lText = pTextStyle.ToString
        Return lCell & "#" & lText
    End Function

    Public Overrides Sub SwitchTheme(ByVal iOldStyle As BExSemanticStyle, ByVal iNewStyle As BExSemanticStyle)
        If HasCellStyle Then pCellStyle.SwitchTheme(iOldStyle, iNewStyle)
        If HasTextStyle Then pTextStyle.SwitchTheme(iOldStyle, iNewStyle)
    End Sub

    Public Overrides ReadOnly Property getContextMenu() As PopupMenu
        Get
            Return CreateFormatContextMenu(True, pCanEditTextStyle)
        End Get
    End Property

#End Region

#Region "Context Menu"

    ''' <summary>
    ''' Builds a menu holding the "Cell Format" submenu of the cell style (iCellFormat) and the
    ''' "Text Format" submenu of the text style (iTextFormat). With iAssignOwner the styles first
    ''' take this format's owner, so their commands reach that element; without it they keep the
    ''' owners the caller gave them (a component's cell style belongs to its cell).
    ''' </summary>
    Public Function CreateFormatContextMenu(ByVal iCellFormat As Boolean, ByVal iTextFormat As Boolean, Optional ByVal iAssignOwner As Boolean = True) As PopupMenu
        Dim lMenu As New PopupMenu
        lMenu.ParentBarItem = New ParentBarItem("")
        Try
            If iCellFormat AndAlso HasCellStyle Then
                If iAssignOwner Then
                    pCellStyle.OwnerElement = OwnerElement
                    pCellStyle.OwnerElementCreatedManually = pOwnerElementCreatedManually
                End If
                MoveMenuItems(pCellStyle.getContextMenu, lMenu)
            End If
            If iTextFormat AndAlso HasTextStyle Then
                If iAssignOwner Then
                    pTextStyle.OwnerElement = OwnerElement
                    pTextStyle.OwnerElementCreatedManually = pOwnerElementCreatedManually
                End If
                MoveMenuItems(pTextStyle.getContextMenu, lMenu)
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
        Return lMenu
    End Function

    ''' <summary>
    ''' Default member: format(iCellFormat, iTextFormat[, iAssignOwner]) is
    ''' CreateFormatContextMenu.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal iCellFormat As Boolean, ByVal iTextFormat As Boolean, Optional ByVal iAssignOwner As Boolean = True) As PopupMenu
        Get
            Return CreateFormatContextMenu(iCellFormat, iTextFormat, iAssignOwner)
        End Get
    End Property

    Private Shared Sub MoveMenuItems(ByVal iFrom As PopupMenu, ByVal iTo As PopupMenu)
        While iFrom.ParentBarItem.Items.Count > 0
            Dim lItem As BarItem = iFrom.ParentBarItem.Items(0)
            iFrom.ParentBarItem.Items.Remove(lItem)
            iTo.ParentBarItem.Items.Add(lItem)
        End While
    End Sub

#End Region

End Class
