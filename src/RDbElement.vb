' Provides the shared behaviour of every element in a tree of report parts (blocks, rows, cells,
' components and the like), each linked to a Parent and holding children, grid coordinates and a
' format made of a cell style and a text style. Every instance registers itself by a generated
' guid in the global element list at construction, and DeserializeBase moves that registration
' when it reads or replaces the guid. Effective formats are resolved by walking up the Parent
' chain (MasterFormat copies whole styles, MergedFormat copies single unset attributes), while
' ToolbarFormat also looks down into the children. SerializeBase and DeserializeBase write and
' read the common XML nodes. The Format_ handlers are attached to formats handed out for toolbars
' and feed style changes back through the change notification.
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.WAD.Data

Public MustInherit Class RDbElement
    Implements IRD_Element
    Implements IRD_DragableObject

#Region "variables"

    ''' <summary>
    ''' Each instance builds its own tree node. It is declared WithEvents so that its events can be
    ''' bound with Handles clauses; GetTreenode is what exposes a node to callers.
    ''' </summary>
    Friend WithEvents pTreeNode As New Syncfusion.Windows.Forms.Tools.TreeNodeAdv
    ''' <summary>
    ''' Key of this element in the global element list. The constructor fills it with a fresh guid.
    ''' DeserializeBase replaces it with the saved guid, or with a new one for clones, and
    ''' re-registers the element under the new key.
    ''' </summary>
    Friend pGuid As String
    ''' <summary>
    ''' Filled by the subclass in CreateContextMenu and returned by getContextMenu. AddCopyPasteMenu
    ''' appends to its ParentBarItem, so the menu must exist before that helper is called.
    ''' </summary>
    Friend pContextMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu

    ''' <summary>
    ''' Written only by the Level setter and by DeserializeBase. It is saved by SerializeBase for
    ''' every element except blocks.
    ''' </summary>
    Private pLevel As Integer
    ''' <summary>
    ''' pStartCol and pEndCol are set only from the XML in DeserializeBase. Otherwise they stay at
    ''' zero and are written back unchanged by SerializeBase.
    ''' </summary>
    Private pStartCol As Integer
    Private pEndCol As Integer

    Friend pRDbElementXML As System.Xml.XmlElement
    ''' <summary>
    ''' Backing store of OwnFormat. Apart from temporary formats, its cell and text style guids are
    ''' expected to be in RDReportCommon.RDFormats. The setter keeps that registration in step.
    ''' DeserializeBase assigns this field directly and so bypasses the setter's registration and
    ''' filling.
    ''' </summary>
    Private pFormat As RDFormat

    ''' <summary>
    ''' Positions are handled as 1-based. The position menus count from 1 to the collection size,
    ''' Minimum returns 1, and MoveChild asserts a target of at least 1.
    ''' </summary>
    Friend pPositionInCollection As Integer
    Friend pName As String
    ''' <summary>
    ''' Nothing for a root element. MasterFormat, MergedFormat, GetCorrespondingBlock and
    ''' InitializeFormatIfNotYetDone all climb through this link.
    ''' </summary>
    Friend pParent As IRD_Element

    Friend pImageList As System.Windows.Forms.ImageList
    ''' <summary>
    ''' Replaced by a new instance in DeserializeBase, which also hands it to RDGridRepository. Size
    ''' derives the element's extent from it.
    ''' </summary>
    Friend pCoordinates As RDCommon.GridCordinates = New RDCommon.GridCordinates 'can be empty for a component

    Friend pDisplaystring As String
    Friend pExspandState As Boolean = True

#End Region

#Region "Element Member Catching"

    Public Event ElementChanged As IRD_Element.ElementChangedEventHandler Implements IRD_Element.ElementChanged
    Friend Event DeleteElement As IRD_Element.DeleteElementEventHandler

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Runs before the subclass constructor body, so an element is already listed in the global
    ''' element list under a fresh guid while the subclass initialises. DeserializeBase removes this
    ''' entry again before it assigns the final guid.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.pGuid = BExGUID.GetGuid25
        Me.pImageList = RDCommon.GlobalImageList

        RDReportCommon.Elements_Add(Me.pGuid, Me)

    End Sub

#End Region

#Region "Properties"

    Public MustOverride ReadOnly Property getDetailType() As String Implements IRD_Element.getDetailType

    Public MustOverride ReadOnly Property CanFormat() As Boolean Implements IRD_Element.CanFormat

    Public MustOverride ReadOnly Property SectionType() As String Implements IRD_Element.SectionType

    ''' <summary>
    ''' Base code enumerates this collection as DictionaryEntry items whose Value is an RDbElement.
    ''' It indexes it by position in MoveChild and ChangeCollectionIndex, and reads Count for
    ''' Maximum and the position menus. ToolbarFormat tolerates Nothing here; the other callers use
    ''' the result directly.
    ''' </summary>
    Public MustOverride ReadOnly Property GetChildCollection() As IRD_Elements Implements IRD_Element.GetChildCollection

    Public MustOverride Property Format() As RDFormat Implements IRD_Element.Format

    ''' <summary>
    ''' GuardEventingOrGetVisibleFormat asks the element that raised a style event for this format
    ''' when the listener's own format is not marked as manually created.
    ''' </summary>
    Public MustOverride ReadOnly Property FormatForToolbarCommands() As RDFormat Implements IRD_Element.FormatForToolbarCommands

    Public MustOverride Property Height() As Integer Implements IRD_Element.Height

    Public MustOverride Property Width() As Integer Implements IRD_Element.Width

    Public MustOverride ReadOnly Property HasHorizontalInternalBorders() As Boolean Implements IRD_Element.HasHorizontalInternalBorders

    Public MustOverride ReadOnly Property HasVerticalInternalBorders() As Boolean Implements IRD_Element.HasVerticalInternalBorders

    Public MustOverride ReadOnly Property HasComponents() As Boolean Implements IRD_Element.HasComponents

    ''' <summary>
    ''' ChangeCollectionIndex refuses to move an element when the sibling at the current position or
    ''' at the target position reports merged cells.
    ''' </summary>
    Public MustOverride ReadOnly Property HasMergedCells() As Boolean Implements IRD_Element.HasMergedCells

    Public MustOverride ReadOnly Property GetTreenode() As Syncfusion.Windows.Forms.Tools.TreeNodeAdv Implements IRD_Element.GetTreenode

#End Region

#Region "Functions"

    Public MustOverride Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As IRD_Element Implements IRD_Element.Clone

    Public MustOverride Sub setCoordinates(ByVal Top As Integer, ByVal left As Integer) Implements IRD_Element.setCoordinates

    ''' <summary>
    ''' Format_SetBorder calls this with width 1, black, padding 0, and only the border style
    ''' flagged as user defined. A toolbar border click therefore marks just the style as set by the
    ''' user.
    ''' </summary>
    Public MustOverride Sub ApplyOuterBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True) Implements IRD_Element.ApplyOuterBorders

    Public MustOverride Sub ApplyInternalBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True) Implements IRD_Element.ApplyInternalBorders

#End Region

#Region "XML"

    Public MustOverride Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As System.Xml.XmlElement) Implements IRD_Element.Append_XML

#End Region

#Region "Overridables"

