Imports dramevel.bi.et.common.appl

''' <summary>
''' The undo and redo stacks of the report. RDReportCommon.OnElementChanged hands on every
''' RDCommandObject it gets; the newest command is at index 0 of each list.
''' </summary>
Public Class RDUndoFrameWork
    Private Shared pUndoList As New ArrayList
    Private Shared pRedoList As New ArrayList
    Private Shared pRunning As Boolean

    Public Shared ReadOnly Property UndoList() As ArrayList
        Get
            Return pUndoList
        End Get
    End Property

    Public Shared ReadOnly Property RedoList() As ArrayList
        Get
            Return pRedoList
        End Get
    End Property

    ''' <summary>
    ''' Records a new command. A new command drops the redo stack. Commands that an undo or redo
    ''' itself causes are not recorded.
    ''' </summary>
    Public Shared Sub AddCommand(ByVal iCommand As RDCommandObject)
        If iCommand Is Nothing OrElse pRunning Then Exit Sub
        pUndoList.Insert(0, iCommand)
        pRedoList.Clear()
        RDReportCommon.OnUndoStackChanged()
    End Sub

    ''' <summary>Drops both stacks (a new report starts; its commands follow when it is shown).</summary>
    Public Shared Sub Clear()
        pUndoList.Clear()
        pRedoList.Clear()
    End Sub

    ''' <summary>Undoes the newest command and moves it to the redo stack.</summary>
    Public Shared Sub UnDo()
        If pUndoList.Count = 0 Then Exit Sub
        Dim lCommand As RDCommandObject = CType(pUndoList(0), RDCommandObject)
        pUndoList.RemoveAt(0)
        Run(lCommand, True)
        pRedoList.Insert(0, lCommand)
        RDReportCommon.OnUndoStackChanged()
    End Sub

    ''' <summary>Redoes the newest undone command and moves it back to the undo stack.</summary>
    Public Shared Sub Redo()
        If pRedoList.Count = 0 Then Exit Sub
        Dim lCommand As RDCommandObject = CType(pRedoList(0), RDCommandObject)
        pRedoList.RemoveAt(0)
        Run(lCommand, False)
        pUndoList.Insert(0, lCommand)
        RDReportCommon.OnUndoStackChanged()
    End Sub

    ''' <summary>
    ''' The element methods a command calls change the model only, so the element's section is
    ''' redrawn afterwards.
    ''' </summary>
    Private Shared Sub Run(ByVal iCommand As RDCommandObject, ByVal iUndo As Boolean)
        pRunning = True
        Try
            If iUndo Then
                iCommand.Undo()
            Else
                iCommand.Redo()
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex)
        Finally
            pRunning = False
        End Try
        If RDReportCommon.Report IsNot Nothing Then RDReportCommon.OnElementChanged(RDCommon.RedrawMode.All, iCommand.Element.GetCorrespondingBlock, Nothing)
    End Sub
End Class
