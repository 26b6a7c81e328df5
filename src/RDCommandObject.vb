' Records one undoable edit: the target element, a description, the names of the methods that undo
' and redo it, and their argument lists taken from an RDCommandParams. Undo and Redo look the
' named method up by reflection on the element's reported type and call it with the list's values
' in key order. Any failure is logged and not rethrown, so callers cannot tell whether the call
' ran.
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common

Public Class RDCommandObject
  Private pElement As IRD_Element
  Private pOperationStr As String

  'calculated fields
  Private pGuid As String
  Private pUndoOperation As String
  Private pRedoOperation As String
  Private pUndoParams As SortedList
  Private pRedoParams As SortedList

  Public Sub New(ByVal iElement As IRD_Element, ByVal iOperationStr As String, _
                 ByVal iUndoOperation As String, ByVal iRedoOperation As String, _
                 ByVal iParams As RDReportCommon.RDCommandParams)
    pOperationStr = iOperationStr
    pElement = iElement
    pGuid = BExGUID.GetGuid25()
    pUndoParams = iParams.UndoParams
    pUndoOperation = iUndoOperation
    pRedoOperation = iRedoOperation
    pRedoParams = iParams.RedoParams
  End Sub

  Public ReadOnly Property GUID() As String
    Get
      Return pGuid
    End Get
  End Property

  ''' <summary>The element whose methods Undo and Redo call.</summary>
  Public ReadOnly Property Element() As IRD_Element
    Get
      Return pElement
    End Get
  End Property

  Public ReadOnly Property Operation() As String
    Get
      Return pOperationStr
    End Get
  End Property

  Public Sub Undo()
    'Obtain type
    Dim lType As Type = pElement.GetTypeofMe
    ' An empty list gives a zero-length array (upper bound -1), so the method is called with no
    ' arguments; lCounter starts at 0, so key 1 lands in slot 0.
    Dim lParams(pUndoParams.Count - 1) As Object
    Dim lCounter As Integer
    Dim lParam As RDParameter
    For Each lParam In pUndoParams.Values
      lParams(lCounter) = lParam.Value
      lCounter += 1
    Next lParam
    Try
      ' The method may be declared on the type returned by GetTypeofMe or inherited (a name is
      ' kept by RDbElement).
      lType.InvokeMember(pUndoOperation, _
          Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or _
          Reflection.BindingFlags.Instance Or Reflection.BindingFlags.InvokeMethod, _
                Nothing, pElement, lParams)

    Catch ex As Exception
      ' InvokeMember failures, such as an unknown method name or a mismatched argument count, end
      ' here instead of reaching the caller.
      Log.Trace.Exception(ex, Nothing)
    End Try
  End Sub

  Public Sub Redo()
    'Obtain type
    Dim lType As Type = pElement.GetTypeofMe
    Dim lParams(pRedoParams.Count - 1) As Object
    Dim lCounter As Integer
    Dim lParam As RDParameter
    For Each lParam In pRedoParams.Values
      lParams(lCounter) = lParam.Value
      lCounter += 1
    Next lParam
    ' Call Method
    Try
      ' Same lookup and binding flags as Undo, using the redo name and arguments.
      lType.InvokeMember(pRedoOperation, _
          Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or _
          Reflection.BindingFlags.Instance Or Reflection.BindingFlags.InvokeMethod, _
                Nothing, pElement, lParams)

    Catch ex As Exception
      Log.Trace.Exception(ex, Nothing)
    End Try

  End Sub
End Class
