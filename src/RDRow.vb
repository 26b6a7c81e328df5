' RDRow is one row of a report block, and it keeps its cells in a collection keyed by 1-based
' position. It fills that collection from the query behind its block, picking header, footer or
' detail layout from the parent row pattern's type, or it builds a blank row whose widths come
' from another row. The builder methods share a column counter passed ByRef, and
' CreateCellAndContext and the padding loops advance it, so cells are appended strictly left to
' right. Each non-empty cell gets a result-set context that records the dimension, member,
' presentation and result type it shows. The rest of the class spreads formatting, borders, height
' and width over the cells, builds the row's context menu, and serializes, clones, positions and
' merges the row.
Imports System.Xml

Imports dramevel.bi.et.ReportDesigner.RDCommon
Imports dramevel.bi.et.ReportDesigner.RDReportCommon
Imports dramevel.bi.et.analyzer
Imports dramevel.bi.et.analyzer.api

Public Class RDRow
    Inherits RDbElement

    ''' <summary>
    ''' Holds the row's cells keyed by position. Nearly every add uses Count + 1 as the key, so keys
    ''' stay 1..n only as long as cells are appended in column order. Width, Height, borders,
    ''' serialization and setCoordinates all walk this collection.
    ''' </summary>
    Private pCells As New RDCells

    ''' <summary>
    ''' Shared prefix that GenerateName puts in front of the row position. It is resolved once for
    ''' the type and then reused for every row.
    ''' </summary>
    Private Shared mNamePrefix As String = RDCommon.GetTextFromBW("015", "Row")

    ''' <summary>
    ''' Takes its level from the parent row pattern, so a row always sits at the same query nesting
    ''' level as its pattern. The level picks the branch in the Create* methods and in
    ''' CreateCellAndContext.
    ''' </summary>
    Sub New(ByVal iParent As RDRowpattern)
        pParent = iParent
        Me.Level = pParent.Level
        pExspandState = False
    End Sub

    ''' <summary>
    ''' Leaves the parent and level unset. Any method here that reads pParent, such as the Create*
    ''' builders, needs the parent assigned before it runs.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Names the row first, then either builds cells from the query or builds a blank row. For a
    ''' blank row, the section type is read only when the pattern's parent is an RDSection;
    ''' otherwise an empty string is passed on.
    ''' </summary>
    Public Sub CreateFromQuery(Optional ByVal BlankRow As Boolean = False, Optional ByVal iSuccDimStructMember As RDMember = Nothing, Optional ByVal iRowToCopy As RDRow = Nothing)
        GenerateName()

        If BlankRow = False Then
            ' The type is matched as an exact lowercase string. Any other value only reaches
            ' Debug.Fail, and the row keeps no cells.
            Select Case RDReportCommon.cRDRowPattern(pParent).Type
                Case "header"
                    CreateHeadRow()
                Case "footer"
                    CreateFootRow(iSuccDimStructMember)
                Case "detail"
                    CreateDetailRow(iSuccDimStructMember)
                Case Else
                    dramevel.bi.et.common.appl.Log.Debug.Fail("Case Else")
            End Select
        Else
            Dim lSectionType As String = ""
            If TypeOf (CType(pParent, RDRowpattern).Parent) Is RDSection Then lSectionType = CType(CType(pParent, RDRowpattern).Parent, RDSection).Type
            CreateBlankrow(lSectionType, iRowToCopy)
        End If
    End Sub

    ''' <summary>
    ''' Creates iCols empty cells keyed and positioned by the loop counter rather than by Count + 1.
    ''' The keys therefore stay contiguous only if the row has no cells yet. With iCols of zero or
    ''' less, nothing is created.
    ''' </summary>
    Public Sub CreateHeaderCells(ByVal iCols As Integer)
        Dim lCell As RDCell

        For lCellCounter As Integer = 1 To iCols
            lCell = New RDCell(Me)
            lCell.CreateEmptyCell(lCellCounter)
            lCell.SetPositionInCollection(lCellCounter)
            pCells.Add(lCellCounter, lCell)
        Next
    End Sub

    ''' <summary>
    ''' Builds a header row. At level 0 it lays out the captions of every row dimension and its
    ''' attributes, then one caption cell per member of the column structure. At deeper levels it
    ''' captions only the dimension of this level and pads the rest with empty cells up to the
    ''' block's row length.
    ''' </summary>
    Private Sub CreateHeadRow()
        Dim lStart As RDDimension
        Dim lPos As Integer = 1
        Dim lCell As RDCell
        Dim lMem As RDMember
        Dim i As Integer

        If Me.Level = 0 Then
            ' More than one column dimension only raises a message here. Building continues with
            ' the layout below.
            If GetCorrespondingBlock.Query.ColDimensions.Count > 1 Then
                Message.Error("", RDCommon.GetTextFromBW("713", "Report Desinger does not support this Query Drilldown.") _
                & ControlChars.NewLine & RDCommon.GetTextFromBW("717", "Query needs either characteristic or keyfigure structure."))
            End If

            ' lPos is passed ByRef, so each dimension's captions start where the previous
            ' dimension's cells ended.
            For Each lStart In GetCorrespondingBlock.Query.RowDimensions.Values
                InsertDimensionPresentation(lStart, lPos, Nothing, lStart.HierarchyActive)
                InsertDimensionAttributes(lStart, lPos)
            Next

            ' When the key figures are on the column axis, they must be in the first position and
            ' be a structure. Each failing case shows an error and exits, and the row keeps the
            ' cells already added.
            If GetCorrespondingBlock.Query.KeyFigDimension.Axis = BExDimension.BExAxis.COLUMN Then
                If GetCorrespondingBlock.Query.KeyFigDimension.Posit = BExDimension.BExPosition.FIRST Then
                    Dim lDimStruct As RDDimension = GetCorrespondingBlock.Query.KeyFigDimension
                    If lDimStruct.IsStructure = True Then
                        For Each lMem In lDimStruct.Members.Values
                            ' The cell gets no row dimension and the data flag set. In a header
                            ' context at level 0, that gives a ColHeadX type with the member
                            ' placed in the context's Members list.
                            CreateCellAndContext(Nothing, lPos, lMem, New RDPresentation(RDPresentation.ePresentation.TEXT), True, False)
                        Next
                    Else
                        Message.Error("", RDCommon.GetTextFromBW("720", "Inconsistency: Keyfigure Dimension is not a structure. Please check Query definition."))
                        Exit Sub
                    End If
                Else
                    Message.Error("", RDCommon.GetTextFromBW("713", "Report Desinger does not support this Query Drilldown.") _
                    & ControlChars.NewLine & RDCommon.GetTextFromBW("718", "Exactly 1 structure allowed on column axis. Remove other dimensions."))
                    Exit Sub
                End If
            Else
                ' With key figures off the column axis, the first column dimension must be a
                ' structure. Its members then become the column captions.
                Dim lDim2 As RDDimension = CType(GetCorrespondingBlock.Query.ColDimensions.Item(1), RDDimension)
                If lDim2.IsStructure Then
                    For Each lMem In lDim2.Members.Values
                        CreateCellAndContext(Nothing, lPos, lMem, New RDPresentation(RDPresentation.ePresentation.TEXT), False, False)
                    Next
                Else
                    Message.Error("", RDCommon.GetTextFromBW("713", "Report Desinger does not support this Query Drilldown.") _
                    & ControlChars.NewLine & RDCommon.GetTextFromBW("718", "Exactly 1 structure allowed on column axis. Remove other dimensions."))
                    Exit Sub
                End If
            End If
        Else
            ' Me.Level is used directly as the 1-based key into the row dimensions, so level 1
            ' captions the first row dimension.
            lStart = GetCorrespondingBlock.Query.RowDimensions.Item(Me.Level)

            'Make sure all cells that belong to the start are empty --> No dimension above --> set to empty
            For i = 1 To (lStart.StartCol - 1)
                CreateEmptyCell(i)
            Next
            ' lPos is set to StartCol explicitly, so the dimension's caption starts in its own
            ' column after the empty lead-in cells.
            lPos = lStart.StartCol
            If cRDRowPattern(pParent).StructMember Is Nothing Then
                InsertDimensionPresentation(lStart, lPos, Nothing, lStart.HierarchyActive)
            Else
                InsertDimensionPresentation(lStart, lPos, cRDRowPattern(pParent).StructMember, False)
            End If

            InsertDimensionAttributes(lStart, lPos)

            Dim lStart2 As Integer = lPos
            ' The last column a header needs is the EndCol of the last row dimension plus the
            ' member count of the first column dimension. For example, an EndCol of 3 and 4
            ' members gives lEnd = 7.
            Dim lEnd As Integer = CType(GetCorrespondingBlock.Query.RowDimensions.Item(GetCorrespondingBlock.Query.RowDimensions.Count), RDDimension).EndCol + CType(GetCorrespondingBlock.Query.ColDimensions.Item(1), RDDimension).Members.Count

            For i = lStart2 To lEnd
                lCell = New RDCell(Me)
                lCell.CreateEmptyCell(i)
                lCell.SetPositionInCollection(pCells.Count + 1)
                lCell.Name = RDCommon.GetTextFromBW("018", "Cell") & " " & lCell.PositionInCollection
                'If the first row of this element is bigger then insert an empty cells so that both rows are the same length
                If GetCorrespondingBlock.GetRows.Item(1) IsNot Nothing Then
                    If pCells.Count < CType(GetCorrespondingBlock.GetRows.Item(1), RDRow).getCells.Count Then
                        pCells.Add(pCells.Count + 1, lCell)
                        lPos += 1
                    End If
                Else
                    pCells.Add(pCells.Count + 1, lCell)
                    lPos += 1
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a footer (sum) row. At level 0 it writes the total caption for the row dimensions and
    ''' then one sum cell per column member. At deeper levels it writes a subtotal for the next row
    ''' dimension, preceded and followed by empty cells.
    ''' </summary>
    Private Sub CreateFootRow(Optional ByVal iSuccDimStructMember As RDMember = Nothing)
        Dim lDim As RDDimension
        Dim lMem As RDMember
        Dim lPos As Integer = 1

        If Me.Level = 0 Then
            For Each lDim In GetCorrespondingBlock.Query.RowDimensions.Values
                ' Only the first row dimension gets a caption cell, at column 1. The loop then
                ' fills the rest of its span, so lPos ends at EndCol + 1. For example, with an
                ' EndCol of 2, column 1 gets the caption, column 2 is empty, and lPos becomes 3.
                If lPos = 1 Then
                    If lPos <= lDim.EndCol Then
                        CreateCellAndContext(lDim, lPos, Nothing, New RDPresentation(RDPresentation.ePresentation.TEXT), False, False)
                    End If
                    For lPos = lPos To lDim.EndCol
                        CreateEmptyCell(lPos)
                    Next
                Else
                    ' Later row dimensions get a caption only when they are structures, and that
                    ' caption carries the successor structure member. Otherwise their whole
                    ' StartCol..EndCol span stays empty, and lPos ends just past it.
                    If lDim.IsStructure Then
                        CreateCellAndContext(lDim, lPos, Nothing, New RDPresentation(RDPresentation.ePresentation.TEXT), False, False, iSuccDimStructMember)
                    Else
                        For lPos = lDim.StartCol To lDim.EndCol
                            CreateEmptyCell(lPos)
                        Next
                    End If
                End If
            Next

            For Each lDim In GetCorrespondingBlock.Query.ColDimensions.Values
                For Each lMem In lDim.Members.Values
                    ' Every sum data cell at level 0 is bound to the first row dimension. For
                    ' example, if the row dimensions end at column 4, a column dimension with 3
                    ' members yields cells 5, 6 and 7.
                    CreateCellAndContext(CType(GetCorrespondingBlock.Query.RowDimensions.Item(1), RDDimension), lPos, lMem, New RDPresentation(RDPresentation.ePresentation.TEXT), True, False, iSuccDimStructMember)
                Next
            Next
        Else
            ' Sum Row(s) 
            lDim = cRDRowPattern(pParent).RowDimension
            ' Columns belonging to this pattern's own row dimension stay empty in a subtotal row.
            For lPos = 1 To lDim.EndCol
                CreateEmptyCell(lPos)
            Next

            Dim lKeyDim As RDDimension
            ' The subtotal is for the dimension one level deeper (key Level + 1). Its caption is
            ' written only if lPos still lies inside that dimension's span.
            lKeyDim = CType(GetCorrespondingBlock.Query.RowDimensions.Item(Me.Level + 1), RDDimension)
            If lPos <= lKeyDim.EndCol Then
                CreateCellAndContext(lKeyDim, lPos, Nothing, New RDPresentation(RDPresentation.ePresentation.TEXT), False, False)
            End If

            ' A structure at Level + 2 gets its own caption right after the subtotal dimension's
            ' span. This lets the footer carry the successor structure member.
            If (Me.Level + 2) <= GetCorrespondingBlock.Query.RowDimensions.Count Then
                Dim lStructDim As RDDimension = CType(GetCorrespondingBlock.Query.RowDimensions.Item(Me.Level + 2), RDDimension)

                If lStructDim.IsStructure = True Then
                    For lPos = lPos To lKeyDim.EndCol
                        CreateEmptyCell(lPos)
                    Next

                    CreateCellAndContext(lStructDim, lPos, Nothing, New RDPresentation(RDPresentation.ePresentation.TEXT), False, False, iSuccDimStructMember)
                End If

            End If

            ' Pads up to the EndCol of the last row dimension. If lPos is already past it, the
            ' loop does not run and lPos stays unchanged.
            For lPos = lPos To CType(GetCorrespondingBlock.Query.RowDimensions.Item(GetCorrespondingBlock.Query.RowDimensions.Count), RDDimension).EndCol
                CreateEmptyCell(lPos)
            Next

            ' Data cells use the subtotal dimension as their row dimension. If neither the key
            ' figures nor the first column dimension supply a structure, a modal message appears
            ' and the row gets no data cells.
            If GetCorrespondingBlock.Query.KeyFigDimension.Axis = BExDimension.BExAxis.COLUMN Then
                For Each lMem In GetCorrespondingBlock.Query.KeyFigDimension.Members.Values
                    CreateCellAndContext(lKeyDim, lPos, lMem, New RDPresentation(RDPresentation.ePresentation.TEXT), True, False, iSuccDimStructMember)
                Next
            Else
                Dim lDim2 As RDDimension = CType(GetCorrespondingBlock.Query.ColDimensions.Item(1), RDDimension)
                If lDim2.IsStructure Then
                    For Each lMem In lDim2.Members.Values
                        CreateCellAndContext(lKeyDim, lPos, lMem, New RDPresentation(RDPresentation.ePresentation.TEXT), True, False, iSuccDimStructMember)
                    Next
                Else
                    ' Unlike the header branch, this path does not exit. The row simply ends after
                    ' its padding cells.
                    MsgBox(RDCommon.GetTextFromBW("713", "Report Desinger does not support this Query Drilldown.") _
                    & ControlChars.NewLine & RDCommon.GetTextFromBW("718", "Exactly 1 structure allowed on column axis. Remove other dimensions."), MsgBoxStyle.Exclamation, RDReportCommon.BExRD)
                End If
            End If

        End If
    End Sub


    ''' <summary>
    ''' Builds a detail row for the row dimension whose key is the level of the pattern's parent. It
    ''' writes empty cells before that dimension, then its presentation and attribute cells, then
    ''' padding to its EndCol, then one data cell per member of the first column dimension.
    ''' </summary>
    Private Sub CreateDetailRow(Optional ByVal iMember As RDMember = Nothing)
        Dim lDimInRowCont As RDDimension
        Dim lDim As RDDimension
        Dim lMem As RDMember
        Dim lPos As Integer
        Dim i As Integer

        lDimInRowCont = CType(GetCorrespondingBlock.Query.RowDimensions.Item(CType(pParent, RDRowpattern).Parent.Level), RDDimension)

        'Make sure all cells that belong to the start are empty --> No dimension above --> set to empty
        For i = 1 To (lDimInRowCont.StartCol - 1)
            ' When the loop finishes, i holds StartCol (or 1 when StartCol is 1), and it serves as
            ' the starting column below.
            CreateEmptyCell(i)
        Next
        ' Hierarchy display is used only for a plain characteristic without a structure member.
        ' Otherwise the given member is shown with hierarchy turned off.
        If cRDRowPattern(pParent).RowDimension.IsStructure = False And cRDRowPattern(Me.Parent).StructMember Is Nothing Then
            InsertDimensionPresentation(lDimInRowCont, i, Nothing, lDimInRowCont.HierarchyActive)
        Else
            InsertDimensionPresentation(lDimInRowCont, i, iMember, False)
        End If

        InsertDimensionAttributes(lDimInRowCont, i)

        ' After the attribute cells, the dimension's remaining span is filled, which leaves lPos
        ' at EndCol + 1 for the data cells.
        For lPos = i To lDimInRowCont.EndCol
            CreateEmptyCell(lPos)
        Next

        lDim = CType(GetCorrespondingBlock.Query.ColDimensions.Item(1), RDDimension)

        For Each lMem In lDim.Members.Values
            ' iMember is also passed as the successor structure member, so each data context
            ' combines the column member with this row's member.
            CreateCellAndContext(lDimInRowCont, lPos, lMem, New RDPresentation(RDPresentation.ePresentation.TEXT), True, False, iMember)
        Next
    End Sub

    ''' <summary>
    ''' The key is always Count + 1, whatever iPos is. Callers must therefore call this in column
    ''' order for keys and positions to match.
    ''' </summary>
    Private Sub CreateEmptyCell(ByVal iPos As Integer)
        Dim lCell As New RDCell(Me)
        lCell.CreateEmptyCell(iPos)
        lCell.Name = RDCommon.GetTextFromBW("018", "Cell") & " " & lCell.PositionInCollection
        pCells.Add(pCells.Count + 1, lCell)
    End Sub

    ''' <summary>
    ''' Adds one cell per presentation of the dimension and advances iCol by one per presentation.
    ''' At level 0 only the first slot (iCol equal to StartCol) gets a text caption, and the others
    ''' stay empty. For example, 2 presentations starting at column 1 give a caption at 1 and an
    ''' empty cell at 2. Deeper levels get one cell per presentation, each using that presentation.
    ''' </summary>
    Private Sub InsertDimensionPresentation(ByVal iRowDimension As RDDimension, ByRef iCol As Integer, ByVal iMember As RDMember, ByVal iHierActive As Boolean)
        Dim lPresentation As RDPresentation

        For Each lPresentation In iRowDimension.Presentations
            If Me.Level = 0 Then
                If iCol = iRowDimension.StartCol Then
                    CreateCellAndContext(iRowDimension, iCol, iMember, New RDPresentation(RDPresentation.ePresentation.TEXT), False, iHierActive)
                Else
                    CreateEmptyCell(iCol)
                    iCol += 1
                End If
            Else
                CreateCellAndContext(iRowDimension, iCol, iMember, cRDPresentation(lPresentation), False, iHierActive)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds the cell's result-set context and appends the cell at the next key. The ByRef iCol is
    ''' advanced, which is how every builder moves to the next column. The context type follows the
    ''' section: footer gives Sum, and detail gives Data or DimensionY. A header at level 0 gives
    ''' ColHeadX without a row dimension and ColHeadY with one; any deeper level gives DimensionY or
    ''' Data.
    ''' </summary>
    Private Sub CreateCellAndContext(ByVal iRowDimension As RDDimension, ByRef iCol As Integer, ByVal iMember As RDMember, ByVal iPresentation As RDPresentation, ByVal iIsDataCell As Boolean, ByVal iHierNode As Boolean, Optional ByVal iSuccDimStructMember As RDMember = Nothing, Optional ByVal iAttribute As RDAttribute = Nothing)
        Dim lCell As RDCell
        Dim lRowDimContext As RDResultSetContext
        Dim lHierNode As RDHierNode

        lRowDimContext = New RDResultSetContext
        With lRowDimContext

            ' Only deeper levels carry a hierarchy node. A Clone of the pattern's node is stored,
            ' not the node itself. If the pattern has no node, the context gets none.
            If iHierNode And Me.Level > 0 Then
                lHierNode = cRDRowPattern(Me.Parent).HierNode
                If lHierNode IsNot Nothing Then
                    .HierNode = lHierNode.Clone
                Else
                    dramevel.bi.et.common.appl.Log.Debug.StopHere("HierNode is Nothing")
                End If
            End If

            .RowDimension = iRowDimension
            .IsDataCell = iIsDataCell
            .SectionType = cRDRowPattern(pParent).Type
            .QueryID = Me.GetCorrespondingBlock.Query.QueryID
            .Presentation = iPresentation

            ' IsAttribute is True exactly when an attribute is passed, which only
            ' InsertDimensionAttributes does.
            .IsAttribute = CBool(iAttribute IsNot Nothing)
            .Attribute = iAttribute
            If .SectionType = "footer" Then
                .Type = RDResultSetContext.ResultSetType.Sum
                If iMember IsNot Nothing Then
                    ' For data cells, the member goes into Members alongside the first column
                    ' dimension, and MemberX gets the successor structure member. For caption
                    ' cells, the member itself becomes MemberX.
                    If .IsDataCell Then
                        .Members.Add(iMember)
                        .ColDimensions.Add(Me.GetCorrespondingBlock.Query.ColDimensions.Item(1))
                        .MemberX = iSuccDimStructMember
                    Else
                        .MemberX = iMember
                    End If
                Else
                    .MemberX = iSuccDimStructMember ' Pfad zur SummenZeile
                End If
            ElseIf .SectionType = "detail" Then
                If iIsDataCell Then
                    .Type = RDResultSetContext.ResultSetType.Data
                Else
                    .Type = RDResultSetContext.ResultSetType.DimensionY
                End If

                If iMember IsNot Nothing Then
                    If .IsDataCell Then
                        .Members.Add(iMember)
                        .ColDimensions.Add(CType(Me.GetCorrespondingBlock.Query.ColDimensions.Item(1), RDDimension))
                        .MemberX = iSuccDimStructMember
                    Else
                        .MemberX = iMember
                    End If
                End If
            ElseIf Me.Level = 0 Then
                If .RowDimension Is Nothing Then
                    .Type = RDResultSetContext.ResultSetType.ColHeadX
                Else
                    .Type = RDResultSetContext.ResultSetType.ColHeadY
                End If

                If iMember IsNot Nothing Then
                    ' In a level 0 header, column captions have no row dimension and list their
                    ' member. Row dimension captions put it in MemberX instead.
                    If .RowDimension Is Nothing Then
                        .Members.Add(iMember)
                        .ColDimensions.Add(CType(Me.GetCorrespondingBlock.Query.ColDimensions.Item(1), RDDimension))
                    Else
                        .MemberX = iMember
                    End If
                End If
            Else
                If .IsDataCell = False Then
                    .Type = RDResultSetContext.ResultSetType.DimensionY
                Else
                    .Type = RDResultSetContext.ResultSetType.Data
                End If

                If iMember IsNot Nothing Then
                    If .IsDataCell Then
                        .Members.Add(iMember)
                        .ColDimensions.Add(CType(Me.GetCorrespondingBlock.Query.ColDimensions.Item(1), RDDimension))
                        .MemberX = iSuccDimStructMember
                    Else
                        .MemberX = iMember
                    End If
                End If
            End If
        End With

        ' The cell reads its position from iCol, but its collection key is Count + 1, so both only
        ' match when cells are appended in order.
        lCell = New RDCell(Me)
        lCell.CreateFromQuery(iCol, lRowDimContext)
        lCell.Name = RDCommon.GetTextFromBW("018", "Cell") & " " & lCell.PositionInCollection
        pCells.Add(pCells.Count + 1, lCell)

        iCol += 1
    End Sub

    ''' <summary>
    ''' Adds cells for each visible attribute and advances iCol per presentation. At level 0,
    ''' lColStart is reset after each attribute, so each attribute gets one caption followed by
    ''' empty cells. For example, starting at 4, attribute A with 2 presentations and B with 1 give
    ''' a caption at 4, an empty cell at 5, a caption at 6, and iCol ends at 7. Invisible attributes
    ''' add nothing.
    ''' </summary>
    Private Sub InsertDimensionAttributes(ByVal iRowDimension As RDDimension, ByRef iCol As Integer)
        Dim lAttrib As RDAttribute
        Dim lPresentation As RDPresentation
        Dim lColStart As Integer

        lColStart = iCol
        For Each lAttrib In iRowDimension.Attributes.Values
            If lAttrib.Visible Then
                For Each lPresentation In lAttrib.Presentations
                    If Me.Level = 0 Then
                        If iCol = lColStart Then
                            CreateCellAndContext(iRowDimension, iCol, Nothing, New RDPresentation(RDPresentation.ePresentation.TEXT), False, False, Nothing, lAttrib)
                        Else
                            CreateEmptyCell(iCol)
                            iCol += 1
                        End If
                    Else
                        CreateCellAndContext(iRowDimension, iCol, Nothing, cRDPresentation(lPresentation), False, False, Nothing, lAttrib)
                    End If
                Next
            End If
            lColStart = iCol
        Next

    End Sub

    ''' <summary>
    ''' Makes the blank row as long as row 1 of the parent pattern. If reading that row throws, the
    ''' exception is logged, the count stays 0, and the row gets no cells.
    ''' </summary>
    Private Sub CreateBlankrow(ByVal iContext As String, ByVal iRowToCopy As RDRow)

        Dim i As Integer
        Dim lCell As RDCell
        Dim lLastRow As RDRow

        GenerateName()
        Dim lAnzahl As Integer
        Try
            lAnzahl = cRDRow(cRDRowPattern(pParent).GetRows.Item(1)).getCells.Count
        Catch ex As Exception
            dramevel.bi.et.common.appl.Log.Debug.Exception(ex, "Error in CreateBlankRow")
        End Try

        For i = 1 To lAnzahl
            CreateEmptyCell(i)
            lCell = cRDCell(pCells.Item(i))  'CreateEmptyCell wurde gerade aufgerufen --> Item ist immer dabei
            If iRowToCopy Is Nothing Then
                ' Without a row to copy, the widths come from the row just before this one. That
                ' requires the row's position to be set and greater than 1.
                lLastRow = cRDRow(cRDRowPattern(Parent).GetRows.Item(PositionInCollection - 1))
                lCell.Width = cRDCell(lLastRow.pCells.Item(i)).Width
            Else
                ' With a row to copy, each cell takes its width, and its own format when that cell
                ' has one. Cells are matched by the same key i, so the source row needs at least
                ' as many cells.
                lCell.Width = cRDCell(iRowToCopy.pCells.Item(i)).Width
                If Not cRDCell(iRowToCopy.pCells.Item(i)).OwnFormat Is Nothing Then
                    lCell.Format = cRDCell(iRowToCopy.pCells.Item(i)).OwnFormat
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' In merged-formatting mode the getter returns the row's own format object after initializing
    ''' it; no copy is made, so ClearGuids acts on that object. Otherwise it clones the visible
    ''' format and folds every cell's format into it with AddFormat.
    ''' </summary>
    Public Overrides Property Format() As RDFormat
        Get
            Dim lNewFormat As RDFormat = Nothing

            If RDReportCommon.UseMergedFormating Then
                Initializeformatifnotyetdone()
                lNewFormat = OwnFormat
                'Need to add format of children (not for ToolbarFormat!!)
            Else
                lNewFormat = VisibleFormat.Clone()
            End If
            lNewFormat.ClearGuids()

            If RDReportCommon.UseMergedFormating = False Then
                For Each lEntry As DictionaryEntry In Me.GetChildCollection
                    lNewFormat.AddFormat(cRDCell(lEntry.Value).Format)
                Next
            End If

            Return lNewFormat
        End Get

        Set(ByVal value As RDFormat)
            ' In merged mode, a null or empty value removes the row's own format, and any other
            ' value is stored as a clone. Otherwise the row keeps nothing itself and hands the
            ' value to every cell.
            If RDReportCommon.UseMergedFormating Then
                If value Is Nothing OrElse value.IsEmpty Then
                    Me.OwnFormat = Nothing
                Else
                    Me.OwnFormat = value.Clone()
                End If
            Else
                For Each lEntry As DictionaryEntry In Me.GetChildCollection
                    cRDCell(lEntry.Value).Format = value
                Next
            End If
        End Set

    End Property

    ''' <summary>
    ''' Follows the same pattern as Format, but starts from the toolbar format and folds in each
    ''' cell's toolbar format.
    ''' </summary>
    Public Overrides ReadOnly Property FormatForToolbarCommands() As RDFormat
        Get
            Dim lNewFormat As RDFormat = Nothing

            If RDReportCommon.UseMergedFormating Then
                Initializeformatifnotyetdone()
                lNewFormat = OwnFormat
                'Need to add format of children (not for ToolbarFormat!!)
            Else
                lNewFormat = ToolbarFormat.Clone()
            End If
            lNewFormat.ClearGuids()

            If RDReportCommon.UseMergedFormating = False Then
                For Each lEntry As DictionaryEntry In Me.GetChildCollection
                    lNewFormat.AddFormat(cRDCell(lEntry.Value).FormatForToolbarCommands)
                Next
            End If

            Return lNewFormat
        End Get
    End Property

    ''' <summary>
    ''' Top and Bottom borders go on every cell, Left only on the first cell and Right only on the
    ''' last, with Left and Right skipped on an empty row. All and None both recurse into the four
    ''' sides with the given style. Any other orientation is only traced.
    ''' </summary>
    Overrides Sub applyOuterBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        Dim lCells As RDCells
        Dim lCell As RDCell

        lCells = getCells
        Select Case iBorderType
            Case RDReportCommon.eBorderOrientation.Top
                For Each lCell In lCells.Values
                    lCell.Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Top, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next lCell
            Case RDReportCommon.eBorderOrientation.Bottom
                For Each lCell In lCells.Values
                    lCell.Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Bottom, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next lCell
            Case RDReportCommon.eBorderOrientation.Left
                If lCells.Count > 0 Then cRDCell(lCells.Item(1)).Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
            Case RDReportCommon.eBorderOrientation.Right
                If lCells.Count > 0 Then cRDCell(lCells.Item(lCells.Count)).Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
            Case RDReportCommon.eBorderOrientation.All, RDReportCommon.eBorderOrientation.None
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Top, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Bottom, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                ApplyOuterBorders(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
            Case Else
                dramevel.bi.et.common.appl.Log.Trace.Fail("NI")
        End Select

    End Sub

    ''' <summary>
    ''' Internal borders sit between cells. Left goes on cells 2..n and Right on cells 1..n-1, so
    ''' the row's outer edges are untouched, and a one-cell row gets none. Top and Bottom fall to
    ''' the trace, matching HasHorizontalInternalBorders returning False.
    ''' </summary>
    Overrides Sub applyInternalBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, Optional ByVal lUserDefinedBorderStyle As Boolean = True, Optional ByVal lUserDefinedBorderWidth As Boolean = True, Optional ByVal lUserDefinedBorderColor As Boolean = True, Optional ByVal lUserDefinedPadding As Boolean = True)
        Dim lCells As RDCells
        Dim lCount As Integer
        Dim i As Integer

        lCells = getCells
        Select Case iBorderType
            Case RDReportCommon.eBorderOrientation.Left
                lCount = lCells.Count
                For i = 2 To lCount
                    cRDCell(lCells.Item(i)).Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Left, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case RDReportCommon.eBorderOrientation.Right
                lCount = lCells.Count - 1
                For i = 1 To lCount
                    cRDCell(lCells.Item(i)).Format.CellStyle.DefineBorder(RDReportCommon.eBorderOrientation.Right, lStyle, lWidth, lColor, lPadding, lUserDefinedBorderStyle, lUserDefinedBorderWidth, lUserDefinedBorderColor, lUserDefinedPadding)
                Next
            Case Else
                dramevel.bi.et.common.appl.Log.Trace.Fail("NI")
        End Select
    End Sub

    Public ReadOnly Property getCells() As RDCells
        Get
            Return pCells
        End Get
    End Property

    Public Overrides ReadOnly Property getDetailType() As String
        Get
            Return Parent.getDetailType
        End Get
    End Property

    ''' <summary>
    ''' Returns the node built in setCoordinates, which is Nothing until that has run once.
    ''' </summary>
    Public Overrides ReadOnly Property GetTreenode() As Syncfusion.Windows.Forms.Tools.TreeNodeAdv
        Get
            Return pTreeNode
        End Get
    End Property

    Overrides ReadOnly Property GetTypeofMe() As System.Type
        Get
            Return GetType(RDRow)
        End Get
    End Property

    ''' <summary>
    ''' The row's height is that of its first cell, read by zero-based index, while Item uses the
    ''' 1-based key. An empty row reports -1. The setter writes the height to every cell.
    ''' </summary>
    Public Overrides Property Height() As Integer
        Get
            If pCells.Count > 0 Then
                Return cRDCell(pCells.GetByIndex(0)).Height
            Else
                dramevel.bi.et.common.appl.Log.Debug.Fail("no cells?")
                Return -1
            End If
        End Get
        Set(ByVal Value As Integer)
            For Each lCell As RDCell In Me.getCells.Values
                lCell.Height = Value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Undo and redo target of RDCommand.SetRowHeight. iFromEvent would tell that the grid shows
    ''' the height already; undo and redo pass False and redraw afterwards.
    ''' </summary>
    Public Sub SetHeight(ByVal iHeight As Integer, ByVal iFromEvent As Boolean)
        Height = iHeight
    End Sub

    ''' <summary>The undo command of a height change of this row.</summary>
    Friend Function SetHeightCommand(ByVal iNewHeight As Integer) As RDCommandObject
        ' Reads the current Height as the old value for undo. It must therefore be called before
        ' the height changes, as ContextMenu_SetHeight does.
        Return New RDCommandObject(Me, RDCommon.GetTextFromBW("406", "Height"), "SetHeight", "SetHeight", New RDCommand.SetRowHeight(Height, iNewHeight).GetParams)
    End Function

    ''' <summary>
    ''' Width is the sum of the cell widths. The setter splits a positive value evenly with CInt,
    ''' which rounds half to even. For example, 100 over 3 cells gives 33 each (99 in total), and 5
    ''' over 2 gives 2 each. A value of zero or less sets each cell to 1.
    ''' </summary>
    Public Overrides Property Width() As Integer
        Get
            Dim w As Integer = 0
            Dim lCell As RDCell
            For Each lCell In Me.getCells.Values
                w += lCell.Width
            Next
            Return w
        End Get
        Set(ByVal Value As Integer)
            Dim w As Integer
            If Value > 0 AndAlso getCells.Count > 0 Then
                w = CInt(Value / getCells.Count)
            Else
                w = 1
            End If

            For Each lCell As RDCell In Me.getCells.Values
                lCell.Width = w
            Next
        End Set
    End Property

    Public ReadOnly Property GetRowPattern() As RDRowpattern
        Get
            Return cRDRowPattern(Me.Parent)
        End Get
    End Property

    Overrides ReadOnly Property GetChildCollection() As IRD_Elements
        Get
            Return pCells
        End Get
    End Property

    Overrides ReadOnly Property SectionType() As String
        Get
            Return Parent.SectionType
        End Get
    End Property

    ''' <summary>
    ''' Setting the position does not write the field here. It asks the parent to move this row from
    ''' its current position to the new one.
    ''' </summary>
    Overrides Property PositionInCollection() As Integer
        Get
            Return pPositionInCollection
        End Get
        Set(ByVal Value As Integer)
            Parent.MoveChild(PositionInCollection, Value)
        End Set
    End Property

    Public Overrides ReadOnly Property CanFormat() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanBorder() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanCopy() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Only a selection can be pasted into a row.
    ''' </summary>
    Public Overrides ReadOnly Property CanPasteInto(ByVal iElement As IRD_Element) As Boolean
        Get
            If TypeOf (iElement) Is RDSelection Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property CanDelete() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasHorizontalInternalBorders() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasVerticalInternalBorders() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Stops at the first cell that has components. HasMergedCells below scans every cell but gives
    ''' the same kind of any-cell result.
    ''' </summary>
    Public Overrides ReadOnly Property HasComponents() As Boolean
        Get
            Dim lHasComponents As Boolean
            For Each lCell As DictionaryEntry In Me.GetChildCollection
                lHasComponents = lHasComponents OrElse cRDbElement(lCell.Value).HasComponents
                If lHasComponents Then Exit For
            Next lCell
            Return lHasComponents
        End Get
    End Property

    Public Overrides ReadOnly Property HasMergedCells() As Boolean
        Get
            Dim lhasmerged As Boolean
            For Each lCell As DictionaryEntry In Me.GetChildCollection
                lhasmerged = lhasmerged OrElse cRDbElement(lCell.Value).HasMergedCells
            Next lCell
            Return lhasmerged
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the popup menu on every call. Debug mode adds a properties item, a height dialog
    ''' and an Insert submenu for rows above and below. Merge appears only when the row can merge.
    ''' The format items are then moved in from the format's own menu, and a trace listener is
    ''' attached when recording is on.
    ''' </summary>
    Friend Overrides Sub CreateContextMenu()
        Dim lNewItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        Dim lSubMItem As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
        Dim lFormat As RDFormat
        Dim lCanEditTextStyle As Boolean

        pContextMenu = New Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
        pContextMenu.ParentBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem("") '12/2004 Neu ReportDesigner V1.0 (neues Control)

        AddCopyPasteMenu()
        If RDCommon.DebugMode = True Then
            Dim lProperty As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem = GetElementPropertiesItem()
            pContextMenu.ParentBarItem.Items.Add(lProperty)

            'Show Height (only in Debug)
            lNewItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lNewItem.Text = RDCommon.GetTextFromBW("406", "Height") & "..."
            AddHandler lNewItem.Click, AddressOf Me.ContextMenu_SetHeight
            pContextMenu.ParentBarItem.Items.Add(lNewItem)
            pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))
        End If

        If CanMerge Then
            lNewItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lNewItem.Text = RDCommon.GetTextFromBW("266", "Merge Cells")
            lNewItem.ImageList = RDCommon.GlobalImageList
            ' ImageIndex values point into the shared global image list.
            lNewItem.ImageIndex = 181
            AddHandler lNewItem.Click, AddressOf Me.MergeRow
            pContextMenu.ParentBarItem.Items.Add(lNewItem)
            pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))
        End If

        lSubMItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem

        If RDCommon.DebugMode = True Then
            lSubMItem.Text = GetTextFromBW("250", "Insert")
            pContextMenu.ParentBarItem.Items.Add(lSubMItem)

            lNewItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lNewItem.Text = RDCommon.GetTextFromBW("003", "Insert Row") & " " & RDCommon.GetTextFromBW("041", "(above)")
            AddHandler lNewItem.Click, AddressOf Me.ContextMenuInsertRowAbove
            lSubMItem.Items.Add(lNewItem)

            lNewItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lNewItem.Text = RDCommon.GetTextFromBW("003", "Insert Row") & " " & RDCommon.GetTextFromBW("042", "(below)")
            AddHandler lNewItem.Click, AddressOf Me.ContextMenuInsertRowBelow
            lSubMItem.Items.Add(lNewItem)
        End If
        lNewItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        lNewItem.Text = RDCommon.GetTextFromBW("229", "Insert Rows") & "..."
        AddHandler lNewItem.Click, AddressOf Me.ContextMenuInsertRows
        If RDCommon.DebugMode = True Then
            ' In debug mode "Insert Rows" joins the Insert submenu; otherwise it sits directly in
            ' the main menu.
            lSubMItem.Items.Add(lNewItem)
        Else
            pContextMenu.ParentBarItem.Items.Add(lNewItem)
        End If

        pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))

        lNewItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        lNewItem.Text = RDCommon.GetTextFromBW("007", "Delete Row")
        lNewItem.ImageList = RDCommon.GlobalImageList
        lNewItem.ImageIndex = 10
        AddHandler lNewItem.Click, AddressOf Me.ContextMenuDeleteRow
        pContextMenu.ParentBarItem.Items.Add(lNewItem)

        'In 2.0 is another command Delete Contents. This means that the contents of the column are deleted but the components are kept without contents.

        lNewItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        ' Adds a "Delete Contents" entry, a separate action from deleting the row.
        lNewItem.Text = RDCommon.GetTextFromBW("456", "Delete Contents") & "..."
        AddHandler lNewItem.Click, AddressOf Me.ContextMenuDeleteContent_Event
        pContextMenu.ParentBarItem.Items.Add(lNewItem)

        pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))

        lFormat = Me.ToolbarFormat(True)

        ' Text style editing is offered only when at least one cell has components.
        lCanEditTextStyle = True
        If lCanEditTextStyle = True AndAlso Me.HasComponents = False Then
            lCanEditTextStyle = False
        End If
        lFormat.CanEditTextStyle = lCanEditTextStyle

        If Not lFormat Is Nothing Then
            Dim lTempmenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu = lFormat.CreateFormatContextMenu(True, lCanEditTextStyle)
            ' Moves items one at a time by removing index 0 and adding it here. This keeps their
            ' order and ends when the temporary menu is empty.
            Do While lTempmenu.ParentBarItem.Items.Count > 0
                Dim lTempItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem = lTempmenu.ParentBarItem.Items.Item(0)
                lTempmenu.ParentBarItem.Items.Remove(lTempItem)
                pContextMenu.ParentBarItem.Items.Add(lTempItem)
            Loop
        End If

        If RDCommon.Trace.Recorder.RecordTrace = True Then
            ' The trace key combines the block position and the row's top grid coordinate.
            RDCommon.Trace.Recorder.AddTraceListener(pContextMenu, "ROW", Me.GetCorrespondingBlock.PositionInCollection.ToString, Me.GetCoordinates.Top.ToString, "X")
        End If
    End Sub

    Private Sub ContextMenuInsertRowBelow(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Below inserts at the next position, while Above (next method) inserts at this row's own
        ' position.
        RDReportCommon.cRDRowPattern(pParent).InsertRow(Nothing, Me, RDReportCommon.InsertDirection.Below, PositionInCollection + 1)
    End Sub

    Private Sub ContextMenuInsertRowAbove(ByVal sender As Object, ByVal e As System.EventArgs)
        RDReportCommon.cRDRowPattern(pParent).InsertRow(Nothing, Me, RDReportCommon.InsertDirection.Above, PositionInCollection)
    End Sub

    Private Sub ContextMenuInsertRows(ByVal sender As Object, ByVal e As System.EventArgs)
        RDReportCommon.cRDRowPattern(pParent).InsertRows(Nothing, Me, PositionInCollection)
    End Sub

    ''' <summary>
    ''' Refuses to delete when any cell is a merge master. The last row of a block cannot be removed
    ''' alone: after confirmation the whole block is selected and then deleted. Any other row is
    ''' removed through its pattern.
    ''' </summary>
    Sub ContextMenuDeleteRow(ByVal sender As Object, ByVal e As EventArgs)
        Dim lCells As RDCell
        'Are there cells that are merged?
        For Each lCells In pCells.Values
            If lCells.isMergedMaster Then
                Message.Info(RDCommon.GetTextFromBW("771", "Delete Row"), RDCommon.GetTextFromBW("767", "Action cannot be performed.") & ControlChars.NewLine & RDCommon.GetTextFromBW("768", "Area contains merged cells."))
                Exit Sub
            End If
        Next

        If GetCorrespondingBlock.GetRows.Count = 1 Then
            Dim lText As String
            lText = RDCommon.GetTextFromBW("609", "This is the last row in this section.") & ControlChars.NewLine & RDCommon.GetTextFromBW("605", "Do you really want to delete this Section?")
            If Message.QuestionYesNo(RDCommon.GetTextFromBW("090", "Delete Report Section"), lText) = MsgBoxResult.Yes Then

                ' The selection is pointed at the block first, so the block delete that follows
                ' runs with the block selected.
                RDReportCommon.Controller.RDControl.MainDocument.CurrentSelection = New RDSelection(Me.GetCorrespondingBlock)
                RDReportCommon.Controller.DeleteBlock(False)
            End If
        Else
            cRDRowPattern(pParent).DeleteRow(Me)
        End If

    End Sub

    Private Sub ContextMenuSaveAsReusableElement(ByVal sender As Object, ByVal e As System.EventArgs)
        RDReportCommon.OnSaveAsReusableElement(Me)
    End Sub

    Private Sub ContextMenuOpenReusableElement(ByVal sender As Object, ByVal e As System.EventArgs)
        RDReportCommon.OnOpenReusableElement(Me)
    End Sub

    ''' <summary>
    ''' Asks for a new height, with the current height as the default. Non-integer input and values
    ''' of zero or less are rejected with a message, and an unchanged value does nothing. The undo
    ''' command is built before the height is set, so it records the old value, and the redraw
    ''' notice carries it.
    ''' </summary>
    Private Sub ContextMenu_SetHeight(ByVal sender As Object, ByVal e As EventArgs)
        Dim lNewValue As String
        Dim lValue As Integer

        Try
            lNewValue = Message.Input(RDCommon.GetTextFromBW("406", "Height"), RDCommon.GetTextFromBW("UT?", "Input new height (in pixels)"), Me.Height)
            lValue = Me.Height
            Try
                lValue = Integer.Parse(lNewValue)
            Catch ex As Exception
                Message.Info(RDCommon.GetTextFromBW("406", "Height"), RDCommon.GetTextFromBW("UT?", "New value is incorrect. Integer value is required."))
                Exit Sub
            End Try

            If lValue <= 0 Then
                Message.Info(RDCommon.GetTextFromBW("406", "Height"), RDCommon.GetTextFromBW("UT?", "New value is incorrect. Value must be greater than 0."))
                Exit Sub
            End If

            If Me.Height <> lValue Then
                Dim lCommand As RDCommandObject = SetHeightCommand(lValue)
                Me.Height = lValue
                RDReportCommon.OnElementChanged(RedrawMode.HEIGHT_REDRAW, GetCorrespondingBlock, lCommand)
            End If


        Catch ex As Exception
            ' Any other failure in the dialog is only logged, and the height stays as it was.
            dramevel.bi.et.common.appl.Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    '============================================================
    '= Override From RDbElement

    Overrides Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As XmlElement)
        ' Writes a lowercase "row" element into the report document, containing the cells' XML
        ' only. It is a different format from the "Row" node that GetSerializedNode writes and
        ' Deserialize reads.
        Dim lRowpatternSerializedNode As XmlElement

        lRowpatternSerializedNode = RDReportCommon.RIXMLDocument.CreateElement("row")

        pCells.Append_XML(lVersion, lRowpatternSerializedNode)
        iParentNode.AppendChild(lRowpatternSerializedNode)

    End Sub

    ''' <summary>
    ''' Restores the base properties, then one cell per "Cell" child in document order, each keyed
    ''' at Count + 1. Cells are appended to any the row already has, so it expects a fresh row.
    ''' </summary>
    Overrides Sub Deserialize(ByVal iNode As XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement)

        DeserializeBase(iNode, iClone)

        Dim lCell As RDCell
        Dim lCellNode As XmlElement
        Dim lCellColl As XmlNodeList

        lCellColl = iNode.SelectNodes("Cell")
        For Each lCellNode In lCellColl
            lCell = New RDCell(Me)
            lCell.Deserialize(lCellNode, iClone, Me)
            Me.pCells.Add(Me.pCells.Count + 1, lCell)

        Next lCellNode

    End Sub

    ''' <summary>
    ''' Mirrors Deserialize: a "Row" element with the base properties and each cell's node in
    ''' collection order. Clone relies on this round trip.
    ''' </summary>
    Overrides ReadOnly Property GetSerializedNode() As XmlElement
        Get
            Dim lSectionSerializedNode As XmlElement

            lSectionSerializedNode = SerializeXMLDocument.CreateElement("Row")


            SerializeBase(lSectionSerializedNode)

            Dim lCell As RDCell

            For Each lCell In Me.pCells.Values
                lSectionSerializedNode.AppendChild(lCell.GetSerializedNode)
            Next lCell
            Return lSectionSerializedNode

        End Get
    End Property

    '============================================================

    Private Sub GenerateName()
        ' Builds the name from the prefix, a space and the current position. setCoordinates calls
        ' this again so the name follows moves.
        Name = mNamePrefix & " " & PositionInCollection
    End Sub

    ''' <summary>
    ''' Appends the cell at the end, giving it the next position and key.
    ''' </summary>
    Public Sub AddCell(ByVal lCell As RDCell)
        lCell.SetPositionInCollection(pCells.Count + 1)
        pCells.Add(pCells.Count + 1, lCell)
    End Sub

    Public Sub InsertColumn(ByVal iColumn As Integer, Optional ByVal iLocation As RDReportCommon.InsertDirection = RDReportCommon.InsertDirection.Right, Optional ByVal iWidth As Integer = -1)
        ' Das haelt natuerlich nicht wirklich die Row zusammen. Es fehlt die Verbindung zur RowDimension und zur KeyFigDimension
        ' Es geht hier nur um die Anzahl der Spalten (kann bei Struktur unterschiedlich sein)
        ' Eine neue Spalte erzeugen
        Dim lSource As RDCell
        ' Right inserts after iColumn (position iColumn + 1), and any other direction inserts at
        ' iColumn.
        Dim lTarget As RDCell
        Dim lPosition As Integer
        If iLocation = RDReportCommon.InsertDirection.Right Then
            lPosition = iColumn + 1
        Else
            lPosition = iColumn
        End If
        lSource = New RDCell(Me)
        lSource.CreateEmptyCell(lPosition)

        ' The reference cell is read before InsertAt, so iColumn still refers to the column as it
        ' was before the insert. Its visible format is copied only when it has its own format.
        If Not cRDCell(Me.getCells.Item(iColumn)).OwnFormat Is Nothing Then
            lSource.Format = cRDCell(Me.getCells.Item(iColumn)).VisibleFormat
        End If

        pCells.InsertAt(lSource, lPosition)

        'Die Höhe übernehmen 
        If lPosition > 1 Then
            ' The height comes from the first cell, or from the second when the new cell took
            ' position 1.
            lTarget = cRDCell(pCells.Item(1))
        Else
            lTarget = cRDCell(pCells.Item(2))
        End If
        lSource.Height = lTarget.Height

        'Ist eine Breite mitgegeben worden dann übernehmen (Spalte wurde kopiert und soll exakt so breit sein)
        If iWidth > 0 Then lSource.Width = iWidth

    End Sub

    Public Sub DeleteColumn(ByVal iColumn As Integer)
        ' Column numbers of zero or less are ignored. Other values remove the cell by its key.
        If iColumn <= 0 Then Exit Sub
        Dim lElement As RDCell
        lElement = cRDCell(pCells.Item(iColumn))
        pCells.Remove(iColumn)

    End Sub

    ''' <summary>
    ''' Adds this row's cell at iColumn to a shared collection, so that calling it for each row
    ''' gathers a whole column.
    ''' </summary>
    Public Sub CollectCells(ByVal eCells As RDCells, ByVal iColumn As Integer)
        eCells.Add(cRDCell(pCells.Item(iColumn)))
    End Sub

    ''' <summary>
    ''' Sets the row's top and left, and sets Right to the cell count. Each cell is then placed
    ''' starting at the previous cell's Bottom and at one column past its Left; for single-grid-row
    ''' cells the top stays the same across the row. The row's Bottom becomes the last cell's
    ''' Bottom, or Top if there are no cells. The tree node is rebuilt, leaving out cells that
    ''' follow in a merge.
    ''' </summary>
    Public Overrides Sub setCoordinates(ByVal Top As Integer, ByVal left As Integer)
        Dim lCoords As RDCommon.GridCordinates

        pCoordinates.Top = Top
        pCoordinates.Left = left

        lCoords.Top = Top
        lCoords.Left = left
        lCoords.Bottom = Top
        pCoordinates.Right = pCells.Count

        If pTreeNode Is Nothing Then pTreeNode = New Syncfusion.Windows.Forms.Tools.TreeNodeAdv()
        pTreeNode.Nodes.Clear()
        GenerateName()
        pTreeNode.Text = Name
        pTreeNode.Tag = Me
        RDReportCommon.SetNodeImage(pTreeNode, 468)
        Dim lCell As RDCell

        For Each lCell In getCells.Values
            lCell.setCoordinates(lCoords.Bottom, lCoords.Left)
            lCoords = lCell.GetCoordinates
            lCoords.Left += 1
        Next

        pCoordinates.Bottom = lCoords.Bottom

        For Each lCell In getCells.Values
            If lCell.isMergedFollow = False Then
                pTreeNode.Nodes.Add(lCell.GetTreenode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the row by serializing it into a new shared document and deserializing under the same
    ''' pattern with the clone flag set. When the copy has its own format, a cloned format is
    ''' registered, the copy's GUIDs are cleared, and it takes over the registered format's cell and
    ''' text styles.
    ''' </summary>
    Public Overrides Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As IRD_Element
        Dim lRow As RDRow
        lRow = New RDRow(cRDRowPattern(Parent))
        Dim lNewFormat As RDFormat
        RDReportCommon.SerializeXMLDocument = New Xml.XmlDocument
        Dim lToClone As XmlElement = GetSerializedNode
        lRow.Deserialize(lToClone, True, cRDRowPattern(Parent))

        If Not lRow.OwnFormat Is Nothing Then
            lNewFormat = lRow.OwnFormat.Clone()
            RDReportCommon.RDFormats.AddFormat(lNewFormat)
            lRow.OwnFormat.ClearGuids()
            lRow.OwnFormat.CellStyle = lNewFormat.CellStyle
            lRow.OwnFormat.TextStyle = lNewFormat.TextStyle
        End If
        Return lRow
    End Function

    ''' <summary>
    ''' Checks mergeability on a range built from the row's coordinates, all its cells and its total
    ''' width and height.
    ''' </summary>
    ReadOnly Property CanMerge() As Boolean
        Get
            Dim lRange As RDRange
            lRange = New RDRange(GetCoordinates, pCells, Me.Width, Me.Height)
            Return (lRange.CanMerge)
        End Get
    End Property

    ''' <summary>
    ''' Merges the whole row as one range, then asks for a redraw of the block. No undo command is
    ''' passed.
    ''' </summary>
    Public Sub MergeRow(ByVal sender As Object, ByVal e As EventArgs)
        Dim lRange As RDRange
        lRange = New RDRange(GetCoordinates, pCells, Me.Width, Me.Height)
        lRange.Merge()
        RDReportCommon.OnElementChanged(RedrawMode.ROWDELETED_REDRAW, Me.GetCorrespondingBlock, Nothing)
    End Sub

    Public Overrides Sub Copy(ByVal iCutMode As Boolean)
        ' Puts a selection holding only this row on the clipboard, and the cut flag decides cut or
        ' copy.
        RDClipBoard.SetClipBoardEntry(New RDSelection(Me), iCutMode)
    End Sub

    Public Overrides Sub Paste(ByVal iElement As RDSelection, ByVal iCut As Boolean, ByVal iOnlyContents As Boolean)
        ' The block performs the paste, with this row's coordinates as the target position.
        GetCorrespondingBlock.PasteAt(iElement, iCut, iOnlyContents, GetCoordinates)
    End Sub

End Class
