Imports dramevel.bi.et.common.appl
Partial Public Class RDPropertyCellComponentBWField
    Inherits RDPropertyRDbElement
    Dim mListbox As New ListBox
    Dim mBWField As RDCellComponent

#Region "Initialization, Dispose"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Overrides Sub Initialize(ByVal iRDbElement As IRD_Element)
        InitializingJustNow = True
        InitializeBase(iRDbElement)
        Me.InitTexts()

        ' Initialize members for current control
        mBWField = CType(iRDbElement, RDCellComponent)
        ' Components that are not BW fields keep an empty, disabled box. The flag is reset here
        ' because this path skips the end of the method.
        If mBWField.Type <> RDCellComponent.eComponentType.BWField Then
            Me.scmbPresentation.Enabled = False
            InitializingJustNow = False
            Exit Sub
        End If


        Dim ccontext As RDResultSetContext = mBWField.CellContext
        Dim cpresentation As RDPresentation = mBWField.CellContext.Presentation
        If ccontext.Type = RDResultSetContext.ResultSetType.DimensionY _
        AndAlso ccontext.RowDimension.PresentationsChoice.Count > 0 Then
            'numerical dimension -> we can select different virtual char presentations
            'only add presentations of the same type (that means non-key figure or key figure)
            Dim isKeyFigure As Boolean = cpresentation.IsKey
            Dim o As RDPresentation
            For Each o In mBWField.CellContext.RowDimension.PresentationsChoice
                ' Only presentations whose IsKey equals the current one's are listed, so key
                ' figures and non-key figures never mix.
                If o.IsKey = isKeyFigure Then
                    mListbox.Items.Add(o)
                End If
            Next
        Else
            'different presentation of a dimension is not available (export, union)
            mListbox.Items.Add(cpresentation)
        End If

        ' Do not offer to choose among presentations of differnt result set contexts (like lefts grid and right grid of a union), 
        ' this is to prevent synchronization problems (e.g. if merge properties are set, diffs are not displayed on the selected context
        '                                                         but only on the other one, which will not be highlighted on the GUI

        mListbox.SelectionMode = SelectionMode.One

        ' Must run after the list is filled, because the selection is looked up among mListbox's
        ' items.
        Me.SetCurrentPresentation(mBWField.CellContext.Presentation)

        ' PreferredHeight lets the drop-down show every item without scrolling.
        mListbox.Height = mListbox.PreferredHeight

        Me.scmbPresentation.ListControl = mListbox
        Me.scmbPresentation.MatchFirstCharacterOnly = True
        Me.scmbPresentation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList

        ' In older version don't offer to display e.g. key figures / virtual char as RKFs / KFs
        If Not Info.Backend.isMinimumSP12 Then
            ' On backends below SP12, the first entry is forced as the selection and the box is
            ' locked, so the user cannot switch presentations.
            mListbox.SetSelected(0, True)
            Me.scmbPresentation.Enabled = False
        End If


        InitializingJustNow = False
    End Sub

    Private Sub InitTexts()

    End Sub

#End Region

    Private Sub scmbPresentation_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles scmbPresentation.SelectionChangeCommitted
        ' show another presentation (cf. virtual chars)
        Dim newindex As Integer = scmbPresentation.ListControl.SelectedIndex
        If Not mListbox.Items(newindex) Is Nothing Then
            Dim newPresentation As RDPresentation = CType(mListbox.Items(newindex), RDPresentation)

            ' The grid redraw below runs whether or not a presentation was assigned.
            mBWField.CellContext.Presentation = newPresentation

        End If
        ' refresh all cell components, cause just the headings has changed 
        ' (and not as before the values or formatting).
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Redraw + RDCommon.RedrawMode.GridAll, mBWField, Nothing)
    End Sub

    ''' <summary>
    ''' Matches by Name, not by reference. If no item matches, the first item is selected and a
    ''' trace failure is logged.
    ''' </summary>
    Private Sub SetCurrentPresentation(ByVal iPresentation As Object)
        Dim currentPresentation As RDPresentation = mBWField.CellContext.Presentation
        Dim presentation As RDPresentation
        Dim found As Boolean = False
        For Each presentation In mListbox.Items
            If presentation.Name = currentPresentation.Name Then
                mListbox.SetSelected(mListbox.Items.IndexOf(presentation), True)
                found = True
                Exit For
            End If
        Next

        If Not found Then
            mListbox.SetSelected(0, True)
            Log.Trace.Fail("Presentation Dropdown: could not set selected value", "")
        End If
    End Sub


End Class
