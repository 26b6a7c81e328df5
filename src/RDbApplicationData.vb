' Holds the report designer's session data: the query, data provider and report identifiers, plus
' the closing report's name, text, page size and query list. It also creates the main window.
' InitReportDesigner checks the connection and the server version unless offline, then builds
' RDfMain, initialises its control and themes, and raises Initialized. When the window raises
' BeforeCloseReport, the handler copies the current report's details into these fields, so callers
' can still read them after the window has closed.
Imports dramevel.bi.et.common.appl

Friend Class RDbApplicationData
    Private mQueryName As String
    Private mIsQueryView As Boolean = False
    Private mInfoProviderName As String
    Private mReportText As String
    Private mReportName As String
    Private mReportHeigt As Integer
    Private mReportWidth As Integer
    ''' <summary>
    ''' Written only when a report closes: the report's query collection for a saved report,
    ''' otherwise a new empty list; it is Nothing before the first close.
    ''' </summary>
    Private mQuerycollection As SortedList

    ''' <summary>
    ''' WithEvents so BeforeCloseReport reaches mMainWindow_BeforeReportClose.
    ''' </summary>
    Private WithEvents mMainWindow As RDfMain
    Public Event Initialized(ByVal iSender As Object, ByVal iE As EventArgs)
    Protected Overridable Sub OnInitialized()
        RaiseEvent Initialized(Me, EventArgs.Empty)
    End Sub

    Public ReadOnly Property MainWindow() As RDfMain
        Get
            Return mMainWindow
        End Get
    End Property
    Public Property QueryName() As String
        Get
            Return mQueryName
        End Get
        Set(ByVal Value As String)
            ' Stored upper-cased; setting Nothing throws a NullReferenceException from ToUpper.
            ' The same holds for InfoProviderName and ReportName.
            mQueryName = Value.ToUpper
        End Set
    End Property

    Public Property IsQueryView() As Boolean
        Get
            Return mIsQueryView
        End Get
        Set(ByVal Value As Boolean)
            mIsQueryView = Value
        End Set
    End Property

    Public Property InfoProviderName() As String
        Get
            Return mInfoProviderName
        End Get
        Set(ByVal Value As String)
            mInfoProviderName = Value.ToUpper
        End Set
    End Property

    Public Property ReportName() As String
        Get
            Return mReportName
        End Get
        Set(ByVal Value As String)
            mReportName = Value.ToUpper
        End Set
    End Property


    Public Property ReportText() As String
        Get
            Return mReportText
        End Get
        Set(ByVal Value As String)
            ' Stored as given, unlike the upper-cased name properties.
            mReportText = Value
        End Set
    End Property

    Public Property ReportHeight() As Integer
        Get
            Return mReportHeigt
        End Get
        Set(ByVal Value As Integer)
            mReportHeigt = Value
        End Set
    End Property
    Public Property ReportWidth() As Integer
        Get
            Return mReportWidth
        End Get
        Set(ByVal Value As Integer)
            mReportWidth = Value
        End Set
    End Property

    Friend ReadOnly Property QueryCollection() As SortedList
        Get
            Return mQuerycollection
        End Get
    End Property

    ''' <summary>
    ''' Online, it returns False without creating a window when there is no connection, when the
    ''' component check fails, or when the server version check fails; offline, all checks are
    ''' skipped. MainWindow is only usable after a True result.
    ''' </summary>
    Public Function InitReportDesigner() As Boolean
        If Not RDCommon.Offline Then
            If dramevel.bi.et.Communication.CommunicationFactory.Connected Then
                If dramevel.bi.et.Communication.CommunicationFactory.CheckComponentVersion(dramevel.bi.et.Communication.Application.ReportDesigner, Nothing) Then
                    If Not dramevel.bi.et.Communication.CommunicationFactory.SAPConnection.CheckServerVersion("70007") Then
                        Dim mMessage As String = RDCommon.GetTextFromBW("702", "This version can only connect to a BW Server, SPS 7 or higher.")
                        Message.Error(RDReportCommon.BExRD, mMessage)
                        Return False
                    End If

                    ' The window is built and prepared before OnInitialized, so Initialized
                    ' handlers see a ready window.
                    mMainWindow = New RDfMain()
                    MainWindow.RDControl.Init()
                    MainWindow.FillThemes()
                    OnInitialized()
                Else
                    Return False
                End If
            Else
                Message.Error(RDReportCommon.BExRD, RDCommon.GetTextFromBW("703", "Not connected to a BW Server."))
                Return False
            End If
        Else
            mMainWindow = New RDfMain()
            MainWindow.RDControl.Init()
            MainWindow.FillThemes()
            OnInitialized()
        End If

        Return True
    End Function


    Private Function EndApplication() As Boolean
    End Function

    Public Sub Quit()

    End Sub

    Public Sub [Exit]()

    End Sub

    ''' <summary>
    ''' Runs while RDReportCommon.Report still refers to the closing report. A saved report copies
    ''' its identity, pixel page size and query collection. A new unsaved report gets the marker
    ''' name "%NV%" and an empty list, and with no report the name becomes empty. Exceptions are
    ''' logged, leaving the fields as far as they were already set.
    ''' </summary>
    Private Sub mMainWindow_BeforeReportClose() Handles mMainWindow.BeforeCloseReport
        Try

            Dim mReport As RDReport
            mReport = RDReportCommon.Report
            If Not mReport Is Nothing Then
                If Not mReport.IsNew Then
                    mReportName = mReport.TechName
                    mReportText = mReport.Description
                    mReportHeigt = mReport.PageSetup.HeightPixel
                    mReportWidth = mReport.PageSetup.WidthPixel
                    mQuerycollection = RDReportCommon.QueryCollection

                Else
                    Log.Push(Log.Level.Debug, "RDbApplicationData-ClosingReport: Report is new and was not saved.")
                    ' ReportHeight and ReportWidth keep their earlier values in this case and in
                    ' the no-report case.
                    mReportName = "%NV%"
                    mReportText = ""
                    mQuerycollection = New SortedList
                End If
            Else
                Log.Push(Log.Level.Debug, "RDbApplicationData-ClosingReport: Report is Nothing.")
                mReportName = ""
                mReportText = ""
                mQuerycollection = New SortedList
            End If

        Catch e As Exception
            Log.Debug.Exception(e)
        End Try
        Exit Sub
    End Sub

End Class
