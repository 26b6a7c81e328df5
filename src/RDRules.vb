''' <summary>
''' Holds RDRowpattern items for the section given at construction and turns them into a tree node
''' for display.
''' </summary>
Public Class RDRules
    Inherits RDbElements

    Private pParent As RDSection

#Region "Constructor"

    Public Sub New(ByVal iParent As RDSection)
        pParent = iParent
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property GetTreenode() As Global.Syncfusion.Windows.Forms.Tools.TreeNodeAdv
        Get
            ' Every read of the property builds a new root node and child subtree rather than
            ' returning a stored node.
            Dim iTreenode As Global.Syncfusion.Windows.Forms.Tools.TreeNodeAdv = New Global.Syncfusion.Windows.Forms.Tools.TreeNodeAdv(RDCommon.GetTextFromBW("051", "Rules", "", "", "", ""))

            ' Each pattern adds its own subtree as a child, in collection order.
            For Each lRowpattern As RDRowpattern In Values
                iTreenode.Nodes.Add(lRowpattern.GetTreenode)
            Next

            Return iTreenode
        End Get
    End Property

#End Region

End Class
