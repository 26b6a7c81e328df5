' Stands in for Syncfusion's Windows Forms tools controls: the tab control with hideable tab
' headers, the numeric up-down, the combo box that offers the items of a given list box, and the (unused)
' wizard controls.
Imports System.ComponentModel

Namespace Syncfusion.Windows.Forms.Tools

    Public Enum ComboFlatStyle
        Standard = 0
        Flat = 1
        Office2003 = 2
    End Enum

    Public Class SelectedIndexChangingEventArgs
        Inherits CancelEventArgs
        Private mNewIndex As Integer
        Public Sub New(ByVal iNewIndex As Integer)
            mNewIndex = iNewIndex
        End Sub
        Public ReadOnly Property NewSelectedIndex() As Integer
            Get
                Return mNewIndex
            End Get
        End Property
    End Class

    ''' <summary>A page of a TabControlAdv; TabVisible = False hides its tab header.</summary>
    Public Class TabPageAdv
        Inherits Panel
        Private mTabVisible As Boolean = True

        Public Property ThemesEnabled() As Boolean

        Public Property TabVisible() As Boolean
            Get
                Return mTabVisible
            End Get
            Set(ByVal value As Boolean)
                mTabVisible = value
                If Parent IsNot Nothing Then Parent.Invalidate()
            End Set
        End Property

        <Browsable(True)> Public Overrides Property Text() As String
            Get
                Return MyBase.Text
            End Get
            Set(ByVal value As String)
                MyBase.Text = value
                If Parent IsNot Nothing Then Parent.Invalidate()
            End Set
        End Property
    End Class

    Public Class TabPageAdvCollection
        Inherits List(Of TabPageAdv)
    End Class

    ''' <summary>
    ''' A tab control whose pages are the TabPageAdv controls added to it. Selecting a page (by
    ''' click or SelectedIndex) raises SelectedIndexChanging before and SelectedIndexChanged after.
    ''' </summary>
    Public Class TabControlAdv
        Inherits Control
        Implements ISupportInitialize
        Private Const HeaderHeight As Integer = 24
        Private mPages As New TabPageAdvCollection
        Private mSelected As Integer = -1

        Public Event SelectedIndexChanging(ByVal sender As Object, ByVal e As SelectedIndexChangingEventArgs)
        Public Event SelectedIndexChanged As EventHandler

        Public Sub New()
            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
        End Sub

        Public Property BorderStyle() As BorderStyle
        Public Property FocusOnTabClick() As Boolean
        Public Property ThemesEnabled() As Boolean

        Public ReadOnly Property TabPages() As TabPageAdvCollection
            Get
                Return mPages
            End Get
        End Property

        Public ReadOnly Property TabCount() As Integer
            Get
                Return mPages.Count
            End Get
        End Property

        Public Property SelectedIndex() As Integer
            Get
                Return mSelected
            End Get
            Set(ByVal value As Integer)
                If value = mSelected OrElse value < -1 OrElse value >= mPages.Count Then Exit Property
                Dim lArgs As New SelectedIndexChangingEventArgs(value)
                RaiseEvent SelectedIndexChanging(Me, lArgs)
                If lArgs.Cancel Then Exit Property
                mSelected = value
                ShowSelected()
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Private Sub ShowSelected()
            For i As Integer = 0 To mPages.Count - 1
                mPages(i).Visible = (i = mSelected)
            Next
            Invalidate()
        End Sub

        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            If TypeOf e.Control Is TabPageAdv Then
                mPages.Add(CType(e.Control, TabPageAdv))
                If mSelected < 0 Then mSelected = 0
                ShowSelected()
                PerformLayout()
            End If
        End Sub

        Protected Overrides Sub OnControlRemoved(ByVal e As ControlEventArgs)
            MyBase.OnControlRemoved(e)
            If TypeOf e.Control Is TabPageAdv Then
                mPages.Remove(CType(e.Control, TabPageAdv))
                If mSelected >= mPages.Count Then mSelected = mPages.Count - 1
                ShowSelected()
            End If
        End Sub

        Protected Overrides Sub OnLayout(ByVal e As LayoutEventArgs)
            MyBase.OnLayout(e)
            Dim lBounds As New Rectangle(2, HeaderHeight + 1, Math.Max(0, Width - 4), Math.Max(0, Height - HeaderHeight - 3))
            For Each lPage As TabPageAdv In mPages
                lPage.Bounds = lBounds
            Next
        End Sub

        ''' <summary>Header rectangles of the pages; Empty for hidden tabs.</summary>
        Private Function TabRects() As Rectangle()
            Dim lRects(mPages.Count - 1) As Rectangle
            Dim x As Integer = 2
            For i As Integer = 0 To mPages.Count - 1
                If mPages(i).TabVisible Then
                    Dim w As Integer = TextRenderer.MeasureText(mPages(i).Text, Font).Width + 16
                    lRects(i) = New Rectangle(x, 2, w, HeaderHeight - 2)
                    x += w
                End If
            Next
            Return lRects
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim lRects() As Rectangle = TabRects()
            e.Graphics.DrawRectangle(SystemPens.ControlDark, 0, HeaderHeight, Width - 1, Height - HeaderHeight - 1)
            For i As Integer = 0 To lRects.Length - 1
                If lRects(i).IsEmpty Then Continue For
                Dim r As Rectangle = lRects(i)
                If i = mSelected Then
                    r.Inflate(0, 2)
                    e.Graphics.FillRectangle(SystemBrushes.Window, r)
                End If
                e.Graphics.DrawRectangle(SystemPens.ControlDark, r)
                TextRenderer.DrawText(e.Graphics, mPages(i).Text, Font, r, ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            Next
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Dim lRects() As Rectangle = TabRects()
            For i As Integer = 0 To lRects.Length - 1
                If lRects(i).Contains(e.Location) Then
                    SelectedIndex = i
                    If FocusOnTabClick Then Focus()
                    Exit For
                End If
            Next
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class NumericUpDownExt
        Inherits NumericUpDown
        ''' <summary>
        ''' BorderColor and ThemesEnabled are only stored here and nothing draws with them. The
        ''' library paints the box's border in BorderColor.
        ''' </summary>
        Public Property BorderColor() As Color
        Public Property ThemesEnabled() As Boolean

        ''' <summary>
        ''' Mono docks the value's text box first, over the whole box and under the spin buttons, so a
        ''' right-aligned value is hidden; the text box is moved to the front to be docked last.
        ''' </summary>
        Public Sub New()
            For Each lChild As Control In Controls.Cast(Of Control).ToArray()
                If TypeOf lChild Is TextBox Then Controls.SetChildIndex(lChild, 0)
            Next
        End Sub

        ''' <summary>
        ''' Mono leaves ChangingText set when the new text equals the old (no TextChanged), and so
        ''' takes the user's next edit for its own and never reads it back into Value.
        ''' </summary>
        Protected Overrides Sub UpdateEditText()
            MyBase.UpdateEditText()
            ChangingText = False
        End Sub
    End Class

    ''' <summary>
    ''' <summary>
    ''' A combo box whose drop-down offers the items of the list box given as ListControl. It shows
    ''' the list's selected item; picking an item selects it in the list box and raises
    ''' SelectionChangeCommitted.
    ''' </summary>
    Public Class ComboBoxBase
        Inherits Control
        Implements ISupportInitialize
        Private mList As ListBox
        Private mDropDown As New ToolStripDropDown

        Public Event SelectionChangeCommitted As EventHandler

        Public Sub New()
            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
            BackColor = SystemColors.Window
            Size = New Size(120, 21)
        End Sub

        ''' <summary>
        ''' These settings are only stored and never read here. DropDownStyle, for example, does not
        ''' stop typing or allow it, because this control has no text box. In the library,
        ''' DropDownStyle decides whether text can be typed into the box.
        ''' </summary>
        Public Property DropDownStyle() As ComboBoxStyle = ComboBoxStyle.DropDown
        Public Property FlatStyle() As ComboFlatStyle
        Public Property IgnoreThemeBackground() As Boolean
        Public Property MatchFirstCharacterOnly() As Boolean
        Public Property SuppressDropDownEvent() As Boolean

        Public Property ListControl() As ListBox
            Get
                Return mList
            End Get
            Set(ByVal value As ListBox)
                If mList IsNot Nothing Then RemoveHandler mList.SelectedIndexChanged, AddressOf ListSelectionChanged
                mList = value
                If mList IsNot Nothing Then AddHandler mList.SelectedIndexChanged, AddressOf ListSelectionChanged
                ShowSelection()
            End Set
        End Property

        Private Sub ShowSelection()
            If mList IsNot Nothing AndAlso mList.SelectedIndex >= 0 Then Text = mList.GetItemText(mList.SelectedItem)
            Invalidate()
        End Sub

        Private Sub ListSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            ShowSelection()
        End Sub

        Private Sub Pick(ByVal iIndex As Integer)
            mList.SelectedIndex = iIndex
            ShowSelection()
            RaiseEvent SelectionChangeCommitted(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button <> MouseButtons.Left OrElse mList Is Nothing Then Exit Sub
            mDropDown.Items.Clear()
            For i As Integer = 0 To mList.Items.Count - 1
                Dim lIndex As Integer = i
                Dim lItem As New ToolStripMenuItem(mList.GetItemText(mList.Items(i))) With {.Checked = (i = mList.SelectedIndex)}
                AddHandler lItem.Click, Sub(s, a) Pick(lIndex)
                mDropDown.Items.Add(lItem)
            Next
            mDropDown.MinimumSize = New Size(Width, 0)
            If mDropDown.Items.Count > 0 Then mDropDown.Show(Me, New Point(0, Height))
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim lButton As New Rectangle(Width - 18, 1, 17, Height - 2)
            ControlPaint.DrawBorder(e.Graphics, ClientRectangle, SystemColors.ControlDark, ButtonBorderStyle.Solid)
            TextRenderer.DrawText(e.Graphics, Text, Font, New Rectangle(2, 0, Width - 20, Height), If(Enabled, ForeColor, SystemColors.GrayText), TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            ControlPaint.DrawComboButton(e.Graphics, lButton, If(Enabled, ButtonState.Flat, ButtonState.Inactive))
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>A ComboBoxBase with its own list box, filled through Items.</summary>
    Public Class ComboBoxAdv
        Inherits ComboBoxBase
        Public Sub New()
            ListControl = New ListBox()
        End Sub
        Public ReadOnly Property Items() As ListBox.ObjectCollection
            Get
                Return ListControl.Items
            End Get
        End Property
    End Class

    Public Class WizardContainer
        Inherits Control
    End Class

    Public Class WizardPage
        Inherits Control
    End Class

End Namespace
