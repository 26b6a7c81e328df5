' Exposes the report designer to host tools through IReportDesigner. Callers set report or query
' identifiers, call a Run overload or RunFromWAD, and afterwards read back the report's name,
' text, size and data sources. All state lives in an RDbApplicationData instance, whose
' Initialized event is forwarded as this class's own. Each run initialises the designer, then
' loads a report, starts a new one or inserts a data provider, shows the main window modally and
' disposes it. RunFromWAD also moves WAD cookies between DATA_SOURCES_MAPPING and the report's
' queries, before and after the dialog.
Imports dramevel.bi.et.common.appl

Public Class RDbReportDesigner
    Implements dramevel.bi.et.common.BExTools.IReportDesigner, IDisposable

    ''' <summary>
    ''' Created together with this object, so identifiers can be set before any Run call.
    ''' </summary>
    Private WithEvents mApplicationData As New ReportDesigner.RDbApplicationData
    Public Event Initialized(ByVal iSender As Object, ByVal iE As EventArgs)
    ''' <summary>
    ''' Exceptions from subscribers are logged here, so they do not propagate into
    ''' InitReportDesigner, which raises the event.
    ''' </summary>
    Private Sub InitializedHandler(ByVal iSender As Object, ByVal iE As EventArgs) Handles mApplicationData.Initialized
        Try
            OnInitialized(iE)
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try
    End Sub

    Protected Overridable Sub OnInitialized(ByVal iE As EventArgs)
        RaiseEvent Initialized(Me, iE)
    End Sub

    ''' <summary>
    ''' Setting a report name clears QueryName, so Run loads that report instead of inserting a
    ''' query; the query Run overloads do the reverse by clearing ReportName.
    ''' </summary>
    Public Property ReportName() As String Implements dramevel.bi.et.common.BExTools.IReportDesigner.ReportName
        Get
            Return mApplicationData.ReportName
        End Get
        Set(ByVal Value As String)
            mApplicationData.QueryName = ""
            mApplicationData.ReportName = Value
        End Set
    End Property

    ''' <summary>
    ''' Picks the start mode in this order: offline first, then a non-empty ReportName, else a new
    ''' report with the optional query. ShowDialog blocks until the window closes, and Dispose runs
    ''' even when initialisation failed. Example: online, ReportName "" and QueryName "Q1" → new
    ''' report, Q1 inserted as a query or query view according to IsQueryView.
    ''' </summary>
    Public Sub Run() Implements dramevel.bi.et.common.BExTools.IReportDesigner.Run 'QueryName, IsQueryView, ReportName

        If mApplicationData.InitReportDesigner Then
            ' ReportDesigner is starting
            If RDCommon.Offline Then
                mApplicationData.MainWindow.RDControl.startNewReport()
                ' Fixed default data provider for offline mode.
                Dim mInfoprovider As String = "KM_ENTERPRISEREPORTING"

                ' A non-empty OFFLINE_QUERY app setting replaces the default; it is always
                ' inserted as a query, not a query view.
                If Not System.Configuration.ConfigurationSettings.AppSettings("OFFLINE_QUERY") Is Nothing AndAlso _
                    System.Configuration.ConfigurationSettings.AppSettings("OFFLINE_QUERY") <> "" Then
                    mInfoprovider = System.Configuration.ConfigurationSettings.AppSettings("OFFLINE_QUERY")
                End If

                mApplicationData.MainWindow.RDControl.InsertDPFromBExTool(mInfoprovider, False)
                mApplicationData.MainWindow.ShowDialog()
            ElseIf ReportName <> "" Then
                ' ReportDesigner is starting
                ' ------------------------
                mApplicationData.MainWindow.RDControl.loadReport(ReportName)
                ' ------------------------
                mApplicationData.MainWindow.ShowDialog()
            Else
                ' ReportDesigner is starting
                ' ------------------------
                mApplicationData.MainWindow.RDControl.startNewReport()
                ' A failed insert only shows a message box; the window still opens with the empty
                ' report.
                If mApplicationData.QueryName <> "" Then
                    If Not mApplicationData.MainWindow.RDControl.InsertDPFromBExTool(mApplicationData.QueryName, mApplicationData.IsQueryView) Then
                        MsgBox("Error when loading Dataprovider")
                    End If
                End If
                ' ------------------------
                mApplicationData.MainWindow.ShowDialog()
            End If
        End If
        ' The main window is disposed after every run; the next Run call creates a new one through
        ' InitReportDesigner.
        Dispose()
    End Sub

    ''' <summary>
    ''' RDCommon.Offline is shared state and stays set for later runs.
    ''' </summary>
    Public Sub Run(ByVal iOfflinemode As Boolean) Implements dramevel.bi.et.common.BExTools.IReportDesigner.Run
        RDCommon.Offline = iOfflinemode
        Run()
    End Sub

    ''' <summary>
    ''' Clears ReportName so Run takes the new-report path with iQuery; IsQueryView keeps whatever
    ''' value it had.
    ''' </summary>
    Public Sub Run(ByVal iQuery As String, ByVal iInfoProvider As String) Implements dramevel.bi.et.common.BExTools.IReportDesigner.Run

        mApplicationData.ReportName = ""
        mApplicationData.QueryName = iQuery
        mApplicationData.InfoProviderName = iInfoProvider
        Run()
    End Sub

    Public Sub Run(ByVal iQueryView As String) Implements dramevel.bi.et.common.BExTools.IReportDesigner.Run
        mApplicationData.ReportName = ""
        mApplicationData.QueryName = iQueryView
        ' Stays True for later runs on this object until it is set again.
        mApplicationData.IsQueryView = True

        Run()
    End Sub


    Public Property ReportText() As String Implements dramevel.bi.et.common.BExTools.IReportDesigner.ReportText
        Get
            Return mApplicationData.ReportText
        End Get
        Set(ByVal Value As String)
            mApplicationData.ReportText = Value
        End Set
    End Property

    Public Property ReportHeight() As Integer Implements dramevel.bi.et.common.BExTools.IReportDesigner.ReportHeight
        Get
            Return mApplicationData.ReportHeight
        End Get
        Set(ByVal Value As Integer)
            mApplicationData.ReportHeight = Value
        End Set
    End Property

    Public Property ReportWidth() As Integer Implements dramevel.bi.et.common.BExTools.IReportDesigner.ReportWidth
        Get
            Return mApplicationData.ReportWidth
        End Get
        Set(ByVal Value As Integer)
            mApplicationData.ReportWidth = Value
        End Set
    End Property

    'data_source_mapping represents as well Query as query view and web reporting request
    'for every new technology, a new class such as wad.hosted.IMultiDataProviderHostedForm.DataSource should be provided
    Private mDataSources As wad.hosted.IMultiDataProviderHostedForm.DataSource()

    ''' <summary>
    ''' The setter casts to DataSource(); an array with any other element type throws
    ''' InvalidCastException.
    ''' </summary>
    Public Property DATA_SOURCES_MAPPING() As System.Array Implements dramevel.bi.et.common.BExTools.IReportDesigner.DATA_SOURCES_MAPPING
        Get
            Return mDataSources
        End Get
        Set(ByVal Value As System.Array)
            mDataSources = CType(Value, wad.hosted.IMultiDataProviderHostedForm.DataSource())
        End Set
    End Property

    Private mHeaderFooterVisible As Boolean
    Public Property HeaderFooterVisible() As Boolean Implements dramevel.bi.et.common.BExTools.IReportDesigner.HeaderFooterVisible
        Get
            Return mHeaderFooterVisible
        End Get
        Set(ByVal Value As Boolean)
            mHeaderFooterVisible = Value
        End Set
    End Property

    Private mInitialPage As Integer
    Public Property InitialPage() As Integer Implements dramevel.bi.et.common.BExTools.IReportDesigner.InitialPage
        Get
            Return mInitialPage
        End Get
        Set(ByVal Value As Integer)
            mInitialPage = Value
        End Set
    End Property

    ''' <summary>
    ''' If loading the report fails, the window is disposed and the function returns DialogResult's
    ''' default value None. Every other path returns OK, including a failed InitReportDesigner, so
    ''' OK does not by itself mean the dialog was shown.
    ''' </summary>
    Public Function RunFromWAD() As System.Windows.Forms.DialogResult Implements dramevel.bi.et.common.BExTools.IReportDesigner.RunFromWAD
        If mApplicationData.InitReportDesigner Then
            If ReportName = "" Then
                ' ReportDesigner is starting
                ' ------------------------
                mApplicationData.MainWindow.RDControl.startNewReport()
            Else
                ' ReportDesigner is starting
                ' ------------------------
                Try
                    mApplicationData.MainWindow.RDControl.loadReport(ReportName)
                    ' Applied right after loading, so each loaded query gets the cookie at its
                    ' position in DATA_SOURCES_MAPPING.
                    setCookies()
                Catch exc As Exception
                    Log.Trace.Exception(exc)
                    Dispose()
                    Exit Function
                End Try
            End If

            ' ------------------------
            mApplicationData.MainWindow.cmdExit.Text = RDCommon.GetTextFromBW("216", "Transfer to WAD")
            mApplicationData.MainWindow.cmdExit.ImageIndex = 339

            mApplicationData.MainWindow.ShowDialog()
            ' Runs after the window has closed, when BeforeCloseReport has already stored the
            ' query collection in mApplicationData.
            getCookies()
        End If
        Dispose()

        Return Windows.Forms.DialogResult.OK
    End Function

    ''' <summary>
    ''' Rebuilds DATA_SOURCES_MAPPING from the query collection saved at close. It looks up keys 1
    ''' to Count in order and turns each RDQuery found into a DataSource with its type, name, text
    ''' and cookie. Missing keys are skipped, so the result can be shorter than the collection.
    ''' Example: keys 1, 2 and 4 → i runs from 1 to 3, queries 1 and 2 are added, key 4 is never
    ''' reached.
    ''' </summary>
    Private Sub getCookies()
        Dim mCollDatasources As New ArrayList
        Dim mDatasource As wad.hosted.IMultiDataProviderHostedForm.DataSource
        Dim mQueries As SortedList

        mQueries = mApplicationData.QueryCollection
        If Not mQueries Is Nothing Then

            ' real number of real ReportDesigner-Queries in DRV-loop
            ' -----------------------------------------------------
            Dim i As Integer
            'loop through the ReportDesigner-Queries registered in VBA
            'if the QueryName of the QUERIES-structure ISNOT empty then COOKIE-entry is written at the index defined by fieldname INDEX
            For i = 1 To mQueries.Count

                mDatasource = New wad.hosted.IMultiDataProviderHostedForm.DataSource
                If mQueries.Contains(i) Then

                    Dim mQueryStruc As RDQuery = CType(mQueries(i), RDQuery)
                    If mQueryStruc.IsQueryView Then
                        mDatasource.DPType = wad.hosted.IMultiDataProviderHostedForm.DataSource.EnumDPType.QUERY_VIEW
                    Else
                        mDatasource.DPType = wad.hosted.IMultiDataProviderHostedForm.DataSource.EnumDPType.QUERY
                    End If
                    mDatasource.TechName = mQueryStruc.QueryName
                    mDatasource.Text = mQueryStruc.QueryText
                    mDatasource.Cookie = mQueryStruc.WADCookie
                    mCollDatasources.Add(mDatasource)
                End If
            Next
        End If

        ' With no saved collection this becomes an empty array, not Nothing.
        DATA_SOURCES_MAPPING = CType(mCollDatasources.ToArray(GetType(wad.hosted.IMultiDataProviderHostedForm.DataSource)), Array)
    End Sub

    ''' <summary>
    ''' Copies cookies onto the loaded report's queries by position: array index i goes to query key
    ''' i + 1, stopping at the number of queries loaded. Example: 3 mapped sources and 2 loaded
    ''' queries → only indices 0 and 1 are used. Entries that are Nothing or have no TechName are
    ''' skipped. If DATA_SOURCES_MAPPING was never set, Length throws, and RunFromWAD's handler
    ''' disposes and returns.
    ''' </summary>
    Private Sub setCookies()
        Dim mMultiDataProviders As Array
        mMultiDataProviders = DATA_SOURCES_MAPPING
        Dim i As Integer
        Dim mQuery As RDQuery

        ' Counted once before the loop, so it caps the copy at the queries present after loading.
        Dim numberofQueriesInReportDesignerBefore As Integer = RDReportCommon.QueryCollection.Count

        For i = 0 To mMultiDataProviders.Length - 1
            If i >= numberofQueriesInReportDesignerBefore Then Exit For ' only one cookie can be assigned for one data source

            If Not mMultiDataProviders.GetValue(i) Is Nothing Then

                'need to test if the seleected Multidataprovider existe in ReportDesigner
                mQuery = RDReportCommon.getFromQueryCollection(i + 1)

                'error because : New query has to be first created in the report designer through the dataproviders event:
                'check first the structure in ReportDesigner.getFromQueryCollection(i + 1) and create it
                If Not CType(mMultiDataProviders.GetValue(i), wad.hosted.IMultiDataProviderHostedForm.DataSource).TechName Is Nothing Then
                    mQuery.WADCookie = CType(mMultiDataProviders.GetValue(i), wad.hosted.IMultiDataProviderHostedForm.DataSource).Cookie
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets SuppressEvents while the status bar and window are torn down, so SetElementInformation
    ''' drops any change queued meanwhile, then restores the previous value in Finally. Errors, such
    ''' as a missing main window after a failed initialisation, are only traced.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim mOld As Boolean = RDCommon.SuppressEvents
        Try
            RDCommon.SuppressEvents = True
            mApplicationData.MainWindow.MainStatusBar.Terminate()
            mApplicationData.MainWindow.Dispose()

        Catch ex As Exception
            Log.Trace.Exception(ex)
        Finally
            RDCommon.SuppressEvents = mOld
        End Try
    End Sub

End Class