#Region "Properties"
    ''' <summary>
    ''' Don't use this to receive the startcolumn. Coordinates are calculated when read 
    ''' In excel export or calculate width/height use Coordinates instead.
    ''' </summary>
    Public ReadOnly Property StartCol() As Integer
        Get
            ' Only DeserializeBase writes pStartCol, so this returns the value last read from the
            ' XML, or zero for an element that was never loaded.
            Return pStartCol

        End Get
    End Property

    ''' <summary>
    ''' Don't use this to receive the endcolumn. Coordinates are calculated when read 
    ''' In excel export or calculate width/height use Coordinates instead.
    ''' </summary>
    Public ReadOnly Property EndCol() As Integer
        Get
            ' Mirrors StartCol. The value comes only from the XML and is not recomputed when the
            ' element moves.
            Return pEndCol

        End Get
    End Property

    '''' <summary>
    '''' Checks if the VisibleFormat is the own format or the merged one
    '''' </summary>
    '''' <remarks></remarks>
    Public ReadOnly Property VisibleFormat() As RDFormat Implements IRD_Element.VisibleFormat
        Get
            ' A global switch picks the resolution rule. MergedFormat inherits each attribute the
            ' element has not set itself from its ancestors and attaches this element's handlers
            ' when it inherits. MasterFormat takes whole cell or text styles from the nearest
            ' ancestor that owns a format and attaches no handlers.
            If RDReportCommon.UseMergedFormating Then
                Return Me.MergedFormat
            Else
                Return Me.MasterFormat
            End If
        End Get
    End Property

    ' Property added for PM dll
    Public ReadOnly Property GetObject() As Object Implements IRD_DragableObject.GetObject
        Get
            ' Drag and drop code receives the element itself through this member.
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' The base type here; element classes override it with their own type.
    ''' </summary>
    Public Overridable ReadOnly Property GettypeofMe() As Type Implements IRD_Element.GetTypeofMe
        Get
            ' Subclasses that override this return their own type; an element that does not
            ' override it reports RDbElement.
            Return GetType(RDbElement)
        End Get
    End Property

    Public ReadOnly Property isFormat() As Boolean Implements IRD_DragableObject.isFormat
        Get
            ' Tells drag and drop code that the dragged object is an element and not a format.
            Return False
        End Get
    End Property

#End Region

#End Region

#Region "Base Functions & Properties (Do not override)"

#Region "Properties"

    Public Overridable ReadOnly Property GetCorrespondingBlock() As RDBlock Implements IRD_Element.GetCorrespondingBlock
        Get
            ' Climbs Parent links until some element in the chain answers. When the chain ends at
            ' a root that does not override this, the result is Nothing, and callers such as
            ' Delete_Children and ChangeCollectionIndex use the result without checking.
            If Me.Parent Is Nothing Then
                Return Nothing
            Else
                Return Me.Parent.GetCorrespondingBlock
            End If

        End Get
    End Property


    Public Overridable Property Level() As Integer Implements IRD_Element.Level
        Get
            Return Me.pLevel

        End Get
        Set(ByVal Value As Integer)
            Me.pLevel = Value
        End Set
    End Property



    Public Overridable Property Name() As String Implements IRD_Element.Name
        Get
            Return Me.pName

        End Get
        Set(ByVal Value As String)
            Me.pName = Value

        End Set
    End Property

    ''' <summary>
    ''' The setter goes through the overridable SetPositionInCollection, so subclass overrides run
    ''' when the property is assigned, as ChangeCollectionIndex does. MoveChild calls
    ''' SetPositionInCollection directly.
    ''' </summary>
    Public Overridable Property PositionInCollection() As Integer Implements IRD_Element.PositionInCollection
        Get
            Return Me.pPositionInCollection

        End Get
        Set(ByVal Value As Integer)
            Me.SetPositionInCollection(Value)

        End Set
    End Property

    ''' <summary>
    ''' Assigning a parent only stores the link. It does not add the element to the parent's child
    ''' collection; callers have to do that themselves.
    ''' </summary>
    Public Overridable Property Parent() As IRD_Element Implements IRD_Element.Parent
        Get
            Return Me.pParent

        End Get
        Set(ByVal Value As IRD_Element)
            Me.pParent = Value
        End Set
    End Property

    Public Overridable ReadOnly Property Guid() As String Implements IRD_Element.Guid
        Get
            Return Me.pGuid

        End Get
    End Property

    ''' <summary>
    ''' This is used whenever we provide the current format to the user in toolbars, dialog boxes etc.
    ''' There are two cases
    ''' case 1) in private merging: The element does not have its own format. How we create it is described in MergedFormat. 
    '''         But as we have formats in the toolbar with merged formating it is to confusing to the customer what we do there:
    '''         We do not check the background color as the checking does not work for them => The parent of the element needs to care for it.
    '''         Example: Check whether 2 cells in a row are with different background colors => ""
    '''         Some other example type of checking which may be ok in the user UI but not in the BEx world is fonts.
    '''         That's why we need another way of determining it. Same as in case 2 but without calling MergedFormat, but the recurrency is running.
    '''         That is why we can not use the method in Case 2. This would possibly create a lot of annoying events (ok, I admit we avoid that with the boolean have to inform or so).
    ''' case 2) there is a own format: Each element either has a format itself or takes it from another element. In general a RDComponent takes it from its 
    '''         corresp cell, otherwise the format is own. The only exceptions are components without cell formats and merging when the format
    '''         is taken from the highest element which has a format
    '''         For this situation we do not need to worry about the interpretation of background color as can well be checked for the element.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property ToolbarFormat(Optional ByVal iWithEventing As Boolean = True) As RDFormat Implements IRD_Element.ToolbarFormat

        Get
            ' With merged formatting on, the toolbar shows the merged result. That format already
            ' carries handlers when it was inherited, so iWithEventing has no effect on this path.
            If RDReportCommon.UseMergedFormating Then
                Return Me.VisibleFormat

            Else
                ' The two flags record that a cell style coming from a cell and a text style
                ' coming from a component have been found, so the child loops can stop early.
                Dim lFormat As RDFormat = New RDFormat
                Dim lCellStyleIsDone As Boolean = False
                Dim lTextStyleGuid As Boolean = False

                ' Case 1, no format of its own. The element shows what its children show: the
                ' first child that supplies a cell style from a cell, and the first that supplies
                ' a text style from a component.
                If Me.OwnFormat Is Nothing OrElse Me.OwnFormat.IsEmpty = True Then
                    ' case 1) find the properties for cell and format from the children
                    If Not (Me.GetChildCollection Is Nothing) AndAlso Me.GetChildCollection.Count > 0 Then

                        ' The recursive call uses the default iWithEventing of True. Each child's
                        ' result is therefore wired to that child's handlers, whatever argument
                        ' this call received.
                        For Each lEntry As DictionaryEntry In Me.GetChildCollection

                            Dim lChildFormat As RDFormat = CType(lEntry.Value, RDbElement).ToolbarFormat
                            If Not (lChildFormat Is Nothing) Then

                                'check for cell style
                                If Not (lChildFormat.HasCellStyle = False) AndAlso lChildFormat.isCellStyleFromCell Then
                                    ' Only children whose cell style is flagged as coming from a
                                    ' cell get this far. Once such a style has been taken, the
                                    ' flag on lFormat blocks later children. For example, with
                                    ' children A (flag False) and B and C (flag True), B's cell
                                    ' style is used.
                                    If lFormat.HasCellStyle = False OrElse (lFormat.HasCellStyle = True AndAlso lFormat.isCellStyleFromCell = False) Then
                                        lFormat.CellStyle = lChildFormat.CellStyle.Clone(False)
                                        lFormat.isCellStyleFromCell = True
                                        lCellStyleIsDone = True
                                    End If

                                End If

                                'check for textstyle
                                If Not (lChildFormat.HasTextStyle = False) AndAlso lChildFormat.isTextStyleFromComponent Then
                                    ' Same rule for text styles. The first child whose text style
                                    ' is flagged as coming from a component wins, and later
                                    ' children are ignored.
                                    If lFormat.HasTextStyle = False OrElse (lFormat.HasTextStyle = True AndAlso lFormat.isTextStyleFromComponent = False) Then
                                        lFormat.TextStyle = lChildFormat.TextStyle.Clone
                                        lFormat.isTextStyleFromComponent = True
                                        lTextStyleGuid = True
                                    End If

                                End If
                            End If

                            ' Stops enumerating once both halves are filled, because later
                            ' children could not change the result of this case anyway.
                            If lCellStyleIsDone = True AndAlso lTextStyleGuid = True Then
                                Exit For
                            End If
                        Next

                        ' Fills any half no child supplied from the element's own MasterFormat,
                        ' which here is inherited from the parent chain. When the chain yields
                        ' nothing, the default detail cell or text style is used instead.
                        Dim lMasterFormat As RDFormat = Me.MasterFormat
                        If Not lFormat.HasCellStyle Then
                            If lMasterFormat Is Nothing Then
                                lFormat.CellStyle = RDReportCommon.DefaultDetailCellStyle.Clone(False)
                            Else
                                lFormat.CellStyle = Me.MasterFormat.CellStyle.Clone(False)

                            End If
                        End If
                        If Not lFormat.HasTextStyle Then
                            If lMasterFormat Is Nothing Then
                                lFormat.TextStyle = RDReportCommon.DefaultDetailTextStyle.Clone
                            Else
                                lFormat.TextStyle = Me.MasterFormat.TextStyle.Clone

                            End If
                        End If
                        ' Marks this element as the owner of the composed format, so the format
                        ' can point back to the element that produced it.
                        lFormat.OwnerElement = Me

                        ' Hooks this element's Format_ handlers to the style objects of the
                        ' result, so toolbar edits on it reach this element.
                        If iWithEventing Then
                            Me.AddEventsToFormat(lFormat)
                        End If
                        Return lFormat

                    Else
                        ' no children. e.g. if component
                        Dim lFormat2 As RDFormat = Me.MasterFormat
                        If TypeOf Me Is RDCell Then
                            lFormat2.isCellStyleFromCell = True
                        End If
                        If TypeOf Me Is RDCellComponent Then
                            lFormat2.isTextStyleFromComponent = True
                        End If
                        If iWithEventing Then
                            Me.AddEventsToFormat(lFormat2)
                        End If
                        Return lFormat2
                    End If

                Else
                    ' case 2) there is a OwnFormat
                    Dim NonMergedFormat As RDFormat = Me.OwnFormat.Clone

                    ' Case 2a. A component keeps its own text style but always shows its parent's
                    ' cell style, taken from the parent's MasterFormat without merging. A
                    ' component without a parent only logs a failure and keeps the cell style from
                    ' its own format.
                    If TypeOf Me Is RDCellComponent Then
                        ' case a: for components we need to merge the cell style

                        If Not Me.Parent Is Nothing Then
                            ' do not merge it. Apply the cell style of the parent. This might be empty
                            NonMergedFormat.CellStyle = Me.Parent.MasterFormat.CellStyle
                        Else
                            Log.Debug.Fail("must have parent!", "")
                        End If

                    ElseIf Not (Me.GetChildCollection Is Nothing) AndAlso Me.GetChildCollection.Count > 0 Then
                        ' case b: For other elements with children (cells, sections, rows=
                        '   get a format from a children, the first we find with a visible format
                        For Each lEntry As DictionaryEntry In Me.GetChildCollection
                            ' Case 2b. Unlike case 1, each qualifying child overwrites the result
                            ' until both halves have been seen. With children A (cell only), B
                            ' (cell only) and C (text only), the cell style comes from B, the text
                            ' style from C, and the loop ends after C.
                            Dim lChildFormat As RDFormat = CType(lEntry.Value, RDbElement).ToolbarFormat
                            If Not (lChildFormat Is Nothing) Then

                                'check for cell style
                                If Not (lChildFormat.HasCellStyle = False) AndAlso lChildFormat.isCellStyleFromCell Then
                                    NonMergedFormat.CellStyle = lChildFormat.CellStyle.Clone(False)
                                    NonMergedFormat.isCellStyleFromCell = True
                                    lCellStyleIsDone = True
                                End If

                                'check for textstyle
                                If Not (lChildFormat.HasTextStyle = False) AndAlso lChildFormat.isTextStyleFromComponent Then
                                    NonMergedFormat.TextStyle = lChildFormat.TextStyle.Clone
                                    NonMergedFormat.isTextStyleFromComponent = True
                                    lTextStyleGuid = True
                                End If
                            End If
                            If lCellStyleIsDone = True AndAlso lTextStyleGuid = True Then
                                Exit For
                            End If
                        Next

                    Else
                        ' case c: for other elements without children
                        ' Left this out for the moment as this should not occur in the designer because the StyleType must be chosen 

                        NonMergedFormat.TextStyle = Me.MasterFormat.TextStyle
                    End If

                    ' Case 2d. Any half still missing is copied from VisibleFormat. Because this
                    ' branch runs only when merged formatting is off, VisibleFormat resolves to
                    ' MasterFormat here.
                    If NonMergedFormat.HasTextStyle = False OrElse NonMergedFormat.HasCellStyle = False Then
                        ' case d: it could be that no style has been previously found, then get the complete format from the visible
                        Dim VisibleFormat As RDFormat = Me.VisibleFormat

                        If NonMergedFormat.HasCellStyle = False Then
                            NonMergedFormat.CellStyle = VisibleFormat.CellStyle
                        End If
                        If NonMergedFormat.HasTextStyle = False Then
                            NonMergedFormat.TextStyle = VisibleFormat.TextStyle
                        End If
                    End If

                    ' The type flags are set no matter where the styles came from, so a parent
                    ' that aggregates this element treats its result as the authoritative cell or
                    ' text style.
                    If TypeOf Me Is RDCell Then
                        NonMergedFormat.isCellStyleFromCell = True
                    End If

                    If TypeOf Me Is RDCellComponent Then
                        NonMergedFormat.isTextStyleFromComponent = True
                    End If

                    ' Both halves are expected to be filled after cases a to d. Only debug builds
                    ' check this.
                    Log.Debug.Assert(NonMergedFormat.HasCellStyle, "Must have cell style", "")
                    Log.Debug.Assert(NonMergedFormat.HasTextStyle, "Must have text style", "")

                    NonMergedFormat.OwnerElement = Me
                    If iWithEventing Then
                        Me.AddEventsToFormat(NonMergedFormat)
                    End If
                    Return NonMergedFormat

                End If
            End If

        End Get
    End Property

    ''' <summary>
    ''' Default member: element(iWithEventing) is ToolbarFormat(iWithEventing).
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal iWithEventing As Boolean) As RDFormat Implements IRD_Element.Item
        Get
            Return Me.ToolbarFormat(iWithEventing)
        End Get
    End Property

    ''' <summary>
    ''' Inherits whole styles. The result is a clone of the nearest format found up the Parent
    ''' chain, with OwnerElement set to this element, and no event handlers are attached here.
    ''' </summary>
    Public Overridable ReadOnly Property MasterFormat() As RDFormat Implements IRD_Element.MasterFormat
        Get
            ' Without a non-empty own format, the parent's MasterFormat is taken recursively. The
            ' chain stops at the first ancestor that owns a format. If no ancestor has one, the
            ' result is Nothing.
            If Me.OwnFormat Is Nothing OrElse Me.OwnFormat.IsEmpty Then
                If Not Me.Parent Is Nothing Then
                    Dim lNewFormat As RDFormat = CType(Me.Parent.MasterFormat, RDFormat)
                    If Not (lNewFormat Is Nothing) Then
                        lNewFormat = lNewFormat.Clone
                        If Not lNewFormat.HasCellStyle Then
                            ' Inherited formats are required to carry both halves. A missing half
                            ' is only reported in debug builds; the format is still returned.
                            Log.Debug.Fail("not allowed. the format has to be full", "")
                        End If
                        If Not lNewFormat.HasTextStyle Then
                            Log.Debug.Fail("not allowed. the format has to be full", "")
                        End If
                        lNewFormat.OwnerElement = Me
                        Return lNewFormat
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If

            Else
                ' With its own format, the element uses a clone of it. A missing half is filled
                ' from a clone of the parent's MasterFormat half. For example, an own format
                ' holding only a text style gets the cell style of the nearest ancestor that owns
                ' one.
                Dim lNewFormat As RDFormat = Me.OwnFormat.Clone
                If Not (lNewFormat.HasCellStyle) AndAlso Not (Me.Parent Is Nothing) Then
                    lNewFormat.CellStyle = CType(Me.Parent.MasterFormat.CellStyle.Clone(False), RDCellStyle)
                End If
                If Not (lNewFormat.HasTextStyle) AndAlso Not (Me.Parent Is Nothing) Then
                    lNewFormat.TextStyle = CType(Me.Parent.MasterFormat.TextStyle.Clone, RDTextStyle)
                End If
                lNewFormat.OwnerElement = Me
                Return lNewFormat

            End If

        End Get

    End Property

    Public Overridable Property OwnFormat() As RDFormat Implements IRD_Element.OwnFormat
        Get
            ' Every read with a stored format has side effects. It checks that non-temporary style
            ' guids are still registered, detaches this element's Format_ handlers from the stored
            ' format, and clears its OwnerElement. Callers that need eventing must attach the
            ' handlers again after reading.
            If Not (Me.pFormat Is Nothing) Then
                ' check whether this format is still secured, is still in the list
                If Not (Me.pFormat Is Nothing) AndAlso Me.pFormat.HasCellStyle AndAlso Not (Me.pFormat.IsTemporary) Then
                    Log.Trace.Assert((RDReportCommon.RDFormats.ContainsKey(Me.pFormat.CellStyle.Guid) = True), "Requested Format not in the list!: " & Me.pFormat.CellStyle.Guid)
                End If
                If Not (Me.pFormat Is Nothing) AndAlso Me.pFormat.HasTextStyle AndAlso Not (Me.pFormat.IsTemporary) Then
                    Log.Trace.Assert((RDReportCommon.RDFormats.ContainsKey(Me.pFormat.TextStyle.Guid) = True), "Requested Format not in the list!: " & Me.pFormat.TextStyle.Guid)
                End If

                RemoveEventsFromFormat(Me.pFormat)
                Me.pFormat.OwnerElement = Nothing

            End If

            ' Returns the stored object itself, so calls such as ClearUserChanges on the result
            ' change pFormat directly.
            Return Me.pFormat

        End Get
        Set(ByVal Value As RDFormat)
            ' An empty format counts as no format. Assigning one therefore removes the current
            ' format entirely.
            If Value Is Nothing OrElse Value.IsEmpty Then
                Value = Nothing
            End If
            Dim lPreviousFormat As RDFormat = Me.pFormat
            ' The old format is removed from the global format list before the new one is stored.
            ' Its reference is kept in lPreviousFormat so its styles can fill gaps in the new
            ' value.
            If Not (Me.pFormat Is Nothing) Then
                If Me.pFormat.HasCellStyle Then
                    Log.Trace.Assert((RDReportCommon.RDFormats.ContainsKey(Me.pFormat.CellStyle.Guid) = True), "Requested Format not in the list!: " & Me.pFormat.CellStyle.Guid)
                End If
                If Me.pFormat.HasTextStyle Then
                    Log.Trace.Assert((RDReportCommon.RDFormats.ContainsKey(Me.pFormat.TextStyle.Guid) = True), "Requested Format not in the list!: " & Me.pFormat.TextStyle.Guid)
                End If

                Me.pFormat.RemoveFromTheList()
                Me.pFormat = Nothing
            End If

            If Not (Value Is Nothing) Then

                ' if value does not have cell style or text style take it from the previous format or at last from my master format
                If Not (Value.HasCellStyle) Then
                    If Not (lPreviousFormat Is Nothing) AndAlso lPreviousFormat.HasCellStyle Then
                        Value.CellStyle = lPreviousFormat.CellStyle
                    ElseIf Not (Me.MasterFormat Is Nothing) Then
                        Value.CellStyle = Me.MasterFormat.CellStyle
                    End If
                End If
                ' Same fallback order for a missing text style: the previous format first, then
                ' the format inherited from the parent chain.
                If Not (Value.HasTextStyle) Then
                    If Not (lPreviousFormat Is Nothing) AndAlso lPreviousFormat.HasTextStyle Then
                        Value.TextStyle = lPreviousFormat.TextStyle
                    ElseIf Not (Me.MasterFormat Is Nothing) Then
                        Value.TextStyle = Me.MasterFormat.TextStyle
                    End If
                End If

                RemoveEventsFromFormat(Me.pFormat)

                Me.pFormat = Value
                Me.pFormat.OwnerElement = Nothing

                ' register the own Format in the format list, do not register Temporary formats, leave them to the GC
                If Not (Me.pFormat.IsTemporary) Then
                    Me.pFormat.RegisterToTheList()
                End If

                If Me.pFormat.HasCellStyle AndAlso Not (Me.pFormat.IsTemporary) Then
                    Log.Trace.Assert((RDReportCommon.RDFormats.ContainsKey(Me.pFormat.CellStyle.Guid) = True), "Requested Format not in the list!: " & Me.pFormat.CellStyle.Guid)
                End If
                If Me.pFormat.HasTextStyle AndAlso Not (Me.pFormat.IsTemporary) Then
                    Log.Trace.Assert((RDReportCommon.RDFormats.ContainsKey(Me.pFormat.TextStyle.Guid) = True), "Requested Format not in the list!: " & Me.pFormat.TextStyle.Guid)
                End If
            Else
                ' Assigning Nothing or an empty format ends with no stored format. The previous
                ' one was already removed from the list above.
                RemoveEventsFromFormat(Me.pFormat)
                Me.pFormat = Nothing

            End If

        End Set

    End Property

    ''' <summary>
    ''' Inherits attribute by attribute. Every cell or text attribute the element has not marked as
    ''' user defined is taken from the parent's merged result. Each level recomputes its parent's
    ''' MergedFormat, so the whole chain is evaluated on every call.
    ''' </summary>
    Public Overridable ReadOnly Property MergedFormat() As RDFormat Implements IRD_Element.MergedFormat
        Get

            ' Without a non-empty own format, the element shows a clone of its parent's merged
            ' format with this element's handlers attached. A root without a format yields
            ' Nothing.
            If Me.OwnFormat Is Nothing OrElse Me.OwnFormat.IsEmpty Then

                If Not Me.Parent Is Nothing Then
                    Dim lMergedFormat As RDFormat = CType(Me.Parent.MergedFormat, RDFormat)
                    If Not (lMergedFormat Is Nothing) Then
                        lMergedFormat = lMergedFormat.Clone

                        If Not lMergedFormat.HasCellStyle Then
                            Log.Debug.Fail("not allowed. the format has to be full", "")
                        End If
                        If Not lMergedFormat.HasTextStyle Then
                            Log.Debug.Fail("not allowed. the format has to be full", "")
                        End If

                        lMergedFormat.OwnerElement = Me
                        Me.AddEventsToFormat(lMergedFormat)

                        Return lMergedFormat

                    Else

                        ' A non-root element whose ancestors all resolve to Nothing is reported
                        ' here, and Nothing is returned.
                        Log.Debug.Fail("not possible. someone has to have the format", "")
                        Return Nothing

                    End If

                Else
                    Return Nothing
                End If


            Else
                ' takes all parts of the format of the current node
                Dim lNewMergedFormat As RDFormat = Me.OwnFormat.Clone

                lNewMergedFormat.OwnerElement = Me

                'if the OwnFormat is still no Cell- or Textstyle
                'one is given to it here (this applies, for example, when a HeaderLine is present)
                If Not (lNewMergedFormat.HasCellStyle) AndAlso Not (Me.Parent Is Nothing) Then
                    lNewMergedFormat.CellStyle = CType(Me.Parent.MergedFormat.CellStyle.Clone(False), RDCellStyle)
                End If
                If Not (lNewMergedFormat.HasTextStyle) AndAlso Not (Me.Parent Is Nothing) Then
                    lNewMergedFormat.TextStyle = CType(Me.Parent.MergedFormat.TextStyle.Clone, RDTextStyle)
                End If

                'If this element is not the root element 
                'but has a parent element, it takes all parts of 
                'its Cell- or Textstyle, which are not yet defined, 
                'from its parent element(s).
                If Not (Me.Parent Is Nothing) Then
                    Dim lMergedFormat As RDFormat = CType(Me.Parent.MergedFormat, RDFormat)

                    If Not (lMergedFormat Is Nothing) Then

                        ' User-change tracking is switched off while the inherited values are
                        ' copied in and switched back on afterwards, so the copies are made with
                        ' tracking disabled.
                        lNewMergedFormat.UserChangesActive = False

                        'Set the Cellstyle
                        If lNewMergedFormat.HasCellStyle Then

                            If Not lNewMergedFormat.CellStyle.UserDefinedBackgroundColor Then
                                lNewMergedFormat.CellStyle.BackgroundColor = lMergedFormat.CellStyle.BackgroundColor
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedBorderColorBottom Then
                                lNewMergedFormat.CellStyle.BorderColorBottom = lMergedFormat.CellStyle.BorderColorBottom
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedBorderColorLead Then
                                lNewMergedFormat.CellStyle.BorderColorLead = lMergedFormat.CellStyle.BorderColorLead
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedBorderColorTop Then
                                lNewMergedFormat.CellStyle.BorderColorTop = lMergedFormat.CellStyle.BorderColorTop
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedBorderColorTrail Then
                                lNewMergedFormat.CellStyle.BorderColorTrail = lMergedFormat.CellStyle.BorderColorTrail
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedBorderStyleBottom Then
                                lNewMergedFormat.CellStyle.BorderStyleBottom = lMergedFormat.CellStyle.BorderStyleBottom
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedBorderStyleLead Then
                                lNewMergedFormat.CellStyle.BorderStyleLead = lMergedFormat.CellStyle.BorderStyleLead
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedBorderStyleTop Then
                                lNewMergedFormat.CellStyle.BorderStyleTop = lMergedFormat.CellStyle.BorderStyleTop
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedBorderStyleTrail Then
                                lNewMergedFormat.CellStyle.BorderStyleTrail = lMergedFormat.CellStyle.BorderStyleTrail
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedBorderWidthBottom Then
                                lNewMergedFormat.CellStyle.BorderWidthBottom = lMergedFormat.CellStyle.BorderWidthBottom
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedBorderWidthLead Then
                                lNewMergedFormat.CellStyle.BorderWidthLead = lMergedFormat.CellStyle.BorderWidthLead
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedBorderWidthTop Then
                                lNewMergedFormat.CellStyle.BorderWidthTop = lMergedFormat.CellStyle.BorderWidthTop
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedBorderWidthTrail Then
                                lNewMergedFormat.CellStyle.BorderWidthTrail = lMergedFormat.CellStyle.BorderWidthTrail
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedHorizontalAlign Then
                                lNewMergedFormat.CellStyle.HorizontalAlign = lMergedFormat.CellStyle.HorizontalAlign
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedPaddingBottom Then
                                lNewMergedFormat.CellStyle.PaddingBottom = lMergedFormat.CellStyle.PaddingBottom
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedPaddingLead Then
                                lNewMergedFormat.CellStyle.PaddingLead = lMergedFormat.CellStyle.PaddingLead
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedPaddingTop Then
                                lNewMergedFormat.CellStyle.PaddingTop = lMergedFormat.CellStyle.PaddingTop
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedPaddingTrail Then
                                lNewMergedFormat.CellStyle.PaddingTrail = lMergedFormat.CellStyle.PaddingTrail
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedVerticalAlign Then
                                lNewMergedFormat.CellStyle.VerticalAlign = lMergedFormat.CellStyle.VerticalAlign
                            End If
                            If Not lNewMergedFormat.CellStyle.UserDefinedWrapping Then
                                lNewMergedFormat.CellStyle.Wrapping = lMergedFormat.CellStyle.Wrapping
                            End If

                        End If

                        'Set the Textstyle
                        If lNewMergedFormat.HasTextStyle Then

                            If Not lNewMergedFormat.TextStyle.UserDefinedBackgroundColor Then
                                lNewMergedFormat.TextStyle.BackgroundColor = lMergedFormat.TextStyle.BackgroundColor
                            End If
                            If Not lNewMergedFormat.TextStyle.UserDefinedFontFamily Then
                                lNewMergedFormat.TextStyle.FontFamily = lMergedFormat.TextStyle.FontFamily
                            End If
                            If Not lNewMergedFormat.TextStyle.UserDefinedFontSize Then
                                lNewMergedFormat.TextStyle.FontSize = lMergedFormat.TextStyle.FontSize
                            End If
                            If Not lNewMergedFormat.TextStyle.UserDefinedFontStyle Then
                                lNewMergedFormat.TextStyle.FontStyle = lMergedFormat.TextStyle.FontStyle
                            End If
                            If Not lNewMergedFormat.TextStyle.UserDefinedFontWeight Then
                                lNewMergedFormat.TextStyle.FontWeight = lMergedFormat.TextStyle.FontWeight
                            End If
                            If Not lNewMergedFormat.TextStyle.UserDefinedTextColor Then
                                lNewMergedFormat.TextStyle.TextColor = lMergedFormat.TextStyle.TextColor
                            End If
                            If Not lNewMergedFormat.TextStyle.UserDefinedWrapping Then
                                lNewMergedFormat.TextStyle.Wrapping = lMergedFormat.TextStyle.Wrapping
                            End If

                        End If

                        lNewMergedFormat.UserChangesActive = True

                    End If

                End If

                ' Unlike the inherited branch above, this branch attaches no event handlers to the
                ' returned format.
                Return lNewMergedFormat

            End If


        End Get

    End Property

    Public Overridable ReadOnly Property GetCoordinates() As RDCommon.GridCordinates Implements IRD_Element.GetCoordinates

        Get
            Return Me.pCoordinates

        End Get

    End Property

    Public Overridable Property DisplayString() As String Implements IRD_Element.DisplayString

        Get
            Return Me.pDisplaystring

        End Get

        Set(ByVal Value As String)
            Me.pDisplaystring = Value

        End Set

    End Property

    ''' <summary>
    ''' Properties is enabled to display the borders property grid control
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property CanBorder() As Boolean Implements IRD_Element.CanBorder
        Get
            Return False

        End Get

    End Property

    ''' <summary>
    ''' Base elements have neither rows nor columns. ChangeCollectionIndex and
    ''' GetElementPropertiesItem use these members through the corresponding block.
    ''' </summary>
    Public Overridable ReadOnly Property GetRows() As RDRows Implements IRD_Element.GetRows
        Get
            Return Nothing

        End Get
    End Property

    Public Overridable ReadOnly Property GetColumns() As RDColumns Implements IRD_Element.GetColumns
        Get
            Return Nothing

        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the menu on every request through the subclass's CreateContextMenu, so enabled
    ''' states and the checked position reflect the element's current state.
    ''' </summary>
    Public Overridable ReadOnly Property getContextMenu() As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu Implements IRD_Element.getContextMenu

        Get
            Me.CreateContextMenu()
            Return Me.pContextMenu

        End Get

    End Property

    ''' <summary>
    ''' Together with Minimum this gives the valid 1-based position range. A root allows only 1; the
    ''' third of five siblings allows 1 to 5.
    ''' </summary>
    Public Overridable ReadOnly Property Maximum() As Integer Implements IRD_Element.Maximum

        Get

            If Me.Parent Is Nothing Then
                Return 1
            Else
                Return Me.Parent.GetChildCollection.Count
            End If
        End Get

    End Property

    Public Overridable ReadOnly Property Minimum() As Integer Implements IRD_Element.Minimum

        Get
            Return 1

        End Get

    End Property

    Public Overridable ReadOnly Property ChangePosition() As Boolean Implements IRD_Element.ChangePosition

        Get
            Return True

        End Get

    End Property

    Public Overridable ReadOnly Property CanCopy() As Boolean Implements IRD_Element.CanCopy
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property CanDelete() As Boolean Implements IRD_Element.CanDelete
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property CanPasteInto(ByVal iElement As IRD_Element) As Boolean Implements IRD_Element.CanPasteInto
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property CanInsert() As Boolean Implements IRD_Element.CanInsert
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' -1 is the default for elements that do not override this member.
    ''' </summary>
    Public Overridable ReadOnly Property DataProviderId() As Integer Implements IRD_Element.DataProviderId

        Get
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Components return True. For every other type the getter ends without a Return, so Visual
    ''' Basic yields the default value False.
    ''' </summary>
    Public Overridable ReadOnly Property DoesNotHaveCellFormat() As Boolean Implements IRD_Element.DoesNotHaveCellFormat
        Get
            If TypeOf Me Is RDCellComponent Then Return True
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Extent in grid units, with Left and Top clamped to at least 1. Left 0 and Right 3 give a
    ''' width of 3 - 1 + 1 = 3; Left 2 and Right 4 also give 3. A negative result is reported only
    ''' by trace assertions.
    ''' </summary>
    Public ReadOnly Property Size() As System.Drawing.Size
        Get
            Dim lCoor As RDCommon.GridCordinates = Me.GetCoordinates

            Dim SizeVar As System.Drawing.Size = New System.Drawing.Size(lCoor.Right - Math.Max(lCoor.Left, 1) + 1, lCoor.Bottom - Math.Max(lCoor.Top, 1) + 1)
            Log.Trace.Assert(SizeVar.Width >= 0, "No information provided")
            Log.Trace.Assert(SizeVar.Height >= 0, "No information provided")

            Return SizeVar
        End Get
    End Property

    ''' <summary>
    ''' Makes sure the element owns a full format. It starts from a copy of the parent's visible
    ''' format with user changes cleared, so every attribute counts as inherited. Assigning through
    ''' OwnFormat registers the copy in the format list.
    ''' </summary>
    Protected Sub InitializeFormatIfNotYetDone()

        ' make sure that I have a format and a cell style and a text style
        If Me.OwnFormat Is Nothing OrElse Me.OwnFormat.IsEmpty Then
            If Not Me.Parent Is Nothing Then
                ' The OwnFormat setter registers the clone. The two calls after it work on the
                ' stored object, because the getter returns pFormat itself.
                Me.OwnFormat = Me.Parent.VisibleFormat.Clone
                Me.OwnFormat.ClearUserChanges()
                Me.OwnFormat.OwnerElement = Nothing

            Else
                Log.Debug.Fail("Parent is nothing", "")

            End If
        End If

        ' Fills a still missing half with the parent's visible style object itself, after adding
        ' that style to the format list.
        If Not (Me.OwnFormat.HasCellStyle = True) OrElse Not (Me.OwnFormat.HasTextStyle = True) Then
            If Not Me.Parent Is Nothing Then
                Dim lParentFormat As RDFormat = Me.Parent.VisibleFormat
                If Not (Me.OwnFormat.HasCellStyle = True) Then
                    RDReportCommon.RDFormats.AddFormat(lParentFormat.CellStyle)
                    Me.OwnFormat.CellStyle = lParentFormat.CellStyle
                End If
                If Not (Me.OwnFormat.HasTextStyle = True) Then
                    RDReportCommon.RDFormats.AddFormat(lParentFormat.TextStyle)
                    Me.OwnFormat.TextStyle = lParentFormat.TextStyle
                End If
            Else
                Log.Debug.Fail("Parent is nothing", "")

            End If
        End If

    End Sub

    ''' <summary>
    ''' Only stores the number. Subclasses override this to react to moves, and both the
    ''' PositionInCollection setter and MoveChild route through it.
    ''' </summary>
    Public Overridable Sub SetPositionInCollection(ByVal iPosition As Integer) Implements IRD_Element.SetPositionInCollection

        Me.pPositionInCollection = iPosition

    End Sub

    ''' <summary>
    ''' Delete the child element
    ''' </summary>
    ''' <param name="iElement"></param>
    ''' <remarks></remarks>
    Public Overridable Sub DeleteChild(ByVal iElement As IRD_Element)

    End Sub

    ''' <summary>
    ''' deletes all the children and removes them from the element list
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub Delete_Children()

        ' Depth first: each child first clears its own subtree. It is then unlinked from the
        ' block's group or row pattern lists by guid, has its format unregistered by assigning
        ' Nothing, and is removed from the global element list.
        Dim lCollection As IRD_Elements = Me.GetChildCollection
        Dim lElement As RDbElement
        Dim lBlock As RDBlock = Me.GetCorrespondingBlock
        Dim lListEntry As DictionaryEntry
        ' recursively delete all children
        For Each lListEntry In lCollection
            lElement = CType(lListEntry.Value, RDbElement)
            lElement.Delete_Children()

            If TypeOf lElement Is RDGroup Then
                lBlock.Groups.Remove(lElement.Guid)
            ElseIf TypeOf lElement Is RDRowpattern Then
                lBlock.RowPatterns.Remove(lElement.Guid)
            End If

            lElement.OwnFormat = Nothing
            RDReportCommon.Elements_Remove(lElement.Guid)

        Next

        ' The collection is cleared only after the loop, because it cannot be changed while it is
        ' being enumerated.
        lCollection.Clear()

    End Sub

    ''' <summary>
    ''' Elements that support clipboard actions override Copy and Paste; here they only log a trace
    ''' failure.
    ''' </summary>
    Public Overridable Sub Copy(ByVal iCutMode As Boolean) Implements IRD_Element.Copy

        Log.Trace.Fail("NI", "")

    End Sub

    Public Overridable Sub Paste(ByVal iElement As RDSelection, ByVal iCut As Boolean, ByVal iOnlyContents As Boolean) Implements IRD_Element.Paste

        Log.Trace.Fail("NI", "")

    End Sub

    ''' <summary>
    ''' Removes content without removing structure. Cells drop their children, components are left
    ''' alone, groups delegate to their rows, and every other element recurses into its children, so
    ''' deletion ends at the cells.
    ''' </summary>
    Public Sub DeleteContent() Implements IRD_Element.DeleteContent

        If TypeOf Me Is RDCell Then
            Me.Delete_Children()

        ElseIf TypeOf Me Is RDCellComponent Then

        ElseIf TypeOf Me Is RDGroup Then
            RDReportCommon.cRDGroup(Me).GetRows.DeleteContent()

        Else
            For Each lEntry As DictionaryEntry In Me.GetChildCollection
                Dim lColEntry As IRD_Element = CType(lEntry.Value, IRD_Element)
                lColEntry.DeleteContent()

            Next
        End If

    End Sub

    ''' <summary>
    ''' Removes the element at iFrom and inserts it at iTo, then updates only the moved element's
    ''' position number. The assertions require a real move and a target between 1 and the
    ''' collection size.
    ''' </summary>
    Public Sub MoveChild(ByVal iFrom As Integer, ByVal iTo As Integer) Implements IRD_Element.MoveChild
        Dim lCollection As IRD_Elements = Me.GetChildCollection

        Log.Trace.Assert(iFrom <> iTo, "No information provided")
        Log.Trace.Assert(iTo <= lCollection.Count, "No information provided")
        Log.Trace.Assert(iTo >= 1, "No information provided")

        Dim lElement As RDbElement = CType(lCollection.Item(iFrom), RDbElement)
        lCollection.Remove(iFrom)
        lCollection.InsertAt(lElement, iTo)
        lElement.SetPositionInCollection(iTo)
    End Sub

#Region "XML"


    ''' <summary>
    ''' This sub serializes the base part of the element.
    ''' This can ONLY be used in the Infoset. If components are saved suddenly then they can have formats
    ''' </summary>
    ''' <param name="iNode"></param>
    ''' <remarks></remarks>
    Protected Sub SerializeBase(ByRef iNode As System.Xml.XmlElement)

        ' Writes Guid, Name and PositionInCollection, then grid data for elements other than
        ' blocks, then the style nodes. The Format node goes last; its text and attributes carry
        ' the style guids that DeserializeBase resolves.
        Dim lNode As System.Xml.XmlElement

        ' Serialise id
        lNode = RDReportCommon.SerializeXMLDocument.CreateElement("Guid")
        lNode.InnerText = Me.pGuid
        iNode.AppendChild(lNode)

        lNode = RDReportCommon.SerializeXMLDocument.CreateElement("Name")
        lNode.InnerText = Me.pName
        iNode.AppendChild(lNode)

        lNode = RDReportCommon.SerializeXMLDocument.CreateElement("PositionInCollection")
        lNode.InnerText = CStr(Me.pPositionInCollection)
        iNode.AppendChild(lNode)

        ' Blocks store no level, columns, parent or coordinates, and DeserializeBase skips the
        ' same nodes for them.
        If (TypeOf Me Is RDBlock) = False Then

            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("Level")
            lNode.InnerText = CStr(Me.pLevel)
            iNode.AppendChild(lNode)

            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("StartCol")
            lNode.InnerText = CStr(Me.pStartCol)
            iNode.AppendChild(lNode)

            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("EndCol")
            lNode.InnerText = CStr(Me.pEndCol)
            iNode.AppendChild(lNode)


            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("Parent")
            ' A root writes an empty Parent node. DeserializeBase treats empty text as having no
            ' parent to look up.
            If Not (Me.pParent Is Nothing) Then
                lNode.InnerText = Me.pParent.Guid
            End If
            iNode.AppendChild(lNode)

            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("Coordinates")
            Dim lNode2 As System.Xml.XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Top")
            lNode2.InnerText = CStr(Me.pCoordinates.Top)
            lNode.AppendChild(lNode2)
            lNode2 = RDReportCommon.SerializeXMLDocument.CreateElement("Left")
            lNode2.InnerText = CStr(Me.pCoordinates.Left)
            lNode.AppendChild(lNode2)
            lNode2 = RDReportCommon.SerializeXMLDocument.CreateElement("Right")
            lNode2.InnerText = CStr(Me.pCoordinates.Right)
            lNode.AppendChild(lNode2)
            lNode2 = RDReportCommon.SerializeXMLDocument.CreateElement("Bottom")
            lNode2.InnerText = CStr(Me.pCoordinates.Bottom)
            lNode.AppendChild(lNode2)

            iNode.AppendChild(lNode)

        End If

        lNode = RDReportCommon.SerializeXMLDocument.CreateElement("Format")

        If Not (Me.pFormat Is Nothing) AndAlso Me.pFormat.HasCellStyle Then
            Log.Trace.Assert((RDReportCommon.RDFormats.ContainsKey(Me.pFormat.CellStyle.Guid) = True), "Requested Format not in the list!: " & Me.pFormat.CellStyle.Guid)

            ' at sections, rowpatterns and blocks there are border displayed in the grid
            ' the created borders are saved in the xml
            ' if the record is read the registration of the grid will fail 
            ' Therefore grid formats should never be saved
            If TypeOf Me Is RDSection Or _
                   TypeOf Me Is RDRowpattern Or _
                   TypeOf Me Is RDBlock Then
                ' For these element types only the guid of one of the three default cell styles is
                ' written, and the style itself is not serialized. Any other default style guid is
                ' replaced by the detail default.
                Log.Debug.Assert(Me.pFormat.CellStyle.DefaultStyle <> String.Empty, "No information provided", "")
                Dim lCellStyleObject As Object = RDReportCommon.RDFormats.Item(Me.pFormat.CellStyle.DefaultStyle)
                If Not lCellStyleObject Is Nothing AndAlso TypeOf lCellStyleObject Is RDCellStyle Then
                    Dim lCellStyle As RDCellStyle = RDReportCommon.cRDCellStyle(lCellStyleObject)
                    If Me.pFormat.CellStyle.DefaultStyle = RDReportCommon.DefaultDetailCellStyle.Guid OrElse _
                            Me.pFormat.CellStyle.DefaultStyle = RDReportCommon.DefaultHeadCellStyle.Guid OrElse _
                            Me.pFormat.CellStyle.DefaultStyle = RDReportCommon.DefaultFootCellStyle.Guid Then
                        lNode.InnerText = Me.pFormat.CellStyle.DefaultStyle
                    Else
                        Log.Debug.Fail("This report has probalby wrong styles -> only internal posible. Default GUIDs does not exist.", "")
                        lNode.InnerText = RDReportCommon.DefaultDetailCellStyle.Guid
                    End If
                Else
                    Log.Debug.Fail("default is nothing? : " & Me.pFormat.CellStyle.DefaultStyle, "")
                    lNode.InnerText = RDReportCommon.DefaultDetailCellStyle.Guid
                End If

            ElseIf TypeOf Me Is RDCellComponent Then


            Else
                ' Other elements store the cell style guid in Format and append the full cell
                ' style as a sibling node, which DeserializeBase reads as CellStyle.
                lNode.InnerText = Me.pFormat.CellStyle.Guid
                Dim lCellstyleDummy As System.Xml.XmlNode = Me.pFormat.CellStyle.Serialize()
                iNode.AppendChild(lCellstyleDummy)

            End If

        End If

        If Not (Me.pFormat Is Nothing) AndAlso Me.pFormat.HasTextStyle Then
            Log.Trace.Assert((RDReportCommon.RDFormats.ContainsKey(Me.pFormat.TextStyle.Guid) = True), "Requested Format not in the list!: " & Me.pFormat.TextStyle.Guid)

            ' Components store their text style guid as the Format text. Other elements record it
            ' only in a TextStyle attribute, and only with merged formatting on, so in the other
            ' mode their text style is not saved.
            If TypeOf Me Is RDCellComponent Then
                lNode.InnerText = Me.pFormat.TextStyle.Guid

                'Save information for merged formating
            Else

                If RDReportCommon.UseMergedFormating Then

                    Dim NewAttribute As System.Xml.XmlAttribute
                    NewAttribute = RDReportCommon.CreateXmlAttribute("TextStyle", "")
                    NewAttribute.Value = Me.pFormat.TextStyle.Guid
                    lNode.Attributes.Append(NewAttribute)

                End If

            End If

            ' The full text style node is appended for components always and for other elements
            ' only with merged formatting on, matching the guid references written above.
            If TypeOf Me Is RDCellComponent Then
                Dim lCellstyleDummy As System.Xml.XmlNode = Me.pFormat.TextStyle.Serialize()
                iNode.AppendChild(lCellstyleDummy)

                'Save information for merged formating
            Else

                If RDReportCommon.UseMergedFormating Then

                    Dim lTextstyleDummy As System.Xml.XmlNode = Me.pFormat.TextStyle.Serialize()
                    iNode.AppendChild(lTextstyleDummy)

                End If

            End If

        End If

        iNode.AppendChild(lNode)


    End Sub

    ''' <summary>
    ''' Implements the interface member by writing only the shared base part.
    ''' </summary>
    Private Sub Serialize(ByRef iNode As System.Xml.XmlElement) Implements IRD_Element.Serialize
        ' basic information
        Me.SerializeBase(iNode)

    End Sub

    Public MustOverride ReadOnly Property GetSerializedNode() As System.Xml.XmlElement Implements IRD_Element.GetSerializedNode

    ''' <summary>
    ''' This sub deserializes the base part of the element.
    ''' This can ONLY be used in the Infoset. If components are saved suddenly then they can have formats
    ''' </summary>
    ''' <param name="iNode"></param>
    ''' <remarks></remarks>
    Protected Sub DeserializeBase(ByRef iNode As System.Xml.XmlElement, ByVal iClone As Boolean)

        ' Reads what SerializeBase wrote and rebuilds pFormat from it. For clones it creates new
        ' guids for the element and its styles, and writes those guids back into the input XML so
        ' the later lookups find the copies.
        Dim lNode As System.Xml.XmlNode
        Dim lCellFormatNode As System.Xml.XmlNode
        Dim lTextFormatNode As System.Xml.XmlNode

        ' deregister the element when making a clone. during the process the old list entry is available again
        Try
            ' The entry added by the constructor is removed before the guid changes. Failures here
            ' are only logged.
            RDReportCommon.Elements_Remove(Me.pGuid)
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

        If iClone = False Then
            Me.pGuid = iNode.SelectSingleNode("Guid").InnerText
        Else
            Me.pGuid = BExGUID.GetGuid25
        End If

        Try
            ' Re-registers under the final guid, so children deserialized later can find this
            ' element as their parent.
            RDReportCommon.Elements_Add(Me.pGuid, Me)
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

        Me.pName = iNode.SelectSingleNode("Name").InnerText

        Me.pPositionInCollection = CInt(iNode.SelectSingleNode("PositionInCollection").InnerText)

        If (TypeOf Me Is RDBlock) = False Then

            ' the parent needs to be in the list
            If iClone = False AndAlso iNode.SelectSingleNode("Parent").InnerText <> String.Empty Then
                Me.pParent = CType(RDReportCommon.Elements(iNode.SelectSingleNode("Parent").InnerText), IRD_Element)
                If Me.pParent Is Nothing Then
                    ' Header and footer row patterns may have a parent that is not listed; every
                    ' other element only logs a failure in that case.
                    If TypeOf Me Is RDRowpattern Then
                        If RDReportCommon.cRDRowPattern(Me).isHeaderOrFooter = False Then
                            Log.Debug.Fail("my parent is not in the element list!. Per definition it is not allowed!", "")
                        End If
                    Else
                        Log.Debug.Fail("my parent is not in the element list!. Per definition it is not allowed!", "")
                    End If


                End If
            End If

            Me.pLevel = CInt(iNode.SelectSingleNode("Level").InnerText)
            Me.pStartCol = CInt(iNode.SelectSingleNode("StartCol").InnerText)
            Me.pEndCol = CInt(iNode.SelectSingleNode("EndCol").InnerText)

            Dim lCoordinates As System.Xml.XmlNode = iNode.SelectSingleNode("Coordinates")
            ' Coordinates are rebuilt from their four child nodes, and the element is entered into
            ' the grid repository with them.
            Me.pCoordinates = New RDCommon.GridCordinates
            Me.pCoordinates.Top = CInt(lCoordinates.SelectSingleNode("Top").InnerText)
            Me.pCoordinates.Left = CInt(lCoordinates.SelectSingleNode("Left").InnerText)
            Me.pCoordinates.Right = CInt(lCoordinates.SelectSingleNode("Right").InnerText)
            Me.pCoordinates.Bottom = CInt(lCoordinates.SelectSingleNode("Bottom").InnerText)

            ' make a table entry in the grid system
            RDGridRepository.addItem(Me, Me.pCoordinates)

        End If

        lNode = iNode.SelectSingleNode("Format")

        ' A saved cell style is rebuilt as a custom style and registered. For a clone it is first
        ' copied under a new guid, and the Format text is rewritten so the step at the end points
        ' at the copy.
        lCellFormatNode = iNode.SelectSingleNode("CellStyle")
        If Not lCellFormatNode Is Nothing AndAlso Not (TypeOf Me Is RDCellComponent) Then

            Dim lCellStyle As RDCellStyle = New RDCellStyle(False, RDbFormat.eStyleContext.Custom, "")
            lCellStyle.Deserialize(lCellFormatNode)
            ' in case of cloning get a new guid!
            If iClone = True Then
                lCellStyle = lCellStyle.Clone(False)
                lNode.InnerText = lCellStyle.Guid
            End If

            ' at least the child class of RDbFormat can register the style itself.
            RDReportCommon.RDFormats.AddFormat(lCellStyle)

            ' If Format held no guid, the deserialized style's guid is used, so the Format lookup
            ' below finds a style.
            If lNode.InnerText = String.Empty Then lNode.InnerText = lCellStyle.Guid

        End If


        lTextFormatNode = iNode.SelectSingleNode("TextStyle")
        If Not lTextFormatNode Is Nothing Then

            ' Components always carry their own text style, mirroring SerializeBase. Other
            ' elements read it only with merged formatting on, and for clones update the TextStyle
            ' attribute instead of the Format text.
            If (TypeOf Me Is RDCellComponent) Then
                Dim lTextStyle As RDTextStyle = New RDTextStyle(False, RDbFormat.eStyleContext.Head, "")
                lTextStyle.Deserialize(lTextFormatNode)
                If iClone = True Then
                    lTextStyle = lTextStyle.Clone
                    lNode.InnerText = lTextStyle.Guid
                End If
                RDReportCommon.RDFormats.AddFormat(lTextStyle)
                If lNode.InnerText = String.Empty Then lNode.InnerText = lTextStyle.Guid

                'Deserialisation for merged formating
            Else

                If RDReportCommon.UseMergedFormating Then
                    Dim lTextStyle As RDTextStyle = New RDTextStyle(False, RDbFormat.eStyleContext.Head, "")
                    lTextStyle.Deserialize(lTextFormatNode)
                    If iClone = True Then
                        lTextStyle = lTextStyle.Clone
                        If Not (lNode.Attributes.GetNamedItem("TextStyle") Is Nothing) Then
                            lNode.Attributes.GetNamedItem("TextStyle").Value = lTextStyle.Guid
                        End If
                    End If

                    RDReportCommon.RDFormats.AddFormat(lTextStyle)

                End If
            End If

        End If

        ' pFormat is assigned directly, without the OwnFormat setter, so nothing is registered or
        ' filled in here. Judging by the three calls, RDFormat takes the cell style guid first and
        ' the text style guid second.
        If Not (iNode.SelectSingleNode("Format") Is Nothing) Then
            If (TypeOf Me Is RDCellComponent) Then
                If Not (iNode.SelectSingleNode("Format").Attributes.GetNamedItem("CellStyle") Is Nothing) Then

                    ' at components there are cell formats!!!
                    Me.pFormat = New RDFormat(iNode.SelectSingleNode("Format").Attributes.GetNamedItem("CellStyle").Value, iNode.SelectSingleNode("Format").InnerText)

                Else
                    If iNode.SelectSingleNode("Format").InnerText <> String.Empty Then
                        Dim lTextStyle As RDTextStyle = RDReportCommon.cRDTextStyle(RDReportCommon.RDFormats.Item(iNode.SelectSingleNode("Format").InnerText))
                        If Not (lTextStyle Is Nothing) Then
                            ' Loading a shared default style would bind the element to it. A
                            ' registered clone is used instead, and its guid is written back into
                            ' the XML.
                            If lTextStyle.isDefaultFormat Then
                                ' This is the case when the default cellstyle is read!
                                ' it has to be changed to dynamic and need to become a new guid
                                lTextStyle = lTextStyle.Clone
                                RDReportCommon.RDFormats.AddFormat(lTextStyle)
                                iNode.SelectSingleNode("Format").InnerText = lTextStyle.Guid
                            End If
                        Else
                            Log.Debug.Fail("format not in list", "")
                        End If
                    End If

                    Me.pFormat = New RDFormat(Nothing, iNode.SelectSingleNode("Format").InnerText)

                End If

            ElseIf Not (iNode.SelectSingleNode("Format").Attributes.GetNamedItem("TextStyle") Is Nothing) Then

                'Deserialisation for merged formating
                Me.pFormat = New RDFormat(iNode.SelectSingleNode("Format").InnerText, iNode.SelectSingleNode("Format").Attributes.GetNamedItem("TextStyle").Value)

            Else

                If iNode.SelectSingleNode("Format").InnerText <> String.Empty Then
                    Dim lCellStyle As RDCellStyle = RDReportCommon.cRDCellStyle(RDReportCommon.RDFormats.Item(iNode.SelectSingleNode("Format").InnerText))
                    If Not (lCellStyle Is Nothing) Then
                        ' Same replacement of a shared default by a registered clone, this time
                        ' for cell styles.
                        If lCellStyle.isDefaultFormat Then
                            ' This is the case when the default cellstyle is read!
                            ' it has to be changed to dynamic and need to become a new guid
                            lCellStyle = lCellStyle.Clone(False)
                            RDReportCommon.RDFormats.AddFormat(lCellStyle)
                            iNode.SelectSingleNode("Format").InnerText = lCellStyle.Guid
                        End If
                    Else
                        Log.Debug.Fail("format not in list", "")

                    End If
                End If

                Me.pFormat = New RDFormat(iNode.SelectSingleNode("Format").InnerText, Nothing)
            End If
        Else
            ' Without a Format node only a failure is logged, and pFormat keeps whatever it held
            ' before.
            If Not (iNode.SelectSingleNode("CellFormat") Is Nothing) And Not (iNode.SelectSingleNode("TextFormat") Is Nothing) Then
                Log.Debug.Fail("Invalid XML", "")

            Else
                Log.Debug.Fail("Format could not be read", "")

            End If

        End If

    End Sub

    Public MustOverride Sub Deserialize(ByVal iNode As System.Xml.XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement) Implements IRD_Element.Deserialize

