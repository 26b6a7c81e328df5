' Stands in for Syncfusion's Windows Forms tools: the tree (TreeViewAdv, TreeNodeAdv), built on
' System.Windows.Forms.TreeView with an invisible Root whose children are the top-level nodes, and
' the drop-position tracker used while dragging over a tree.
Imports System.ComponentModel

Namespace Syncfusion.Windows.Forms.Tools

    Public Enum TreeNodeAdvSortType
        Text = 0
    End Enum

    <Flags()> Public Enum TreeViewDropPositions
        None = 0
        OnNode = 1
        AboveNode = 2
        BelowNode = 4
    End Enum

    Public Class TreeViewAdvNodeEventArgs
        Inherits EventArgs
    End Class

    Public Class TreeNodeAdvStyleInfo
        Public Property EnsureDefaultOptionedChild() As Boolean
        Public Property ThemesEnabled() As Boolean
    End Class

    ''' <summary>A named node style; only kept, as the tree draws its nodes in one style.</summary>
    Public Class StyleNamePair
        Private mName As String
        Private mStyle As TreeNodeAdvStyleInfo
        Public Sub New(ByVal iName As String, ByVal iStyle As TreeNodeAdvStyleInfo)
            mName = iName
            mStyle = iStyle
        End Sub
    End Class

    Public Class StyleNamePairCollection
        Inherits List(Of StyleNamePair)
    End Class

    ''' <summary>
    ''' The children of a node (or of the tree's Root). Adding a node that has a parent moves it.
    ''' </summary>
    Public Class TreeNodeAdvCollection
        Implements IEnumerable
        Private mInner As TreeNodeCollection
        Private mOwner As TreeNodeAdv

        Friend Sub New(ByVal iInner As TreeNodeCollection, ByVal iOwner As TreeNodeAdv)
            mInner = iInner
            mOwner = iOwner
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return mInner.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As TreeNodeAdv
            Get
                Return CType(mInner(index), TreeNodeAdv)
            End Get
        End Property

        Public Function Add(ByVal iNode As TreeNodeAdv) As Integer
            If iNode.Parent IsNot Nothing OrElse iNode.TreeView IsNot Nothing Then Removing(iNode.TreeView, Sub() iNode.Remove())
            Dim lIndex As Integer = mInner.Add(iNode)
            iNode.ApplyState()
            If TypeOf iNode.TreeView Is TreeViewAdv Then CType(iNode.TreeView, TreeViewAdv).Added()
            Changed()
            Return lIndex
        End Function

        Public Sub AddRange(ByVal iNodes As TreeNodeAdv())
            For Each lNode As TreeNodeAdv In iNodes
                Add(lNode)
            Next
        End Sub

        Public Sub Clear()
            Removing(Tree, Sub() mInner.Clear())
            Changed()
        End Sub

        ''' <summary>The tree the owner's children are shown in (the owner is its Root or a node in it).</summary>
        Private ReadOnly Property Tree() As TreeView
            Get
                Return If(mOwner.TreeView, mOwner.RootOf)
            End Get
        End Property

        Private Shared Sub Removing(ByVal iTreeView As TreeView, ByVal iRemove As Action)
            If TypeOf iTreeView Is TreeViewAdv Then CType(iTreeView, TreeViewAdv).Removing(iRemove) Else iRemove()
        End Sub

        ''' <summary>Sorts by the owner's SortType (Text) and SortOrder.</summary>
        Public Sub Sort()
            If mOwner.SortOrder = SortOrder.None Then Exit Sub
            Dim lNodes As New List(Of TreeNodeAdv)
            For Each lNode As TreeNodeAdv In mInner
                lNodes.Add(lNode)
            Next
            lNodes.Sort(Function(a, b) String.Compare(a.Text, b.Text, StringComparison.CurrentCulture))
            If mOwner.SortOrder = SortOrder.Descending Then lNodes.Reverse()
            Removing(Tree, Sub() mInner.Clear())
            For Each lNode As TreeNodeAdv In lNodes
                mInner.Add(lNode)
                lNode.ApplyState()
            Next
            If TypeOf Tree Is TreeViewAdv Then CType(Tree, TreeViewAdv).Added()
            Changed()
        End Sub

        Private Sub Changed()
            mOwner.UpdateImage()
            mOwner.ApplyState()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim lCopy(mInner.Count - 1) As TreeNode
            mInner.CopyTo(lCopy, 0)
            Return lCopy.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' A tree node. Its image comes from the tree's LeftImageList (or StateImageList):
    ''' NoChildrenImgIndex without children, otherwise OpenImgIndex or ClosedImgIndex; -1 = none.
    ''' </summary>
    Public Class TreeNodeAdv
        Inherits TreeNode
        Private mNodes As TreeNodeAdvCollection
        Private mExpanded As Boolean
        Private mOpenImg As Integer = -1
        Private mClosedImg As Integer = -1
        Private mNoChildrenImg As Integer = -1

        Public Sub New()
            MyBase.New()
            mNodes = New TreeNodeAdvCollection(MyBase.Nodes, Me)
            UpdateImage()
        End Sub

        Public Sub New(ByVal iText As String)
            Me.New()
            Text = iText
        End Sub

        Friend Sub New(ByVal iText As String, ByVal iTree As TreeViewAdv, ByVal iTreeNodes As TreeNodeCollection)
            MyBase.New(iText)
            mNodes = New TreeNodeAdvCollection(iTreeNodes, Me)
            mExpanded = True
            RootOf = iTree
        End Sub

        ''' <summary>For the invisible Root: the tree whose top-level nodes are its children.</summary>
        Friend RootOf As TreeViewAdv

        Public Shadows ReadOnly Property Nodes() As TreeNodeAdvCollection
            Get
                Return mNodes
            End Get
        End Property

        Public Property SortOrder() As SortOrder = SortOrder.Ascending
        Public Property SortType() As TreeNodeAdvSortType
        ''' <summary>
        ''' Kept and cloned but never applied, so every node shows the plus/minus box of the
        ''' underlying TreeView, whereas Syncfusion hides the box for a node whose ShowPlusMinus is
        ''' False.
        ''' </summary>
        Public Property ShowPlusMinus() As Boolean = True
        Public Property Optioned() As Boolean
        Public Property ExpandedOnce() As Boolean

        Public Property Expanded() As Boolean
            Get
                Return mExpanded
            End Get
            Set(ByVal value As Boolean)
                mExpanded = value
                ApplyState()
            End Set
        End Property

        Public Property Font() As Font
            Get
                If NodeFont IsNot Nothing Then Return NodeFont
                If TreeView IsNot Nothing Then Return TreeView.Font
                Return Control.DefaultFont
            End Get
            Set(ByVal value As Font)
                NodeFont = value
            End Set
        End Property

        Public Property OpenImgIndex() As Integer
            Get
                Return mOpenImg
            End Get
            Set(ByVal value As Integer)
                mOpenImg = value
                UpdateImage()
            End Set
        End Property

        Public Property ClosedImgIndex() As Integer
            Get
                Return mClosedImg
            End Get
            Set(ByVal value As Integer)
                mClosedImg = value
                UpdateImage()
            End Set
        End Property

        Public Property NoChildrenImgIndex() As Integer
            Get
                Return mNoChildrenImg
            End Get
            Set(ByVal value As Integer)
                mNoChildrenImg = value
                UpdateImage()
            End Set
        End Property

        Public Shadows Sub ExpandAll()
            Expanded = True
            For Each lNode As TreeNodeAdv In mNodes
                lNode.ExpandAll()
            Next
        End Sub

        Public Sub CollapseAll()
            For Each lNode As TreeNodeAdv In mNodes
                lNode.CollapseAll()
            Next
            Expanded = False
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, since node sizes come from the underlying TreeView;
        ''' Syncfusion's node recalculates its own and its children's dimensions here.
        ''' </summary>
        Public Sub RecalculateAllDimensions()
        End Sub

        ''' <summary>A deep copy: text, tag, images, font, state and all child nodes.</summary>
        Public Overrides Function Clone() As Object
            Dim lCopy As New TreeNodeAdv(Text)
            lCopy.Tag = Tag
            lCopy.NodeFont = NodeFont
            lCopy.mExpanded = mExpanded
            lCopy.SortOrder = SortOrder
            lCopy.ShowPlusMinus = ShowPlusMinus
            lCopy.Optioned = Optioned
            lCopy.mOpenImg = mOpenImg
            lCopy.mClosedImg = mClosedImg
            lCopy.mNoChildrenImg = mNoChildrenImg
            For Each lNode As TreeNodeAdv In mNodes
                lCopy.Nodes.Add(CType(lNode.Clone(), TreeNodeAdv))
            Next
            lCopy.UpdateImage()
            Return lCopy
        End Function

        Friend Sub UpdateImage()
            Dim lIndex As Integer
            If MyBase.Nodes.Count = 0 Then
                lIndex = mNoChildrenImg
            ElseIf IsExpanded Then
                lIndex = mOpenImg
            Else
                lIndex = mClosedImg
            End If
            If ImageIndex <> lIndex Then ImageIndex = lIndex
            If SelectedImageIndex <> lIndex Then SelectedImageIndex = lIndex
        End Sub

        ''' <summary>Shows the Expanded state of this node and its subtree once they are in a tree.</summary>
        Friend Sub ApplyState()
            If TreeView Is Nothing Then Exit Sub
            If mExpanded AndAlso Not IsExpanded AndAlso MyBase.Nodes.Count > 0 Then
                Expand()
            ElseIf Not mExpanded AndAlso IsExpanded Then
                Collapse()
            End If
            For Each lNode As TreeNodeAdv In mNodes
                lNode.ApplyState()
            Next
            UpdateImage()
        End Sub

        Friend Sub SetExpandedFlag(ByVal iExpanded As Boolean)
            mExpanded = iExpanded
            UpdateImage()
        End Sub
    End Class

    ''' <summary>
    ''' A tree control. Nodes are the children of the invisible Root (Text "root"). SelectedNode
    ''' raises AfterSelect whether the user or the program selects. ToolTipControl.Text set after
    ''' EndInit is shown as the tree's tool tip.
    ''' </summary>
    Public Class TreeViewAdv
        Inherits TreeView
        Implements ISupportInitialize
        Private mRoot As TreeNodeAdv
        Private mLeftImages As ImageList
        Private mStateImages As ImageList
        Private mBackground As Syncfusion.Drawing.BrushInfo
        Private mHelpText As New ToolTipAdv
        Private mToolTipControl As New ToolTipAdv
        Private mTip As New ToolTip() With {.ShowAlways = True}
        Private mStylePairs As New StyleNamePairCollection

        Public Shadows Event AfterSelect As EventHandler

        Public Sub New()
            MyBase.New()
            mRoot = New TreeNodeAdv("root", Me, MyBase.Nodes)
        End Sub

        Public ReadOnly Property Root() As TreeNodeAdv
            Get
                Return mRoot
            End Get
        End Property

        Public Shadows ReadOnly Property Nodes() As TreeNodeAdvCollection
            Get
                Return mRoot.Nodes
            End Get
        End Property

        Public Shadows Property SelectedNode() As TreeNodeAdv
            Get
                Return TryCast(MyBase.SelectedNode, TreeNodeAdv)
            End Get
            Set(ByVal value As TreeNodeAdv)
                mLostSelection = Nothing
                MyBase.SelectedNode = value
            End Set
        End Property

        Public Function PointToNode(ByVal iPoint As Point) As TreeNodeAdv
            Return TryCast(GetNodeAt(iPoint), TreeNodeAdv)
        End Function

        Public Function GetNodeAtPoint(ByVal iPoint As Point) As TreeNodeAdv
            Return TryCast(GetNodeAt(iPoint), TreeNodeAdv)
        End Function

        Public Function GetNodeAtPoint(ByVal x As Integer, ByVal y As Integer) As TreeNodeAdv
            Return TryCast(GetNodeAt(x, y), TreeNodeAdv)
        End Function

        Public Property LeftImageList() As ImageList
            Get
                Return mLeftImages
            End Get
            Set(ByVal value As ImageList)
                mLeftImages = value
                ImageList = If(mLeftImages, mStateImages)
            End Set
        End Property

        Public Shadows Property StateImageList() As ImageList
            Get
                Return mStateImages
            End Get
            Set(ByVal value As ImageList)
                mStateImages = value
                ImageList = If(mLeftImages, mStateImages)
            End Set
        End Property

        Public Property BackgroundColor() As Syncfusion.Drawing.BrushInfo
            Get
                Return mBackground
            End Get
            Set(ByVal value As Syncfusion.Drawing.BrushInfo)
                mBackground = value
                If value IsNot Nothing AndAlso Not value.IsEmpty Then BackColor = value.BackColor
            End Set
        End Property

        Public ReadOnly Property HelpTextControl() As ToolTipAdv
            Get
                Return mHelpText
            End Get
        End Property

        Public ReadOnly Property ToolTipControl() As ToolTipAdv
            Get
                Return mToolTipControl
            End Get
        End Property

        Public ReadOnly Property BaseStylePairs() As StyleNamePairCollection
            Get
                Return mStylePairs
            End Get
        End Property

        ''' <summary>
        ''' These properties are only stored: this stub draws no border or lines of its own, so
        ''' BorderColor and LineStyle change nothing on screen, and VScrollPos neither scrolls the
        ''' tree nor follows its scrolling, unlike Syncfusion's tree.
        ''' </summary>
        Public Property BorderColor() As Color
        Public Property HorizontalThumbTrack() As Boolean
        Public Property VerticalThumbTrack() As Boolean
        Public Property KeepDottedSelection() As Boolean
        Public Property KeepDragCapturePoint() As Boolean
        Public Property LineStyle() As Drawing2D.DashStyle
        Public Property SmartSizeBox() As Boolean
        Public Property ThemesEnabled() As Boolean
        Public Property VScrollPos() As Integer

        Protected Overrides Sub OnAfterSelect(ByVal e As TreeViewEventArgs)
            MyBase.OnAfterSelect(e)
            If mRestoring Then Exit Sub
            mLostSelection = Nothing
            RaiseEvent AfterSelect(Me, e)
        End Sub

        ''' <summary>
        ''' Mono collapses and unselects the selected node when it or its parent is removed. The
        ''' program takes its nodes out and adds them back on each redraw: a node keeps its Expanded
        ''' state, and the selected one is selected again (with no AfterSelect) once it is back.
        ''' </summary>
        Friend Sub Removing(ByVal iRemove As Action)
            Dim lSelected As TreeNode = MyBase.SelectedNode
            mKeepExpandedState = True
            Try
                iRemove()
            Finally
                mKeepExpandedState = False
            End Try
            If lSelected IsNot Nothing AndAlso MyBase.SelectedNode Is Nothing Then mLostSelection = lSelected
        End Sub

        Friend Sub Added()
            If mLostSelection Is Nothing OrElse mLostSelection.TreeView IsNot Me Then Exit Sub
            mRestoring = True
            MyBase.SelectedNode = mLostSelection
            mRestoring = False
            mLostSelection = Nothing
        End Sub
        Private mKeepExpandedState As Boolean
        Private mLostSelection As TreeNode
        Private mRestoring As Boolean

        ''' <summary>Getting the focus selects no node (Mono's tree selects its top node when none is selected).</summary>
        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            mFocusing = True
            MyBase.OnGotFocus(e)
            mFocusing = False
        End Sub

        Protected Overrides Sub OnBeforeSelect(ByVal e As TreeViewCancelEventArgs)
            e.Cancel = mFocusing
            MyBase.OnBeforeSelect(e)
        End Sub
        Private mFocusing As Boolean

        Protected Overrides Sub OnAfterExpand(ByVal e As TreeViewEventArgs)
            MyBase.OnAfterExpand(e)
            If TypeOf e.Node Is TreeNodeAdv Then CType(e.Node, TreeNodeAdv).SetExpandedFlag(True)
        End Sub

        Protected Overrides Sub OnAfterCollapse(ByVal e As TreeViewEventArgs)
            MyBase.OnAfterCollapse(e)
            If TypeOf e.Node Is TreeNodeAdv AndAlso Not mKeepExpandedState Then CType(e.Node, TreeNodeAdv).SetExpandedFlag(False)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        ''' <summary>The tip shows the texts the program sets, not the designer's placeholder.</summary>
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            AddHandler mToolTipControl.TextChanged, Sub(s, e) mTip.SetToolTip(Me, mToolTipControl.Text)
        End Sub
    End Class

    Public Class QueryAllowedPositionsEventArgs
        Inherits EventArgs
        Friend Sub New(ByVal iNode As TreeNodeAdv)
            HighlightNode = iNode
        End Sub
        Public Property HighlightNode() As TreeNodeAdv
        Public Property AllowedPositions() As TreeViewDropPositions = TreeViewDropPositions.OnNode Or TreeViewDropPositions.AboveNode Or TreeViewDropPositions.BelowNode
        ''' <summary>
        ''' Never read in this stub, so no selection highlight is shown during a drag, whatever a
        ''' QueryAllowedPositionsForNode handler sets here.
        ''' </summary>
        Public Property ShowSelectionHighlight() As Boolean
    End Class

    ''' <summary>
    ''' Follows a drag over a tree: for the node under the pointer it asks which drop positions are
    ''' allowed and records in DropPosition where a drop would land (upper quarter above, lower
    ''' quarter below, else on the node, limited to the allowed positions).
    ''' </summary>
    Public Class TreeViewAdvDragHighlightTracker
        Private mTree As TreeViewAdv
        Private mPosition As TreeViewDropPositions = TreeViewDropPositions.None

        Public Event QueryAllowedPositionsForNode(ByVal sender As Object, ByVal e As QueryAllowedPositionsEventArgs)

        Public Sub New(ByVal iTree As TreeViewAdv)
            mTree = iTree
            AddHandler mTree.DragOver, AddressOf TreeDragOver
        End Sub

        Public ReadOnly Property DropPosition() As TreeViewDropPositions
            Get
                Return mPosition
            End Get
        End Property

        ''' <summary>
        ''' The stub only records DropPosition and paints no drop marker, whereas Syncfusion's
        ''' tracker draws the highlight on or between nodes while the drag goes on.
        ''' </summary>
        Private Sub TreeDragOver(ByVal sender As Object, ByVal e As DragEventArgs)
            Dim lPoint As Point = mTree.PointToClient(New Point(e.X, e.Y))
            Dim lNode As TreeNodeAdv = mTree.GetNodeAtPoint(lPoint)
            mPosition = TreeViewDropPositions.None
            If lNode Is Nothing Then Exit Sub
            Dim lArgs As New QueryAllowedPositionsEventArgs(lNode)
            RaiseEvent QueryAllowedPositionsForNode(Me, lArgs)
            Dim lAllowed As TreeViewDropPositions = lArgs.AllowedPositions
            Dim lBounds As Rectangle = lNode.Bounds
            Dim lWanted As TreeViewDropPositions = TreeViewDropPositions.OnNode
            If lPoint.Y < lBounds.Top + lBounds.Height \ 4 Then
                lWanted = TreeViewDropPositions.AboveNode
            ElseIf lPoint.Y >= lBounds.Bottom - lBounds.Height \ 4 Then
                lWanted = TreeViewDropPositions.BelowNode
            End If
            For Each lCandidate As TreeViewDropPositions In New TreeViewDropPositions() {lWanted, TreeViewDropPositions.OnNode, TreeViewDropPositions.AboveNode, TreeViewDropPositions.BelowNode}
                If (lAllowed And lCandidate) <> 0 Then mPosition = lCandidate : Exit For
            Next
        End Sub
    End Class

End Namespace
