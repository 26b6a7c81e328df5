' Sends every message box, input prompt and yes/no question shown to the user through one place.
' Normally each public method opens a Visual Basic dialog. When Log.Trace.UnitTestsMode is set, it
' skips the UI: it writes the text to Log.Trace.Unit.SomethingToSay and takes any answer from
' Log.Trace.Unit.InputString, where questions consume one backslash-separated segment at a time
' through GetCurrentInfo. When RDCommon.Trace.Recorder.RecordTrace is on, the text is also written
' to SomethingToSay and inputs and answers go to the recorder. The private MsgBox wrapper hides
' Interaction.MsgBox inside the class and supplies the shared title.
Option Strict Off
Option Explicit On

Imports dramevel.bi.et.common.appl

''' -----------------------------------------------------------------------------
''' Project : dramevel.bi.et.ReportDesigner
''' Module : Message
''' -----------------------------------------------------------------------------
''' <summary>
''' This class pass all messages used in designer to user
''' </summary>
''' <remarks>
''' Central point for all message or error box issued by Report Designer
''' Won't be quiet until we get rid of all MessageBoxes in bex classes!!!
''' </remarks>
''' <history>
''' 28.03.08	Created
''' </history>
Public Class Message
    ' Changed to one message-box-title for all message-box calls!
    Private Shared cTitle As String = RDReportCommon.BExRD

    ''' <summary>
    ''' Shows a critical OK-only box and returns its result. Under unit tests it returns Ok without
    ''' showing anything, so callers get the same outcome in both modes.
    ''' </summary>
    Public Shared Function [Error](ByVal lTitle As String, ByVal lMessage As String) As MsgBoxResult
        Dim lMsgBoxResult As MsgBoxResult
        If Log.Trace.UnitTestsMode Then
            Log.Trace.Unit.SomethingToSay = "ERROR: " & lTitle & "-" & lMessage
            lMsgBoxResult = MsgBoxResult.Ok
        Else
            lMsgBoxResult = MsgBox(lMessage, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, lTitle)
        End If
        ' Recording is checked separately from test mode, so with both on the same line is written
        ' to SomethingToSay twice.
        If (RDCommon.Trace.Recorder.RecordTrace) Then
            Log.Trace.Unit.SomethingToSay = "ERROR: " & lTitle & "-" & lMessage
        End If
        Return lMsgBoxResult
    End Function 'Error

    ''' <summary>
    ''' Same flow as Error, with an exclamation icon and a WARNING prefix.
    ''' </summary>
    Public Shared Function Warning(ByVal lTitle As String, ByVal lMessage As String) As MsgBoxResult
        Dim lMsgBoxResult As MsgBoxResult
        If Log.Trace.UnitTestsMode Then
            Log.Trace.Unit.SomethingToSay = "WARNING: " & lTitle & "-" & lMessage
            lMsgBoxResult = MsgBoxResult.Ok
        Else
            lMsgBoxResult = MsgBox(lMessage, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, lTitle)
        End If
        If (RDCommon.Trace.Recorder.RecordTrace) Then
            Log.Trace.Unit.SomethingToSay = "WARNING: " & lTitle & "-" & lMessage
        End If
        Return lMsgBoxResult
    End Function 'Warning

    ''' <summary>
    ''' Same flow as Error, with an information icon and an INFO prefix.
    ''' </summary>
    Public Shared Function Info(ByVal lTitle As String, ByVal lMessage As String) As MsgBoxResult
        Dim lMsgBoxResult As MsgBoxResult
        If Log.Trace.UnitTestsMode Then
            Log.Trace.Unit.SomethingToSay = "INFO: " & lTitle & "-" & lMessage
            lMsgBoxResult = MsgBoxResult.Ok
        Else
            lMsgBoxResult = MsgBox(lMessage, MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, lTitle)
        End If
        If (RDCommon.Trace.Recorder.RecordTrace) Then
            Log.Trace.Unit.SomethingToSay = "INFO: " & lTitle & "-" & lMessage
        End If
        Return lMsgBoxResult
    End Function 'Info

    ''' <summary>
    ''' Returns the text typed into an InputBox that is prefilled with lDefault. Under unit tests
    ''' the whole InputString is returned without splitting, and an empty InputString throws instead
    ''' of falling back to the default.
    ''' </summary>
    Public Shared Function Input(ByVal lTitle As String, ByVal lMessage As String, Optional ByVal lDefault As String = "") As String
        Dim lString As String = lDefault
        If Log.Trace.UnitTestsMode Then
            If Not (Log.Trace.Unit.InputString = "") Then

                Log.Trace.Unit.SomethingToSay = "INPUT: " & lTitle & "-" & lMessage & "-" & Log.Trace.Unit.InputString
                lString = Log.Trace.Unit.InputString
            Else
                Throw New Exception("Input string cannot be empty!")
            End If
        Else
            lString = InputBox(lMessage, lTitle, lDefault)
        End If
        If (RDCommon.Trace.Recorder.RecordTrace) Then
            ' The entered text goes to the recorder before the trace line is written.
            RDCommon.Trace.Recorder.AddTraceInfo(lString)
            Log.Trace.Unit.SomethingToSay = "INPUT: " & lTitle & "-" & lMessage & "-" & lString
        End If
        Return lString
    End Function 'Input

    ''' <summary>
    ''' Returns Yes or No. Under unit tests the answer is the next token from GetCurrentInfo, and
    ''' any token other than YES or NO throws.
    ''' </summary>
    Public Shared Function QuestionYesNo(ByVal lTitle As String, ByVal lMessage As String) As MsgBoxResult
        Dim lMsgBoxResult As MsgBoxResult
        If Log.Trace.UnitTestsMode Then
            Log.Trace.Unit.SomethingToSay = "QUESTION-YES-NO: " & lTitle & "-" & lMessage
            Dim lToSay As String = GetCurrentInfo()
            If (lToSay = "NO") Then
                lMsgBoxResult = MsgBoxResult.No
            ElseIf (lToSay = "YES") Then
                lMsgBoxResult = MsgBoxResult.Yes
            Else
                Throw New Exception("Wrong parametrization, YES or NO is allowed!")
            End If
        Else
            'MsgBoxResult.YesNo = Yes=6, No=7
            lMsgBoxResult = MsgBox(lMessage, Microsoft.VisualBasic.MsgBoxStyle.YesNo Or Microsoft.VisualBasic.MsgBoxStyle.Question, lTitle)
        End If
        'Trace
        If (RDCommon.Trace.Recorder.RecordTrace) Then
            Log.Trace.Unit.SomethingToSay = "QUESTION-YES-NO: " & lTitle & "-" & lMessage
            ' Only Yes and No are expected here; any other result reaches Log.Debug.Fail and adds
            ' no trace info.
            Select Case lMsgBoxResult
                Case MsgBoxResult.Yes
                    RDCommon.Trace.Recorder.AddTraceInfo("YES")
                Case MsgBoxResult.No
                    RDCommon.Trace.Recorder.AddTraceInfo("NO")
                Case Else
                    Log.Debug.Fail("oh..", "")
            End Select
        End If

        Return lMsgBoxResult

    End Function 'QuestionYesNo

    ''' <summary>
    ''' Three-way question. Test answers may be YES, NO or CANCEL, and the recorder stores the same
    ''' three tokens for the matching results.
    ''' </summary>
    Public Shared Function QuestionWithCancel(ByVal lTitle As String, ByVal lMessage As String) As MsgBoxResult

        Dim lMsgBoxResult As MsgBoxResult
        If Log.Trace.UnitTestsMode Then
            Log.Trace.Unit.SomethingToSay = "QUESTION-YES-NO-CANCEL: " & lTitle & "-" & lMessage
            Dim lToSay As String = GetCurrentInfo()
            If (lToSay = "NO") Then
                lMsgBoxResult = MsgBoxResult.No
            ElseIf (lToSay = "YES") Then
                lMsgBoxResult = MsgBoxResult.Yes
            ElseIf (lToSay = "CANCEL") Then
                lMsgBoxResult = MsgBoxResult.Cancel
            Else
                Throw New Exception("Wrong parametrization, YES or NO is allowed!")
            End If
        Else
            'MsgBoxResult.YesNo = Yes=6, No=7
            lMsgBoxResult = MsgBox(lMessage, Microsoft.VisualBasic.MsgBoxStyle.OkCancel Or Microsoft.VisualBasic.MsgBoxStyle.AbortRetryIgnore Or Microsoft.VisualBasic.MsgBoxStyle.Question, lTitle)
        End If
        'Trace
        If (RDCommon.Trace.Recorder.RecordTrace) Then
            Log.Trace.Unit.SomethingToSay = "QUESTION-YES-NO-CANCEL: " & lTitle & "-" & lMessage
            Select Case lMsgBoxResult
                Case MsgBoxResult.Yes
                    RDCommon.Trace.Recorder.AddTraceInfo("YES")
                Case MsgBoxResult.No
                    RDCommon.Trace.Recorder.AddTraceInfo("NO")
                Case MsgBoxResult.Cancel
                    RDCommon.Trace.Recorder.AddTraceInfo("CANCEL")
                Case Else
                    Log.Debug.Fail("oh..", "")
            End Select
        End If

        Return lMsgBoxResult

    End Function 'QuestionWithCancel

    ''' <summary>
    ''' Takes the next answer from InputString. For "YES\NO\CANCEL" it returns "YES" and leaves
    ''' "NO\CANCEL". With no backslash it returns the whole string and leaves InputString unchanged,
    ''' so later questions reuse that last answer.
    ''' </summary>
    Private Shared Function GetCurrentInfo() As String
        Dim lToSay As String = Log.Trace.Unit.InputString
        If (lToSay.IndexOf("\") > -1) Then
            lToSay = lToSay.Split("\"c)(0)
            Log.Trace.Unit.InputString = Log.Trace.Unit.InputString.Substring(Log.Trace.Unit.InputString.IndexOf("\") + 1)
        End If
        Return lToSay
    End Function

    ''' <summary>
    ''' Shadows Interaction.MsgBox inside this class so that every box gets cTitle when the caller
    ''' passes Nothing or an empty title.
    ''' </summary>
    Private Shared Function MsgBox(ByVal Prompt As Object, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As Object = Nothing) As MsgBoxResult

        If Title Is Nothing OrElse Title.ToString = String.Empty Then
            Title = cTitle
        End If

        ' The public methods call this only outside unit-test mode. In test mode it throws with
        ' the prompt as the message rather than opening a modal dialog.
        If Log.Trace.UnitTestsMode Then
            Throw New Exception(CStr(Prompt))
        Else
            Return Interaction.MsgBox(Prompt, Buttons, Title)
        End If
    End Function

End Class 'Message
