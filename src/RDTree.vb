' Turns the tree's node hierarchy into nested NODE markup, finds elements by 1-based position
' paths, and raises an event on right-click. TreeToString and ContextMenuToString each start at
' Root and pass one string ByRef through a depth-first recursion, so a node's opening tag comes
' before its children and its closing tag after them. ContextMenuToString also adds a context-menu
' marker for each node, taken from the report controller or from the node's Tag element.
' GetElementForTreeCoordinates goes down one level per coordinate and returns the Tag of the last
' node reached.
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.xmlserv.core.CoreFacade

Partial Public Class RDTree

    Public Sub New()
        Me.InitializeComponent()
    End Sub

#Region "Events & Event Handler"
    Public Event NodeChangedBeforeContextmenu(ByVal iNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv)
#End Region

    'Methods
    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        Try
            MyBase.OnLostFocus(e)
        Catch ex As Exception
            ' Exceptions from the base handler are logged here and not passed on.
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The event is raised before MyBase.OnMouseDown, so handlers run before the base control
        ' handles the click; the node passed is the one under the cursor coordinates.
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Dim laNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv = Me.PointToNode(New Point(e.X, e.Y))
            RaiseEvent NodeChangedBeforeContextmenu(laNode)
        End If
        Try
            MyBase.OnMouseDown(e)
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
    End Sub

#Region "XML transfer"

    Public Function TreeToString() As String
        Dim lTreeString As String = ""

        ' lTreeString is passed ByRef, so every recursive call appends to this same string.
        TreeToStringRecursive(Root, lTreeString)

        Return lTreeString
    End Function

    Private Sub TreeToStringRecursive(ByVal lNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv, ByRef lTreeString As String)
        ' The node text is altered, not escaped, except for double quotes. For example, "a<b>&c" is written as
        ' "a[b]andc".
        lTreeString += "<NODE TEXT=""" + lNode.Text.Replace("<", "[").Replace(">", "]").Replace("&", "and").Replace("""", "&quot;") + """ >" + vbCrLf

        'write all children

        For Each lSubNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv In lNode.Nodes
            TreeToStringRecursive(lSubNode, lTreeString)
        Next
        ' The closing tag is written only after all descendants, which keeps the tags nested.
        lTreeString += "</NODE>" + vbCrLf
    End Sub

    Public Function ContextMenuToString() As String
        Dim lTreeString As String = ""

        ContextMenuToStringRecursive(Root, lTreeString)

        Return lTreeString
    End Function

    Private Sub ContextMenuToStringRecursive(ByVal lNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv, ByRef lTreeString As String)
        ' Uses the same text substitution as TreeToStringRecursive, so both outputs show node
        ' names the same way.
        lTreeString += "<NODE TEXT=""" + lNode.Text.Replace("<", "[").Replace(">", "]").Replace("&", "and").Replace("""", "&quot;") + """ >" + vbCrLf

        'write all children
        If lNode.Tag Is Nothing Then
            If lNode.Text = "root" Then
                CreateContextMenuString(RDReportCommon.Controller.Report.GetContextMenu, lTreeString, "REPORT")
            End If
        Else

            CreateContextMenuString(CType(lNode.Tag, RDbElement).getContextMenu, lTreeString, CType(lNode.Tag, RDbElement).DisplayString)

        End If
        For Each lSubNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv In lNode.Nodes
            ContextMenuToStringRecursive(lSubNode, lTreeString)
        Next
        lTreeString += "</NODE>" + vbCrLf
    End Sub

    ''' <summary>
    ''' Neither the menu nor the description is read; each call appends the same marker line and
    ''' returns Nothing.
    ''' </summary>
    Private Function CreateContextMenuString(ByVal lContextMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu, ByRef lTreeString As String, ByVal lComponentDesc As String) As String
        'marker for parser to indicate ok context menus
        lTreeString += "<CONTEXT_MENU_OK />" + vbCrLf
    End Function

    Private Function CreateContextMenuStringRecursive(ByVal lContextMenu As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem, ByRef lTreeString As String) As String
        ' Separator items (text "-") are skipped. Items with children get an open tag, their
        ' nested output and a closing tag, and all other items are self-closed. Input that is not
        ' a ParentBarItem adds nothing.
        If TypeOf (lContextMenu) Is Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem Then
            For Each lSubBarItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem In CType(lContextMenu, Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem).Items
                If lSubBarItem.Text <> "-" Then
                    lTreeString += "<ITEM text='" + lSubBarItem.Text + "'"
                    If TypeOf (lSubBarItem) Is Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem AndAlso CType(lSubBarItem, Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem).Items.Count > 0 Then
                        lTreeString += " >" + vbCrLf
                        CreateContextMenuStringRecursive(lSubBarItem, lTreeString)
                        lTreeString += "</ITEM>"
                    Else
                        lTreeString += " />" + vbCrLf
                    End If
                End If
            Next
        End If
    End Function

    ' Sample: tree coordinates of element lElement: [1;2;3]
    ' root -> 1st subnode -> 2nd subnode -> 3rd subnode has lElement as Tag
    Public Function GetElementForTreeCoordinates(ByVal lCoordinates As String()) As Object
        Dim lNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv = Root

        Return GetElementForTreeCoordinatesRecursive(lNode, lCoordinates, 0)
    End Function

    Public Function GetElementForTreeCoordinatesRecursive(ByVal lNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv, ByVal lCoordinates As String(), ByVal lLevel As Integer) As Object
        Dim lSearchInd As Integer = -1
        Try
            ' A non-numeric entry, or a level past the end of the array (for example an empty
            ' array at level 0), is rethrown with the level and the raw value, or "N/A" if that
            ' value cannot be read.
            lSearchInd = Integer.Parse(lCoordinates(lLevel))
        Catch ex As Exception
            Dim lValue As String = "N/A"
            Try
                lValue = lCoordinates(lLevel)
            Catch
            End Try
            Throw New Exception("Provided index for node on level " & lLevel & " is not correct. Value: " & lValue)
        End Try
        ' Positions start at 1. For ["1","2","3"], level 0 picks Root's first child, level 1 that
        ' node's second child, and level 2 its third child; since 2 = Length - 1, that node's Tag
        ' is returned. If a level has fewer children than asked for, the loop ends and Nothing is
        ' returned.
        Dim i As Integer = 1
        For Each lSubNode As Syncfusion.Windows.Forms.Tools.TreeNodeAdv In lNode.Nodes
            If i = lSearchInd Then
                'found node
                If lLevel = lCoordinates.Length - 1 Then
                    Return lSubNode.Tag
                Else
                    Return GetElementForTreeCoordinatesRecursive(lSubNode, lCoordinates, lLevel + 1)
                End If
            End If
            i += 1
        Next
    End Function

#End Region

End Class
