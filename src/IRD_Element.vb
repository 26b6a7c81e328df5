Imports dramevel.bi.et.ReportDesigner.RDCustomAttributeManager.Attributes
Imports dramevel.bi.et.common
Imports System.ComponentModel

''' <summary>
''' attributes of Selection to controll the switchable edit fields
''' </summary>
''' <remarks></remarks>
Public Interface IRD_Element
    ReadOnly Property getDetailType() As String
    ''' <summary>
    ''' Compared between dragged component and target in RDTreeEnhanced.CanDropFieldonNode.
    ''' </summary>
    Property Level() As Integer
    ReadOnly Property GetRows() As RDRows
    ReadOnly Property GetColumns() As RDColumns
    ''' <summary>
    ''' Assigned directly when a format is dropped on this element's tree node.
    ''' </summary>
    Property Format() As RDFormat
    ReadOnly Property FormatForToolbarCommands() As RDFormat
    ReadOnly Property MasterFormat() As RDFormat
    ReadOnly Property MergedFormat() As RDFormat
    ReadOnly Property VisibleFormat() As RDFormat
    ''' <summary>
    ''' The format shown in toolbars and dialogs; with iWithEventing its commands reach the element.
    ''' </summary>
    ReadOnly Property ToolbarFormat(Optional ByVal iWithEventing As Boolean = True) As RDFormat
    ''' <summary>
    ''' Default member: element(iWithEventing) is ToolbarFormat(iWithEventing).
    ''' </summary>
    Default ReadOnly Property Item(ByVal iWithEventing As Boolean) As RDFormat
    ReadOnly Property DoesNotHaveCellFormat() As Boolean
    Property OwnFormat() As RDFormat
    ReadOnly Property getContextMenu() As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
    ''' <summary>
    ''' The tree's drop handling uses this value as the insertion index in a cell's Components.
    ''' </summary>
    Property PositionInCollection() As Integer
    Property Name() As String
    ''' <summary>
    ''' Parent of this element in the report structure.
    ''' </summary>
    Property Parent() As IRD_Element
    ReadOnly Property Guid() As String
    ''' <summary>
    ''' Type of the element class, for commands that call its methods by reflection.
    ''' </summary>
    ReadOnly Property GetTypeofMe() As Type
    ReadOnly Property GetCoordinates() As RDCommon.GridCordinates
    ''' <summary>
    ''' Tree node that represents this element in the structure tree.
    ''' </summary>
    ReadOnly Property GetTreenode() As Syncfusion.Windows.Forms.Tools.TreeNodeAdv
    ReadOnly Property GetSerializedNode() As Xml.XmlElement
    ReadOnly Property SectionType() As String
    Property DisplayString() As String


    ReadOnly Property GetCorrespondingBlock() As RDBlock

    ''' <summary>
    ''' Child elements of this element.
    ''' </summary>
    ReadOnly Property GetChildCollection() As IRD_Elements
    ReadOnly Property Maximum() As Integer
    ReadOnly Property Minimum() As Integer

    ReadOnly Property ChangePosition() As Boolean
    ReadOnly Property CanFormat() As Boolean
    ReadOnly Property CanBorder() As Boolean
    ''' <summary>
    ''' can an element handle copy command
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property CanCopy() As Boolean
    ''' <summary>
    ''' can an element handle delete command
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property CanDelete() As Boolean
    '''<summary>
    ''' can an element handle paste into command
    '''</summary>
    ReadOnly Property CanPasteInto(ByVal iElement As IRD_Element) As Boolean
    ''' <summary>
    ''' can an element handle insert command
    ''' </summary>
    ReadOnly Property CanInsert() As Boolean
    ReadOnly Property DataProviderId() As Integer
    Property Height() As Integer
    Property Width() As Integer

    ReadOnly Property HasHorizontalInternalBorders() As Boolean
    ReadOnly Property HasVerticalInternalBorders() As Boolean

    ReadOnly Property HasComponents() As Boolean
    ReadOnly Property HasMergedCells() As Boolean

    ''' <summary>
    ''' Each optional flag defaults to True, so callers that pass only style, width, colour and
    ''' padding apply all four.
    ''' </summary>
    Sub ApplyOuterBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, _
                         ByVal lStyle As RDCellStyle.eBorderStyle, _
                         ByVal lWidth As Integer, _
                         ByVal lColor As Drawing.Color, _
                         ByVal lPadding As Integer, _
                         Optional ByVal lUserDefinedBorderStyle As Boolean = True, _
                         Optional ByVal lUserDefinedBorderWidth As Boolean = True, _
                         Optional ByVal lUserDefinedBorderColor As Boolean = True, _
                         Optional ByVal lUserDefinedPadding As Boolean = True)


    ''' <summary>
    ''' Same parameters and defaults as ApplyOuterBorders.
    ''' </summary>
    Sub ApplyInternalBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, _
                             ByVal lStyle As RDCellStyle.eBorderStyle, _
                             ByVal lWidth As Integer, _
                             ByVal lColor As Drawing.Color, _
                             ByVal lPadding As Integer, _
                             Optional ByVal lUserDefinedBorderStyle As Boolean = True, _
                             Optional ByVal lUserDefinedBorderWidth As Boolean = True, _
                             Optional ByVal lUserDefinedBorderColor As Boolean = True, _
                             Optional ByVal lUserDefinedPadding As Boolean = True)


