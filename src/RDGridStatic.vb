' Hosts an inner grid (RDGrid1) that shows the static section of one RDBlock, passing size
' queries, element updates and selection calls straight through to it. UpdateView keeps the block,
' names the grid after the block's position and then either empties the grid or has it render the
' block. It finally sizes this control to the grid's height. Selections made in the grid are
' raised again as this control's ElementSelected event.
Partial Public Class RDGridStatic

    Public Event ElementSelected(ByVal iElement As RDSelection)
    Public Event HeaderFooterCreated(ByVal iRowPatt As RDRowpattern, ByVal iType As RDCommon.eHeaderFooterType)

    Private pBlock As RDBlock

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property GridWidth() As Integer
        Get
            Return RDGrid1.GridWidth
        End Get
    End Property

    Public ReadOnly Property GridHeight() As Integer
        Get
            Return RDGrid1.GridHeight
        End Get
    End Property

    Public ReadOnly Property Block() As RDBlock
        Get
            Return pBlock
        End Get
    End Property


    Public Sub AdjustSpacerLeft(ByVal iWidth As Integer)
        Me.SuspendLayout()
        ' Resetting to zero first means the final assignment is always a real change, even when
        ' iWidth equals the current width; Suspend/ResumeLayout fold both changes into one layout
        ' pass.
        PnlSpacerLeft.Width = 0
        PnlSpacerLeft.Width = iWidth
        Me.ResumeLayout()
    End Sub


    Public Function UpdateGridElement(ByVal iElement As IRD_Element) As Boolean
        Return RDGrid1.UpdateGridElement(iElement, 0)
    End Function

#Region " methods for callbacks from task pane "

    Public Function SelectElement(ByVal iElement As IRD_Element) As Boolean
        Return RDGrid1.SelectElement(iElement)
    End Function

    Public Sub ClearSelection()
        RDGrid1.ClearSelection()
    End Sub


#End Region

#Region " UpdateView"

    ''' <summary>
    ''' Reuses the block kept by the last UpdateView(iBlock, ...) call, so that overload must have
    ''' run first; until then Block is Nothing.
    ''' </summary>
    Public Sub UpdateView(ByVal iInital As Boolean)
        UpdateView(Block, iInital)
    End Sub

    ''' <summary>
    ''' this method must initialize and render the complete user control
    ''' it is called from form loading
    '''   blocks are created and their content components are rendered
    ''' The method is called when a view switch happens
    '''   dependent components are recreated
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub UpdateView(ByVal iBlock As RDBlock, ByVal iInital As Boolean)

        ' Clears the spacer and moves the grid back to the origin, so an earlier AdjustSpacerLeft
        ' or scroll offset does not carry over into the new rendering.
        PnlSpacerLeft.Width = 0
        RDGrid1.Top = 0
        RDGrid1.Left = 0

        pBlock = iBlock

        ' The name comes from the block's position, e.g. a block at position 3 gives "Static_3".
        RDGrid1.Name = "Static_" & pBlock.PositionInCollection

        ' Without a first row pattern the grid is emptied to zero rows and columns, with no column
        ' headers or context menu, instead of being rendered.
        If CType(pBlock.StaticBlockSection.RowPatterns(1), RDRowpattern) Is Nothing Then
            With RDGrid1.GridControl1
                .ColCount = 0
                .RowCount = 0
                .Properties.ColHeaders = False
                .ContextMenu = Nothing
            End With
        Else
            RDGrid1.UpdateView(iBlock, iInital)
        End If
        ' One pixel is added to the grid height, e.g. a grid 120 high makes this control 121 high.
        Me.Height = CInt(RDGrid1.GridHeight + 1)
    End Sub

#End Region


    Private Sub RDGrid1_ElementSelected(ByRef iElement As RDSelection) Handles RDGrid1.ElementSelected
        RaiseEvent ElementSelected(iElement)
    End Sub

End Class
