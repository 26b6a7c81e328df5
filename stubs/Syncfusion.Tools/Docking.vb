' Stands in for Syncfusion's Windows Forms docking (DockingManager, DockingClientPanel): side panes
' with a caption and a close button, stacked in columns at the sides of the host control, resizable
' with splitters and shown or hidden on request.
Imports System.ComponentModel

Namespace Syncfusion.Windows.Forms.Tools

    Public Enum DockingStyle
        Top = 0
        Bottom = 1
        Left = 2
        Right = 3
        Fill = 4
    End Enum

    ''' <summary>The panel that fills the host control beside the docked panes (SizeToFit).</summary>
    Public Class DockingClientPanel
        Inherits Panel
        Private mSizeToFit As Boolean

        Public Property SizeToFit() As Boolean
            Get
                Return mSizeToFit
            End Get
            Set(ByVal value As Boolean)
                mSizeToFit = value
                Dock = If(value, DockStyle.Fill, DockStyle.None)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Docks controls at the sides of HostControl. The saved layout (DockLayoutStream) is not read;
    ''' at EndInit panes are placed in the order docking was enabled, alternately in a left and a
    ''' right column, while panes hidden on load go to a bottom column.
    ''' </summary>
    Public Class DockingManager
        Inherits Component
        Implements ISupportInitialize

        Private Class Pane
            Public Control As Control
            Public Frame As Panel
            Public Caption As Label
            Public Side As DockingStyle = DockingStyle.Left
            Public Placed As Boolean
            Public Shown As Boolean = True
        End Class

        Private mPanes As New List(Of Pane)
        Private mLabels As New Dictionary(Of Control, String)
        Private mHidden As New HashSet(Of Control)
        Private mColumns As New Dictionary(Of DockingStyle, Panel)
        Private mSplitters As New Dictionary(Of DockingStyle, Splitter)
        Private mBuilt As Boolean

        Public Sub New(ByVal iContainer As IContainer)
            If iContainer IsNot Nothing Then iContainer.Add(Me)
        End Sub

        Public Property HostControl() As ContainerControl
        Public Property DockLayoutStream() As IO.MemoryStream
        ''' <summary>
        ''' ActiveCaptionFont is read only when a pane is created, so panes made before it is set
        ''' keep the default caption font; InActiveCaptionFont, AutoHideTabFont, DockTabFont and
        ''' ThemesEnabled are only stored and never read in this stub, whereas Syncfusion uses them
        ''' to draw captions and tabs and to apply themes.
        ''' </summary>
        Public Property ActiveCaptionFont() As Font
        Public Property InActiveCaptionFont() As Font
        Public Property AutoHideTabFont() As Font
        Public Property DockTabFont() As Font
        Public Property ThemesEnabled() As Boolean

        Private Function FindPane(ByVal iControl As Control) As Pane
            Return mPanes.Find(Function(p) p.Control Is iControl)
        End Function

        Public Sub SetDockLabel(ByVal iControl As Control, ByVal iLabel As String)
            mLabels(iControl) = iLabel
            Dim lPane As Pane = FindPane(iControl)
            If lPane IsNot Nothing Then lPane.Caption.Text = iLabel
        End Sub

        Public Sub SetHiddenOnLoad(ByVal iControl As Control, ByVal iHidden As Boolean)
            If iHidden Then mHidden.Add(iControl) Else mHidden.Remove(iControl)
        End Sub

        Public Sub SetEnableDocking(ByVal iControl As Control, ByVal iEnable As Boolean)
            Dim lPane As Pane = FindPane(iControl)
            If iEnable Then
                If lPane IsNot Nothing Then Exit Sub
                lPane = CreatePane(iControl)
                If mBuilt Then
                    lPane.Placed = True
                    Relayout(lPane.Side)
                End If
            ElseIf lPane IsNot Nothing Then
                mPanes.Remove(lPane)
                lPane.Frame.Controls.Remove(iControl)
                If mBuilt Then Relayout(lPane.Side)
            End If
        End Sub

        ''' <summary>
        ''' iHost is ignored, so the pane always goes into the column on HostControl's iStyle side,
        ''' whereas Syncfusion docks the control next to iHost, which may be another docked control;
        ''' before EndInit iSize is also dropped, and the column later gets its default 240 by 150.
        ''' </summary>
        Public Sub DockControl(ByVal iControl As Control, ByVal iHost As Control, ByVal iStyle As DockingStyle, ByVal iSize As Integer)
            Dim lPane As Pane = FindPane(iControl)
            If lPane Is Nothing Then lPane = CreatePane(iControl)
            Dim lOldSide As DockingStyle = lPane.Side
            lPane.Side = iStyle
            lPane.Placed = True
            lPane.Shown = True
            If Not mBuilt Then Exit Sub
            Dim lColumn As Panel = GetColumn(iStyle)
            If iStyle = DockingStyle.Left OrElse iStyle = DockingStyle.Right Then lColumn.Width = iSize Else lColumn.Height = iSize
            If lOldSide <> iStyle Then Relayout(lOldSide)
            Relayout(iStyle)
        End Sub

        Public Sub SetDockVisibility(ByVal iControl As Control, ByVal iVisible As Boolean)
            Dim lPane As Pane = FindPane(iControl)
            If lPane Is Nothing OrElse lPane.Shown = iVisible Then Exit Sub
            lPane.Shown = iVisible
            If mBuilt Then Relayout(lPane.Side)
        End Sub

        Public Function GetDockVisibility(ByVal iControl As Control) As Boolean
            Dim lPane As Pane = FindPane(iControl)
            If lPane Is Nothing Then Return iControl.Visible
            Return lPane.Shown
        End Function

        ''' <summary>Shows the pane of the control and gives the control the focus.</summary>
        Public Sub ActivateControl(ByVal iControl As Control)
            SetDockVisibility(iControl, True)
            iControl.Select()
        End Sub

        Private Function CreatePane(ByVal iControl As Control) As Pane
            Dim lPane As New Pane With {.Control = iControl}
            lPane.Frame = New Panel With {.BorderStyle = BorderStyle.FixedSingle}
            lPane.Caption = New Label With {.Dock = DockStyle.Top, .Height = 20, .TextAlign = ContentAlignment.MiddleLeft,
                .BackColor = SystemColors.ActiveCaption, .ForeColor = SystemColors.ActiveCaptionText}
            If mLabels.ContainsKey(iControl) Then lPane.Caption.Text = mLabels(iControl)
            If ActiveCaptionFont IsNot Nothing Then lPane.Caption.Font = ActiveCaptionFont
            Dim lClose As New Label With {.Text = "x", .Dock = DockStyle.Right, .Width = 18, .TextAlign = ContentAlignment.MiddleCenter, .Cursor = Cursors.Hand}
            AddHandler lClose.Click, Sub(s, e) SetDockVisibility(iControl, False)
            lPane.Caption.Controls.Add(lClose)
            iControl.Dock = DockStyle.Fill
            lPane.Frame.Controls.Add(iControl)
            lPane.Frame.Controls.Add(lPane.Caption)
            mPanes.Add(lPane)
            Return lPane
        End Function

        Private Function GetColumn(ByVal iSide As DockingStyle) As Panel
            Dim lColumn As Panel = Nothing
            If mColumns.TryGetValue(iSide, lColumn) Then Return lColumn
            Dim lDock As DockStyle
            Select Case iSide
                Case DockingStyle.Right : lDock = DockStyle.Right
                Case DockingStyle.Top : lDock = DockStyle.Top
                Case DockingStyle.Bottom : lDock = DockStyle.Bottom
                Case Else : lDock = DockStyle.Left
            End Select
            lColumn = New Panel With {.Dock = lDock, .Width = 240, .Height = 150}
            Dim lSplitter As New Splitter With {.Dock = lDock}
            ' Controls added last are docked first: the column lies outside, its splitter beside it,
            ' and the client panel must come last of all.
            HostControl.Controls.Add(lSplitter)
            HostControl.Controls.Add(lColumn)
            For Each lChild As Control In HostControl.Controls
                If TypeOf lChild Is DockingClientPanel Then
                    HostControl.Controls.SetChildIndex(lChild, 0)
                    Exit For
                End If
            Next
            AddHandler lColumn.SizeChanged, Sub(s, e) ShareHeights(lColumn)
            mColumns(iSide) = lColumn
            mSplitters(iSide) = lSplitter
            Return lColumn
        End Function

        ''' <summary>Stacks the shown panes of one side top to bottom, with splitters between them.</summary>
        Private Sub Relayout(ByVal iSide As DockingStyle)
            If HostControl Is Nothing Then Exit Sub
            Dim lColumn As Panel = GetColumn(iSide)
            Dim lShown As List(Of Pane) = mPanes.FindAll(Function(p) p.Placed AndAlso p.Side = iSide AndAlso p.Shown)
            lColumn.SuspendLayout()
            lColumn.Controls.Clear()
            For i As Integer = lShown.Count - 1 To 0 Step -1
                Dim lFrame As Panel = lShown(i).Frame
                If i = lShown.Count - 1 Then
                    lFrame.Dock = DockStyle.Fill
                Else
                    lFrame.Dock = DockStyle.Top
                    lColumn.Controls.Add(New Splitter With {.Dock = DockStyle.Top})
                End If
                lColumn.Controls.Add(lFrame)
            Next
            lColumn.Visible = lShown.Count > 0
            mSplitters(iSide).Visible = lShown.Count > 0
            ShareHeights(lColumn)
            lColumn.ResumeLayout()
        End Sub

        Private Sub ShareHeights(ByVal iColumn As Panel)
            Dim lCount As Integer = 0
            For Each lChild As Control In iColumn.Controls
                If TypeOf lChild Is Panel Then lCount += 1
            Next
            If lCount = 0 Then Exit Sub
            Dim lHeight As Integer = Math.Max(40, (iColumn.ClientSize.Height - 3 * (lCount - 1)) \ lCount)
            For Each lChild As Control In iColumn.Controls
                If TypeOf lChild Is Panel AndAlso lChild.Dock = DockStyle.Top Then lChild.Height = lHeight
            Next
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If mBuilt OrElse HostControl Is Nothing Then Exit Sub
            mBuilt = True
            Dim lNext As Integer = 0
            For Each lPane As Pane In mPanes
                If lPane.Placed Then Continue For
                If mHidden.Contains(lPane.Control) Then
                    lPane.Side = DockingStyle.Bottom
                    lPane.Shown = False
                Else
                    lPane.Side = If(lNext Mod 2 = 0, DockingStyle.Left, DockingStyle.Right)
                    lNext += 1
                End If
                lPane.Placed = True
            Next
            For Each lSide As DockingStyle In New DockingStyle() {DockingStyle.Left, DockingStyle.Right, DockingStyle.Bottom, DockingStyle.Top}
                If mPanes.Exists(Function(p) p.Side = lSide) Then Relayout(lSide)
            Next
            ' The manager works on the host's window, so the host gets its window handle now.
            HostControl.CreateControl()
        End Sub
    End Class

End Namespace
