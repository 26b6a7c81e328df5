' Shows one RDFormat as a small preview control with hover highlighting, a tooltip, a context menu
' and drag support. Set Format and the option properties before calling RenderContent or
' setContextMenu, because both read them. RenderContent clones the format into a temporary RDCell,
' renders that cell to a bitmap on pnlComponent, then throws the cell away. setContextMenu
' attaches a menu built by the format and can subscribe to the format's style events. Those event
' handlers get the format through GuardEventingOrGetVisibleFormat, change or toggle one property,
' and ask RDReportCommon to redraw the element. The mouse handlers share mMouseDown so that a
' press with the left button followed by a move starts a copy drag of the format.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports WAD.BExData.BExAppl
Imports WAD.BExData.BExGeneral
Imports WAD.BExData.BExGeneric
Imports dramevel.bi.et.common
Imports WAD.BExData.BExInternals
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.BExSharedImageList
Imports dramevel.bi.et.reportdata
Imports dramevel.bi.et.xmlservices
Imports WAD.BExCommunication
Imports WAD.BExGeneratedAll
Imports WAD.BExGeneratedAll.BExCDSOPClasses
Imports WAD.BExSelectorAPI
Imports dramevel.bi.et.designobjects

Imports Syncfusion.Windows.Forms
Imports System.Resources
Partial Public Class RDFormatCatalogCell
    Inherits UserControl

    ' Standard Attribute
    Private mInitializing As Boolean = False
    Private mDisposing As Boolean = False
    ''' <summary>
    ''' The previewed format, read by rendering, the context menu, every style event handler and the
    ''' drag. RenderContent does not check it for Nothing: the first member access throws, and its
    ''' Catch only logs the exception, so no image is produced.
    ''' </summary>
    Private mFormat As RDFormat
    ''' <summary>
    ''' Together with mTextFormatAllowed, this picks what text and description are shown. When both
    ''' are True the whole format's Text and Description are used. When only one is True, only that
    ''' style's values are used, and only if the format has that style. When both are False nothing
    ''' is picked.
    ''' </summary>
    Private mCellFormatAllowed As Boolean = True
    Private mTextFormatAllowed As Boolean = True
    ''' <summary>
    ''' When True, hover highlighting also colours pnlBreakLine, not just the four selection panels
    ''' and the control's background.
    ''' </summary>
    Private mHighlightBreakLine As Boolean = False
    Private mHighlightOnMouseOver As Boolean = True
    ''' <summary>
    ''' Only a False value has an effect: RenderContent then hides the signs panel and the break
    ''' line. Nothing in this class makes them visible again.
    ''' </summary>
    Private mShowFormatTypeArea As Boolean = True
    Private mShowToolTip As Boolean = True
    ''' <summary>
    ''' Gates only the arming in MouseDown. MouseMove and MouseUp always clear the flag, so with
    ''' this False a drag can never start.
    ''' </summary>
    Private mDragAndDropEnabled As Boolean = True
    ''' <summary>
    ''' Nothing means the text is taken from the format. An empty string or a single space is
    ''' replaced by text from RDCommon.GetTextFromBW. Any other value is shown as is. RenderContent
    ''' writes its result back here, so a later call is no longer in the Nothing case and keeps the
    ''' first result.
    ''' </summary>
    Private mDisplayString As String = Nothing
    ''' <summary>
    ''' Passed unchanged to RDReportCommon.RenderImageForCell as its second argument, so that call
    ''' decides how borders and padding are drawn.
    ''' </summary>
    Private mRestrictBordersAndPadding As Boolean = False
    Private mOldWidth As Integer = -1
    Private mOldHeight As Integer = -1
    ''' <summary>
    ''' The one tooltip RenderContent keeps. It is disposed before a replacement is created and
    ''' again when the control is disposed, so repeated renders do not pile up ToolTip instances.
    ''' </summary>
    Private mToolTip As Windows.Forms.ToolTip = Nothing


    Public Sub New()
        MyBase.New()

        ' mInitializing is True only while InitializeComponent runs, marking designer setup apart
        ' from later changes.
        mInitializing = True
        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()
        mInitializing = False

    End Sub

    ''' <summary>
    ''' Plain storage: assigning a new format neither re-renders nor moves event subscriptions.
    ''' Handlers added by AddEventsToFormat stay on the earlier object, and RemoveEventsFromFormat
    ''' is the counterpart that detaches them.
    ''' </summary>
    Public Property Format() As RDFormat
        Get
            Return mFormat
        End Get
        Set(ByVal Value As RDFormat)
            mFormat = Value
        End Set
    End Property

    Public Property CellFormatAllowed() As Boolean
        Get
            Return mCellFormatAllowed
        End Get
        Set(ByVal Value As Boolean)
            mCellFormatAllowed = Value
        End Set
    End Property

    Public Property TextFormatAllowed() As Boolean
        Get
            Return mTextFormatAllowed
        End Get
        Set(ByVal Value As Boolean)
            mTextFormatAllowed = Value
        End Set
    End Property

    Public Property HighlightBreakLine() As Boolean
        Get
            Return mHighlightBreakLine
        End Get
        Set(ByVal Value As Boolean)
            mHighlightBreakLine = Value
        End Set
    End Property

    Public Property HighlightOnMouseOver() As Boolean
        Get
            Return mHighlightOnMouseOver
        End Get
        Set(ByVal Value As Boolean)
            mHighlightOnMouseOver = Value
        End Set
    End Property

    Public Property ShowFormatTypeArea() As Boolean
        Get
            Return mShowFormatTypeArea
        End Get
        Set(ByVal Value As Boolean)
            mShowFormatTypeArea = Value
        End Set
    End Property

    Public Property ShowToolTip() As Boolean
        Get
            Return mShowToolTip
        End Get
        Set(ByVal Value As Boolean)
            mShowToolTip = Value
        End Set
    End Property

    Public Property DragAndDropEnabled() As Boolean
        Get
            Return mDragAndDropEnabled
        End Get
        Set(ByVal Value As Boolean)
            mDragAndDropEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading this after RenderContent returns the text it actually chose, because RenderContent
    ''' stores the resolved string here.
    ''' </summary>
    Public Property DisplayString() As String
        Get
            Return mDisplayString
        End Get
        Set(ByVal Value As String)
            mDisplayString = Value
        End Set
    End Property

    Public Property RestrictBordersAndPadding() As Boolean
        Get
            Return mRestrictBordersAndPadding
        End Get
        Set(ByVal Value As Boolean)
            mRestrictBordersAndPadding = Value
        End Set
    End Property


    ''' <summary>
    ''' Produces the preview as a picture rather than as child controls. A throwaway report cell
    ''' carrying a clone of the format is rendered by the normal cell renderer, so the preview looks
    ''' like a real cell. After that the tooltip is rebuilt from the description that matches the
    ''' allowed style kinds.
    ''' </summary>
    Public Sub RenderContent()
        ' SuppressEvents is shared state of RDCommon. The previous value is kept and restored
        ' in the Finally, so a caller that already suppresses events keeps that
        ' setting.
        Dim old As Boolean = RDCommon.SuppressEvents
        Try
            RDCommon.SuppressEvents = True

            ' set sign visibility of format signs
            If mShowFormatTypeArea = False Then
                ' Hiding happens only in this branch. A True value never sets the panels visible,
                ' so their designer state applies.
                pnlFormatSigns.Visible = False
                pnlBreakLine.Visible = False
            End If

            ' set content ... if not override
            If mDisplayString Is Nothing Then
                If mCellFormatAllowed = True And mTextFormatAllowed = True Then
                    mDisplayString = Format.Text
                Else
                    ' This branch runs only when at most one flag is True, so at most one of the
                    ' two style blocks below can assign the text.
                    If mCellFormatAllowed = True And Format.HasCellStyle = True Then
                        mDisplayString = Format.CellStyle.Text
                    End If
                    If mTextFormatAllowed = True And Format.HasTextStyle = True Then
                        mDisplayString = Format.TextStyle.Text
                    End If
                End If
            ElseIf mDisplayString = String.Empty _
                OrElse mDisplayString = " " Then
                ' A blank override counts as having no usable text, so a fixed text from
                ' RDCommon.GetTextFromBW is shown instead.
                mDisplayString = RDCommon.GetTextFromBW("454", "AaBbCcYyZz", "", "", "", "")
            Else
                mDisplayString = mDisplayString
            End If

            ' bind events to component
            AddHandler pnlComponent.MouseEnter, AddressOf RDFormatCatalogCell_MouseEnter
            AddHandler pnlComponent.MouseLeave, AddressOf RDFormatCatalogCell_MouseLeave
            AddHandler pnlComponent.MouseDown, AddressOf RDFormatCatalogCell_MouseDown
            AddHandler pnlComponent.MouseUp, AddressOf RDFormatCatalogCell_MouseUp
            AddHandler pnlComponent.MouseMove, AddressOf RDFormatCatalogCell_MouseMove

            ' generate a new report element and generate picturebox as content
            Dim lCell As New RDCell()
            ' A clone is given to the cell so that rendering and the cleanup below cannot change
            ' the shown format. The clone is marked temporary because it exists only for this
            ' render.
            lCell.OwnFormat = Format.Clone
            lCell.OwnFormat.IsTemporary = True

            ' The cell gets one text field component, which makes the renderer draw the format's
            ' text inside the cell's borders and padding.
            Dim lCellComp As New RDCellComponent(lCell)

            ' Get a field
            lCellComp.CreateTextField()

            ' Insert the field into the Cell
            lCell.InsertField(lCellComp)

            ' The cell is sized to pnlComponent so the bitmap fills the panel exactly. A resize
            ' afterwards is not reflected until RenderContent runs again.
            lCell.Width = pnlComponent.Width
            lCell.Height = pnlComponent.Height
            Dim lBitMap As Image = RDReportCommon.RenderImageForCell(lCell, mRestrictBordersAndPadding)

            ' Clean up
            lCell.Delete_Children()

            ' Cleanup happens after the bitmap exists: the temporary cell loses its children and
            ' format and is removed from RDReportCommon by its Guid, so only lBitMap outlives this
            ' call.
            lCell.Format = Nothing

            RDReportCommon.Elements_Remove(lCell.Guid)

            ' assign picture to component
            pnlComponent.Image = lBitMap

            ' Uses the same choice rule as the display text and stays empty when no allowed style
            ' applies.
            Dim lDesc As String = ""
            If mCellFormatAllowed = True And mTextFormatAllowed = True Then
                lDesc = Format.Description
            Else
                If mCellFormatAllowed = True And Format.HasCellStyle = True Then
                    lDesc = Format.CellStyle.Description
                End If
                If mTextFormatAllowed = True And Format.HasTextStyle = True Then
                    lDesc = Format.TextStyle.Description
                End If
            End If

            If mShowToolTip = True Then
                ' The previous tooltip is disposed before it is replaced, so each control holds at
                ' most one.
                If mToolTip IsNot Nothing Then mToolTip.Dispose()
                Dim lToolTip As New Windows.Forms.ToolTip()
                mToolTip = lToolTip
                ' The delay is in milliseconds. The native tooltip keeps only 16 bits, so 32767,
                ' about 33 seconds, is the longest it stays up while the pointer rests on the cell.
                lToolTip.AutoPopDelay = 32767
                ' FillToolTip below sets the same text on Me again and on every child. Children
                ' cover the control's surface, and a ToolTip is bound per control, so without this
                ' the text would appear only over exposed parts of the background.
                lToolTip.SetToolTip(Me, lDesc)

                FillToolTip(Me, lToolTip, lDesc)
            End If

        Catch ex As Exception
            ' Any failure is logged and swallowed. The control then keeps whatever image and
            ' tooltip it had before, and the Finally still restores SuppressEvents.
            Log.Debug.Exception(ex)
        Finally
            RDCommon.SuppressEvents = old
        End Try

    End Sub

    Private Sub RDFormatCatalogCell_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Releases the tooltip kept by RenderContent. Clearing the field keeps a later dispose
        ' from touching a disposed object.
        If mToolTip IsNot Nothing Then mToolTip.Dispose()
        mToolTip = Nothing
    End Sub

    ' this code is obsolete and replaced by a solution that generates a text element as content for
    ' the formatcatalogcell because then no extra code for rendering the text elements is required
    Public Sub RenderContentOld()
        ' Builds the preview from live controls: a Label for the text and the designer's border
        ' and padding panels, placed inside pnlComponent. Text placement is computed by hand from
        ' the cell style's alignments.
        Try
            ' set sign visibility of format signs
            If mShowFormatTypeArea = False Then
                pnlFormatSigns.Visible = False
                pnlBreakLine.Visible = False
            End If

            ' Clearing first removes the label and any border or padding panels left from an
            ' earlier call before they are added again.
            pnlComponent.Controls.Clear()
            Dim lCaption As New System.Windows.Forms.Label

            ' handle content
            With Format
                ' assign text representation
                If .HasTextStyle = True AndAlso mTextFormatAllowed = True Then
                    pctTextStyle.Visible = True
                    ' The label takes the text style's font at its original size together with its
                    ' text and background colours.
                    lCaption.Font = .TextStyle.Font(RDTextStyle.eFontSizeEx.Original)
                    lCaption.ForeColor = .TextStyle.TextColor
                    lCaption.BackColor = .TextStyle.BackgroundColor
                Else
                    pctTextStyle.Visible = False
                End If
                With Format
                    ' set content ... if not override
                    If mDisplayString Is Nothing Then
                        If mCellFormatAllowed = True And mTextFormatAllowed = True Then
                            lCaption.Text = Format.Text
                        Else
                            If mCellFormatAllowed = True Then
                                If Format.HasCellStyle = True Then
                                    lCaption.Text = Format.CellStyle.Text
                                End If
                            End If
                            If mTextFormatAllowed = True Then
                                If Format.HasTextStyle = True Then
                                    lCaption.Text = Format.TextStyle.Text
                                End If
                            End If
                        End If
                    ElseIf mDisplayString = String.Empty _
                        OrElse mDisplayString = " " Then
                        lCaption.Text = RDCommon.GetTextFromBW("454", "AaBbCcYyZz", "", "", "", "")
                    Else
                        lCaption.Text = mDisplayString
                    End If
                    ' AutoSize makes lCaption.Width and Height follow the text. The alignment
                    ' arithmetic below depends on those measured sizes.
                    lCaption.AutoSize = True

                    If .HasCellStyle = True And mCellFormatAllowed = True Then
                        pctCellStyle.Visible = True
                        ' borders and padding

                        ' convert border and padding to pixels
                        Dim lLeadBorderWidth As Integer = 0
                        Dim lTrailBorderWidth As Integer = 0
                        Dim lTopBorderHeight As Integer = 0
                        Dim lBottomBorderHeight As Integer = 0


                        With Format
                            ' assign borders
                            If .CellStyle.BorderStyleLead <> RDCellStyle.eBorderStyle.None Then
                                pnlBorderLead.BackColor = .CellStyle.BorderColorLead
                                pnlBorderLead.Width = .CellStyle.BorderWidthLead
                                lLeadBorderWidth = .CellStyle.BorderWidthLead
                                pnlComponent.Controls.Add(pnlBorderLead)
                            End If

                            If .CellStyle.BorderStyleTrail <> RDCellStyle.eBorderStyle.None Then
                                pnlBorderTrail.BackColor = .CellStyle.BorderColorTrail
                                pnlBorderTrail.Width = .CellStyle.BorderWidthTrail
                                lTrailBorderWidth = .CellStyle.BorderWidthTrail
                                pnlComponent.Controls.Add(pnlBorderTrail)
                            End If

                            If .CellStyle.BorderStyleTop <> RDCellStyle.eBorderStyle.None Then
                                pnlBorderTop.BackColor = .CellStyle.BorderColorTop
                                pnlBorderTop.Height = .CellStyle.BorderWidthTop
                                lTopBorderHeight = .CellStyle.BorderWidthTop
                                pnlComponent.Controls.Add(pnlBorderTop)
                            End If

                            If .CellStyle.BorderStyleBottom <> RDCellStyle.eBorderStyle.None Then
                                pnlBorderBottom.BackColor = .CellStyle.BorderColorBottom
                                pnlBorderBottom.Height = .CellStyle.BorderWidthBottom
                                lBottomBorderHeight = .CellStyle.BorderWidthBottom
                                pnlComponent.Controls.Add(pnlBorderBottom)
                            End If
                        End With

                        ' assign paddings
                        ' convert paddings to pixels
                        Dim lLeadPaddingWidth As Integer = 0
                        Dim lTrailPaddingWidth As Integer = 0
                        Dim lTopPaddingHeight As Integer = 0
                        Dim lBottomPaddingHeight As Integer = 0

                        With Format
                            ' Padding strips use the cell background colour. SetChildIndex 0
                            ' brings each one to the front of pnlComponent's z-order, ahead of the
                            ' borders added earlier.
                            If .CellStyle.PaddingLead > 0 Then
                                pnlPaddingLead.BackColor = .CellStyle.BackgroundColor
                                pnlPaddingLead.Width = .CellStyle.PaddingLead
                                lLeadPaddingWidth = .CellStyle.PaddingLead
                                pnlComponent.Controls.Add(pnlPaddingLead)
                                pnlComponent.Controls.SetChildIndex(pnlPaddingLead, 0)
                            End If

                            If .CellStyle.PaddingTrail > 0 Then
                                pnlPaddingTrail.BackColor = .CellStyle.BackgroundColor
                                pnlPaddingTrail.Width = .CellStyle.PaddingTrail
                                lTrailPaddingWidth = .CellStyle.PaddingTrail
                                pnlComponent.Controls.Add(pnlPaddingTrail)
                                pnlComponent.Controls.SetChildIndex(pnlPaddingTrail, 0)
                            End If

                            If .CellStyle.PaddingTop > 0 Then
                                pnlPaddingTop.BackColor = .CellStyle.BackgroundColor
                                pnlPaddingTop.Height = .CellStyle.PaddingTop
                                lTopPaddingHeight = .CellStyle.PaddingTop
                                pnlComponent.Controls.Add(pnlPaddingTop)
                                pnlComponent.Controls.SetChildIndex(pnlPaddingTop, 0)
                            End If

                            If .CellStyle.PaddingBottom > 0 Then
                                pnlPaddingBottom.BackColor = .CellStyle.BackgroundColor
                                pnlPaddingBottom.Height = .CellStyle.PaddingBottom
                                lBottomPaddingHeight = .CellStyle.PaddingBottom
                                pnlComponent.Controls.Add(pnlPaddingBottom)
                                pnlComponent.Controls.SetChildIndex(pnlPaddingBottom, 0)
                            End If
                        End With

                        ' assign background color
                        pnlComponent.BackColor = .CellStyle.BackgroundColor

                        ' adjust text position
                        Select Case .CellStyle.HorizontalAlign
                            ' Left places the text just inside the lead border and padding. Worked
                            ' case for Center: panel width 100, text width 40, lead border 1, lead
                            ' padding 2, trail border 1, trail padding 2 give
                            ' CInt((100-40-1-2-1-2)/2)+1+2 = 27+3 = 30. Right gives 100-40-1-2 =
                            ' 57.
                            Case RDCellStyle.eHAlignVal.BeginOfLine, RDCellStyle.eHAlignVal.Left
                                lCaption.Left = lLeadBorderWidth + lLeadPaddingWidth
                            Case RDCellStyle.eHAlignVal.Center
                                ' CInt rounds halves to the even neighbour, so a spare width of 53
                                ' puts 26 pixels on the lead side.
                                lCaption.Left = CInt(((pnlComponent.Width - lCaption.Width - lTrailBorderWidth - lTrailPaddingWidth - lLeadBorderWidth - lLeadPaddingWidth) / 2)) + lLeadBorderWidth + lLeadPaddingWidth
                            Case RDCellStyle.eHAlignVal.EndOfLine, RDCellStyle.eHAlignVal.Right
                                lCaption.Left = pnlComponent.Width - lCaption.Width - lTrailBorderWidth - lTrailPaddingWidth
                            Case Else
                                Log.Debug.Fail("Case Else")
                        End Select

                        Select Case .CellStyle.VerticalAlign
                            ' Vertical placement follows the same pattern as the horizontal one,
                            ' using top and bottom border and padding heights in place of the lead
                            ' and trail widths.
                            Case RDCellStyle.eVAlignVal.Top
                                lCaption.Top = 0 + lTopBorderHeight + lTopPaddingHeight
                            Case RDCellStyle.eVAlignVal.Middle
                                lCaption.Top = CInt(((pnlComponent.Height - lCaption.Height - lBottomBorderHeight - lBottomPaddingHeight - lTopBorderHeight - lTopPaddingHeight) / 2)) + lTopBorderHeight + lTopPaddingHeight
                            Case RDCellStyle.eVAlignVal.Bottom
                                lCaption.Top = pnlComponent.Height - lCaption.Height - lBottomBorderHeight - lBottomPaddingHeight
                            Case Else
                                Log.Debug.Fail("Case Else")
                        End Select
                    Else
                        ' Without an allowed cell style, the text is centred in the whole panel
                        ' and the background falls back to the window colour.
                        pctCellStyle.Visible = False
                        ' adjust text position (horizontal and vertical)
                        lCaption.Left = CInt((pnlComponent.Width - lCaption.Width) / 2)
                        lCaption.Top = CInt((pnlComponent.Height - lCaption.Height) / 2)

                        pnlComponent.BackColor = SystemColors.Window
                    End If
                End With
            End With

            ' bind events to component
            AddHandler lCaption.MouseEnter, AddressOf RDFormatCatalogCell_MouseEnter
            AddHandler lCaption.MouseLeave, AddressOf RDFormatCatalogCell_MouseLeave
            AddHandler lCaption.MouseDown, AddressOf RDFormatCatalogCell_MouseDown
            AddHandler lCaption.MouseUp, AddressOf RDFormatCatalogCell_MouseUp
            AddHandler lCaption.MouseMove, AddressOf RDFormatCatalogCell_MouseMove

            pnlComponent.Controls.Add(lCaption)

            Dim lDesc As String = ""
            If mCellFormatAllowed = True And mTextFormatAllowed = True Then
                lDesc = Format.Description
            Else
                If mCellFormatAllowed = True Then
                    If Format.HasCellStyle = True Then
                        lDesc = Format.CellStyle.Description
                    End If
                End If
                If mTextFormatAllowed = True Then
                    If Format.HasTextStyle = True Then
                        lDesc = Format.TextStyle.Description
                    End If
                End If
            End If

            If mShowToolTip = True Then
                ' Each call here creates a new ToolTip, and none of them is stored in mToolTip.
                Dim lToolTip As New Windows.Forms.ToolTip()
                lToolTip.AutoPopDelay = 1000000
                lToolTip.SetToolTip(Me, lDesc)

                FillToolTip(Me, lToolTip, lDesc)
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

    ''' <remarks>
    ''' Be careful: highliting mode could interfere with the setcontextmenu mode.
    ''' </remarks>
    Public Sub setContextMenu(Optional ByVal iWithEvents As Boolean = True)
        ' The format builds the menu itself from the two allowed flags. RDControl.SetXPContextMenu
        ' then attaches it to this control.
        Dim lContextMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu = Format.CreateFormatContextMenu(mCellFormatAllowed, mTextFormatAllowed, False)
        RDReportCommon.Controller.RDControl.SetXPContextMenu(Me, lContextMenu)

        ' Each call with iWithEvents True subscribes again. A second subscription makes toggle
        ' handlers such as bold or wrapping run twice per event and end where they started, so
        ' RemoveEventsFromFormat should come before subscribing again.
        If iWithEvents = True Then
            AddEventsToFormat(Format)
        End If
    End Sub


    ''' <summary>
    ''' Walks the control tree depth first, giving lControl and every nested child the same tooltip
    ''' text.
    ''' </summary>
    Private Sub FillToolTip(ByVal lControl As System.Windows.Forms.Control, ByVal lToolTip As Windows.Forms.ToolTip, ByVal lToolTipText As String)
        lToolTip.SetToolTip(lControl, lToolTipText)

        If lControl.Controls.Count > 0 Then
            For Each lc As System.Windows.Forms.Control In lControl.Controls
                FillToolTip(lc, lToolTip, lToolTipText)
            Next
        End If
    End Sub


    Public Sub FillImages()
        ' Loads the text style and cell style sign pictures from the shared image list.
        pctTextStyle.Image = BExSharedImageList.Image(BExSharedImageList.BExImage.CHARACTERPine)
        pctCellStyle.Image = BExSharedImageList.Image(BExSharedImageList.BExImage.STYLE_CELL)
    End Sub


    Public Sub ShowContextMenu(ByVal X As Integer, ByVal Y As Integer)
        ' X and Y are in this control's client coordinates. The menu shown is the
        ' Control.ContextMenu property.
        ContextMenu.Show(Me, New System.Drawing.Point(X, Y))
    End Sub


    ' every format events goes thru here
    ' exception is the background color of main tag
    ' disable events to avoid double firing
    Friend Sub AddEventsToFormat(ByVal iFormat As RDFormat)
        ' Subscribes only to the style parts that exist now. A cell or text style that the format
        ' gains later gets no handlers until this runs again.
        If iFormat IsNot Nothing Then
            If iFormat.HasCellStyle = True Then
                AddHandler iFormat.CellStyle.CellStyle_SetBackgroundColor, AddressOf Format_SetBackgroundColor
                AddHandler iFormat.CellStyle.CellStyle_SetHorizontalAlignment, AddressOf Format_SetHorizontalAlignment
                AddHandler iFormat.CellStyle.CellStyle_SetVerticalAlignment, AddressOf Format_SetVerticalAlignment
                AddHandler iFormat.CellStyle.CellStyle_SetWrappingCell, AddressOf Format_SetWrappingCell

                AddHandler iFormat.CellStyle.CellStyle_SetBorder, AddressOf Format_SetBorder
            End If

            If iFormat.HasTextStyle = True Then
                AddHandler iFormat.TextStyle.TextStyle_SetTextColor, AddressOf Format_SetTextColor
                AddHandler iFormat.TextStyle.TextStyle_SetTextBackgroundColor, AddressOf Format_SetTextBackgroundColor
                AddHandler iFormat.TextStyle.TextStyle_SetTextBoldProperty, AddressOf Format_SetTextBoldProperty
                AddHandler iFormat.TextStyle.TextStyle_SetTextItalicProperty, AddressOf Format_SetTextItalicProperty
                AddHandler iFormat.TextStyle.TextStyle_SetTextSize, AddressOf Format_SetTextSize
                AddHandler iFormat.TextStyle.TextStyle_SetWrappingText, AddressOf Format_SetWrappingText
            End If
        End If
    End Sub


    ' every format events goes thru here
    ' exception is the background color of main tag
    ' disable events to avoid double firing
    Friend Sub RemoveEventsFromFormat(ByVal iFormat As RDFormat)
        ' Mirrors AddEventsToFormat. RemoveHandler matches on this instance's handler methods, so
        ' only this control's subscriptions are removed, and only for style parts present at the
        ' time of the call.
        If iFormat IsNot Nothing Then
            If iFormat.HasCellStyle = True Then
                RemoveHandler iFormat.CellStyle.CellStyle_SetBackgroundColor, AddressOf Format_SetBackgroundColor
                RemoveHandler iFormat.CellStyle.CellStyle_SetHorizontalAlignment, AddressOf Format_SetHorizontalAlignment
                RemoveHandler iFormat.CellStyle.CellStyle_SetVerticalAlignment, AddressOf Format_SetVerticalAlignment
                RemoveHandler iFormat.CellStyle.CellStyle_SetWrappingCell, AddressOf Format_SetWrappingCell

                RemoveHandler iFormat.CellStyle.CellStyle_SetBorder, AddressOf Format_SetBorder
            End If

            If iFormat.HasTextStyle = True Then
                RemoveHandler iFormat.TextStyle.TextStyle_SetTextColor, AddressOf Format_SetTextColor
                RemoveHandler iFormat.TextStyle.TextStyle_SetTextBackgroundColor, AddressOf Format_SetTextBackgroundColor
                RemoveHandler iFormat.TextStyle.TextStyle_SetTextBoldProperty, AddressOf Format_SetTextBoldProperty
                RemoveHandler iFormat.TextStyle.TextStyle_SetTextItalicProperty, AddressOf Format_SetTextItalicProperty
                RemoveHandler iFormat.TextStyle.TextStyle_SetTextSize, AddressOf Format_SetTextSize
                RemoveHandler iFormat.TextStyle.TextStyle_SetWrappingText, AddressOf Format_SetWrappingText
            End If
        End If
    End Sub


    ' handle incomming events and generate output events
    ' every event declaration passes no iFormat

    Private Sub Format_SetBackgroundColor(ByVal iGuid As String, ByVal iElement As IRD_Element)
        ' Despite its name, the value is the object held in Format itself, not a copy, so changes
        ' go straight into the shown format. A Nothing result means the guard rejected the request
        ' and nothing happens.
        Dim lformatCopy As RDFormat = GuardEventingOrGetVisibleFormat(iGuid, iElement, "cell")
        If lformatCopy IsNot Nothing Then
            Dim lColor As Color = lformatCopy.BackgroundColor
            ' The dialog opens with the current colour. On confirm the colour is stored and the
            ' standard and preview views are redrawn. On cancel the element is redrawn with
            ' RedrawMode.Reset and the format is left unchanged.
            If RDCommon.StartColorDialogCellBackground(lColor) = True Then
                lformatCopy.BackgroundColor = lColor
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.StandardView Or RDCommon.RedrawMode.PreviewView, iElement, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Reset, iElement, Nothing)
            End If
        End If
    End Sub
    Private Sub Format_SetHorizontalAlignment(ByVal iGuid As String, ByVal iElement As IRD_Element, ByVal lAlignment As RDCellStyle.eHAlignVal)
        ' Sets the alignment passed by the event directly, without a dialog, and redraws. iElement
        ' may already be Nothing here if the guard cleared it.
        Dim lformatCopy As RDFormat = GuardEventingOrGetVisibleFormat(iGuid, iElement, "cell")
        If lformatCopy IsNot Nothing Then
            lformatCopy.HorizontalAlign = lAlignment
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.StandardView Or RDCommon.RedrawMode.PreviewView, iElement, Nothing)
        End If
    End Sub
    Private Sub Format_SetVerticalAlignment(ByVal iGuid As String, ByVal iElement As IRD_Element, ByVal lAlignment As RDCellStyle.eVAlignVal)
        Dim lformatCopy As RDFormat = GuardEventingOrGetVisibleFormat(iGuid, iElement, "cell")
        If lformatCopy IsNot Nothing Then
            lformatCopy.VerticalAlign = lAlignment
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.StandardView Or RDCommon.RedrawMode.PreviewView, iElement, Nothing)
        End If
    End Sub
    Private Sub Format_SetWrappingCell(ByVal iGuid As String, ByVal iElement As IRD_Element)
        ' Flips cell wrapping on every event, so two events in a row restore the original value.
        Dim lformatCopy As RDFormat = GuardEventingOrGetVisibleFormat(iGuid, iElement, "cell")
        If lformatCopy IsNot Nothing Then
            If lformatCopy.CellWrapping = True Then
                lformatCopy.CellWrapping = False
            Else
                lformatCopy.CellWrapping = True
            End If
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.StandardView Or RDCommon.RedrawMode.PreviewView, iElement, Nothing)
        End If
    End Sub
    Private Sub Format_SetBorder(ByVal iOrientation As RDReportCommon.eBorderOrientation, ByVal iStyle As RDCellStyle.eBorderStyle, ByVal iGuid As String, ByVal iElement As IRD_Element)
        Dim lformatCopy As RDFormat = GuardEventingOrGetVisibleFormat(iGuid, iElement, "cell")
        If lformatCopy IsNot Nothing Then
            Select Case iOrientation
                Case RDReportCommon.eBorderOrientation.Top
                    If lformatCopy.CellStyle.BorderStyleTop <> RDCellStyle.eBorderStyle.None Then
                        lformatCopy.SetBorder(iOrientation, False)
                    Else
                        lformatCopy.SetBorder(iOrientation, False)
                    End If
                Case RDReportCommon.eBorderOrientation.Bottom
                    If lformatCopy.CellStyle.BorderStyleBottom <> RDCellStyle.eBorderStyle.None Then
                        lformatCopy.SetBorder(iOrientation, False)
                    Else
                        lformatCopy.SetBorder(iOrientation, False)
                    End If
                Case RDReportCommon.eBorderOrientation.Left
                    If lformatCopy.CellStyle.BorderStyleLead <> RDCellStyle.eBorderStyle.None Then
                        lformatCopy.SetBorder(iOrientation, False)
                    Else
                        lformatCopy.SetBorder(iOrientation, False)
                    End If
                Case RDReportCommon.eBorderOrientation.Right
                    If lformatCopy.CellStyle.BorderStyleTrail <> RDCellStyle.eBorderStyle.None Then
                        lformatCopy.SetBorder(iOrientation, False)
                    Else
                        lformatCopy.SetBorder(iOrientation, False)
                    End If
                ' All and None recurse into the four single sides. Each recursive call ends with
                ' its own OnElementChanged, so together with the final one below a single All or
                ' None event causes five redraw requests.
                Case RDReportCommon.eBorderOrientation.All
                    Format_SetBorder(RDReportCommon.eBorderOrientation.Top, RDCellStyle.eBorderStyle.Solid, iGuid, iElement)
                    Format_SetBorder(RDReportCommon.eBorderOrientation.Bottom, RDCellStyle.eBorderStyle.Solid, iGuid, iElement)
                    Format_SetBorder(RDReportCommon.eBorderOrientation.Left, RDCellStyle.eBorderStyle.Solid, iGuid, iElement)
                    Format_SetBorder(RDReportCommon.eBorderOrientation.Right, RDCellStyle.eBorderStyle.Solid, iGuid, iElement)
                Case RDReportCommon.eBorderOrientation.None
                    Format_SetBorder(RDReportCommon.eBorderOrientation.Top, RDCellStyle.eBorderStyle.None, iGuid, iElement)
                    Format_SetBorder(RDReportCommon.eBorderOrientation.Bottom, RDCellStyle.eBorderStyle.None, iGuid, iElement)
                    Format_SetBorder(RDReportCommon.eBorderOrientation.Left, RDCellStyle.eBorderStyle.None, iGuid, iElement)
                    Format_SetBorder(RDReportCommon.eBorderOrientation.Right, RDCellStyle.eBorderStyle.None, iGuid, iElement)
                Case Else
                    Log.Debug.Fail("NA")
            End Select
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.StandardView Or RDCommon.RedrawMode.PreviewView, iElement, Nothing)
        End If
    End Sub
    Private Sub Format_SetTextColor(ByVal iGuid As String, ByVal iElement As IRD_Element)
        Dim lformatCopy As RDFormat = GuardEventingOrGetVisibleFormat(iGuid, iElement, "text")
        If lformatCopy IsNot Nothing Then
            Dim lColor As Color = lformatCopy.TextColor
            ' Same confirm-or-reset pattern as the cell background, applied to the text colour.
            If RDCommon.StartColorDialogTextColor(lColor) = True Then
                lformatCopy.TextColor = lColor
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.StandardView Or RDCommon.RedrawMode.PreviewView, iElement, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Reset, iElement, Nothing)
            End If
        End If
    End Sub
    Private Sub Format_SetTextBackgroundColor(ByVal iGuid As String, ByVal iElement As IRD_Element)
        Dim lformatCopy As RDFormat = GuardEventingOrGetVisibleFormat(iGuid, iElement, "text")
        If lformatCopy IsNot Nothing Then
            Dim lColor As Color = lformatCopy.TextBackgroundColor
            ' Same confirm-or-reset pattern, applied to the text background colour.
            If RDCommon.StartColorDialogTextBackgroundColor(lColor) = True Then
                lformatCopy.TextBackgroundColor = lColor
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.StandardView Or RDCommon.RedrawMode.PreviewView, iElement, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Reset, iElement, Nothing)
            End If
        End If
    End Sub
    Private Sub Format_SetTextBoldProperty(ByVal iGuid As String, ByVal iElement As IRD_Element)
        Dim lformatCopy As RDFormat = GuardEventingOrGetVisibleFormat(iGuid, iElement, "text")
        If lformatCopy IsNot Nothing Then
            ' Any weight other than Bold becomes Bold, and Bold becomes Normal, so repeated events
            ' alternate between the two.
            If lformatCopy.FontWeight = RDTextStyle.eFontWeight.Bold Then
                lformatCopy.FontWeight = RDTextStyle.eFontWeight.Normal
            Else
                lformatCopy.FontWeight = RDTextStyle.eFontWeight.Bold
            End If
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.StandardView Or RDCommon.RedrawMode.PreviewView, iElement, Nothing)
        End If
    End Sub
    Private Sub Format_SetTextItalicProperty(ByVal iGuid As String, ByVal iElement As IRD_Element)
        Dim lformatCopy As RDFormat = GuardEventingOrGetVisibleFormat(iGuid, iElement, "text")
        If lformatCopy IsNot Nothing Then
            ' Any style other than Italic becomes Italic, and Italic becomes Normal.
            If lformatCopy.FontStyle = RDTextStyle.eFontStyle.Italic Then
                lformatCopy.FontStyle = RDTextStyle.eFontStyle.Normal
            Else
                lformatCopy.FontStyle = RDTextStyle.eFontStyle.Italic
            End If
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.StandardView Or RDCommon.RedrawMode.PreviewView, iElement, Nothing)
        End If
    End Sub
    Private Sub Format_SetTextSize(ByVal iGuid As String, ByVal iElement As IRD_Element, ByVal iSize As Short)
        Dim lformatCopy As RDFormat = GuardEventingOrGetVisibleFormat(iGuid, iElement, "text")
        If lformatCopy IsNot Nothing Then
            ' The Short size from the event is stored as given, with no range check in this class.
            lformatCopy.FontSize = iSize
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.StandardView Or RDCommon.RedrawMode.PreviewView, iElement, Nothing)
        End If
    End Sub
    Private Sub Format_SetWrappingText(ByVal iGuid As String, ByVal iElement As IRD_Element)
        Dim lformatCopy As RDFormat = GuardEventingOrGetVisibleFormat(iGuid, iElement, "text")
        If lformatCopy IsNot Nothing Then
            ' Flips text wrapping, just as the cell wrapping handler does for the cell.
            If lformatCopy.TextWrapping = True Then
                lformatCopy.TextWrapping = False
            Else
                lformatCopy.TextWrapping = True
            End If
            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.StandardView Or RDCommon.RedrawMode.PreviewView, iElement, Nothing)
        End If
    End Sub

    ' return the current format if the request is valid and the ielement is set to nothing if not visible
    Private Function GuardEventingOrGetVisibleFormat(ByVal iGuid As String, ByRef iElement As IRD_Element, ByVal iStyleType As String) As RDFormat
        Dim lFormat As RDFormat
        lFormat = Format
        ' This runs before the style checks, so iElement is cleared even when the function goes on
        ' to return Nothing.
        If lFormat IsNot Nothing AndAlso lFormat.OwnerElementCreatedManually = True Then iElement = Nothing

        If lFormat IsNot Nothing Then
            Select Case iStyleType
                Case "cell"
                    If lFormat.HasCellStyle = False Then
                        Log.Debug.Fail("This format is not correct. Parent elements are not clear specified")
                        Return Nothing
                    End If
                Case "text"
                    If lFormat.HasTextStyle = False Then
                        Log.Debug.Fail("This format is not correct. Parent elements are not clear specified")
                        Return Nothing
                    End If
                Case Else
                    Log.Debug.Fail("What do you want?")
            End Select

            Return lFormat
        Else
            Log.Debug.Fail("not allowed! Check who is calling!")
            Return Nothing
        End If
    End Function

#Region "Events for Drag and Drop"
    Private Sub RDFormatCatalogCell_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
    End Sub

    ''' <summary>
    ''' This only forwards to the base property. Callers using a Control or UserControl reference go
    ''' straight to the base property and get the same result.
    ''' </summary>
    Public Shadows Property Width() As Integer
        Get
            Return MyBase.Width
        End Get
        Set(ByVal Value As Integer)
            MyBase.Width = Value
        End Set
    End Property

    Public Shadows Property Size() As System.Drawing.Size
        Get
            Return MyBase.Size
        End Get
        Set(ByVal Value As System.Drawing.Size)
            MyBase.Size = Value
        End Set
    End Property


    ''' <summary>
    ''' Handles the control and each named child, because each child raises its own enter and leave
    ''' events and would otherwise leave the highlight unchanged while the pointer is over it.
    ''' Moving between children can fire a leave and an enter in turn. Both set fixed colours, so
    ''' the last event decides the final look.
    ''' </summary>
    Public Sub RDFormatCatalogCell_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter, _
        pnlContent.MouseEnter, pnlBorderLead.MouseEnter, pnlBorderTrail.MouseEnter, pnlBorderTop.MouseEnter, pnlBorderBottom.MouseEnter, _
        pnlFormatSigns.MouseEnter, pnlCellSign.MouseEnter, pnlTextSign.MouseEnter, pnlBreakLine.MouseEnter, pnlComponent.MouseEnter, _
        pctCellStyle.MouseEnter, pctTextStyle.MouseEnter, pnlFullPanel.MouseEnter

        If mHighlightOnMouseOver = True Then
            Me.BackColor = SystemColors.Highlight

            pnlTopSelection.BackColor = SystemColors.Highlight
            pnlBottomSelection.BackColor = SystemColors.Highlight
            pnlLeftSelection.BackColor = SystemColors.Highlight
            pnlRightSelection.BackColor = SystemColors.Highlight

            If mHighlightBreakLine = True Then
                pnlBreakLine.BackColor = SystemColors.Highlight
            End If
        End If
    End Sub

    Public Sub RDFormatCatalogCell_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave, _
        pnlContent.MouseLeave, pnlBorderLead.MouseLeave, pnlBorderTrail.MouseLeave, pnlBorderTop.MouseLeave, pnlBorderBottom.MouseLeave, _
        pnlFormatSigns.MouseLeave, pnlCellSign.MouseLeave, pnlTextSign.MouseLeave, pnlBreakLine.MouseLeave, pnlComponent.MouseLeave, _
        pctCellStyle.MouseLeave, pctTextStyle.MouseLeave, pnlFullPanel.MouseLeave

        If mHighlightOnMouseOver = True Then
            ' Resets to SystemColors.Window rather than to an earlier value, so any other
            ' background set on these panels is lost on the first leave.
            Me.BackColor = SystemColors.Window

            pnlTopSelection.BackColor = SystemColors.Window
            pnlBottomSelection.BackColor = SystemColors.Window
            pnlLeftSelection.BackColor = SystemColors.Window
            pnlRightSelection.BackColor = SystemColors.Window

            If mHighlightBreakLine = True Then
                pnlBreakLine.BackColor = SystemColors.Window
            End If
        End If
    End Sub

    ''' <summary>
    ''' Armed only by a left button press while dragging is enabled. MouseUp and every MouseMove
    ''' clear it, so only the first move after a press can start a drag.
    ''' </summary>
    Private mMouseDown As Boolean = False
    Private Sub RDFormatCatalogCell_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown, _
        pnlContent.MouseDown, pnlBorderLead.MouseDown, pnlBorderTrail.MouseDown, pnlBorderTop.MouseDown, pnlBorderBottom.MouseDown, _
        pnlFormatSigns.MouseDown, pnlCellSign.MouseDown, pnlTextSign.MouseDown, pnlBreakLine.MouseDown, pnlComponent.MouseDown, _
        pctCellStyle.MouseDown, pctTextStyle.MouseDown, pnlFullPanel.MouseDown
        ' With dragging disabled the flag is left as it is. It is already False then, because
        ' MouseUp and MouseMove clear it.
        If mDragAndDropEnabled = True Then
            If e.Button = MouseButtons.Left Then
                mMouseDown = True
            Else
                mMouseDown = False
            End If
        End If
    End Sub

    Private Sub RDFormatCatalogCell_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp, _
        pnlContent.MouseUp, pnlBorderLead.MouseUp, pnlBorderTrail.MouseUp, pnlBorderTop.MouseUp, pnlBorderBottom.MouseUp, _
        pnlFormatSigns.MouseUp, pnlCellSign.MouseUp, pnlTextSign.MouseUp, pnlBreakLine.MouseUp, pnlComponent.MouseUp, _
        pctCellStyle.MouseUp, pctTextStyle.MouseUp, pnlFullPanel.MouseUp
        ' Releasing any button disarms, so a press and release with no move between them never
        ' drags.
        mMouseDown = False
    End Sub

    Private Sub RDFormatCatalogCell_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove, _
        pnlContent.MouseMove, pnlBorderLead.MouseMove, pnlBorderTrail.MouseMove, pnlBorderTop.MouseMove, pnlBorderBottom.MouseMove, _
        pnlFormatSigns.MouseMove, pnlCellSign.MouseMove, pnlTextSign.MouseMove, pnlBreakLine.MouseMove, pnlComponent.MouseMove, _
        pctCellStyle.MouseMove, pctTextStyle.MouseMove, pnlFullPanel.MouseMove
        If Format IsNot Nothing AndAlso mMouseDown = True Then
            ' DoDragDrop blocks until the drop completes. The format object itself is the drag
            ' data, offered only as a copy. Any move with the left button held starts the drag at
            ' once, with no minimum drag distance. The flag is cleared first, because moves during
            ' the drag may reach this handler again and must not start a second drag.
            mMouseDown = False
            DoDragDrop(Format, DragDropEffects.Copy)
        End If
        ' Runs for every move, so a move while Format is Nothing also disarms. The next drag then
        ' needs a new press.
        mMouseDown = False
    End Sub
#End Region

End Class
