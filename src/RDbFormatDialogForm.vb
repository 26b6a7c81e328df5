' Provides a modal dialog that edits a copy of an RDFormat in the embedded ucEditor control and
' writes the user's changes back to the report element that owns it. The caller sets Format first,
' then calls Run, because Run asserts that the editor already holds a format with an owner
' element. OK and Apply both validate through ucEditor.CheckFormating. Apply pushes only the
' fields flagged as user-defined into the target format or owner element and then raises a redraw
' through RDReportCommon.OnElementChanged. Cancel raises a formatting redraw and closes the
' dialog.
Imports System.Resources
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common

Partial Public Class RDbFormatDialogForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Filled only by the Format setter with its own clone of the incoming value, carrying the same
    ''' owner links and flags as the editor's copy.
    ''' </summary>
    Private mBackupFormat As RDFormat = Nothing

    ''' <summary>
    ''' The getter returns the editor's working copy, not the object passed to the setter. Edits
    ''' made in the dialog therefore change the clone until ApplyChanges copies them out.
    ''' </summary>
    Public Property Format() As RDFormat
        Get
            Return Me.ucEditor.Format
        End Get
        Set(ByVal Value As RDFormat)
            ' Clone is followed by explicit copies of the owner links, flags and Guid lists, so
            ' this copy ends up pointing at the same owner element and selection as Value.
            mBackupFormat = Value.Clone
            mBackupFormat.OwnerElement = Value.OwnerElement
            mBackupFormat.CellStyle.OwnerElement = Value.CellStyle.OwnerElement
            mBackupFormat.TextStyle.OwnerElement = Value.TextStyle.OwnerElement
            mBackupFormat.OwnerElementCreatedManually = Value.OwnerElementCreatedManually
            mBackupFormat.CanEditTextStyle = Value.CanEditTextStyle
            mBackupFormat.CellFormatIsArtificiallyAttached = Value.CellFormatIsArtificiallyAttached
            mBackupFormat.CellGuids = Value.CellGuids
            mBackupFormat.TextGuids = Value.TextGuids
            mBackupFormat.ElementGuids = Value.ElementGuids
            ' The editor gets a second, separate clone, so edits in the editor never touch
            ' mBackupFormat or the caller's Value. The same owner links and flags are then
            ' reattached one by one to the editor's copy.
            Me.ucEditor.Format = Value.Clone
            Me.ucEditor.Format.OwnerElement = Value.OwnerElement
            Me.ucEditor.Format.CellStyle.OwnerElement = Value.CellStyle.OwnerElement
            Me.ucEditor.Format.TextStyle.OwnerElement = Value.TextStyle.OwnerElement
            Me.ucEditor.Format.OwnerElementCreatedManually = Value.OwnerElementCreatedManually
            Me.ucEditor.Format.CanEditTextStyle = Value.CanEditTextStyle
            Me.ucEditor.Format.CellFormatIsArtificiallyAttached = Value.CellFormatIsArtificiallyAttached
            Me.ucEditor.Format.CellGuids = Value.CellGuids
            Me.ucEditor.Format.TextGuids = Value.TextGuids
            Me.ucEditor.Format.ElementGuids = Value.ElementGuids
            ' Called last, once the editor's copy has all its links and flags, so its user-change
            ' state is cleared only after setup is complete.
            Me.ucEditor.Format.ClearUserChanges()
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the dialog ends with DialogResult.OK. That happens only after btnOK
    ''' passes CheckFormating; closing through Cancel or the window gives False.
    ''' </summary>
    Public Function Run() As Boolean
        Log.Trace.Assert((Me.ucEditor.Format IsNot Nothing), "No information provided")
        Log.Trace.Assert((Me.ucEditor.Format.OwnerElement IsNot Nothing), "No information provided")

        If Me.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' On a modal form, setting DialogResult closes the dialog. When CheckFormating fails,
        ' nothing is set and the dialog stays open for correction.
        If Me.ucEditor.CheckFormating() Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' Triggers a formatting redraw with no element, then closes; Run then returns False because
    ''' DialogResult is not OK.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Reset changes when closing normally #53856
        Call RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Formatting_DrawColorCells_DrawUserDefinedText_FinishLoadReplacementWSF, Nothing, Nothing)
        Me.Close()
    End Sub

    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
        ' Apply keeps the dialog open; it validates first and writes changes only if validation
        ' passes.
        If Me.ucEditor.CheckFormating() Then
            Me.ApplyChanges()
        End If
    End Sub

    ''' <summary>
    ''' Any exception here is logged and swallowed, so callers such as btnApply get no signal that
    ''' applying failed.
    ''' </summary>
    Public Sub ApplyChanges()
        Try
            Log.Trace.Assert(Me.Format.OwnerElement IsNot Nothing, "No information provided")

            Dim DestinationFormat As RDFormat = Nothing

            ' A manually created owner is updated through the edited format itself. Otherwise the
            ' values go to the owner element's FormatForToolbarCommands, so the owner's existing
            ' format object is what changes.
            If Me.Format.OwnerElementCreatedManually Then
                DestinationFormat = Me.Format
            Else
                DestinationFormat = Me.Format.OwnerElement.FormatForToolbarCommands
            End If
            ' Each text property is copied only when its UserDefined flag is set. For example, if
            ' only the font size was changed, only FontSize is written and FontFamily, colours and
            ' the rest keep their current values on the destination.
            If Me.Format.HasTextStyle Then
                Dim SourceText As RDTextStyle = Me.Format.TextStyle
                If SourceText.UserDefinedFontFamily Then
                    DestinationFormat.FontFamily = SourceText.FontFamily
                End If
                If SourceText.UserDefinedFontSize Then
                    DestinationFormat.FontSize = SourceText.FontSize
                End If
                If SourceText.UserDefinedFontWeight Then
                    DestinationFormat.FontWeight = SourceText.FontWeight
                End If
                If SourceText.UserDefinedFontStyle Then
                    DestinationFormat.FontStyle = SourceText.FontStyle
                End If
                If SourceText.UserDefinedWrapping Then
                    DestinationFormat.TextWrapping = SourceText.Wrapping
                End If
                If SourceText.UserDefinedTextColor Then
                    DestinationFormat.TextColor = SourceText.TextColor
                End If
                If SourceText.UserDefinedBackgroundColor Then
                    DestinationFormat.TextBackgroundColor = SourceText.BackgroundColor
                End If
            End If

            ' Cell alignment, background and wrapping follow the same rule: a value is copied only
            ' when its UserDefined flag is set.
            If Me.Format.HasCellStyle Then
                Dim SourceCell As RDCellStyle = Me.Format.CellStyle
                If SourceCell.UserDefinedHorizontalAlign Then
                    DestinationFormat.HorizontalAlign = SourceCell.HorizontalAlign
                End If
                If SourceCell.UserDefinedVerticalAlign Then
                    DestinationFormat.VerticalAlign = SourceCell.VerticalAlign
                End If
                If SourceCell.UserDefinedBackgroundColor Then
                    DestinationFormat.BackgroundColor = SourceCell.BackgroundColor
                End If
                If SourceCell.UserDefinedWrapping Then
                    DestinationFormat.CellWrapping = SourceCell.Wrapping
                End If

                ' Without vertical internal borders, the left and right borders are defined on the
                ' destination format using the cell's lead and trail values.
                If (Not Me.Format.OwnerElement.HasVerticalInternalBorders) Then
                    DestinationFormat.DefineBorder(RDReportCommon.eBorderOrientation.Left, SourceCell.BorderStyleLead, SourceCell.BorderWidthLead, SourceCell.BorderColorLead, SourceCell.PaddingLead, SourceCell.UserDefinedBorderStyleLead, SourceCell.UserDefinedBorderWidthLead, SourceCell.UserDefinedBorderColorLead, SourceCell.UserDefinedPaddingLead)
                    DestinationFormat.DefineBorder(RDReportCommon.eBorderOrientation.Right, SourceCell.BorderStyleTrail, SourceCell.BorderWidthTrail, SourceCell.BorderColorTrail, SourceCell.PaddingTrail, SourceCell.UserDefinedBorderStyleTrail, SourceCell.UserDefinedBorderWidthTrail, SourceCell.UserDefinedBorderColorTrail, SourceCell.UserDefinedPaddingTrail)
                Else
                    ' With vertical internal borders, the borders go straight to the owner element
                    ' rather than to DestinationFormat. Outer borders use the cell's lead and
                    ' trail values.
                    Me.Format.OwnerElement.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Left _
                    , SourceCell.BorderStyleLead _
                    , SourceCell.BorderWidthLead _
                    , SourceCell.BorderColorLead _
                    , SourceCell.PaddingLead _
                    , SourceCell.UserDefinedBorderStyleLead _
                    , SourceCell.UserDefinedBorderWidthLead _
                    , SourceCell.UserDefinedBorderColorLead _
                    , SourceCell.UserDefinedPaddingLead)
                    Me.Format.OwnerElement.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Right _
                    , SourceCell.BorderStyleTrail _
                    , SourceCell.BorderWidthTrail _
                    , SourceCell.BorderColorTrail _
                    , SourceCell.PaddingTrail _
                    , SourceCell.UserDefinedBorderStyleTrail _
                    , SourceCell.UserDefinedBorderWidthTrail _
                    , SourceCell.UserDefinedBorderColorTrail _
                    , SourceCell.UserDefinedPaddingTrail)

                    ' Internal borders take style, width and colour from the editor's
                    ' InternalBordersStyle, while padding and its flag still come from the cell
                    ' style.
                    Me.Format.OwnerElement.ApplyInternalBorders(RDReportCommon.eBorderOrientation.Left _
                    , Me.ucEditor.InternalBordersStyle.BorderStyleLead _
                    , Me.ucEditor.InternalBordersStyle.BorderWidthLead _
                    , Me.ucEditor.InternalBordersStyle.BorderColorLead _
                    , SourceCell.PaddingLead _
                    , Me.ucEditor.InternalBordersStyle.UserDefinedBorderStyleLead _
                    , Me.ucEditor.InternalBordersStyle.UserDefinedBorderWidthLead _
                    , Me.ucEditor.InternalBordersStyle.UserDefinedBorderColorLead _
                    , SourceCell.UserDefinedPaddingLead)
                    Me.Format.OwnerElement.ApplyInternalBorders(RDReportCommon.eBorderOrientation.Right _
                    , Me.ucEditor.InternalBordersStyle.BorderStyleLead _
                    , Me.ucEditor.InternalBordersStyle.BorderWidthLead _
                    , Me.ucEditor.InternalBordersStyle.BorderColorLead _
                    , SourceCell.PaddingTrail _
                    , Me.ucEditor.InternalBordersStyle.UserDefinedBorderStyleLead _
                    , Me.ucEditor.InternalBordersStyle.UserDefinedBorderWidthLead _
                    , Me.ucEditor.InternalBordersStyle.UserDefinedBorderColorLead _
                    , SourceCell.UserDefinedPaddingTrail)
                End If

                ' Top and bottom follow the same split as left and right, keyed on horizontal
                ' internal borders instead of vertical ones.
                If (Not Me.Format.OwnerElement.HasHorizontalInternalBorders) Then
                    DestinationFormat.DefineBorder(RDReportCommon.eBorderOrientation.Top, SourceCell.BorderStyleTop, SourceCell.BorderWidthTop, SourceCell.BorderColorTop, SourceCell.PaddingTop, SourceCell.UserDefinedBorderStyleTop, SourceCell.UserDefinedBorderWidthTop, SourceCell.UserDefinedBorderColorTop, SourceCell.UserDefinedPaddingTop)
                    DestinationFormat.DefineBorder(RDReportCommon.eBorderOrientation.Bottom, SourceCell.BorderStyleBottom, SourceCell.BorderWidthBottom, SourceCell.BorderColorBottom, SourceCell.PaddingBottom, SourceCell.UserDefinedBorderStyleBottom, SourceCell.UserDefinedBorderWidthBottom, SourceCell.UserDefinedBorderColorBottom, SourceCell.UserDefinedPaddingBottom)
                Else
                    Me.Format.OwnerElement.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Top _
                    , SourceCell.BorderStyleTop _
                    , SourceCell.BorderWidthTop _
                    , SourceCell.BorderColorTop _
                    , SourceCell.PaddingTop _
                    , SourceCell.UserDefinedBorderStyleTop _
                    , SourceCell.UserDefinedBorderWidthTop _
                    , SourceCell.UserDefinedBorderColorTop _
                    , SourceCell.UserDefinedPaddingTop)
                    Me.Format.OwnerElement.ApplyOuterBorders(RDReportCommon.eBorderOrientation.Bottom _
                    , SourceCell.BorderStyleBottom _
                    , SourceCell.BorderWidthBottom _
                    , SourceCell.BorderColorBottom _
                    , SourceCell.PaddingBottom _
                    , SourceCell.UserDefinedBorderStyleBottom _
                    , SourceCell.UserDefinedBorderWidthBottom _
                    , SourceCell.UserDefinedBorderColorBottom _
                    , SourceCell.UserDefinedPaddingBottom)

                    Me.Format.OwnerElement.ApplyInternalBorders(RDReportCommon.eBorderOrientation.Top _
                    , Me.ucEditor.InternalBordersStyle.BorderStyleTop _
                    , Me.ucEditor.InternalBordersStyle.BorderWidthTop _
                    , Me.ucEditor.InternalBordersStyle.BorderColorTop _
                    , SourceCell.PaddingTop _
                    , Me.ucEditor.InternalBordersStyle.UserDefinedBorderStyleTop _
                    , Me.ucEditor.InternalBordersStyle.UserDefinedBorderWidthTop _
                    , Me.ucEditor.InternalBordersStyle.UserDefinedBorderColorTop _
                    , SourceCell.UserDefinedPaddingTop)
                    Me.Format.OwnerElement.ApplyInternalBorders(RDReportCommon.eBorderOrientation.Bottom _
                    , Me.ucEditor.InternalBordersStyle.BorderStyleTop _
                    , Me.ucEditor.InternalBordersStyle.BorderWidthTop _
                    , Me.ucEditor.InternalBordersStyle.BorderColorTop _
                    , SourceCell.PaddingBottom _
                    , Me.ucEditor.InternalBordersStyle.UserDefinedBorderStyleTop _
                    , Me.ucEditor.InternalBordersStyle.UserDefinedBorderWidthTop _
                    , Me.ucEditor.InternalBordersStyle.UserDefinedBorderColorTop _
                    , SourceCell.UserDefinedPaddingBottom)
                End If
            End If

            ' Both branches request a Report, Layout and Formatting redraw. The owner element is
            ' passed only when it was not created manually; a manual owner is reported with
            ' Nothing.
            If Me.Format.OwnerElementCreatedManually Then
                Call RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Report _
                                                     Or RDCommon.RedrawMode.Layout _
                                                     Or RDCommon.RedrawMode.Formatting, _
                                                     Nothing, Nothing)
            Else
                Call RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Report _
                                                     Or RDCommon.RedrawMode.Layout _
                                                     Or RDCommon.RedrawMode.Formatting, _
                                                     Me.Format.OwnerElement, Nothing)
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    'set text for other buttons
    Private Sub RDbFormatDialogForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Each button caption is looked up by a numeric key, with the English text passed
        ' alongside it.
        btnOK.Text = RDCommon.GetTextFromBW("469", "OK", "", "", "", "")
        btnCancel.Text = RDCommon.GetTextFromBW("470", "Cancel", "", "", "", "")
        btnApply.Text = RDCommon.GetTextFromBW("471", "Apply", "", "", "", "")
    End Sub
End Class
