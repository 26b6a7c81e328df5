Imports System.IO
Imports System.Threading
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.common.appl

<Assembly: Apartment(ApartmentState.STA)>

''' <summary>
''' Starts the designer the way its host does, on a fresh copy of the sample data, and runs a test
''' body on the UI thread once the main window shows.
''' </summary>
Public Module TestHost
    Private mStore As String

    ''' <summary>
    ''' Copies the sample data into a new temporary folder and points the backend store and the
    ''' offline folder at it. Unit-test mode is on: the dialogs take their input from
    ''' Log.Trace.Unit.InputString (several answers separated by "\").
    ''' </summary>
    Public Function NewStore(Optional ByVal iOnline As Boolean = False) As String
        If mStore IsNot Nothing AndAlso Directory.Exists(mStore) Then Directory.Delete(mStore, True)
        Dim lSource As String = Path.Combine(Path.GetDirectoryName(GetType(TestHost).Assembly.Location), "SampleData")
        Dim lTarget As String = Path.Combine(Path.GetTempPath(), "rdtest_" & Guid.NewGuid().ToString("N"))
        CopyFolder(lSource, lTarget)
        mStore = lTarget
        CommunicationFactory.StoreFolder = lTarget
        RDCommon.TempPath = lTarget & Path.DirectorySeparatorChar
        RDCommon.Offline = Not iOnline
        Log.Trace.UnitTestsMode = True
        Log.Trace.Unit.InputString = ""
        Log.Trace.Unit.SomethingToSay = ""
        If iOnline AndAlso Not CommunicationFactory.Connected Then CommunicationFactory.LogOn()
        Return lTarget
    End Function

    Private Sub CopyFolder(ByVal iSource As String, ByVal iTarget As String)
        Directory.CreateDirectory(iTarget)
        For Each lFile As String In Directory.GetFiles(iSource)
            File.Copy(lFile, Path.Combine(iTarget, Path.GetFileName(lFile)))
        Next
        For Each lDir As String In Directory.GetDirectories(iSource)
            CopyFolder(lDir, Path.Combine(iTarget, Path.GetFileName(lDir)))
        Next
    End Sub

    ''' <summary>
    ''' Calls iStart with a new designer (iStart calls one of its Run methods, which shows the main
    ''' window modally). Once the window shows, iBody runs on the UI thread; then the window is
    ''' closed, as a user closes it, and the designer is handed back for its results.
    ''' </summary>
    Public Function RunDesigner(ByVal iStart As Action(Of RDbReportDesigner), Optional ByVal iBody As Action(Of RDfMain) = Nothing) As RDbReportDesigner
        Dim lDesigner As New RDbReportDesigner
        Dim lError As Exception = Nothing
        Dim lTimer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler lTimer.Tick, Sub()
                                    For Each lForm As Form In System.Windows.Forms.Application.OpenForms
                                        If TypeOf lForm Is RDfMain AndAlso lForm.Visible Then
                                            lTimer.Stop()
                                            Try
                                                Settle()
                                                If iBody IsNot Nothing Then iBody(CType(lForm, RDfMain))
                                            Catch ex As Exception
                                                lError = ex
                                            End Try
                                            lForm.Close()
                                            Exit For
                                        End If
                                    Next
                                End Sub
        lTimer.Start()
        iStart(lDesigner)
        lTimer.Dispose()
        If lError IsNot Nothing Then Throw New Exception("The test body failed: " & lError.Message, lError)
        Return lDesigner
    End Function

    ''' <summary>Lets the window process what the designer's worker threads queued.</summary>
    Public Sub Settle(Optional ByVal iMilliseconds As Integer = 400)
        Dim lEnd As DateTime = DateTime.Now.AddMilliseconds(iMilliseconds)
        While DateTime.Now < lEnd
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Clicks a bar item of the main window as a user does (menu, toolbar or shortcut).</summary>
    Public Sub Click(ByVal iItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem)
        iItem.PerformClick()
        Settle()
    End Sub
End Module
