' Shows the outcome of a trace test run and lets the user push its files into version control. The
' code that runs the test calls AddCall once per checked call, which adds a CallStatus row with a
' green or red box, and then FinalizeTest, which colours the overall status and stores the trace
' folder, trace name and diff file. Those three stored fields are the only state the link handlers
' read, so FinalizeTest must run before any link is clicked. The handlers copy OUTPUT files over
' REFERENCES, open the diff file, or open every trace file for edit and add, and register the
' trace in the runner's script.
Imports dramevel.bi.et.common
Imports BExAppLog = dramevel.bi.et.common.appl.Log

Partial Public Class frmTraceReport

#Region " Fields "

    Private mDiffFile As String = ""
    Private mTraceFolder As String = ""
    Private mTraceFile As String = ""

#End Region

#Region " Public Interface "

    ''' <summary>
    ''' Each row is docked to the top; moving it to child index 0 puts it last in docking order, so
    ''' rows show top to bottom in the order the calls were added.
    ''' </summary>
    Public Sub AddCall(ByVal iCall As String, ByVal iDesc As String, ByVal iStatus As Boolean)
        Dim lCallStatus As New CallStatus(iCall, iDesc, iStatus)
        pnlCalls.Controls.Add(lCallStatus)
        pnlCalls.Controls.SetChildIndex(lCallStatus, 0)
    End Sub

    ''' <summary>
    ''' Until this runs the fields stay empty, and the link handlers would build rooted paths such
    ''' as "\OUTPUT\".
    ''' </summary>
    Public Sub FinalizeTest(ByVal lTraceFolder As String, ByVal lTraceFile As String, ByVal lDiffFile As String, ByVal lResult As Boolean)
        Me.mDiffFile = lDiffFile
        Me.mTraceFolder = lTraceFolder
        Me.mTraceFile = lTraceFile
        If lResult Then
            Me.pnlStatusAll.BackColor = Color.Green
        Else
            Me.pnlStatusAll.BackColor = Color.Red
        End If
    End Sub

#End Region

#Region " Difference Tool \ Check-In "

