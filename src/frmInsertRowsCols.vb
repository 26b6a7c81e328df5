' Lets the user choose how many rows or columns to insert and on which side, with one set of
' controls serving both cases. InsertionType must be set before the form loads, because Load reads
' it to choose every caption. After the dialog closes, the caller reads NumberOfRowsCols and
' Direction, which combine the checked radio button with InsertionType. ProcessOffline fills the
' same controls from a "number\direction" input string, so the answer can be replayed without user
' input.
Imports dramevel.bi.et.common.appl

Partial Public Class frmInsertRowsCols

#Region "Members"
    ''' <summary>
    ''' Defaults to Rows, so the form shows row captions and returns Above or Below unless a caller
    ''' switches it to Columns.
    ''' </summary>
    Private mInsertionType As eInsertionType = eInsertionType.Rows

#End Region

#Region "Properties"
    ''' <summary>
    ''' CInt rounds the spinner's Decimal value to the nearest integer rather than truncating it.
    ''' </summary>
    Public ReadOnly Property NumberOfRowsCols() As Integer
        Get
            Return CInt(numNumber.Value)
        End Get
    End Property

    ''' <summary>
    ''' Each radio button covers one side for both modes, so the result depends on the mode. For
    ''' example, the lower button with Columns gives Right, and with Rows it gives Below.
    ''' </summary>
    Public ReadOnly Property Direction() As RDReportCommon.InsertDirection
        Get
            If rbtAboveOrLeft.Checked Then
                Select Case InsertionType
                    Case eInsertionType.Rows
                        Return RDReportCommon.InsertDirection.Above

                    Case eInsertionType.Columns
                        Return RDReportCommon.InsertDirection.Left

                    Case Else
                        Log.Trace.Fail("NI", "")
                End Select
            ElseIf rbtBelowOrRight.Checked Then
                Select Case InsertionType
                    Case eInsertionType.Rows
                        Return RDReportCommon.InsertDirection.Below

                    Case eInsertionType.Columns
                        Return RDReportCommon.InsertDirection.Right

                    Case Else
                        Log.Trace.Fail("NI", "")
                End Select
            Else
                Log.Debug.Fail("not possible", "")
            End If
        End Get
    End Property

    Public Property InsertionType() As eInsertionType
        Get
            Return mInsertionType
        End Get
        Set(ByVal value As eInsertionType)
            mInsertionType = value
        End Set
    End Property
#End Region

#Region "Event Handler"
    Private Sub frmInsertRowsCols_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The count is reset to 1 on each load, so a reused form instance does not keep an earlier
        ' count.
        numNumber.Value = 1
        Select Case mInsertionType
            Case eInsertionType.Rows
                ' Each caption is looked up by a numbered key and is passed English text along
                ' with it.
                Me.Text = RDCommon.GetTextFromBW("229", "Insert Rows", "", "", "", "")
                Me.lblDescription.Text = RDCommon.GetTextFromBW("480", "Number of Rows", "", "", "", "")

                Me.rbtAboveOrLeft.Text = RDCommon.GetTextFromBW("481", "Above", "", "", "", "")
                Me.rbtBelowOrRight.Text = RDCommon.GetTextFromBW("482", "Below", "", "", "", "")
                Me.grpDirection.Text = RDCommon.GetTextFromBW("484", "Direction", "", "", "", "")

            Case eInsertionType.Columns
                Me.Text = RDCommon.GetTextFromBW("228", "Insert Columns", "", "", "", "")
                Me.lblDescription.Text = RDCommon.GetTextFromBW("483", "Number of Columns", "", "", "", "")

                Me.rbtAboveOrLeft.Text = RDCommon.GetTextFromBW("447", "Left", "", "", "", "")
                Me.rbtBelowOrRight.Text = RDCommon.GetTextFromBW("448", "Right", "", "", "", "")
                Me.grpDirection.Text = RDCommon.GetTextFromBW("484", "Direction", "", "", "", "")

            Case Else
                Log.Trace.Fail("else", "")
        End Select
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Setting DialogResult closes a modal dialog, and the trace below still reads the controls
        ' afterwards.
        Me.DialogResult = DialogResult.OK
        ' A trace keeps the answer in the form ProcessOffline reads, e.g. "3\below".
        RDCommon.Trace.Recorder.AddTraceInfo(CInt(numNumber.Value) & "\" & Direction.ToString.ToLower)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub
#End Region

#Region "IRDTestProcessing"
    ''' <summary>
    ''' Shadows hides any inherited ProcessOffline, so it runs only when called through this class
    ''' type.
    ''' </summary>
    Public Shadows Sub ProcessOffline()
        ' The input must split on the backslash into exactly two parts. For example, "2\Left" is
        ' accepted, while "2" or "2\left\x" throws.
        Dim alInputValues As String() = Log.Trace.Unit.InputString.Split("\"c)
        If alInputValues.Length <> 2 Then
            Throw New Exception("wrong usage!, should be 'number\direction'")
        End If

        'now set the values accordingly
        numNumber.Value = Integer.Parse(alInputValues(0))

        ' The direction word is matched without regard to case. "left" and "above" select the same
        ' button, so the final Direction comes from InsertionType: "above" replayed in Columns
        ' mode gives Left.
        Select Case alInputValues(1).ToLower()
            Case "left"
                Me.rbtAboveOrLeft.Checked = True
            Case "right"
                Me.rbtBelowOrRight.Checked = True
            Case "above"
                Me.rbtAboveOrLeft.Checked = True
            Case "below"
                Me.rbtBelowOrRight.Checked = True
            Case Else
                Throw New Exception("wrong usage direction! , should be 'left or right or above or belove'")

        End Select
        ' The raw input is recorded with its original case, unlike btnOK_Click, which lowercases
        ' the direction.
        RDCommon.Trace.Recorder.AddTraceInfo(Log.Trace.Unit.InputString)


    End Sub
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' This value selects the captions in Load and the direction mapping in Direction.
    ''' </summary>
    Public Enum eInsertionType
        Rows
        Columns
    End Enum
#End Region
End Class
