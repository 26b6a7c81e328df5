' Declares a named format with a GUID that round-trips through XML via Serialize and Deserialize,
' supplies a popup context menu, and switches between BExSemanticStyle themes.
Imports System.Xml
Imports Syncfusion.Windows.Forms.Tools.Enums
Imports Syncfusion.Windows.Forms.Tools
Imports dramevel.bi.et.common
Imports Syncfusion.Windows.Forms.Tools.XPMenus

Public Interface IRD_Format
    ''' <summary>
    ''' It has no setter, so callers cannot reassign the GUID through this interface.
    ''' </summary>
    ReadOnly Property Guid() As String
    Property Name() As String

    ReadOnly Property getContextMenu() As PopupMenu

    Property isDefaultFormat() As Boolean
    Property DefaultStyle() As String
    Property UndoString() As String

    Function Serialize() As XmlElement
    Overloads Function ToString() As String
    Sub Deserialize(ByVal iNode As XmlNode)

    Sub SwitchTheme(ByVal iOldStyle As BExSemanticStyle, ByVal iNewStyle As BExSemanticStyle)
End Interface
