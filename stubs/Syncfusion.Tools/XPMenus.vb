' Stands in for Syncfusion's Windows Forms menus (Syncfusion.Windows.Forms.Tools.XPMenus): the bar
' manager with its bars, bar items and context menus. Bars become a MenuStrip and ToolStrips on the
' manager's form; each BarItem backs any number of ToolStripItems (one per place it is shown) and
' pushes every change of its state to all of them.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Namespace Syncfusion.Windows.Forms.Tools.XPMenus

    <Flags()> Public Enum BarStyle
        None = 0
        Visible = 1
        IsMainMenu = 2
        ''' <summary>
        ''' DrawDragBorder and RotateWhenVertical are never read in this stub, which draws no drag
        ''' border and docks every bar at the top; in Syncfusion's bar manager these flags give a
        ''' bar its drag border and turn it when it is docked vertically.
        ''' </summary>
        DrawDragBorder = 4
        RotateWhenVertical = 8
    End Enum

    Public Class BarItemClickedEventArgs
        Inherits EventArgs
        Private mItem As BarItem
        Public Sub New(ByVal iItem As BarItem)
            mItem = iItem
        End Sub
        Public ReadOnly Property ClickedBarItem() As BarItem
            Get
                Return mItem
            End Get
        End Property
    End Class

    ''' <summary>Items of a bar or menu; tells its owner about every change.</summary>
    Public Class BarItems
        Inherits Collection(Of BarItem)
        Private mChanged As Action
        Friend Sub New(ByVal iChanged As Action)
            mChanged = iChanged
        End Sub
        Public Sub AddRange(ByVal iItems As BarItem())
            For Each lItem As BarItem In iItems
                Items.Add(lItem)
            Next
            mChanged()
        End Sub
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As BarItem)
            MyBase.InsertItem(index, item)
            mChanged()
        End Sub
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)
            mChanged()
        End Sub
        Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As BarItem)
            MyBase.SetItem(index, item)
            mChanged()
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            mChanged()
        End Sub
    End Class

    ''' <summary>Indices of the items that get a separator before them.</summary>
    Public Class IntList
        Inherits List(Of Integer)
    End Class

    Public Class BarCollection
        Inherits Collection(Of Bar)
    End Class

    ''' <summary>Builds and releases the ToolStripItems that show bar items.</summary>
    Friend Module BarViews
        Friend Sub Fill(ByVal iTarget As ToolStripItemCollection, ByVal iItems As BarItems, ByVal iSeparators As IntList, ByVal iInMenu As Boolean)
            Release(iTarget)
            Dim lViews As New List(Of ToolStripItem)
            For i As Integer = 0 To iItems.Count - 1
                If i > 0 AndAlso iSeparators.Contains(i) Then lViews.Add(New ToolStripSeparator())
                lViews.Add(iItems(i).CreateView(iInMenu))
            Next
            iTarget.AddRange(lViews.ToArray())
        End Sub

        Friend Sub Release(ByVal iTarget As ToolStripItemCollection)
            For Each lView As ToolStripItem In iTarget
                Dim lItem As BarItem = TryCast(lView.Tag, BarItem)
                If lItem IsNot Nothing Then lItem.Views.Remove(lView)
                If TypeOf lView Is ToolStripDropDownItem Then Release(CType(lView, ToolStripDropDownItem).DropDownItems)
            Next
            iTarget.Clear()
        End Sub
    End Module

    ''' <summary>A command of a menu, toolbar or context menu. Text "-" makes it a separator.</summary>
    Public Class BarItem
        Inherits Component
        Private mText As String = ""
        Private mEnabled As Boolean = True
        Private mVisible As Boolean = True
        Private mChecked As Boolean
        Private mImageIndex As Integer = -1
        Private mImageList As ImageList
        Private mShortcut As Shortcut = Shortcut.None
        Private mShortcutText As String = ""
        Private mTooltip As String = ""
        Friend Manager As MainFrameBarManager
        Friend Views As New List(Of ToolStripItem)

        Public Event Click As EventHandler

        Public Sub New()
        End Sub

        Public Sub New(ByVal iText As String)
            mText = If(iText, "")
        End Sub

        Public Property ID() As String = ""
        Public Property CategoryIndex() As Integer
        Public Property CustomTextFont() As Font
        Public Property UpdateUIOnAppIdle() As Boolean

        Public Property Text() As String
            Get
                Return mText
            End Get
            Set(ByVal value As String)
                mText = If(value, "")
                RefreshViews()
            End Set
        End Property

        Public Property Enabled() As Boolean
            Get
                Return mEnabled
            End Get
            Set(ByVal value As Boolean)
                mEnabled = value
                RefreshViews()
            End Set
        End Property

        Public Property Visible() As Boolean
            Get
                Return mVisible
            End Get
            Set(ByVal value As Boolean)
                mVisible = value
                RefreshViews()
            End Set
        End Property

        Public Property Checked() As Boolean
            Get
                Return mChecked
            End Get
            Set(ByVal value As Boolean)
                mChecked = value
                RefreshViews()
            End Set
        End Property

        Public Property ImageIndex() As Integer
            Get
                Return mImageIndex
            End Get
            Set(ByVal value As Integer)
                mImageIndex = value
                RefreshViews()
            End Set
        End Property

        Public Property ImageList() As ImageList
            Get
                Return mImageList
            End Get
            Set(ByVal value As ImageList)
                mImageList = value
                RefreshViews()
            End Set
        End Property

        Public Property Shortcut() As Shortcut
            Get
                Return mShortcut
            End Get
            Set(ByVal value As Shortcut)
                mShortcut = value
                RefreshViews()
            End Set
        End Property

        Public Property ShortcutText() As String
            Get
                Return mShortcutText
            End Get
            Set(ByVal value As String)
                mShortcutText = If(value, "")
                RefreshViews()
            End Set
        End Property

        Public Property Tooltip() As String
            Get
                Return mTooltip
            End Get
            Set(ByVal value As String)
                mTooltip = If(value, "")
                RefreshViews()
            End Set
        End Property

        ''' <summary>
        ''' Clicks the item as the user does (menu, toolbar or shortcut): nothing while disabled,
        ''' otherwise its Click (sender = this item) and then its manager's ItemClicked.
        ''' </summary>
        Public Sub PerformClick()
            If Not mEnabled Then Exit Sub
            RaiseEvent Click(Me, EventArgs.Empty)
            If Manager IsNot Nothing Then Manager.OnItemClicked(Me)
        End Sub

        Friend Overridable Function CreateView(ByVal iInMenu As Boolean) As ToolStripItem
            If mText = "-" Then Return Track(New ToolStripSeparator())
            Dim lView As ToolStripItem
            If iInMenu Then lView = New ToolStripMenuItem() Else lView = New ToolStripButton()
            AddHandler lView.Click, AddressOf ViewClick
            Return Track(lView)
        End Function

        Private Sub ViewClick(ByVal sender As Object, ByVal e As EventArgs)
            PerformClick()
        End Sub

        Protected Function Track(ByVal iView As ToolStripItem) As ToolStripItem
            iView.Tag = Me
            Views.Add(iView)
            UpdateView(iView)
            Return iView
        End Function

        Friend Sub RefreshViews()
            For Each lView As ToolStripItem In Views.ToArray()
                UpdateView(lView)
            Next
        End Sub

        Friend Function GetImage() As Image
            Dim lList As ImageList = mImageList
            If lList Is Nothing AndAlso Manager IsNot Nothing Then lList = Manager.ImageList
            If lList Is Nothing OrElse mImageIndex < 0 OrElse mImageIndex >= lList.Images.Count Then Return Nothing
            Return lList.Images(mImageIndex)
        End Function

        Protected Overridable Sub UpdateView(ByVal iView As ToolStripItem)
            iView.Available = mVisible
            If TypeOf iView Is ToolStripSeparator Then Exit Sub
            iView.Enabled = mEnabled
            iView.Text = mText
            iView.Image = GetImage()
            If TypeOf iView Is ToolStripMenuItem Then
                Dim lMenuItem As ToolStripMenuItem = CType(iView, ToolStripMenuItem)
                lMenuItem.Checked = mChecked
                If mShortcutText <> "" Then
                    lMenuItem.ShortcutKeyDisplayString = mShortcutText
                ElseIf mShortcut <> Shortcut.None Then
                    lMenuItem.ShortcutKeyDisplayString = New KeysConverter().ConvertToString(CType(mShortcut, Keys))
                Else
                    lMenuItem.ShortcutKeyDisplayString = Nothing
                End If
                Exit Sub
            End If
            iView.ToolTipText = If(mTooltip <> "", mTooltip, mText)
            If TypeOf iView Is ToolStripButton Then CType(iView, ToolStripButton).Checked = mChecked
            ' Without art (no image or a blank placeholder) a toolbar button shows its text.
            iView.DisplayStyle = If(IsBlank(iView.Image), ToolStripItemDisplayStyle.Text, ToolStripItemDisplayStyle.Image)
        End Sub

        Private Shared Function IsBlank(ByVal iImage As Image) As Boolean
            Dim lBitmap As Bitmap = TryCast(iImage, Bitmap)
            If lBitmap Is Nothing Then Return iImage Is Nothing
            For x As Integer = 0 To lBitmap.Width - 1
                For y As Integer = 0 To lBitmap.Height - 1
                    If lBitmap.GetPixel(x, y).A <> 0 Then Return False
                Next
            Next
            Return True
        End Function
    End Class

    ''' <summary>A pull-down menu or submenu; raises Popup just before it opens.</summary>
    Public Class ParentBarItem
        Inherits BarItem
        Private mItems As BarItems
        Private mSeparators As New IntList

        Public Event Popup As EventHandler

        Public Sub New()
            MyBase.New()
            mItems = New BarItems(AddressOf ItemsChanged)
        End Sub

        Public Sub New(ByVal iText As String)
            MyBase.New(iText)
            mItems = New BarItems(AddressOf ItemsChanged)
        End Sub

        Public ReadOnly Property Items() As BarItems
            Get
                Return mItems
            End Get
        End Property

        Public ReadOnly Property SeparatorIndices() As IntList
            Get
                Return mSeparators
            End Get
        End Property

        Public Property Style() As VisualStyle

        Friend Sub OnPopup()
            RaiseEvent Popup(Me, EventArgs.Empty)
        End Sub

        Friend Overrides Function CreateView(ByVal iInMenu As Boolean) As ToolStripItem
            Dim lView As ToolStripDropDownItem
            If iInMenu Then lView = New ToolStripMenuItem() Else lView = New ToolStripDropDownButton()
            AddHandler lView.DropDownOpening, AddressOf ViewOpening
            Track(lView)
            Fill(lView.DropDownItems, mItems, mSeparators, True)
            Return lView
        End Function

        Private Sub ViewOpening(ByVal sender As Object, ByVal e As EventArgs)
            OnPopup()
        End Sub

        Private Sub ItemsChanged()
            For Each lView As ToolStripItem In Views.ToArray()
                If TypeOf lView Is ToolStripDropDownItem Then Fill(CType(lView, ToolStripDropDownItem).DropDownItems, mItems, mSeparators, True)
            Next
        End Sub
    End Class

    ''' <summary>A combo box in a bar; picking or entering a value is a click of the item.</summary>
    Public Class ComboBoxBarItem
        Inherits BarItem
        Private mValue As String = ""
        Private mEditable As Boolean = True
        Private mListBox As ListBox
        Private mChoices As New StringCollection

        Public ReadOnly Property ChoiceList() As StringCollection
            Get
                Return mChoices
            End Get
        End Property

        Public Property MinWidth() As Integer = 100
        Public Property MinDropDownWidth() As Integer

        Public Property Editable() As Boolean
            Get
                Return mEditable
            End Get
            Set(ByVal value As Boolean)
                mEditable = value
                RefreshViews()
            End Set
        End Property

        ''' <summary>A list box whose items are offered before those of ChoiceList.</summary>
        Public Property ListBox() As ListBox
            Get
                Return mListBox
            End Get
            Set(ByVal value As ListBox)
                mListBox = value
                RefreshViews()
            End Set
        End Property

        Public Property TextBoxValue() As String
            Get
                Return mValue
            End Get
            Set(ByVal value As String)
                mValue = If(value, "")
                RefreshViews()
            End Set
        End Property

        Private Function Choices() As List(Of String)
            Dim lResult As New List(Of String)
            If mListBox IsNot Nothing Then
                For Each lItem As Object In mListBox.Items
                    lResult.Add(mListBox.GetItemText(lItem))
                Next
            End If
            For Each lChoice As String In mChoices
                If Not lResult.Contains(lChoice) Then lResult.Add(lChoice)
            Next
            Return lResult
        End Function

        Private Sub FillChoices(ByVal iBox As ToolStripComboBox)
            Dim lChoices As List(Of String) = Choices()
            If iBox.Items.Count = lChoices.Count Then
                Dim lSame As Boolean = True
                For i As Integer = 0 To lChoices.Count - 1
                    If CStr(iBox.Items(i)) <> lChoices(i) Then lSame = False : Exit For
                Next
                If lSame Then Exit Sub
            End If
            iBox.Items.Clear()
            iBox.Items.AddRange(lChoices.ToArray())
        End Sub

        Friend Overrides Function CreateView(ByVal iInMenu As Boolean) As ToolStripItem
            Dim lBox As New ToolStripComboBox()
            AddHandler lBox.DropDown, Sub(s, e) FillChoices(lBox)
            AddHandler lBox.ComboBox.SelectionChangeCommitted,
                Sub(s, e)
                    If lBox.SelectedIndex >= 0 Then Commit(lBox, CStr(lBox.Items(lBox.SelectedIndex)))
                End Sub
            AddHandler lBox.KeyDown,
                Sub(s, e)
                    If e.KeyCode = Keys.Enter Then e.Handled = True : Commit(lBox, lBox.Text)
                End Sub
            Return Track(lBox)
        End Function

        ''' <summary>Takes the value, closes the menus the box sits in and clicks the item.</summary>
        Private Sub Commit(ByVal iBox As ToolStripComboBox, ByVal iValue As String)
            TextBoxValue = iValue
            Dim lMenu As ToolStripDropDown = TryCast(iBox.Owner, ToolStripDropDown)
            While lMenu IsNot Nothing
                lMenu.Close()
                lMenu = If(lMenu.OwnerItem Is Nothing, Nothing, TryCast(lMenu.OwnerItem.Owner, ToolStripDropDown))
            End While
            PerformClick()
        End Sub

        Protected Overrides Sub UpdateView(ByVal iView As ToolStripItem)
            Dim lBox As ToolStripComboBox = TryCast(iView, ToolStripComboBox)
            If lBox Is Nothing Then MyBase.UpdateView(iView) : Exit Sub
            lBox.Available = Visible
            lBox.Enabled = Enabled
            lBox.ToolTipText = If(Tooltip <> "", Tooltip, Text)
            lBox.AutoSize = False
            lBox.Width = MinWidth
            lBox.DropDownWidth = Math.Max(MinWidth, MinDropDownWidth)
            lBox.DropDownStyle = If(mEditable, ComboBoxStyle.DropDown, ComboBoxStyle.DropDownList)
            FillChoices(lBox)
            If mEditable Then
                If lBox.Text <> mValue Then lBox.Text = mValue
            Else
                lBox.SelectedIndex = lBox.Items.IndexOf(mValue)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A toolbar split button: the button part is a click of the item; the arrow raises Selected
    ''' and then shows PopupControlContainer below the button.
    ''' </summary>
    Public Class DropDownBarItem
        Inherits BarItem
        Public Property PopupControlContainer() As PopupControlContainer
        Public Event Selected As EventHandler

        Friend Overrides Function CreateView(ByVal iInMenu As Boolean) As ToolStripItem
            If iInMenu Then Return MyBase.CreateView(True)
            Dim lButton As New ToolStripSplitButton()
            AddHandler lButton.ButtonClick, Sub(s, e) PerformClick()
            AddHandler lButton.MouseDown,
                Sub(s, e)
                    If e.Button = MouseButtons.Left AndAlso e.X >= lButton.ButtonBounds.Right AndAlso Enabled Then ShowDropDown(lButton)
                End Sub
            Return Track(lButton)
        End Function

        Private Sub ShowDropDown(ByVal iButton As ToolStripItem)
            RaiseEvent Selected(Me, EventArgs.Empty)
            If PopupControlContainer Is Nothing OrElse iButton.Owner Is Nothing Then Exit Sub
            PopupControlContainer.ShowPopup(iButton.Owner.PointToScreen(New Point(iButton.Bounds.Left, iButton.Bounds.Bottom)))
        End Sub
    End Class

    Public Class ListBarItem
        Inherits BarItem
    End Class

    ''' <summary>A context menu: its ParentBarItem holds the items.</summary>
    Public Class PopupMenu
        Inherits Component
        Public Property ParentBarItem() As ParentBarItem
    End Class

    ''' <summary>A menu bar or toolbar of a MainFrameBarManager.</summary>
    Public Class Bar
        Private mItems As BarItems
        Private mSeparators As New IntList
        Friend Strip As ToolStrip

        Public Sub New(ByVal iManager As MainFrameBarManager, ByVal iName As String)
            mItems = New BarItems(AddressOf Rebuild)
            Manager = iManager
            BarName = iName
            Caption = iName
        End Sub

        Public Property Manager() As MainFrameBarManager
        Public Property BarName() As String
        Public Property Caption() As String
        Public Property AllowCustomizing() As Boolean
        Public Property BarStyle() As BarStyle = BarStyle.Visible

        Public ReadOnly Property Items() As BarItems
            Get
                Return mItems
            End Get
        End Property

        Public ReadOnly Property SeparatorIndices() As IntList
            Get
                Return mSeparators
            End Get
        End Property

        Friend ReadOnly Property IsMainMenu() As Boolean
            Get
                Return (BarStyle And BarStyle.IsMainMenu) <> 0
            End Get
        End Property

        Friend Function CreateStrip() As ToolStrip
            If IsMainMenu Then Strip = New MenuStrip() Else Strip = New ToolStrip() With {.GripStyle = ToolStripGripStyle.Hidden}
            Strip.Dock = DockStyle.Top
            Strip.Text = Caption
            Strip.Visible = (BarStyle And BarStyle.Visible) <> 0
            Rebuild()
            Return Strip
        End Function

        Private Sub Rebuild()
            If Strip IsNot Nothing Then Fill(Strip.Items, mItems, mSeparators, IsMainMenu)
        End Sub
    End Class

    ''' <summary>
    ''' Owns the bars of a form. At EndInit the bars are put on the form (menu bar on top, then the
    ''' toolbars in their order). Every click of one of its items, by menu, toolbar or shortcut key
    ''' (pressed anywhere on the form), raises ItemClicked.
    ''' </summary>
    Public Class MainFrameBarManager
        Inherits Component
        Implements ISupportInitialize
        Private mForm As Form
        Private mImageList As ImageList
        Private mItems As BarItems
        Private mBars As New BarCollection
        Private mCategories As New StringCollection
        Private mBuilt As Boolean

        Public Event ItemClicked(ByVal sender As Object, ByVal e As BarItemClickedEventArgs)

        Public Sub New(ByVal iContainer As IContainer, ByVal iForm As Form)
            mItems = New BarItems(AddressOf ItemsChanged)
            If iContainer IsNot Nothing Then iContainer.Add(Me)
            Form = iForm
        End Sub

        ''' <summary>
        ''' EnableCustomizing, BarPositionInfo and Style are only stored in this stub and change
        ''' nothing; Syncfusion's MainFrameBarManager uses them for its customization dialog, the
        ''' saved layout of the bars and the look of the bars.
        ''' </summary>
        Public Property AllowUserRenaming() As Boolean
        Public Property BarPositionInfo() As IO.MemoryStream
        Public Property CurrentBaseFormType() As String
        Public Property EnableCustomizing() As Boolean
        Public Property Font() As Font
        Public Property LargeImageList() As ImageList
        Public Property ResetCustomization() As Boolean
        Public Property ShowItemsInCustomizationDialog() As Boolean
        Public Property Style() As VisualStyle

        Public ReadOnly Property Bars() As BarCollection
            Get
                Return mBars
            End Get
        End Property

        Public ReadOnly Property Items() As BarItems
            Get
                Return mItems
            End Get
        End Property

        Public ReadOnly Property Categories() As StringCollection
            Get
                Return mCategories
            End Get
        End Property

        Public Property ImageList() As ImageList
            Get
                Return mImageList
            End Get
            Set(ByVal value As ImageList)
                mImageList = value
                For Each lItem As BarItem In mItems
                    lItem.RefreshViews()
                Next
            End Set
        End Property

        Public Property Form() As Form
            Get
                Return mForm
            End Get
            Set(ByVal value As Form)
                If mForm Is value Then Exit Property
                If mForm IsNot Nothing Then RemoveHandler mForm.KeyDown, AddressOf FormKeyDown
                mForm = value
                If mForm IsNot Nothing Then
                    mForm.KeyPreview = True
                    AddHandler mForm.KeyDown, AddressOf FormKeyDown
                End If
            End Set
        End Property

        Friend Sub OnItemClicked(ByVal iItem As BarItem)
            RaiseEvent ItemClicked(Me, New BarItemClickedEventArgs(iItem))
        End Sub

        Private Sub ItemsChanged()
            For Each lItem As BarItem In mItems
                Adopt(lItem)
            Next
        End Sub

        Private Sub Adopt(ByVal iItem As BarItem)
            If iItem.Manager Is Me Then Exit Sub
            iItem.Manager = Me
            iItem.RefreshViews()
            If TypeOf iItem Is ParentBarItem Then
                For Each lChild As BarItem In CType(iItem, ParentBarItem).Items
                    Adopt(lChild)
                Next
            End If
        End Sub

        Private Sub FormKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            If e.KeyData = Keys.None Then Exit Sub
            For Each lItem As BarItem In mItems
                If lItem.Shortcut <> Shortcut.None AndAlso CType(lItem.Shortcut, Keys) = e.KeyData AndAlso lItem.Enabled Then
                    e.Handled = True
                    e.SuppressKeyPress = True
                    lItem.PerformClick()
                    Exit Sub
                End If
            Next
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If mBuilt OrElse mForm Is Nothing Then Exit Sub
            mBuilt = True
            For Each lBar As Bar In mBars
                For Each lItem As BarItem In lBar.Items
                    Adopt(lItem)
                Next
            Next
            ' Controls added last are docked first: toolbars from the last to the first, then the menu.
            Dim lToolbars As New List(Of Bar)
            For Each lBar As Bar In mBars
                If Not lBar.IsMainMenu Then lToolbars.Insert(0, lBar)
            Next
            For Each lBar As Bar In lToolbars
                mForm.Controls.Add(lBar.CreateStrip())
            Next
            For Each lBar As Bar In mBars
                If lBar.IsMainMenu Then
                    mForm.Controls.Add(lBar.CreateStrip())
                    mForm.MainMenuStrip = CType(lBar.Strip, MenuStrip)
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Gives controls context menus. A right click on a control (or on any control inside it)
    ''' shows the menu set for the nearest such control at the time of the click.
    ''' </summary>
    Public Class PopupMenusManager
        Inherits Component
        Private mMenus As New Dictionary(Of Control, PopupMenu)
        Private mHooked As New HashSet(Of Control)
        Private mStrip As ContextMenuStrip

        Public Sub New()
            AddHandler mMarker.Popup, AddressOf MarkerPopup
        End Sub

        Public Sub New(ByVal iContainer As IContainer)
            Me.New()
            If iContainer IsNot Nothing Then iContainer.Add(Me)
        End Sub

        ''' <summary>Stands in the control's ContextMenu while an XP menu is set: a program that sets the
        ''' control's ContextMenu to Nothing drops the XP menu; showing it (ContextMenu.Show) shows the XP menu.</summary>
        Private ReadOnly mMarker As New ContextMenu

        Private Sub MarkerPopup(ByVal sender As Object, ByVal e As EventArgs)
            ShowMenu(mMarker.SourceControl, Cursor.Position)
        End Sub

        Public Sub SetXPContextMenu(ByVal iControl As Control, ByVal iMenu As PopupMenu)
            If iControl Is Nothing Then Exit Sub
            If iMenu Is Nothing Then
                mMenus.Remove(iControl)
                If iControl.ContextMenu Is mMarker Then iControl.ContextMenu = Nothing
            Else
                mMenus(iControl) = iMenu
                iControl.ContextMenu = mMarker
                Hook(iControl)
            End If
        End Sub

        Public Function GetXPContextMenu(ByVal iControl As Control) As PopupMenu
            Dim lMenu As PopupMenu = Nothing
            If iControl IsNot Nothing AndAlso iControl.ContextMenu Is mMarker Then mMenus.TryGetValue(iControl, lMenu)
            Return lMenu
        End Function

        Private Sub Hook(ByVal iControl As Control)
            If Not mHooked.Add(iControl) Then Exit Sub
            AddHandler iControl.MouseUp, AddressOf ControlMouseUp
            AddHandler iControl.ControlAdded, AddressOf ChildAdded
            AddHandler iControl.Disposed, AddressOf ControlDisposed
            For Each lChild As Control In iControl.Controls
                Hook(lChild)
            Next
        End Sub

        Private Sub ChildAdded(ByVal sender As Object, ByVal e As ControlEventArgs)
            Hook(e.Control)
        End Sub

        Private Sub ControlDisposed(ByVal sender As Object, ByVal e As EventArgs)
            Dim lControl As Control = CType(sender, Control)
            mMenus.Remove(lControl)
            mHooked.Remove(lControl)
            RemoveHandler lControl.MouseUp, AddressOf ControlMouseUp
            RemoveHandler lControl.ControlAdded, AddressOf ChildAdded
            RemoveHandler lControl.Disposed, AddressOf ControlDisposed
        End Sub

        Private Sub ControlMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
            If e.Button <> MouseButtons.Right Then Exit Sub
            Dim lControl As Control = CType(sender, Control)
            Dim lOwner As Control = lControl
            While lOwner IsNot Nothing AndAlso Not mMenus.ContainsKey(lOwner)
                lOwner = lOwner.Parent
            End While
            If lOwner Is Nothing Then Exit Sub
            ShowMenu(lOwner, lControl.PointToScreen(e.Location))
        End Sub

        ''' <summary>Shows the XP menu of iOwner unless the program dropped it (ContextMenu set to Nothing).</summary>
        Private Sub ShowMenu(ByVal iOwner As Control, ByVal iScreenPoint As Point)
            If iOwner Is Nothing OrElse iOwner.ContextMenu IsNot mMarker OrElse Not mMenus.ContainsKey(iOwner) Then Exit Sub
            Dim lMenu As PopupMenu = mMenus(iOwner)
            If lMenu.ParentBarItem Is Nothing Then Exit Sub
            lMenu.ParentBarItem.OnPopup()
            If mStrip Is Nothing Then mStrip = New ContextMenuStrip()
            Fill(mStrip.Items, lMenu.ParentBarItem.Items, lMenu.ParentBarItem.SeparatorIndices, True)
            If mStrip.Items.Count > 0 Then mStrip.Show(iScreenPoint)
        End Sub
    End Class

End Namespace