#Region " Winapi \ Functions "

    ''' <summary>
    ''' Opens the file or URL with the program the desktop associates with it. The quotes
    ''' around a path are dropped: the file name is passed as one argument anyway.
    ''' </summary>
    Private Shared Function LaunchWebBrowser(ByVal iUrl As String) As Boolean
        ' Any failure to start the process is logged and reported as False; the click handler
        ' ignores that result.
        Try
            Process.Start(New ProcessStartInfo(iUrl.Trim(""""c)) With {.UseShellExecute = True})
            Return True
        Catch ex As Exception
            BExAppLog.Trace.Exception(ex, "Cannot open " & iUrl)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Folder of the trace runner's script veriexec.bat and its expected outputs (verioutputref\):
    ''' the app setting TRACE_RUNNER_DIR, else the Traces folder of the offline folder.
    ''' </summary>
    Private Shared Function TraceRunnerDir() As String
        Dim lDir As String = System.Configuration.ConfigurationManager.AppSettings("TRACE_RUNNER_DIR")
        If String.IsNullOrEmpty(lDir) Then lDir = RDCommon.TempPath & "Traces"
        ' Trimming a trailing separator lets callers append "\veriexec.bat" with one separator, so
        ' "C:\runner\" becomes "C:\runner\veriexec.bat".
        Return lDir.TrimEnd("\"c, "/"c)
    End Function

#End Region

#Region " Difference Call "

    Private Sub lblDiff_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblDiff.Click
        ' The surrounding quotes are removed again by LaunchWebBrowser.
        LaunchWebBrowser("""" & Me.mDiffFile & """")
    End Sub

#End Region

#Region " Check-In "

    Private Sub lblUpdaterefs_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblUpdaterefs.LinkClicked
        Try
            Dim lWarningCount As Integer = 0
            ' The files found are taken from the last run's OUTPUT folder and become the new
            ' expected results.
            Dim lOutputRefFiles As ArrayList = BExDirectoryServices.GetFiles(Me.mTraceFolder & "\OUTPUT\", "*.*", True, 0)
            For Each lOutputFile As String In lOutputRefFiles
                ' Replace changes every "\OUTPUT\" in the path and is case-sensitive, so
                ' "X\OUTPUT\a.txt" maps to "X\REFERENCES\a.txt" only when the folder name is in
                ' upper case.
                Dim lTargetFile As String = lOutputFile.Replace("\OUTPUT\", "\REFERENCES\")
                Dim lData As String = BExFileServices.FileToStringFN(lOutputFile)
                ' The check ignores case, so "Exception" blocks the copy too. A file read as
                ' Nothing is still copied.
                If lData Is Nothing OrElse lData.IndexOf("exception", StringComparison.OrdinalIgnoreCase) <= -1 Then
                    ' Edit runs before the write so that an existing tracked reference is opened
                    ' before it is overwritten; the add afterwards covers references that did not
                    ' exist yet.
                    BExFileServices.ExecuteBatchFN("p4", "edit """ & lTargetFile & """", True, 5000)
                    BExFileServices.StringToFileFN(lTargetFile, lData)
                    BExFileServices.ExecuteBatchFN("p4", "add """ & lTargetFile & """", True, 5000)
                Else
                    ' A blocked file does not stop the loop; the remaining files are still copied
                    ' and the final message reports the failure.
                    lWarningCount += 1
                    Message.Warning("", "Exception in File: " & lTargetFile)
                End If
            Next
            If lWarningCount = 0 Then
                Message.Info(String.Empty, "Trace References-Update: OK")
            Else
                Message.Error(String.Empty, "Trace References-Update: NOT OK (some OUTPUT files have word 'exception' inside !)")
            End If
        Catch exc As Exception
            ' An exception ends the loop with no message to the user, and files already copied
            ' stay changed.
            BExAppLog.Trace.Exception(exc, Nothing)
        End Try
    End Sub

    Private Sub lblCheckIn_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblCheckIn.LinkClicked
        Try
            ' Every file under REFERENCES and QUERIES gets both commands, because the loop does
            ' not know whether a file is new or already tracked.
            Dim lReferencesFiles As ArrayList = BExDirectoryServices.GetFiles(Me.mTraceFolder & "\REFERENCES\", "*.*", True, 0)
            For Each lReferenceFile As String In lReferencesFiles
                BExFileServices.ExecuteBatchFN("p4", "edit """ & lReferenceFile & """", True, 5000)
                BExFileServices.ExecuteBatchFN("p4", "add """ & lReferenceFile & """", True, 5000)
            Next
            Dim lQueriesFiles As ArrayList = BExDirectoryServices.GetFiles(Me.mTraceFolder & "\QUERIES\", "*.*", True, 0)
            For Each lQueryFile As String In lQueriesFiles
                BExFileServices.ExecuteBatchFN("p4", "edit """ & lQueryFile & """", True, 5000)
                BExFileServices.ExecuteBatchFN("p4", "add """ & lQueryFile & """", True, 5000)
            Next
            ' The trace file and the four fixed XML files are expected directly in the trace
            ' folder, beside the subfolders.
            BExFileServices.ExecuteBatchFN("p4", "edit """ & Me.mTraceFolder & "\" & Me.mTraceFile & ".trc""", True, 5000)
            BExFileServices.ExecuteBatchFN("p4", "add """ & Me.mTraceFolder & "\" & Me.mTraceFile & ".trc""", True, 5000)
            BExFileServices.ExecuteBatchFN("p4", "edit """ & Me.mTraceFolder & "\BExThemesOffline.xml""", True, 5000)
            BExFileServices.ExecuteBatchFN("p4", "add """ & Me.mTraceFolder & "\BExThemesOffline.xml""", True, 5000)
            BExFileServices.ExecuteBatchFN("p4", "edit """ & Me.mTraceFolder & "\INITIAL_REPORT.xml""", True, 5000)
            BExFileServices.ExecuteBatchFN("p4", "add """ & Me.mTraceFolder & "\INITIAL_REPORT.xml""", True, 5000)
            BExFileServices.ExecuteBatchFN("p4", "edit """ & Me.mTraceFolder & "\INITIAL_REPORT_RD.xml""", True, 5000)
            BExFileServices.ExecuteBatchFN("p4", "add """ & Me.mTraceFolder & "\INITIAL_REPORT_RD.xml""", True, 5000)
            BExFileServices.ExecuteBatchFN("p4", "edit """ & Me.mTraceFolder & "\INITIAL_REPORT_RI.xml""", True, 5000)
            BExFileServices.ExecuteBatchFN("p4", "add """ & Me.mTraceFolder & "\INITIAL_REPORT_RI.xml""", True, 5000)
            Dim lVeriexecFile As String = TraceRunnerDir() & "\veriexec.bat"
            Dim lScript As String = BExFileServices.FileToStringFN(lVeriexecFile)
            ' The check is case-sensitive, matches only the trace name and not its folder, and
            ' keeps the same trace from being listed twice. If the script reads as Nothing, this
            ' throws, the Catch logs it, and every later step is skipped.
            If lScript.IndexOf(mTraceFile & ".trc") <= -1 Then
                BExFileServices.ExecuteBatchFN("p4", "edit """ & lVeriexecFile & """", True, 5000)
                ' The new runner line goes in just before the marker, so traces run in the order
                ' they were checked in. For trace "T1" it becomes: RDTraceRunner.exe -trace
                ' "<folder>\T1.trc". Without the marker, Replace changes nothing and the script is
                ' written back as it was.
                lScript = lScript.Replace("rem -- END OF TRACE --", "RDTraceRunner.exe -trace """ & Me.mTraceFolder & "\" & Me.mTraceFile & ".trc""" & vbCrLf & "rem -- END OF TRACE --")
                BExFileServices.StringToFileFN(lVeriexecFile, lScript)
                BExFileServices.ExecuteBatchFN("p4", "add """ & lVeriexecFile & """", True, 5000)
            End If
            ' The runner's expected output for this trace is a single line "OK:
            ' <folder>\<trace>.trc", written over any earlier content.
            Dim lVerioutputrefFile As String = TraceRunnerDir() & "\verioutputref\" & Me.mTraceFile & ".txt"
            BExFileServices.ExecuteBatchFN("p4", "edit """ & lVerioutputrefFile & """", True, 5000)
            BExFileServices.StringToFileFN(lVerioutputrefFile, "OK: " & Me.mTraceFolder & "\" & Me.mTraceFile & ".trc")
            BExFileServices.ExecuteBatchFN("p4", "add """ & lVerioutputrefFile & """", True, 5000)
            Message.Info(String.Empty, "Trace Chek-In: OK")
        Catch exc As Exception
            BExAppLog.Trace.Exception(exc, Nothing)
        End Try
    End Sub

#End Region

#End Region

#Region " Call Status "

    ''' <summary>
    ''' Each instance is one row in the calls panel: the call text on the left, its description in
    ''' the middle and a coloured status box at x 500.
    ''' </summary>
    Public Class CallStatus
        Inherits Panel

#Region " Controls "

        Friend WithEvents lblCount1 As System.Windows.Forms.Label
        Friend WithEvents lblDesc1 As System.Windows.Forms.Label
        Friend WithEvents pnlStat1 As System.Windows.Forms.Panel

#End Region

#Region " Constructor "

        Public Sub New(ByVal iCall As String, ByVal iDesc As String, ByVal iStatus As Boolean)
            MyBase.New()

            ' Layout stays suspended while the three children are built, and ResumeLayout(False)
            ' ends it without forcing an immediate layout pass.
            Me.SuspendLayout()

            Me.lblCount1 = New Label()
            Me.lblDesc1 = New Label()
            Me.pnlStat1 = New Panel()

            '
            'lblCount1
            '
            Me.lblCount1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblCount1.Location = New System.Drawing.Point(10, 10)
            Me.lblCount1.Name = "lblCount1"
            Me.lblCount1.Size = New System.Drawing.Size(50, 23)
            Me.lblCount1.TabIndex = 0
            Me.lblCount1.Text = "9999"
            '
            'lblDesc1
            '
            Me.lblDesc1.Location = New System.Drawing.Point(60, 10)
            Me.lblDesc1.Name = "lblDesc1"
            Me.lblDesc1.Size = New System.Drawing.Size(420, 25)
            Me.lblDesc1.TabIndex = 1
            Me.lblDesc1.Text = "Description"
            '
            'pnlStat1
            '
            Me.pnlStat1.Location = New System.Drawing.Point(500, 10)
            Me.pnlStat1.Name = "pnlStat1"
            Me.pnlStat1.Size = New System.Drawing.Size(30, 20)
            Me.pnlStat1.TabIndex = 2
            '
            'pnlCallStatus
            '
            Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            Me.Controls.Add(Me.pnlStat1)
            Me.Controls.Add(Me.lblDesc1)
            Me.Controls.Add(Me.lblCount1)
            ' Dock Top stretches the row across the panel's width and fixes its height at the 40
            ' pixels set below.
            Me.Dock = System.Windows.Forms.DockStyle.Top
            Me.Location = New System.Drawing.Point(0, 0)
            Me.Name = "pnlCallStatus"
            Me.Size = New System.Drawing.Size(568, 40)
            Me.TabIndex = 0

            ' The "9999" and "Description" texts above are placeholders and are always overwritten
            ' here by the constructor arguments.
            Me.lblCount1.Text = iCall
            Me.lblDesc1.Text = iDesc
            If iStatus Then
                Me.pnlStat1.BackColor = Color.Green
            Else
                Me.pnlStat1.BackColor = Color.Red
            End If

            Me.ResumeLayout(False)

        End Sub

#End Region

    End Class

#End Region

End Class