#Region "Events"


    Event ElementChanged()


    ''' <summary>
    ''' Handlers receive the position of the element that is deleted.
    ''' </summary>
    Delegate Sub DeleteElementEventHandler(ByVal iPosition As Integer)
#End Region


    ''' <summary>
    ''' appends an XML-node for the Class
    ''' with all the informations
    ''' needed for the XIF
    ''' </summary>
    ''' <param name="lVersion">version of exportfile</param>
    ''' <param name="iParentNode">parentnode where the new node
    ''' must be appended</param>
    ''' <remarks></remarks>
    Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As Xml.XmlElement)

    ''' <summary>
    ''' Serializes the object into a given node.
    ''' </summary>
    ''' <param name="iNode">The node given will be filled</param>
    ''' <remarks></remarks>
    Sub Serialize(ByRef iNode As Xml.XmlElement)

    ''' <summary>
    ''' Sets the Coordinates for the element (row and column of the grid)
    ''' </summary>
    ''' <param name="top">The row index</param>
    ''' <param name="left">The column index</param>
    ''' <remarks></remarks>
    Sub setCoordinates(ByVal top As Integer, ByVal left As Integer)

    ''' <summary>
    ''' Deserializes the object with the information from the given node.
    ''' </summary>
    ''' <param name="iNode">The node containing the information</param>
    ''' <remarks></remarks>
    Sub Deserialize(ByVal iNode As Xml.XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement)

    ''' <summary>
    ''' Sets the position in collection
    ''' </summary>
    ''' <param name="iPosition">New Position</param>
    ''' <remarks></remarks>
    Sub SetPositionInCollection(ByVal iPosition As Integer)


    ''' <summary>
    ''' Cut, Copy and Paste
    ''' </summary>
    ''' <param name="icutMode">s
    ''' </param>
    ''' <remarks></remarks>

    Sub Copy(ByVal icutMode As Boolean)


    ''' <summary>
    ''' iCut tells a paste after cut from a paste after copy. iOnlyContents restricts the paste to
    ''' contents.
    ''' </summary>
    Sub Paste(ByVal iElement As RDSelection, ByVal iCut As Boolean, ByVal iOnlyContents As Boolean)

    ''' <summary>
    ''' Deletes content of an element (but not container)
    ''' </summary>
    ''' <remarks></remarks>
    Sub DeleteContent()

    ''' <summary>
    ''' Clones an object. Used in merge functionality
    ''' </summary>
    ''' <remarks></remarks>

    Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As IRD_Element


    ''' <summary>
    ''' Moves the child at index iFrom to index iTo within this element's children.
    ''' </summary>
    Sub MoveChild(ByVal iFrom As Integer, ByVal iTo As Integer)

End Interface
