' Wraps an inner Syncfusion TreeViewAdv (InternalTreeView): it passes through image lists, nodes,
' selection and update batching, and re-raises the inner tree's events to the host. Drag-and-drop
' is coordinated through the shared RDReportCommon.DragObject. ItemDrag stores the dragged node's
' Tag there before starting the drag. The highlight tracker's QueryAllowedPositionsForNode reads
' it to limit where a drop may land. DragDrop then either applies a format to the target element
' or inserts a cell component into a cell's Components collection, requests a redraw, and clears
' DragObject.
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl

Partial Public Class RDTreeEnhanced

#Region "Fields"

    ''' <summary>
    ''' Copy of the selection taken in InternalTreeView_AfterSelect. The expand and collapse
    ''' commands use it to choose their scope, and Nothing means they act on the whole tree.
    ''' </summary>
    Private pSelectedNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv
    ''' <summary>
    ''' These events are re-raised from the inner tree, so a host subscribes to this control instead
    ''' of InternalTreeView.
    ''' </summary>
    Public Event AfterSelect(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs)
    Public Event AfterExpand(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.TreeViewAdvNodeEventArgs)
    Public Event AfterCollapse(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.TreeViewAdvNodeEventArgs)
    Public Event NodeChangedBeforeContextmenu(ByVal iNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv)



    ''' <summary>
    ''' Created in the constructor over InternalTreeView. During a drop, its DropPosition decides
    ''' where a component is inserted, and its QueryAllowedPositionsForNode event restricts which
    ''' positions are offered.
    ''' </summary>
    Private treeViewDragHighlightTracker As Syncfusion.Windows.Forms.Tools.TreeViewAdvDragHighlightTracker = Nothing
    ' Variable to indicate whether InternalTreeView_AfterSelect event is being
    ' executed or not.
    Private mAfterSelectExecuting As Boolean = False
#End Region

#Region "Constructor/Destructor"
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        treeViewDragHighlightTracker = New Syncfusion.Windows.Forms.Tools.TreeViewAdvDragHighlightTracker(Me.InternalTreeView)
        ' Without this handler the tracker would not consult the shared DragObject, so every drop
        ' position would stay at the tracker's defaults.
        AddHandler treeViewDragHighlightTracker.QueryAllowedPositionsForNode, AddressOf TreeDragDrop_QueryAllowedPositionsForNode
    End Sub

#End Region

#Region "Public Methods/Properties"
    ''' <summary>
    ''' Pass-through to the inner tree; BeginUpdate must be paired with EndUpdate so bulk node
    ''' changes are drawn once at the end.
    ''' </summary>
    Public Sub BeginUpdate()
        Me.InternalTreeView.BeginUpdate()
    End Sub

    Public Sub EndUpdate()
        Me.InternalTreeView.EndUpdate()
    End Sub

    Public Property StateImageList() As System.Windows.Forms.ImageList
        Get
            Return Me.InternalTreeView.StateImageList
        End Get
        Set(ByVal Value As System.Windows.Forms.ImageList)
            Me.InternalTreeView.StateImageList = Value
        End Set
    End Property

    Public Property LeftImageList() As System.Windows.Forms.ImageList
        Get
            Return Me.InternalTreeView.LeftImageList
        End Get
        Set(ByVal Value As System.Windows.Forms.ImageList)
            Me.InternalTreeView.LeftImageList = Value
        End Set
    End Property

    Public ReadOnly Property Nodes() As Syncfusion.Windows.Forms.Tools.TreeNodeAdvCollection
        Get
            Return Me.InternalTreeView.Nodes()
        End Get
    End Property

    ''' <summary>
    ''' Setting this raises the inner AfterSelect, which refreshes pSelectedNode. Any exception from
    ''' the inner tree is swallowed, so a rejected assignment keeps the previous selection without
    ''' notice.
    ''' </summary>
    Public Property SelectedNode() As Syncfusion.Windows.Forms.Tools.TreeNodeAdv
        Get
            Return InternalTreeView.SelectedNode
        End Get
        Set(ByVal Value As Syncfusion.Windows.Forms.Tools.TreeNodeAdv)
            Try
                Me.InternalTreeView.SelectedNode = Value
            Catch
            End Try
        End Set
    End Property



    ''' <summary>
    ''' With no cached selection the whole tree is expanded; otherwise only the subtree of the last
    ''' selected node is.
    ''' </summary>
    Private Sub cmdExpandAll_Click(ByVal sender As Object, ByVal e As EventArgs)
        If pSelectedNode Is Nothing Then
            InternalTreeView.ExpandAll()
        Else
            pSelectedNode.ExpandAll()
        End If
    End Sub

    ''' <summary>
    ''' With no cached selection only the first root node's subtree is collapsed and other roots
    ''' stay as they are. An empty tree is left alone.
    ''' </summary>
    Private Sub cmdColpase_Click(ByVal sender As Object, ByVal e As EventArgs)
        If pSelectedNode Is Nothing Then
            If InternalTreeView.Nodes.Count > 0 Then
                InternalTreeView.Nodes.Item(0).CollapseAll()
            End If
        Else
            pSelectedNode.CollapseAll()
        End If
    End Sub

    Public ReadOnly Property HelptextControl() As Syncfusion.Windows.Forms.ToolTipAdv
        Get
            Return Me.InternalTreeView.HelpTextControl
        End Get
    End Property

    Public ReadOnly Property ToolTipControl() As Syncfusion.Windows.Forms.ToolTipAdv
        Get
            Return Me.InternalTreeView.ToolTipControl
        End Get
    End Property
