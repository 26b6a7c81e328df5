' Stands in for the maker's member-value selector (dramevel.bi.et.selector.api and
' .selector.BExSelectorDialog): a dialog listing the values of an InfoObject (Backend\Members.xml) or
' the nodes of a hierarchy (Backend\Hierarchies.xml) and returning the picked value.
Imports System.Xml
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.selector.api

Namespace dramevel.bi.et.selector.api

    Public Enum SELTCaller
        REPORTDESIGNER
    End Enum

    Public Enum SELTSelectorType
        SCHA
        STHIERVAL
    End Enum

    Public Enum SELTReadMode
        ALL
    End Enum

    Public Interface ISelSelectionObject
        Property ReadMode As SELTReadMode
    End Interface

    Public Interface ISelContext
        Property SelectorType As SELTSelectorType
        ReadOnly Property SelectionObject As ISelSelectionObject
        ReadOnly Property InfoObject As String
        ReadOnly Property InfoCube As String
        ReadOnly Property HierarchyName As String
    End Interface

    Public Interface ISelFullSelectedValue
        ReadOnly Property ValueLowInt As String
        ReadOnly Property ValueLowExt As String
        ReadOnly Property ValueLowText As String
    End Interface

    Public NotInheritable Class SELContextFactory
        Public Shared Function GetDefaultContext(ByVal iCaller As SELTCaller, ByVal iInfoObject As String, ByVal iInfoCube As String, Optional ByVal iHierarchy As String = Nothing) As ISelContext
            Return New SelContext With {.InfoObject = iInfoObject, .InfoCube = iInfoCube, .HierarchyName = iHierarchy,
                                        .SelectorType = If(iHierarchy Is Nothing, SELTSelectorType.SCHA, SELTSelectorType.STHIERVAL)}
        End Function

        Private Class SelContext
            Implements ISelContext, ISelSelectionObject
            Public Property SelectorType As SELTSelectorType Implements ISelContext.SelectorType
            Public Property ReadMode As SELTReadMode Implements ISelSelectionObject.ReadMode
            Public Property InfoObject As String Implements ISelContext.InfoObject
            Public Property InfoCube As String Implements ISelContext.InfoCube
            Public Property HierarchyName As String Implements ISelContext.HierarchyName
            Public ReadOnly Property SelectionObject As ISelSelectionObject Implements ISelContext.SelectionObject
                Get
                    Return Me
                End Get
            End Property
        End Class
    End Class

    Friend Class SelValue
        Implements ISelFullSelectedValue
        Public Property ValueLowInt As String Implements ISelFullSelectedValue.ValueLowInt
        Public Property ValueLowExt As String Implements ISelFullSelectedValue.ValueLowExt
        Public Property ValueLowText As String Implements ISelFullSelectedValue.ValueLowText
    End Class

End Namespace

Namespace dramevel.bi.et.selector.BExSelectorDialog

    Public Class SelUIDialog
        Public Property SelectorContext As ISelContext
        ''' <summary>The picked values (ISelFullSelectedValue); Nothing until a value is picked.</summary>
        Public ReadOnly Property Selections As IEnumerable

        ''' <summary>Shows the values (SCHA) or hierarchy nodes (STHIERVAL); True when one was picked.</summary>
        Public Function ShowSelector() As Boolean
            _Selections = Nothing
            Dim lContext As ISelContext = SelectorContext
            Using lForm As New StandInForm("Select " & lContext.InfoObject, "Key", "Text")
                If lContext.SelectorType = SELTSelectorType.STHIERVAL Then
                    AddNodes(lForm, FindHierarchy(lContext.HierarchyName, lContext.InfoObject), "")
                Else
                    For Each lValue As String() In MemberValues(lContext.InfoObject)
                        lForm.AddRow(New SelValue With {.ValueLowInt = lValue(0), .ValueLowExt = lValue(1), .ValueLowText = lValue(2)}, lValue(1), lValue(2))
                    Next
                End If
                If lForm.ShowModal(Nothing) <> DialogResult.OK OrElse lForm.SelectedTag Is Nothing Then Return False
                _Selections = New ArrayList From {lForm.SelectedTag}
                Return True
            End Using
        End Function

        Private Shared Sub AddNodes(ByVal iForm As StandInForm, ByVal iParent As XmlElement, ByVal iIndent As String)
            For Each lNode As XmlElement In Children(iParent, "NODE")
                Dim lName As String = lNode.GetAttribute("name")
                iForm.AddRow(New SelValue With {.ValueLowInt = lName, .ValueLowExt = lName, .ValueLowText = NodeText(lNode)}, iIndent & lName, NodeText(lNode))
                AddNodes(iForm, lNode, iIndent & "   ")
            Next
        End Sub
    End Class

End Namespace
