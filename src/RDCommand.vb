''' <summary>
''' Builds the undo and redo argument lists for editing actions. Each nested command fills
''' mCommandStruct in its constructor with two SortedLists of RDParameter entries, and GetParams
''' hands that pair on, for example to RDCommandObject, which passes each list's values as method
''' arguments in ascending key order. RDCommandObject reads only the values, so the integer key
''' alone fixes argument position and the Name is a label there. The base constructor assigns
''' nothing, so a plain RDCommand returns the struct's default contents.
''' </summary>
Public Class RDCommand
    ''' <summary>
    ''' The nested command constructors below assign its UndoParams and RedoParams.
    ''' </summary>
    Friend mCommandStruct As RDReportCommon.RDCommandParams

    Sub New()
    End Sub

    ''' <summary>
    ''' Returns mCommandStruct as the constructor left it; no code in this file changes it
    ''' afterwards.
    ''' </summary>
    Public ReadOnly Property GetParams() As RDReportCommon.RDCommandParams
        Get
            Return mCommandStruct
        End Get
    End Property

    Public Class CreateComponent
        Inherits RDCommand
        ''' <summary>
        ''' Both sides carry the same component as the single argument under key 1, each in its own
        ''' RDParameter so the two lists stay independent; which method runs on undo or redo is
        ''' decided by the operation names RDCommandObject receives, not by these lists.
        ''' </summary>
        Public Sub New(ByVal iComponent As RDCellComponent)
            'define undo/redo methods
            Dim lUndoparams As New SortedList
            Dim lParam As RDParameter
            lParam = New RDParameter
            lParam.Name = "iField"
            lParam.Value = iComponent
            lUndoparams.Add(1, lParam)
            Dim lRedoParams As New SortedList
            lParam = New RDParameter
            lParam.Name = "iField"
            lParam.Value = iComponent
            lRedoParams.Add(1, lParam)

            'fill return value
            mCommandStruct.UndoParams = lUndoparams
            mCommandStruct.RedoParams = lRedoParams
        End Sub

    End Class

    Public Class DeleteComponent
        Inherits RDCommand
        Public Sub New(ByVal iComponent As RDCellComponent)
            'define undo/redo methods
            Dim lUndoparams As New SortedList
            Dim lParam As RDParameter
            lParam = New RDParameter
            lParam.Name = "iField"
            lParam.Value = iComponent
            lUndoparams.Add(1, lParam)
            Dim lRedoParams As New SortedList
            lParam = New RDParameter
            lParam.Name = "iField"
            lParam.Value = iComponent
            lRedoParams.Add(1, lParam)

            'fill return value
            mCommandStruct.UndoParams = lRedoParams
            ' The lists are assigned crosswise here, but each holds one iField parameter with the
            ' same component, so undo and redo still receive identical arguments.
            mCommandStruct.RedoParams = lUndoparams
        End Sub

    End Class
    Public Class SetName
        Inherits RDCommand
        ''' <summary>
        ''' Undo gets the old string and redo the new one, each as the single iString argument; old
        ''' "A" and new "B" give undo ("A") and redo ("B").
        ''' </summary>
        Public Sub New(ByVal iOldValue As String, ByVal iNewValue As String)
            'define undo/redo methods
            Dim lParamOldValue As New RDParameter
            Dim lUndoparams As New SortedList
            lParamOldValue.Name = "iString"
            lParamOldValue.Value = iOldValue
            lUndoparams.Add(1, lParamOldValue)

            Dim lParamNewValue As New RDParameter
            Dim lRedoParams As New SortedList
            lParamNewValue.Name = "iString"
            lParamNewValue.Value = iNewValue
            lRedoParams.Add(1, lParamNewValue)

            'fill return value
            mCommandStruct.UndoParams = lUndoparams
            mCommandStruct.RedoParams = lRedoParams
        End Sub


    End Class
    Public Class SetDisplayString
        Inherits RDCommand
        ''' <summary>
        ''' Same layout as SetName: the old display string goes to undo and the new one to redo,
        ''' each as the only argument under key 1.
        ''' </summary>
        Public Sub New(ByVal iOldValue As String, ByVal iNewValue As String)
            'define undo/redo methods
            Dim lParamOldValue As New RDParameter
            Dim lUndoparams As New SortedList
            lParamOldValue.Name = "iString"
            lParamOldValue.Value = iOldValue
            lUndoparams.Add(1, lParamOldValue)

            Dim lParamNewValue As New RDParameter
            Dim lRedoParams As New SortedList
            lParamNewValue.Name = "iString"
            lParamNewValue.Value = iNewValue
            lRedoParams.Add(1, lParamNewValue)

            'fill return value
            mCommandStruct.UndoParams = lUndoparams
            mCommandStruct.RedoParams = lRedoParams
        End Sub


    End Class
    Public Class InsertRow
        Inherits RDCommand
        ''' <summary>
        ''' Both lists hold the same row as their sole argument, so undo and redo differ only in the
        ''' operation names the caller pairs with this command.
        ''' </summary>
        Public Sub New(ByVal iRow As RDRow)
            Dim lParamfield As New RDParameter
            Dim lUndoparams As New SortedList
            lParamfield.Name = "iRow"
            lParamfield.Value = iRow
            lUndoparams.Add(1, lParamfield)

            Dim lParam As New RDParameter
            Dim lRedoParams As New SortedList
            lParam.Name = "iRow"
            lParam.Value = iRow
            lRedoParams.Add(1, lParam)

            'fill return value
            mCommandStruct.UndoParams = lUndoparams
            mCommandStruct.RedoParams = lRedoParams
        End Sub
    End Class
    Public Class DeleteRow
        Inherits RDCommand
        ''' <summary>
        ''' Like InsertRow, each side passes the one row under key 1.
        ''' </summary>
        Public Sub New(ByVal iRow As RDRow)
            Dim lParamfield As New RDParameter
            Dim lUndoparams As New SortedList
            lParamfield.Name = "iRow"
            lParamfield.Value = iRow
            lUndoparams.Add(1, lParamfield)

            Dim lParam As New RDParameter
            Dim lRedoParams As New SortedList
            lParam.Name = "iRow"
            lParam.Value = iRow
            lRedoParams.Add(1, lParam)

            'fill return value
            mCommandStruct.UndoParams = lUndoparams
            mCommandStruct.RedoParams = lRedoParams
        End Sub
    End Class

    Public Class SetFormat
        Inherits RDCommand

        ''' <summary>
        ''' Single-format variant: undo passes iOldValue and redo iNewValue, each as the one Format
        ''' argument.
        ''' </summary>
        Public Sub New(ByVal iOldValue As IRD_Format, ByVal iNewValue As IRD_Format)

            'define undo/redo methods
            Dim lParamOldValue As New RDParameter
            Dim lUndoparams As New SortedList
            lParamOldValue.Name = "Format"
            lParamOldValue.Value = iOldValue
            lUndoparams.Add(1, lParamOldValue)

            Dim lParamNewValue As New RDParameter
            Dim lRedoParams As New SortedList
            lParamNewValue.Name = "Format"
            lParamNewValue.Value = iNewValue
            lRedoParams.Add(1, lParamNewValue)

            'fill return value
            mCommandStruct.UndoParams = lUndoparams
            mCommandStruct.RedoParams = lRedoParams

        End Sub


        ''' <summary>
        ''' Multi-cell variant: records every cell's VisibleFormat at construction so undo can
        ''' restore each cell separately, while redo applies the same iNewFormat to all. Both
        ''' RDFormats collections use the cell's own key, so entries line up; cells keyed 1 and 2
        ''' give undo {1: format of cell 1, 2: format of cell 2} and redo {1: iNewFormat, 2:
        ''' iNewFormat}. An empty iCells yields two empty collections, still passed as one Formats
        ''' argument.
        ''' </summary>
        Public Sub New(ByVal iCells As RDCells, ByVal iNewFormat As RDbFormat)
            Dim lOldFormats As New RDFormats()
            Dim lNewFormats As New RDFormats()
            Dim lCell As RDCell
            Dim lParamOldValue As New RDParameter
            Dim lParamNewValue As New RDParameter
            Dim lUndoparams As New SortedList
            Dim lRedoParams As New SortedList

            For Each lKey As Object In iCells.Keys
                lCell = RDReportCommon.cRDCell(iCells(lKey))
                lOldFormats.Add(lKey, lCell.VisibleFormat)
                lNewFormats.Add(lKey, iNewFormat)
            Next

            lParamOldValue.Name = "Formats"
            lParamOldValue.Value = lOldFormats
            lUndoparams.Add(1, lParamOldValue)
            lParamNewValue.Name = "Formats"
            lParamNewValue.Value = lNewFormats
            lRedoParams.Add(1, lParamNewValue)

            'fill return value
            mCommandStruct.UndoParams = lUndoparams
            mCommandStruct.RedoParams = lRedoParams

        End Sub

    End Class

    Public Class SetRowHeight
        Inherits RDCommand
        ''' <summary>
        ''' Each side passes two arguments in key order, the height and then False under iFromEvent;
        ''' SetRowHeight(10, 25) undoes with (10, False) and redoes with (25, False). Key 2 must
        ''' stay above key 1 or the arguments swap places.
        ''' </summary>
        Public Sub New(ByVal iOldValue As Integer, ByVal iNewValue As Integer)
            'define undo/redo methods
            Dim lParamOldValue As RDParameter
            Dim lUndoparams As New SortedList
            lParamOldValue = New RDParameter
            lParamOldValue.Name = "Row Height"
            lParamOldValue.Value = iOldValue
            lUndoparams.Add(1, lParamOldValue)
            lParamOldValue = New RDParameter
            lParamOldValue.Name = "iFromEvent"
            lParamOldValue.Value = False
            lUndoparams.Add(2, lParamOldValue)
            Dim lParamNewValue As RDParameter
            Dim lRedoParams As New SortedList
            lParamNewValue = New RDParameter
            lParamNewValue.Name = "Row Height"
            lParamNewValue.Value = iNewValue
            lRedoParams.Add(1, lParamNewValue)
            lParamNewValue = New RDParameter
            lParamNewValue.Name = "iFromEvent"
            lParamNewValue.Value = False
            lRedoParams.Add(2, lParamNewValue)
            'fill return value
            mCommandStruct.UndoParams = lUndoparams
            mCommandStruct.RedoParams = lRedoParams
        End Sub
    End Class

    Public Class SetColumnWidth
        Inherits RDCommand
        ''' <summary>
        ''' Unlike SetRowHeight, no iFromEvent flag is added, so the target method receives the
        ''' width as its only argument.
        ''' </summary>
        Public Sub New(ByVal iOldValue As Integer, ByVal iNewValue As Integer)
            'define undo/redo methods
            Dim lParamOldValue As New RDParameter
            Dim lUndoparams As New SortedList
            lParamOldValue.Name = "Column Width"
            lParamOldValue.Value = iOldValue
            lUndoparams.Add(1, lParamOldValue)
            Dim lParamNewValue As New RDParameter
            Dim lRedoParams As New SortedList
            lParamNewValue.Name = "Column Width"
            lParamNewValue.Value = iNewValue
            lRedoParams.Add(1, lParamNewValue)
            'fill return value
            mCommandStruct.UndoParams = lUndoparams
            mCommandStruct.RedoParams = lRedoParams
        End Sub
    End Class
End Class