#End Region

#Region "ContextMenu"

    ''' <summary>
    ''' Subclasses build pContextMenu here. getContextMenu calls this each time before it returns
    ''' the menu.
    ''' </summary>
    Friend MustOverride Sub CreateContextMenu()

    ''' <summary>
    ''' Builds a Properties item with a Position submenu numbered 1 to N, with the current position
    ''' checked. N is the number of report blocks for a block, the block's column count for a
    ''' column, and the parent's child count otherwise. Failures are logged and the item is returned
    ''' without the submenu.
    ''' </summary>
    Protected Function GetElementPropertiesItem() As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem

        Dim lMenuItem As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem  ' Properties entry
        lMenuItem.Text = RDCommon.GetTextFromBW("283", "Properties", "", "", "", "")

        Try
            ' Position
            Dim lPositionEntry As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
            lPositionEntry.Text = RDCommon.GetTextFromBW("402", "Position", "", "", "", "")

            Dim lMenuItemPosition As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem = Nothing

            If TypeOf Me Is RDBlock Then
                For lCounter As Integer = 1 To RDReportCommon.Report.Blocks.Count

                    lMenuItemPosition = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem(CStr(lCounter))
                    AddHandler lMenuItemPosition.Click, AddressOf ContextMenuChangeCollectionIndex
                    If lCounter = Me.PositionInCollection Then
                        lMenuItemPosition.Checked = True
                    End If

                    lPositionEntry.Items.Add(lMenuItemPosition)

                Next

            ElseIf TypeOf Me Is RDColumn Then

                For lCounter As Integer = 1 To CType(Me, RDColumn).GetCorrespondingBlock.GetColumns.Count

                    lMenuItemPosition = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem(CStr(lCounter))
                    AddHandler lMenuItemPosition.Click, AddressOf ContextMenuChangeCollectionIndex
                    If lCounter = Me.PositionInCollection Then
                        lMenuItemPosition.Checked = True
                    End If

                    lPositionEntry.Items.Add(lMenuItemPosition)

                Next

            Else

                For lCounter As Integer = 1 To Me.Parent.GetChildCollection.Count

                    lMenuItemPosition = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem(CStr(lCounter))
                    AddHandler lMenuItemPosition.Click, AddressOf ContextMenuChangeCollectionIndex
                    If lCounter = Me.PositionInCollection Then
                        lMenuItemPosition.Checked = True
                    End If

                    lPositionEntry.Items.Add(lMenuItemPosition)
                Next

            End If

            lMenuItem.Items.Add(lPositionEntry)


        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)

        End Try

        Return lMenuItem

    End Function
    ''' <summary>
    ''' Appends Cut, Copy, Paste and Paste Contents plus a separator to the existing menu. Cut and
    ''' Copy follow CanCopy, and both paste entries follow CanPasteInto for the current clipboard
    ''' selection.
    ''' </summary>
    Protected Sub AddCopyPasteMenu()

        Dim lCanCopy As Boolean = Me.CanCopy
        Dim lCanPaste As Boolean = Me.CanPasteInto(RDClipBoard.StoredSelection)
        'Cut
        Dim lMenuItem As New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem()
        lMenuItem.Text = RDCommon.GetTextFromBW("223", "Cut", "", "", "", "")

        lMenuItem.ImageList = RDCommon.GlobalImageList
        lMenuItem.ImageIndex = 143
        If lCanCopy Then
            lMenuItem.Enabled = True
        Else
            lMenuItem.Enabled = False
        End If
        AddHandler lMenuItem.Click, AddressOf ContextMenuCut

        Me.pContextMenu.ParentBarItem.Items.Add(lMenuItem)
        'Copy
        lMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem()
        lMenuItem.Text = RDCommon.GetTextFromBW("224", "Copy", "", "", "", "")

        lMenuItem.ImageList = RDCommon.GlobalImageList
        lMenuItem.ImageIndex = 142
        If lCanCopy Then
            lMenuItem.Enabled = True
        Else
            lMenuItem.Enabled = False
        End If
        AddHandler lMenuItem.Click, AddressOf ContextMenuCopy

        Me.pContextMenu.ParentBarItem.Items.Add(lMenuItem)
        'Paste
        lMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem()
        lMenuItem.Text = RDCommon.GetTextFromBW("225", "Paste", "", "", "", "")

        lMenuItem.ImageList = RDCommon.GlobalImageList
        lMenuItem.ImageIndex = 148


        If lCanPaste Then
            lMenuItem.Enabled = True
        Else
            lMenuItem.Enabled = False
        End If
        AddHandler lMenuItem.Click, AddressOf ContextMenuPasteAll

        Me.pContextMenu.ParentBarItem.Items.Add(lMenuItem)
        'Paste Contents
        lMenuItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem()
        lMenuItem.Text = RDCommon.GetTextFromBW("227", "Paste Contents", "", "", "", "")

        If lCanPaste Then
            lMenuItem.Enabled = True
        Else
            lMenuItem.Enabled = False
        End If
        AddHandler lMenuItem.Click, AddressOf ContextMenuPasteContents

        Me.pContextMenu.ParentBarItem.Items.Add(lMenuItem)
        'addline
        Me.pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))
    End Sub

    Private Sub ContextMenuChangeCollectionIndex(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Relies on the menu item text being the plain number written in GetElementPropertiesItem.
        Dim lNextIndex As Integer = Integer.Parse(CType(sender, Syncfusion.Windows.Forms.Tools.XPMenus.BarItem).Text)
        Me.ChangeCollectionIndex(lNextIndex)
    End Sub

    ''' <summary>
    ''' Returns False when the position does not change or when a merged-cells check fails. In that
    ''' case the user gets an info message and nothing moves. Otherwise it moves the element,
    ''' refreshes merge information and raises one redraw notification, then returns True.
    ''' </summary>
    Public Function ChangeCollectionIndex(ByVal lNextIndex As Integer, Optional ByVal iFromPropertiesGrid As Boolean = False) As Boolean

        Dim lCurrentIndex As Integer = PositionInCollection

        If lCurrentIndex = lNextIndex Then Return False

        Dim lInfoMessage As String
        Dim lWrongAreaFound As Boolean = False

        If TypeOf Me Is RDColumn Then   ' accepted because only movement in full cell width is allowed
            ' For a column, each of its cells is checked against the siblings at the current and
            ' target positions in that cell's parent, since moving a column shifts every row it
            ' crosses.
            For Each lCell As RDCell In CType(Me, RDColumn).getCells.Values
                If CType(lCell.Parent.GetChildCollection.Item(lCurrentIndex), RDbElement).HasMergedCells OrElse CType(lCell.Parent.GetChildCollection.Item(lNextIndex), RDbElement).HasMergedCells Then
                    lWrongAreaFound = True
                    Exit For
                End If
            Next
        ElseIf TypeOf Me Is RDBlock Then
            'rows may not include merged cells -> no check is necessary.
        Else
            If CType(Me.Parent.GetChildCollection.Item(lCurrentIndex), RDbElement).HasMergedCells OrElse CType(Me.Parent.GetChildCollection.Item(lNextIndex), RDbElement).HasMergedCells Then
                lWrongAreaFound = True
            End If
        End If

        If lWrongAreaFound = True Then

            lInfoMessage = RDCommon.GetTextFromBW("767", "Requested action cannot be executed.", "", "", "", "") & vbCrLf & RDCommon.GetTextFromBW("768", "Affected area contains merged cells.", "", "", "", "")
            Message.Info(RDCommon.GetTextFromBW("769", "Change Position", "", "", "", ""), lInfoMessage)
            Return False

        End If

        ' Goes through the property setter and so through the overridable SetPositionInCollection.
        Me.PositionInCollection = lNextIndex

        ' The rows or columns in between move as well; once the block has its new coordinates,
        ' merges there follow them.
        If Not TypeOf Me Is RDBlock Then
            ' Each distinct row pattern used by the block's rows is collected once, so
            ' UpdateMergeInformation runs once per pattern, after the block has been notified.
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, Me.GetCorrespondingBlock)
            Dim lRowpatterns As New RDRowpatterns
            For Each lRow As RDRow In Me.GetCorrespondingBlock.GetRows.Values
                If Not lRowpatterns.ContainsValue(lRow.GetRowPattern) Then lRowpatterns.Add(lRow.GetRowPattern)
            Next
            lRowpatterns.UpdateMergeInformation()
        End If

        ' Moves started from the properties grid also ask for a properties redraw. Blocks
        ' additionally request a block redraw and pass no element.
        If TypeOf Me Is RDBlock Then
            If iFromPropertiesGrid = True Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Properties Or RDCommon.RedrawMode.Grid Or RDCommon.RedrawMode.BlockOrRowpattern, Nothing, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Grid Or RDCommon.RedrawMode.BlockOrRowpattern, Nothing, Nothing)
            End If
        Else
            If iFromPropertiesGrid = True Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Properties Or RDCommon.RedrawMode.Grid, Me.GetCorrespondingBlock, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Grid, Me.GetCorrespondingBlock, Nothing)
            End If
        End If
        Return True

    End Function

    ''' <summary>
    ''' Asks for confirmation and suppresses events while the content is deleted. It restores the
    ''' previous suppression state rather than forcing it off, so a suppression set by an outer
    ''' caller survives, and then raises a single change notification.
    ''' </summary>
    Public Sub ContextMenuDeleteContent_Event(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Message.QuestionYesNo(RDCommon.GetMessageFromBW("456", "Delete Content"), RDCommon.GetMessageFromBW("457", "Do you want to remove all Fields from selected area?")) = MsgBoxResult.Yes Then
            Dim Supressed As Boolean = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True

            Me.DeleteContent()


            RDCommon.SuppressEvents = Supressed
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Grid Or _
                RDCommon.RedrawMode.Report Or _
                RDCommon.RedrawMode.BlockOrRowpattern, Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The clipboard handlers log any exception and do not pass it on, so a failed action does not
    ''' break the menu.
    ''' </summary>
    Private Sub ContextMenuCut(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Me.Copy(True)
        Catch ex As Exception
            Log.Trace.Exception(ex, "Cut Failed")
        End Try
    End Sub
    Private Sub ContextMenuCopy(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Me.Copy(False)
        Catch ex As Exception
            Log.Trace.Exception(ex, "Copy Failed")
        End Try
    End Sub
    Private Sub ContextMenuPasteAll(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Me.Paste(RDClipBoard.StoredSelection, RDClipBoard.IsCutMode, False)
        Catch ex As Exception
            Log.Trace.Exception(ex, "Paste Failed")
        End Try
    End Sub
    Private Sub ContextMenuPasteContents(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Me.Paste(RDClipBoard.StoredSelection, RDClipBoard.IsCutMode, True)
        Catch ex As Exception
            Log.Trace.Exception(ex, "Paste Contents Failed")
        End Try
    End Sub
#End Region

#Region "FormatEventing"

    ''' <summary>
    ''' Each call subscribes this element's handlers once more. A style wired twice runs the handler
    ''' twice, and each RemoveEventsFromFormat call removes one subscription.
    ''' </summary>
    Friend Sub AddEventsToFormat(ByVal iFormat As RDFormat)

        If Not (iFormat Is Nothing) Then
            AddEventsToCellStyle(iFormat)
            AddEventsToTextStyle(iFormat)
        End If

    End Sub

    Public Sub AddEventsToCellStyle(ByVal iFormat As RDFormat)

        If iFormat.HasCellStyle Then
            AddHandler iFormat.CellStyle.CellStyle_SetBackgroundColor, AddressOf Format_SetBackgroundColor
            AddHandler iFormat.CellStyle.CellStyle_SetHorizontalAlignment, AddressOf Format_SetHorizontalAlignment
            AddHandler iFormat.CellStyle.CellStyle_SetVerticalAlignment, AddressOf Format_SetVerticalAlignment
            AddHandler iFormat.CellStyle.CellStyle_SetWrappingCell, AddressOf Format_SetWrappingCell
            AddHandler iFormat.CellStyle.CellStyle_SetBorder, AddressOf Format_SetBorder
        End If

    End Sub

    Public Sub AddEventsToTextStyle(ByVal iFormat As RDFormat)

        If iFormat.HasTextStyle Then
            AddHandler iFormat.TextStyle.TextStyle_SetTextColor, AddressOf Format_SetTextColor
            AddHandler iFormat.TextStyle.TextStyle_SetTextBackgroundColor, AddressOf Format_SetTextBackgroundColor
            AddHandler iFormat.TextStyle.TextStyle_SetTextBoldProperty, AddressOf Format_SetTextBoldProperty
            AddHandler iFormat.TextStyle.TextStyle_SetTextItalicProperty, AddressOf Format_SetTextItalicProperty
            AddHandler iFormat.TextStyle.TextStyle_SetTextSize, AddressOf Format_SetTextSize
            AddHandler iFormat.TextStyle.TextStyle_SetWrappingText, AddressOf Format_SetWrappingText
        End If

    End Sub

    ''' <summary>
    ''' Called by the OwnFormat getter on every read, so handlers attached to the stored format do
    ''' not stay attached after it is read.
    ''' </summary>
    Friend Sub RemoveEventsFromFormat(ByVal iFormat As RDFormat)

        If Not (iFormat Is Nothing) Then

            If iFormat.HasCellStyle Then
                RemoveHandler iFormat.CellStyle.CellStyle_SetBackgroundColor, AddressOf Format_SetBackgroundColor
                RemoveHandler iFormat.CellStyle.CellStyle_SetHorizontalAlignment, AddressOf Format_SetHorizontalAlignment
                RemoveHandler iFormat.CellStyle.CellStyle_SetVerticalAlignment, AddressOf Format_SetVerticalAlignment
                RemoveHandler iFormat.CellStyle.CellStyle_SetWrappingCell, AddressOf Format_SetWrappingCell
                RemoveHandler iFormat.CellStyle.CellStyle_SetBorder, AddressOf Format_SetBorder
            End If

            If iFormat.HasTextStyle Then
                RemoveHandler iFormat.TextStyle.TextStyle_SetTextColor, AddressOf Format_SetTextColor
                RemoveHandler iFormat.TextStyle.TextStyle_SetTextBackgroundColor, AddressOf Format_SetTextBackgroundColor
                RemoveHandler iFormat.TextStyle.TextStyle_SetTextBoldProperty, AddressOf Format_SetTextBoldProperty
                RemoveHandler iFormat.TextStyle.TextStyle_SetTextItalicProperty, AddressOf Format_SetTextItalicProperty
                RemoveHandler iFormat.TextStyle.TextStyle_SetTextSize, AddressOf Format_SetTextSize
                RemoveHandler iFormat.TextStyle.TextStyle_SetWrappingText, AddressOf Format_SetWrappingText
            End If

        End If

    End Sub

    ''' <summary>
    ''' Opens the colour dialog with the current colour. When the dialog is confirmed, the colour is
    ''' applied and a cell-format redraw is requested, without an element if the format was created
    ''' manually. When it is cancelled, only a no-redraw notification for this element is sent.
    ''' </summary>
    Private Sub Format_SetBackgroundColor(ByVal lGuid As String, ByVal iElement As IRD_Element)

        Dim lFormat As RDFormat = Me.GuardEventingOrGetVisibleFormat(lGuid, iElement, "cell")
        If Not lFormat Is Nothing Then
            ' just start the dialog box here

            Dim lColor As Color = lFormat.BackgroundColor
            If RDCommon.StartColorDialogCellBackground(lColor) Then

                lFormat.BackgroundColor = lColor

                If lFormat.OwnerElementCreatedManually Then
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellFormat, Nothing, Nothing)
                Else
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellFormat, Me, Nothing)
                End If

            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, Me, Nothing)
            End If

        End If

    End Sub

    Private Sub Format_SetHorizontalAlignment(ByVal lGuid As String, ByVal iElement As IRD_Element, ByVal lAlignment As RDCellStyle.eHAlignVal)

        Dim lFormat As RDFormat = Me.GuardEventingOrGetVisibleFormat(lGuid, iElement, "cell")

        If Not lFormat Is Nothing Then

            lFormat.HorizontalAlign = lAlignment

            If lFormat.OwnerElementCreatedManually Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellFormat, Nothing, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellFormat, Me, Nothing)
            End If

        End If

    End Sub

    Private Sub Format_SetVerticalAlignment(ByVal lGuid As String, ByVal iElement As IRD_Element, ByVal lAlignment As RDCellStyle.eVAlignVal)

        Dim lFormat As RDFormat = Me.GuardEventingOrGetVisibleFormat(lGuid, iElement, "cell")

        If Not lFormat Is Nothing Then

            lFormat.VerticalAlign = lAlignment

            If lFormat.OwnerElementCreatedManually Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellFormat, Nothing, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellFormat, Me, Nothing)
            End If

        End If

    End Sub

    Private Sub Format_SetWrappingCell(ByVal lGuid As String, ByVal iElement As IRD_Element)

        Dim lFormat As RDFormat = Me.GuardEventingOrGetVisibleFormat(lGuid, iElement, "cell")

        If Not lFormat Is Nothing Then

            ' Each event flips the current wrapping value rather than setting it to a given state.
            If lFormat.CellWrapping = True Then
                lFormat.CellWrapping = False
            Else
                lFormat.CellWrapping = True
            End If

            If lFormat.OwnerElementCreatedManually Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellFormat, Nothing, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellFormat, Me, Nothing)
            End If

        End If

    End Sub

    ''' <summary>
    ''' The guard runs first, then fixed border values are applied through ApplyOuterBorders. For a
    ''' manually created format only a debug failure is logged and no redraw is requested.
    ''' </summary>
    Private Sub Format_SetBorder(ByVal iOrientation As RDReportCommon.eBorderOrientation, ByVal iStyle As RDCellStyle.eBorderStyle, ByVal iGuid As String, ByVal iElement As IRD_Element)
        Try
            Dim lFormat As RDFormat = Me.GuardEventingOrGetVisibleFormat(iGuid, iElement, "cell")
            If lFormat Is Nothing Then Exit Try
            Me.ApplyOuterBorders(iOrientation, iStyle, 1, Color.Black, 0, True, False, False, False)

            If lFormat.OwnerElementCreatedManually Then
                Log.Debug.Fail("NI", "")
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellFormat, Me, Nothing)
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub



    Private Sub Format_SetTextColor(ByVal lGuid As String, ByVal iElement As IRD_Element)

        Dim lFormat As RDFormat = Me.GuardEventingOrGetVisibleFormat(lGuid, iElement, "text")
        If Not lFormat Is Nothing Then
            ' just start the dialog box here

            Dim lColor As Color = lFormat.TextColor
            If RDCommon.StartColorDialogTextColor(lColor) Then

                lFormat.TextColor = lColor

                If lFormat.OwnerElementCreatedManually Then
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentFormat, Nothing, Nothing)
                Else
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentFormat, Me, Nothing)
                End If

            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, Me, Nothing)
            End If


        End If


    End Sub

    Private Sub Format_SetTextBackgroundColor(ByVal lGuid As String, ByVal iElement As IRD_Element)

        Dim lFormat As RDFormat = Me.GuardEventingOrGetVisibleFormat(lGuid, iElement, "text")

        If Not lFormat Is Nothing Then
            ' just start the dialog box here

            Dim lColor As Color = lFormat.TextBackgroundColor
            If RDCommon.StartColorDialogTextBackgroundColor(lColor) Then

                lFormat.TextBackgroundColor = lColor

                If lFormat.OwnerElementCreatedManually Then
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentFormat, Nothing, Nothing)
                Else
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentFormat, Me, Nothing)
                End If

            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.None, Me, Nothing)
            End If

        End If

    End Sub

    Private Sub Format_SetTextBoldProperty(ByVal lGuid As String, ByVal iElement As IRD_Element)

        Dim lFormat As RDFormat = Me.GuardEventingOrGetVisibleFormat(lGuid, iElement, "text")

        If Not lFormat Is Nothing Then

            ' Toggles bold, then lets the format check the new state and inform the user before
            ' the redraw.
            If lFormat.FontWeight = RDTextStyle.eFontWeight.Bold Then
                lFormat.FontWeight = RDTextStyle.eFontWeight.Normal
            Else
                lFormat.FontWeight = RDTextStyle.eFontWeight.Bold
            End If

            lFormat.CheckIfAllowedAndInform()

            If lFormat.OwnerElementCreatedManually Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentFormat, Nothing, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentFormat, Me, Nothing)
            End If

        End If

    End Sub

    Private Sub Format_SetTextItalicProperty(ByVal lGuid As String, ByVal iElement As IRD_Element)

        Dim lFormat As RDFormat = Me.GuardEventingOrGetVisibleFormat(lGuid, iElement, "text")

        If Not lFormat Is Nothing Then

            ' Italic is toggled the same way as bold, followed by the same format check.
            If lFormat.FontStyle = RDTextStyle.eFontStyle.Italic Then
                lFormat.FontStyle = RDTextStyle.eFontStyle.Normal
            Else
                lFormat.FontStyle = RDTextStyle.eFontStyle.Italic
            End If

            lFormat.CheckIfAllowedAndInform()

            If lFormat.OwnerElementCreatedManually Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentFormat, Nothing, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentFormat, Me, Nothing)
            End If

        End If

    End Sub

    Private Sub Format_SetTextSize(ByVal iGuid As String, ByVal iElement As IRD_Element, ByVal iSize As Short)

        Dim lFormat As RDFormat = Me.GuardEventingOrGetVisibleFormat(iGuid, iElement, "text")

        If Not lFormat Is Nothing Then

            ' Unlike the toggles, the new size comes with the event and is applied as given.
            lFormat.FontSize = iSize

            If lFormat.OwnerElementCreatedManually Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentFormat, Nothing, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentFormat, Me, Nothing)
            End If

        End If

    End Sub

    Private Sub Format_SetWrappingText(ByVal lGuid As String, ByVal iElement As IRD_Element)

        Dim lFormat As RDFormat = Me.GuardEventingOrGetVisibleFormat(lGuid, iElement, "text")

        If Not lFormat Is Nothing Then

            If lFormat.TextWrapping = True Then
                lFormat.TextWrapping = False
            Else
                lFormat.TextWrapping = True
            End If

            If lFormat.OwnerElementCreatedManually Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentFormat, Nothing, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentFormat, Me, Nothing)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Decides which format a style event may change, returning Nothing to refuse. Note that each
    ''' read of Me.OwnFormat here also detaches this element's handlers from its stored format.
    ''' </summary>
    Private Function GuardEventingOrGetVisibleFormat(ByVal lGuid As String, ByVal iElement As IRD_Element, ByVal lStyleType As String) As RDFormat

        Try
            ' Events from a style that is registered in the global list are refused unless this
            ' element's own format is marked as manually created.
            If RDReportCommon.RDFormats.ContainsKey(lGuid) Then

                If Me.OwnFormat Is Nothing OrElse Not Me.OwnFormat.OwnerElementCreatedManually Then
                    Log.Debug.Fail("format is in the list but should not be! all formats for eventing are cloned!", "")
                    Return Nothing
                End If

            End If


            If iElement Is Nothing Then
                Log.Debug.Fail("not allowed! Check who is calling!", "")
                Return Nothing
            End If

            Dim lFormat As RDFormat = Nothing

            ' With a manually created own format, the sender's own format is edited. Otherwise the
            ' sender's FormatForToolbarCommands is edited.
            If Not Me.OwnFormat Is Nothing AndAlso Me.OwnFormat.OwnerElementCreatedManually Then
                lFormat = iElement.OwnFormat
            Else
                lFormat = iElement.FormatForToolbarCommands
            End If

            If lFormat Is Nothing Then
                Log.Debug.Fail("not allowed! Check who is calling!", "")
                Return Nothing
            End If

            ' The format must carry the half the event concerns. An unknown style type is only
            ' logged, and the format is still returned.
            Select Case lStyleType

                Case "cell"
                    If lFormat.HasCellStyle = False Then
                        Log.Debug.Fail("This format is not correct. Parent elements are not clear specified", "")
                        Return Nothing
                    End If

                Case "text"
                    If lFormat.HasTextStyle = False Then
                        Log.Debug.Fail("This format is not correct. Parent elements are not clear specified", "")
                        Return Nothing
                    End If

                Case Else
                    Log.Debug.Fail("What do you want?", "")

            End Select

            Return lFormat

        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
            Return Nothing
        End Try


    End Function

#End Region

#End Region

End Class
