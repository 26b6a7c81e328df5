' Holds one node of a hierarchy read from the backend: its key, value, display text, folder flag,
' level and child nodes. The full constructor fetches the children at once through the owning
' RDHierarchy.ReadNodes for the next level. Each child is built through the same constructor, so
' the whole subtree loads recursively until ReadNodes returns an empty list past the hierarchy's
' start level. The default constructor and Clone give a detached node with no owner, no children
' and no remote call.
Imports System.Collections.Generic
Imports COMMON = dramevel.bi.et.common

Public Class RDHierNode

#Region " Declarations"
    Private pNodeKey As String
    Private pRELATKEY As String
    Private pChavl As String
    Private pCHAVL_EXT As String
    Private pText As String
    Private pNIOBJNM As String
    Private pIS_FOLDER As Boolean

    ''' <summary>
    ''' Child nodes keyed by node key; the full constructor replaces this empty list with the result
    ''' of ReadNodes.
    ''' </summary>
    Private pNodes As New SortedList
    ''' <summary>
    ''' Stays -1 for nodes made by the default constructor until Level is set; Clone copies whatever
    ''' value is here.
    ''' </summary>
    Private pLevel As Integer = -1
    Private pHierarchy As RDHierarchy
    Private pHasExpander As Boolean

#End Region

#Region " --- 2a --- Properties"


#Region " --- 2a --- Properties"
    ''' <summary>
    ''' shadowed level of the node
    ''' </summary>
    Public Shadows Property Level() As Integer
        Get
            Return pLevel
        End Get
        Set(ByVal value As Integer)
            pLevel = value
        End Set
    End Property

#End Region


    ''' <summary>determines whether or not to show the technical or advertises name of the object. </summary>
    ''' <returns>String</returns>
    ''' <remarks>BookIt#3921</remarks>
    Public Property Displaystring() As String
        Get
            ' VB treats Nothing as equal to "", so both a missing and an empty text fall back to
            ' the node value; for example, text "" and value "1000" display as "1000".
            If Me.pText <> "" Then
                Return Me.pText
            Else
                Return Me.pChavl
            End If
        End Get
        Set(ByVal iValue As String)
            Me.pText = iValue
        End Set
    End Property

    Public ReadOnly Property Nodes() As SortedList
        Get
            Return Me.pNodes
        End Get
    End Property

    Public ReadOnly Property Dimension() As RDDimension
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>hierarchy node key - depends on the definition</summary>
    Public Shadows Property NodeKey() As String
        Get
            Return Me.pNodeKey
        End Get
        Set(ByVal iValue As String)
            Me.pNodeKey = iValue
        End Set
    End Property

    ''' <summary> hierarchy node value </summary>
    Public Shadows Property NodeValue() As String
        Get
            Return Me.pChavl
        End Get
        Set(ByVal iValue As String)
            Me.pChavl = iValue
        End Set
    End Property
    Public Shadows Property HasExpander() As Boolean
        Get
            Return Me.pHasExpander
        End Get
        Set(ByVal iValue As Boolean)
            Me.pHasExpander = iValue
        End Set
    End Property

    ''' <summary>
    ''' Stored inverted as a folder flag, so a node from the default constructor starts out as a
    ''' leaf.
    ''' </summary>
    Public Shadows Property IsLeaf() As Boolean
        Get
            Return Not Me.pIS_FOLDER
        End Get
        Set(ByVal iValue As Boolean)
            Me.pIS_FOLDER = Not iValue
        End Set
    End Property
#End Region

#Region " --- 2b --- Constructors"

    ''' <summary> default constructor </summary>
    Public Sub New()
    End Sub


    ''' <summary>
    ''' with level information
    ''' </summary>
    ''' <param name="iHier">ownere hierarphy</param>
    ''' <param name="iNodekey">set to nodekey or something more appropriate to the rendering</param>
    ''' <param name="iParentKey">parent linkage information for GIS</param>
    Public Sub New(ByVal iHier As RDHierarchy, ByVal iNodekey As String, ByVal iParentKey As String _
        , ByVal ichavl As String, ByVal ichavl_ext As String, ByVal iTxtlg As String, ByVal NIOBJNM As String, ByVal isfolder As Boolean, ByVal ilevel As Integer)
        MyBase.New()
        pNodeKey = iNodekey
        pRELATKEY = iParentKey
        pChavl = ichavl
        pCHAVL_EXT = ichavl_ext
        pText = iTxtlg
        pNIOBJNM = NIOBJNM
        pIS_FOLDER = isfolder
        pLevel = ilevel
        pHierarchy = iHier
        ' Recurses through the hierarchy. With Startlevel 2, a level-1 node reads its level-2
        ' children. Each of those calls ReadNodes for level 3, which returns an empty list without
        ' a remote call, and the recursion stops.
        pNodes = iHier.ReadNodes(pNodeKey, ilevel + 1)
    End Sub

#End Region

    ''' <summary>
    ''' Copies only display state. Children, owner and the unused backend fields are not copied, and
    ''' the copy has an empty Nodes list.
    ''' </summary>
    Public Function Clone() As RDHierNode
        Dim iRetval As New RDHierNode
        iRetval.NodeKey = Me.NodeKey
        ' Copies the getter's result, so a node with empty text gives a clone whose text holds the
        ' node value.
        iRetval.Displaystring = Me.Displaystring
        iRetval.NodeValue = Me.NodeValue
        iRetval.HasExpander = Me.HasExpander
        iRetval.IsLeaf = Me.IsLeaf
        iRetval.Level = Me.Level
        Return iRetval
    End Function


End Class
