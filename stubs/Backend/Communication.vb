' Stands in for the maker's backend connection library (dramevel.bi.et.Communication): logon and
' connection info, the function-module proxies, program texts and launching the backend's web URLs.
' Everything is read from and written to the store folder (see DOMAIN.md).
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports dramevel.bi.et.common.BExObjects

Namespace dramevel.bi.et.Communication

    Public Enum Application
        ReportDesigner
    End Enum

    ''' <summary>The logon: user, language and what the server (Backend\Server.xml) tells about itself.</summary>
    Public Class BExSAPConnection
        Public Enum BExDebugLevel
            Undefined = -1
        End Enum

        Friend Sub New(ByVal iUser As String, ByVal iLanguage As String, ByVal iVersion As String, ByVal iB4HanaMode As Integer)
            User = iUser
            BWLanguage = iLanguage
            ServerVersion = iVersion
            B4HanaMode = iB4HanaMode
        End Sub

        Public ReadOnly Property User As String
        Public ReadOnly Property BWLanguage As String
        ''' <summary>"RRESS": release, enhancement package, support package, e.g. "70118".</summary>
        Public ReadOnly Property ServerVersion As String
        Public ReadOnly Property B4HanaMode As Integer

        Public Function CheckServerVersion(ByVal iMinimum As String) As Boolean
            Return String.CompareOrdinal(If(ServerVersion, ""), iMinimum) >= 0
        End Function
    End Class

    Public Class BICS_PROV_S_MESSAGE
        ''' <summary>E(rror), W(arning), I(nfo), S(uccess)</summary>
        Public Property MSGTY As String = ""
        Public Property MESSAGE As String = ""
    End Class

    ''' <summary>Base of the message tables of the proxies.</summary>
    Public Class BExMessageTable
        Inherits List(Of BICS_PROV_S_MESSAGE)
        Friend Sub AddMessage(ByVal iType As String, ByVal iText As String)
            Add(New BICS_PROV_S_MESSAGE With {.MSGTY = iType, .MESSAGE = iText})
        End Sub
    End Class

    Public NotInheritable Class CommunicationFactory
        Private Shared pStoreFolder As String
        Private Shared pConnection As BExSAPConnection
        Friend Shared LastMessage As String = ""

        ''' <summary>The backend's state folder: setting BACKEND_STORE (env RD_BACKEND_STORE wins), else
        ''' SampleData\ next to this library.</summary>
        Public Shared Property StoreFolder As String
            Get
                If String.IsNullOrEmpty(pStoreFolder) Then
                    pStoreFolder = Setting("BACKEND_STORE")
                    If String.IsNullOrEmpty(pStoreFolder) Then
                        pStoreFolder = Path.Combine(Path.GetDirectoryName(GetType(CommunicationFactory).Assembly.Location), "SampleData") & Path.DirectorySeparatorChar
                    End If
                End If
                Return pStoreFolder
            End Get
            Set(ByVal value As String)
                pStoreFolder = value
            End Set
        End Property

        Public Shared ReadOnly Property Connected As Boolean
            Get
                Return pConnection IsNot Nothing
            End Get
        End Property

        Public Shared ReadOnly Property SAPConnection As BExSAPConnection
            Get
                Return pConnection
            End Get
        End Property

        ''' <summary>Plain logon as iUser (else setting BACKEND_USER, else the system user) in the language
        ''' of setting BACKEND_LANGUAGE (else the server's). Fails when the store has no Backend\Server.xml.
        ''' A connected session is kept unless iNewLogon.</summary>
        Public Shared Function LogOn(Optional ByVal iUser As String = Nothing, Optional ByVal iNewLogon As Boolean = False,
                                     Optional ByVal iDebugLevel As BExSAPConnection.BExDebugLevel = BExSAPConnection.BExDebugLevel.Undefined) As Boolean
            If Connected AndAlso Not iNewLogon Then Return True
            pConnection = Nothing
            Dim lFile As String = BackendFile("Server.xml")
            If Not File.Exists(lFile) Then Return False
            Dim lServer As XmlElement = LoadXml(lFile, "SERVER").DocumentElement
            If String.IsNullOrEmpty(iUser) Then iUser = CurrentUser()
            Dim lLanguage As String = Setting("BACKEND_LANGUAGE")
            If String.IsNullOrEmpty(lLanguage) Then lLanguage = lServer.GetAttribute("language")
            If lLanguage = "" Then lLanguage = "EN"
            Dim lB4H As Integer
            Integer.TryParse(lServer.GetAttribute("b4HanaMode"), lB4H)
            pConnection = New BExSAPConnection(iUser.ToUpperInvariant, lLanguage.ToUpperInvariant, lServer.GetAttribute("version"), lB4H)
            Return True
        End Function

        ''' <summary>True when connected and the calling component (or iVersion) is not older than the
        ''' minimum the server names for it (COMPONENT element of Server.xml).</summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Shared Function CheckComponentVersion(ByVal iApplication As Application, Optional ByVal iVersion As Version = Nothing) As Boolean
            If iVersion Is Nothing Then iVersion = Assembly.GetCallingAssembly().GetName().Version
            If Not Connected Then Return False
            For Each lComponent As XmlElement In Children(LoadXml(BackendFile("Server.xml"), "SERVER").DocumentElement, "COMPONENT", "name", iApplication.ToString)
                If iVersion < New Version(lComponent.GetAttribute("minVersion")) Then Return False
            Next
            Return True
        End Function

        ''' <summary>Text and severity of a return code of the last backend call (4 warning, 8 and up error).</summary>
        Public Shared Sub HandleSubRc(ByVal iSubrc As Integer, ByRef eText As String, ByRef eIsError As Boolean)
            eText = If(LastMessage <> "", LastMessage, "Backend call ended with return code " & iSubrc)
            eIsError = iSubrc >= 8
        End Sub

        ''' <summary>The definition XML of a query / query view (Queries\BICS_NAME.xml), or Nothing.</summary>
        Public Shared Function GetQueryMetadata(ByVal iTechName As String, ByVal iIsQueryView As Boolean) As String
            Dim lFile As String = Path.Combine(NormPath(StoreFolder), "Queries", "BICS_" & iTechName & ".xml")
            Return If(File.Exists(lFile), File.ReadAllText(lFile), Nothing)
        End Function

        Public Shared ReadOnly Property RS_BEX_REPORT_RFC As RS_BEX_REPORT.ReportFunctions = New RS_BEX_REPORT.ReportFunctions
        Public Shared ReadOnly Property RZX0 As Global.dramevel.bi.et.Communication.RZX0.RZX0Functions = New Global.dramevel.bi.et.Communication.RZX0.RZX0Functions
        Public Shared ReadOnly Property RZX2 As Global.dramevel.bi.et.Communication.RZX2.RZX2Functions = New Global.dramevel.bi.et.Communication.RZX2.RZX2Functions
    End Class

    ''' <summary>Program texts in the logon language from Backend\Texts_LANG.xml
    ''' (TEXT elements with program and key, or with id for R/3 texts).</summary>
    Public NotInheritable Class BExTextPool
        Private Shared pLanguage As String
        Private Shared pFile As String
        Private Shared pStamp As DateTime
        Private Shared pTexts As Dictionary(Of String, String)

        ''' <summary>Fixes the language of the texts file, whatever the logon language.</summary>
        Public Shared Sub FileNameInit(ByVal iLanguage As String)
            pLanguage = iLanguage
        End Sub

        Public Shared Function BWTextReport(ByVal iProgram As String, ByVal iKey As String, ByVal iFallback As String, Optional ByVal iParams() As String = Nothing) As String
            Dim lText As String = Lookup(iProgram & "|" & iKey, iFallback)
            If lText IsNot Nothing AndAlso iParams IsNot Nothing Then
                For i As Integer = 0 To Math.Min(3, iParams.Length - 1)
                    If iParams(i) IsNot Nothing Then lText = lText.Replace("&" & (i + 1).ToString, iParams(i))
                Next
            End If
            Return lText
        End Function

        Public Shared Function R3Text(ByVal iTextId As String, ByVal iFallback As String) As String
            Return Lookup("|" & iTextId, iFallback)
        End Function

        Private Shared Function Lookup(ByVal iKey As String, ByVal iFallback As String) As String
            Dim lFile As String = BackendFile("Texts_" & If(pLanguage, CurrentLanguage()) & ".xml")
            Dim lStamp As DateTime = If(File.Exists(lFile), File.GetLastWriteTimeUtc(lFile), DateTime.MinValue)
            If lFile <> pFile OrElse lStamp <> pStamp Then
                pTexts = New Dictionary(Of String, String)
                For Each lText As XmlElement In Children(LoadXml(lFile, "TEXTS").DocumentElement, "TEXT")
                    pTexts(If(lText.HasAttribute("id"), "|" & lText.GetAttribute("id"), lText.GetAttribute("program") & "|" & lText.GetAttribute("key"))) = lText.InnerText
                Next
                pFile = lFile
                pStamp = lStamp
            End If
            Dim lResult As String = Nothing
            Return If(pTexts.TryGetValue(iKey, lResult), lResult, iFallback)
        End Function
    End Class

    ''' <summary>Builds URLs of the backend's web server (setting BACKEND_WEB_SERVER, default
    ''' http://localhost:8000), logs them in Backend\launched.log and opens them only when the
    ''' setting BACKEND_OPEN_BROWSER is "true".</summary>
    Public Class BExURLServices
        Public Enum BExTopic
            RD_ReportDesigner
        End Enum

        Public Class CommunicationError
            Inherits Exception
            Public Sub New(ByVal iMessage As String)
                MyBase.New(iMessage)
            End Sub
        End Class

        Public Shared Sub LaunchObjectInBrowser(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iUrlParams As String,
                                                ByRef eRetCode As Integer, ByRef eRetString As String, ByRef eMessages As RSWAD.BICS_PROV_T_MESSAGE)
            Dim lError As Exception = Nothing
            Launch("launch", iType, iTechName, iUrlParams, eRetCode, eRetString, eMessages, lError)
        End Sub

        Public Shared Sub LaunchBroadcasterForObjectInBrowser(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iUrlParams As String,
                                                              ByRef eRetCode As Integer, ByRef eRetString As String, ByRef eMessages As RSWAD.BICS_PROV_T_MESSAGE, ByRef eException As Exception)
            Launch("broadcaster", iType, iTechName, iUrlParams, eRetCode, eRetString, eMessages, eException)
        End Sub

        ''' <summary>The URL of the online documentation of a topic, recorded in the launch log as the caller
        ''' hands it to the system's browser; CommunicationError when not connected.</summary>
        Public Shared Function GetDocuUrl(ByVal iTopic As BExTopic, ByVal iAnchor As String, Optional ByVal iOwner As Object = Nothing) As String
            Dim lUrl As String = BuildUrl("docu", "topic=" & iTopic.ToString & If(String.IsNullOrEmpty(iAnchor), "", "&anchor=" & Uri.EscapeDataString(iAnchor)))
            LogLaunch(lUrl)
            Return lUrl
        End Function

        ''' <summary>Logs the URL and opens it in the browser when BACKEND_OPEN_BROWSER is "true".</summary>
        Private Shared Sub LaunchURLInBrowser(ByVal iUrl As String)
            LogLaunch(iUrl)
            If String.Equals(Setting("BACKEND_OPEN_BROWSER"), "true", StringComparison.OrdinalIgnoreCase) Then Process.Start(iUrl)
        End Sub

        Private Shared Sub Launch(ByVal iService As String, ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iUrlParams As String,
                                  ByRef eRetCode As Integer, ByRef eRetString As String, ByRef eMessages As RSWAD.BICS_PROV_T_MESSAGE, ByRef eException As Exception)
            Try
                Dim lQuery As String = "type=" & iType.ToString
                If Not String.IsNullOrEmpty(iTechName) Then lQuery &= "&object=" & Uri.EscapeDataString(iTechName)
                If Not String.IsNullOrEmpty(iUrlParams) Then lQuery &= "&" & iUrlParams
                Dim lUrl As String = BuildUrl(iService, lQuery)
                LaunchURLInBrowser(lUrl)
                eRetCode = 0
                eRetString = lUrl
            Catch ex As Exception
                eRetCode = 8
                eRetString = ex.Message
                eException = ex
                If eMessages Is Nothing Then eMessages = New RSWAD.BICS_PROV_T_MESSAGE
                eMessages.AddMessage("E", ex.Message)
            End Try
        End Sub

        Private Shared Function BuildUrl(ByVal iService As String, ByVal iQuery As String) As String
            If Not CommunicationFactory.Connected Then Throw New CommunicationError("Not connected to the backend")
            Dim lServer As String = Setting("BACKEND_WEB_SERVER")
            If String.IsNullOrEmpty(lServer) Then lServer = "http://localhost:8000"
            Return lServer.TrimEnd("/"c) & "/bw/" & iService & "?" & iQuery & "&language=" & CurrentLanguage()
        End Function
    End Class

End Namespace

Namespace dramevel.bi.et.Communication.RSWAD
    Public Class BICS_PROV_T_MESSAGE
        Inherits BExMessageTable
    End Class
End Namespace