#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' If a subscriber changes the selection inside its AfterSelect handler, the nested call is
    ''' ignored. pSelectedNode then keeps the first node and the event is not raised a second time.
    ''' </summary>
    Private Sub InternalTreeView_AfterSelect(ByVal sender As Object, ByVal e As System.EventArgs) Handles InternalTreeView.AfterSelect
        ' protect against recursive execution
        If Not mAfterSelectExecuting Then
            mAfterSelectExecuting = True
            pSelectedNode = Me.InternalTreeView.SelectedNode
            RaiseEvent AfterSelect(sender, e)
            mAfterSelectExecuting = False
        End If
    End Sub

    ''' <summary>
    ''' used for synchronisation between treeview/propertygrid
    ''' (function needed to let show the corresponding treenode, when clicked on a propertygrid value in switched mode)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub InternalTreeView_AfterExpand(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.TreeViewAdvNodeEventArgs)
        RaiseEvent AfterExpand(sender, e)
    End Sub

    Private Sub InternalTreeView_AfterCollapse(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.TreeViewAdvNodeEventArgs)

        RaiseEvent AfterCollapse(sender, e)

    End Sub

    ''' <summary>
    ''' Only nodes whose Tag is a non-null, non-string object can be dragged. The shared DragObject
    ''' and DragSource are set before DoDragDrop because that call blocks until the drop ends, and
    ''' the tracker and DragDrop read them meanwhile. The ItemDrag event therefore fires only after
    ''' the drop has finished.
    ''' </summary>
    Private Sub InternalTreeView_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles InternalTreeView.ItemDrag

        Try
            If Me.InternalTreeView.SelectedNode Is Nothing Then
                Exit Sub
            End If
            If Me.InternalTreeView.SelectedNode.Tag Is Nothing Then
                Exit Sub
            End If
            If TypeOf Me.InternalTreeView.SelectedNode.Tag Is String Then
                Exit Sub
            End If

            RDReportCommon.DragObject = Me.InternalTreeView.SelectedNode.Tag
            RDReportCommon.DragSource = RDReportCommon.eDragSource.GroupLevelTree

            Me.InternalTreeView.DoDragDrop(Me.InternalTreeView.SelectedNode.Tag, DragDropEffects.Move)

            RaiseEvent ItemDrag(sender, e)

        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub InternalTreeView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles InternalTreeView.DragDrop
        Try
            Dim lTargetNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv = Nothing
            Dim myPnt As Point
            Dim iDragObj As IRD_DragableObject
            Dim iFormat As RDFormat
            ' e.X and e.Y are screen coordinates, so they must be converted to client coordinates
            ' before the node hit test.
            myPnt = Me.InternalTreeView.PointToClient(New Point(e.X, e.Y))
            lTargetNode = Me.InternalTreeView.GetNodeAtPoint(myPnt)
            ' Takes the first format the data object lists, without conversion, and treats its
            ' data as the dragged object.
            iDragObj = CType(e.Data.GetData(CType(e.Data.GetFormats.GetValue(0), String), False), IRD_DragableObject)

            If TypeOf iDragObj Is RDFormat Then
                ' A format drop replaces the target element's Format and redraws the whole report
                ' and tree.
                iFormat = CType(e.Data.GetData(GetType(RDFormat)), RDFormat)
                CType(lTargetNode.Tag, IRD_Element).Format = iFormat
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.completeReportAndTree, Nothing, Nothing)
            ElseIf TypeOf iDragObj Is RDbElement Then
                ' For a cell target, the component's PositionInCollection is set to the cell's own
                ' PositionInCollection and used as the insert index. A cell at position 3
                ' therefore receives the component at index 3 of its Components.
                Select Case treeViewDragHighlightTracker.DropPosition
                    Case Syncfusion.Windows.Forms.Tools.TreeViewDropPositions.OnNode, Syncfusion.Windows.Forms.Tools.TreeViewDropPositions.AboveNode
                        If TypeOf lTargetNode.Tag Is RDCell Then
                            CType(iDragObj.GetObject, RDCellComponent).PositionInCollection = CType(lTargetNode.Tag, RDCell).PositionInCollection
                            CType(lTargetNode.Tag, RDCell).Components.InsertAt(CType(iDragObj.GetObject, IRD_Element), CType(iDragObj.GetObject, RDCellComponent).PositionInCollection)
                            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.completeReportTreeAndSelection, CType(iDragObj.GetObject, IRD_Element), Nothing)
                        ElseIf TypeOf lTargetNode.Tag Is RDCellComponent Then
                            ' Dropped on or above another component, the dragged one is inserted
                            ' into that component's parent cell at the target's own index. For a
                            ' target at index 2 the insert index is 2.
                            CType(CType(lTargetNode.Tag, RDCellComponent).Parent, RDCell).Components.InsertAt(CType(iDragObj.GetObject, IRD_Element), CType(lTargetNode.Tag, RDCellComponent).PositionInCollection)
                            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.completeReportTreeAndSelection, CType(iDragObj.GetObject, IRD_Element), Nothing)
                        End If
                    ' A drop below a node is handled like a drop on or above it, except that a component lands after its target.
                    Case Syncfusion.Windows.Forms.Tools.TreeViewDropPositions.BelowNode
                        If TypeOf lTargetNode.Tag Is RDCell Then
                            CType(iDragObj.GetObject, RDCellComponent).PositionInCollection = CType(lTargetNode.Tag, RDCell).PositionInCollection
                            CType(lTargetNode.Tag, RDCell).Components.InsertAt(CType(iDragObj.GetObject, IRD_Element), CType(iDragObj.GetObject, RDCellComponent).PositionInCollection)
                            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.completeReportTreeAndSelection, CType(iDragObj.GetObject, IRD_Element), Nothing)
                        ElseIf TypeOf lTargetNode.Tag Is RDCellComponent Then
                            ' The same as the above-node case but one past the target. A target at
                            ' index 2 gives insert index 3.
                            CType(CType(lTargetNode.Tag, RDCellComponent).Parent, RDCell).Components.InsertAt(CType(iDragObj.GetObject, IRD_Element), CType(lTargetNode.Tag, RDCellComponent).PositionInCollection + 1)
                            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.completeReportTreeAndSelection, CType(iDragObj.GetObject, IRD_Element), Nothing)
                        End If
                    ' Any other drop position only logs a failure; nothing is inserted and no
                    ' redraw is requested.
                    Case Else
                        Log.Debug.Fail("Case Else", "")
                End Select
            End If
            ' Clearing the shared object makes QueryAllowedPositionsForNode exit early until the
            ' next drag starts.
            RDReportCommon.DragObject = Nothing
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing dragged means the event arguments are left at their defaults. A format may only be
    ''' dropped onto a node. A cell component may go onto a cell, or above or below another
    ''' component, and nowhere else. Any other dragged object leaves the defaults in place.
    ''' </summary>
    Private Sub TreeDragDrop_QueryAllowedPositionsForNode(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.QueryAllowedPositionsEventArgs)
        If RDReportCommon.DragObject Is Nothing Then
            Exit Sub
        End If
        If TypeOf RDReportCommon.DragObject.GetObject Is RDbFormat Then
            e.ShowSelectionHighlight = True
            e.AllowedPositions = Syncfusion.Windows.Forms.Tools.TreeViewDropPositions.OnNode
            Exit Sub
        End If
        If TypeOf RDReportCommon.DragObject.GetObject Is RDCellComponent Then
            e.ShowSelectionHighlight = True
            If TypeOf e.HighlightNode.Tag Is RDCell Then
                e.AllowedPositions = Syncfusion.Windows.Forms.Tools.TreeViewDropPositions.OnNode
            ElseIf TypeOf e.HighlightNode.Tag Is RDCellComponent Then
                e.AllowedPositions = Syncfusion.Windows.Forms.Tools.TreeViewDropPositions.AboveNode Or Syncfusion.Windows.Forms.Tools.TreeViewDropPositions.BelowNode
            Else
                e.AllowedPositions = Syncfusion.Windows.Forms.Tools.TreeViewDropPositions.None
            End If
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Runs on each drag-over event and sets the effect to None; any exception is only logged.
    ''' </summary>
    Private Sub InternalTreeView_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles InternalTreeView.DragOver

        ' sets the drop effect over the destination node to a set value.
        Try

            e.Effect = DragDropEffects.None

        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the target is a cell or a component and the component's Level does
    ''' not exceed the target's. A level 2 component on a level 1 target gives False; level 1 on
    ''' level 2, or equal levels, gives True.
    ''' </summary>
    Private Function CanDropFieldonNode(ByVal iComp As RDCellComponent, ByVal irdObject As IRD_Element) As Boolean
        If TypeOf irdObject Is RDCell Or TypeOf irdObject Is RDCellComponent Then

            If iComp.Level > irdObject.Level Then
                Return False
            End If
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Forwards the node the inner tree chose before showing its context menu, so the host can
    ''' update for that node first.
    ''' </summary>
    Private Sub InternalTreeView_NodeChangedBeforeContextmenu(ByVal iNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv) Handles InternalTreeView.NodeChangedBeforeContextmenu
        RaiseEvent NodeChangedBeforeContextmenu(iNode)
    End Sub

    ''' <summary>
    ''' Selects the node under the mouse on any button, so a right-click selects before the context
    ''' menu and ItemDrag starts from the clicked node. This also raises AfterSelect.
    ''' </summary>
    Private Sub InternalTreeView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles InternalTreeView.MouseDown
        Me.InternalTreeView.SelectedNode = Me.InternalTreeView.GetNodeAtPoint(e.X, e.Y)
    End Sub


    ''' <summary>
    ''' These three members delegate to the inner tree and return its text dumps or the element
    ''' found for a coordinate path unchanged.
    ''' </summary>
    Public Function TreeToString() As String
        Return Me.InternalTreeView.TreeToString
    End Function

    Public Function ContextMenuToString() As String
        Return Me.InternalTreeView.ContextMenuToString
    End Function

    Public Function GetElementForTreeCoordinates(ByVal lCoordinates() As String) As Object
        Return Me.InternalTreeView.GetElementForTreeCoordinates(lCoordinates)
    End Function
#End Region

End Class
