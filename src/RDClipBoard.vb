''' <summary>
''' The report designer's own clipboard. It always holds a selection (a single element is wrapped
''' in one) and whether it was cut or copied. A grid redraw resets it (RDReportCommon.OnElementChanged).
''' </summary>
Public Class RDClipBoard
    Private Shared pStoredSelection As RDSelection
    Private Shared pIsCutMode As Boolean
    Private Shared pIsComponentCopy As Boolean
    Private Shared pOriginalComponentForCut As RDCellComponent

    ''' <summary>
    ''' Stores an element for a later paste. A new entry drops the component flags of the previous
    ''' one, so callers that copy a single component set them again afterwards.
    ''' </summary>
    Public Shared Sub SetClipBoardEntry(ByVal iEntry As RDbElement, ByVal iCutMode As Boolean)
        If TypeOf iEntry Is RDSelection Then
            pStoredSelection = CType(iEntry, RDSelection)
        Else
            pStoredSelection = New RDSelection(iEntry)
        End If
        pIsCutMode = iCutMode
        pIsComponentCopy = False
        pOriginalComponentForCut = Nothing
    End Sub

    Public Shared Sub Reset()
        pStoredSelection = Nothing
        pIsCutMode = False
        pIsComponentCopy = False
        pOriginalComponentForCut = Nothing
    End Sub

    Public Shared ReadOnly Property StoredSelection() As RDSelection
        Get
            Return pStoredSelection
        End Get
    End Property

    Public Shared ReadOnly Property IsCutMode() As Boolean
        Get
            Return pIsCutMode
        End Get
    End Property

    Public Shared ReadOnly Property isEmpty() As Boolean
        Get
            Return pStoredSelection Is Nothing
        End Get
    End Property

    Public Shared Property IsComponentCopy() As Boolean
        Get
            Return pIsComponentCopy
        End Get
        Set(ByVal Value As Boolean)
            pIsComponentCopy = Value
        End Set
    End Property

    ''' <summary>The component that a cut removes from its cell when it is pasted.</summary>
    Public Shared Property OriginalComponentForCut() As RDCellComponent
        Get
            Return pOriginalComponentForCut
        End Get
        Set(ByVal Value As RDCellComponent)
            pOriginalComponentForCut = Value
        End Set
    End Property
End Class
