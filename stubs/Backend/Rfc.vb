' Stands in for the generated proxies of the backend function modules (dramevel.bi.et.Communication
' RS_BEX_REPORT, RZX0, RZX2): enterprise report load/save with description, texts, query
' cross-references, authorizations and locks; hierarchy levels; unlocking. State under Backend\ in the
' store: Reports\NAME.xml, Locks.xml, Hierarchies.xml, Members.xml; authorizations in Server.xml.
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Linq

Namespace dramevel.bi.et.Communication

    ''' <summary>Reports, locks and authorizations in the store.</summary>
    Friend Module ReportStore
        Function ReportFile(ByVal iId As String) As String
            Return BackendFile("Reports", iId & ".xml")
        End Function

        Function ReportExists(ByVal iId As String) As Boolean
            Return IsValidName(iId) AndAlso File.Exists(ReportFile(iId))
        End Function

        Function IsValidName(ByVal iId As String) As Boolean
            Return iId IsNot Nothing AndAlso Regex.IsMatch(iId, "^[A-Z0-9_]{1,30}$")
        End Function

        ''' <summary>Activity "display", "change" or "delete" per the AUTH elements of Server.xml
        ''' (the user's own element, else user="*").</summary>
        Function Authorized(ByVal iActivity As String) As Boolean
            Dim lServer As XmlElement = LoadXml(BackendFile("Server.xml"), "SERVER").DocumentElement
            Dim lAuth As List(Of XmlElement) = Children(lServer, "AUTH", "user", CurrentUser())
            If lAuth.Count = 0 Then lAuth = Children(lServer, "AUTH", "user", "*")
            Return lAuth.Count > 0 AndAlso lAuth(0).GetAttribute(iActivity) = "X"
        End Function

        ''' <summary>User holding the lock of an object, or "".</summary>
        Function LockOwner(ByVal iObjId As String, ByVal iObjType As String) As String
            For Each lLock As XmlElement In Children(LoadXml(BackendFile("Locks.xml"), "LOCKS").DocumentElement, "LOCK", "objid", iObjId)
                If lLock.GetAttribute("objtype") = iObjType Then Return lLock.GetAttribute("user")
            Next
            Return ""
        End Function

        ''' <summary>Sets (iLock) or removes the current user's lock.</summary>
        Sub SetLock(ByVal iObjId As String, ByVal iObjType As String, ByVal iLock As Boolean)
            Dim lFile As String = BackendFile("Locks.xml")
            Dim lDoc As XmlDocument = LoadXml(lFile, "LOCKS")
            For Each lLock As XmlElement In Children(lDoc.DocumentElement, "LOCK", "objid", iObjId)
                If lLock.GetAttribute("objtype") = iObjType AndAlso lLock.GetAttribute("user") = CurrentUser() Then lDoc.DocumentElement.RemoveChild(lLock)
            Next
            If iLock Then AddElement(lDoc.DocumentElement, "LOCK", "objid", iObjId, "objtype", iObjType, "user", CurrentUser(), "since", DateTime.Now.ToString("s"))
            SaveXml(lDoc, lFile)
        End Sub

        Function LockedByOther(ByVal iObjId As String, ByVal iObjType As String) As String
            Dim lOwner As String = LockOwner(iObjId, iObjType)
            Return If(lOwner = CurrentUser(), "", lOwner)
        End Function

        ''' <summary>Records an error of a call: return code, message string and message table.</summary>
        Sub Fail(ByVal iSubrc As Integer, ByVal iText As String, ByRef eSubrc As Integer, ByVal eMessages As BExMessageTable, ByRef eMsgString As String)
            eSubrc = iSubrc
            eMsgString = iText
            eMessages.AddMessage("E", iText)
            CommunicationFactory.LastMessage = iText
        End Sub
    End Module

End Namespace

Namespace dramevel.bi.et.Communication.RS_BEX_REPORT

    Public Class BICS_PROV_T_MESSAGE
        Inherits BExMessageTable
    End Class

    Public Class RSER_X_HEADER
        Public Property REPORT_ID As String = ""
        Public Property OBJVERS As String = ""
    End Class

    Public Class RSER_X_TEXT
        Public Property REPORT_ID As String = ""
        Public Property TEXT As String = ""
    End Class

    Public Class RSER_X_ERPTTEXTS
        Public Property REPORT_ID As String = ""
        Public Property OBJVERS As String = ""
        Public Property LANGU As String = ""
        Public Property TEXT_KEY As String = ""
        Public Property TEXT_ORDNUMC As String = "0"
        Public Property TEXT As String = ""
    End Class

    Public Class RSER_X_ERPTTEXTSTable
        Inherits List(Of RSER_X_ERPTTEXTS)
    End Class

    Public Class RSER_X_ERPTXREF
        Public Property OBJNM As String = ""
        Public Property TLOGO As String = ""
        Public Property COUNTER As String = ""
    End Class

    Public Class RSER_X_ERPTXREFTable
        Inherits List(Of RSER_X_ERPTXREF)
    End Class

    Public Class RSER_IPAR_OBJGET
        Public Property OBJID As String = ""
        Public Property CHECK_AUTH_ONLY As String = ""
        Public Property ENQUEUE_MODE As String = ""
    End Class

    Public Class RSER_EPAR_OBJGET
        Public Property DISPLAY_AUTH As String = ""
        Public Property CHANGE_AUTH As String = ""
    End Class

    Public Class RSER_IPAR_OBJSET
        Public Property IS_NEW As String = ""
        Public Property ENQUEUE_MODE As String = ""
    End Class

    Public Class ReportFunctions

        ''' <summary>Returns the authorizations; unless CHECK_AUTH_ONLY = "X" also the report (XML in
        ''' eXml), locking it for the current user when ENQUEUE_MODE = "X". Texts come in the logon
        ''' language ordered by key and line; cross-references with their 1-based COUNTER.</summary>
        Public Sub RS_BEX_REPORT_LOAD_RFC(ByVal iIPAR As RSER_IPAR_OBJGET, ByRef eXml As String, ByRef eRepId As String,
                                          ByRef eHeader As RSER_X_HEADER, ByRef eText As RSER_X_TEXT, ByRef eVersion As String,
                                          ByRef eTexts As RSER_X_ERPTTEXTSTable, ByRef eXref As RSER_X_ERPTXREFTable,
                                          ByRef eSubrc As Integer, ByRef eEPAR As RSER_EPAR_OBJGET,
                                          ByRef eMessages As BICS_PROV_T_MESSAGE, ByRef eMsgString As String)
            Dim lId As String = iIPAR.OBJID
            eSubrc = 0
            eMsgString = ""
            eMessages = New BICS_PROV_T_MESSAGE
            eEPAR = New RSER_EPAR_OBJGET
            If Not CommunicationFactory.Connected Then
                Fail(8, "Not connected to the backend", eSubrc, eMessages, eMsgString)
                Return
            ElseIf Not ReportExists(lId) Then
                Fail(4, "Report " & lId & " does not exist", eSubrc, eMessages, eMsgString)
                Return
            End If
            eEPAR.DISPLAY_AUTH = If(Authorized("display"), "X", "")
            eEPAR.CHANGE_AUTH = If(Authorized("change"), "X", "")
            If iIPAR.CHECK_AUTH_ONLY = "X" Then Return

            If eEPAR.DISPLAY_AUTH <> "X" Then
                Fail(8, "No authorization to display report " & lId, eSubrc, eMessages, eMsgString)
                Return
            End If
            If iIPAR.ENQUEUE_MODE = "X" Then
                Dim lOther As String = LockedByOther(lId, "ERPT")
                If lOther <> "" Then
                    Fail(8, "Report " & lId & " is locked by user " & lOther, eSubrc, eMessages, eMsgString)
                    Return
                ElseIf eEPAR.CHANGE_AUTH <> "X" Then
                    Fail(8, "No authorization to change report " & lId, eSubrc, eMessages, eMsgString)
                    Return
                End If
                SetLock(lId, "ERPT", True)
            End If

            Dim lRoot As XmlElement = LoadXml(ReportFile(lId), "REPORT").DocumentElement
            eXml = lRoot.SelectSingleNode("CONTENT").InnerText
            eRepId = lRoot.GetAttribute("id")
            eHeader = New RSER_X_HEADER With {.REPORT_ID = eRepId, .OBJVERS = "A"}
            eText = New RSER_X_TEXT With {.REPORT_ID = eRepId, .TEXT = lRoot.GetAttribute("text")}
            eVersion = lRoot.GetAttribute("version")
            Dim lTexts As New List(Of RSER_X_ERPTTEXTS)
            For Each lText As XmlElement In Children(lRoot, "TEXT", "langu", CommunicationFactory.SAPConnection.BWLanguage)
                lTexts.Add(New RSER_X_ERPTTEXTS With {.REPORT_ID = eRepId, .OBJVERS = "A", .LANGU = lText.GetAttribute("langu"),
                           .TEXT_KEY = lText.GetAttribute("key"), .TEXT_ORDNUMC = lText.GetAttribute("ordnumc"), .TEXT = lText.InnerText})
            Next
            eTexts = New RSER_X_ERPTTEXTSTable
            eTexts.AddRange(lTexts.OrderBy(Function(t) t.TEXT_KEY, StringComparer.Ordinal).ThenBy(Function(t) CInt(t.TEXT_ORDNUMC)))
            eXref = New RSER_X_ERPTXREFTable
            For Each lRef As XmlElement In Children(lRoot, "XREF")
                eXref.Add(New RSER_X_ERPTXREF With {.COUNTER = lRef.GetAttribute("counter"), .OBJNM = lRef.GetAttribute("objnm"), .TLOGO = lRef.GetAttribute("tlogo")})
            Next
        End Sub

        ''' <summary>Stores the report (XML, report-item XML, description, version, texts of the sent
        ''' languages, query cross-references numbered 1..n). IS_NEW = "X" refuses an existing name;
        ''' ENQUEUE_MODE = "X" keeps the report locked for the current user.</summary>
        Public Sub RS_BEX_REPORT_SAVE_RFC(ByVal iXml As String, ByVal iXmlRI As String, ByVal iHeader As RSER_X_HEADER, ByVal iText As RSER_X_TEXT,
                                          ByVal iTexts As RSER_X_ERPTTEXTSTable, ByVal iIPAR As RSER_IPAR_OBJSET, ByVal iVersion As String,
                                          ByRef eSubrc As Integer, ByRef eMsgString As String, ByRef eMessages As BICS_PROV_T_MESSAGE,
                                          ByVal iXref As RSER_X_ERPTXREFTable)
            Dim lId As String = iHeader.REPORT_ID
            eSubrc = 0
            eMsgString = ""
            If eMessages Is Nothing Then eMessages = New BICS_PROV_T_MESSAGE
            Dim lOther As String = If(IsValidName(lId), LockedByOther(lId, "ERPT"), "")
            If Not CommunicationFactory.Connected Then
                Fail(8, "Not connected to the backend", eSubrc, eMessages, eMsgString)
            ElseIf Not IsValidName(lId) Then
                Fail(4, "Invalid technical name '" & lId & "'", eSubrc, eMessages, eMsgString)
            ElseIf Not Authorized("change") Then
                Fail(8, "No authorization to change report " & lId, eSubrc, eMessages, eMsgString)
            ElseIf iIPAR.IS_NEW = "X" AndAlso ReportExists(lId) Then
                Fail(4, "Report " & lId & " already exists", eSubrc, eMessages, eMsgString)
            ElseIf lOther <> "" Then
                Fail(8, "Report " & lId & " is locked by user " & lOther, eSubrc, eMessages, eMsgString)
            End If
            If eSubrc <> 0 Then Return

            Dim lFile As String = ReportFile(lId)
            Dim lDoc As XmlDocument = LoadXml(lFile, "REPORT")
            Dim lRoot As XmlElement = lDoc.DocumentElement
            For Each lOld As XmlElement In Children(lRoot, "CONTENT").Concat(Children(lRoot, "RI")).Concat(Children(lRoot, "XREF"))
                lRoot.RemoveChild(lOld)
            Next
            ' Texts of the languages sent are replaced; translations into other languages stay.
            For Each lOld As XmlElement In Children(lRoot, "TEXT")
                If iTexts.Exists(Function(t) t.LANGU = lOld.GetAttribute("langu")) Then lRoot.RemoveChild(lOld)
            Next
            lRoot.SetAttribute("id", lId)
            lRoot.SetAttribute("text", If(iText.TEXT, ""))
            lRoot.SetAttribute("version", iVersion)
            lRoot.SetAttribute("changedBy", CurrentUser())
            lRoot.SetAttribute("changedAt", DateTime.Now.ToString("s"))
            AddElement(lRoot, "CONTENT").InnerText = iXml
            AddElement(lRoot, "RI").InnerText = If(iXmlRI, "")
            For Each lRow As RSER_X_ERPTTEXTS In iTexts
                AddElement(lRoot, "TEXT", "langu", lRow.LANGU, "key", lRow.TEXT_KEY, "ordnumc", lRow.TEXT_ORDNUMC).InnerText = If(lRow.TEXT, "")
            Next
            For i As Integer = 0 To iXref.Count - 1
                AddElement(lRoot, "XREF", "counter", (i + 1).ToString, "objnm", iXref(i).OBJNM, "tlogo", iXref(i).TLOGO)
            Next
            SaveXml(lDoc, lFile)
            If iIPAR.ENQUEUE_MODE = "X" Then SetLock(lId, "ERPT", True)
        End Sub
    End Class

End Namespace

Namespace dramevel.bi.et.Communication.RZX0

    Public Class RSZX_IPAR_HLVL_GET
        Public Property HIENM As String = ""
        Public Property INFOCUBE As String = ""
        Public Property CHANM As String = ""
        Public Property CONTEXT As String = ""
        Public Property HANDLE As String = ""
        Public Property NODEKEY As String = ""
    End Class

    Public Class RSZX_IPAR_HLVL_GETTable
        Inherits List(Of RSZX_IPAR_HLVL_GET)
    End Class

    ''' <summary>Export parameters; the stand-in returns none.</summary>
    Public Class RSZX_EPAR_HLVL_GETTable
        Inherits ArrayList
    End Class

    Public Class RSZX_HVALUES
        Public Property NODEKEY As String = ""
        Public Property RELATKEY As String = ""
        Public Property CHAVL As String = ""
        Public Property CHAVL_EXT As String = ""
        Public Property TXTLG As String = ""
        Public Property NIOBJNM As String = ""
        Public Property IS_FOLDER As String = ""
    End Class

    Public Class RSZX_HVALUESTable
        Inherits List(Of RSZX_HVALUES)
    End Class

    Public Class RRX_MEM
        Public Property CHAVL As String = ""
        Public Property CHAVLTXT As String = ""
        Public Property POSIT As Integer
    End Class

    Public Class RZX0Functions
        ''' <summary>Children of NODEKEY (top nodes when empty) of hierarchy HIENM on CHANM, from
        ''' Backend\Hierarchies.xml. eExceptionNo: 0 ok, 1 not connected, 2 hierarchy or node unknown.</summary>
        Public Sub rszxHierlevelGet(ByVal iIPAR As RSZX_IPAR_HLVL_GETTable, ByVal eEPAR As RSZX_EPAR_HLVL_GETTable,
                                    ByVal eNodes As RSZX_HVALUESTable, ByRef eExceptionNo As Integer)
            eExceptionNo = 0
            If Not CommunicationFactory.Connected Then
                eExceptionNo = 1
                Return
            End If
            For Each lPar As RSZX_IPAR_HLVL_GET In iIPAR
                Dim lParent As XmlElement = FindHierarchy(lPar.HIENM, lPar.CHANM)
                If lParent IsNot Nothing AndAlso Not String.IsNullOrEmpty(lPar.NODEKEY) Then
                    lParent = CType(lParent.GetElementsByTagName("NODE").Cast(Of XmlElement).FirstOrDefault(Function(n) n.GetAttribute("key") = lPar.NODEKEY), XmlElement)
                End If
                If lParent Is Nothing Then
                    eExceptionNo = 2
                    Continue For
                End If
                For Each lNode As XmlElement In Children(lParent, "NODE")
                    eNodes.Add(New RSZX_HVALUES With {.NODEKEY = lNode.GetAttribute("key"), .RELATKEY = If(lParent.Name = "NODE", lParent.GetAttribute("key"), ""),
                               .CHAVL = lNode.GetAttribute("name"), .CHAVL_EXT = lNode.GetAttribute("name"), .TXTLG = NodeText(lNode),
                               .NIOBJNM = lNode.GetAttribute("iobj"), .IS_FOLDER = If(lNode.GetAttribute("iobj") = "0HIER_NODE", "X", "")})
                Next
            Next
        End Sub
    End Class

End Namespace

Namespace dramevel.bi.et.Communication.RZX2

    Public Class RSZW_IPAR_OBJDEQUEUE
        Public Property OBJID As String = ""
        Public Property OBJTYPE As String = ""
        Public Property DEQUEUE_MODE As String = ""
    End Class

    Public Class RSZW_IPAR_OBJDEQUEUETable
        Inherits List(Of RSZW_IPAR_OBJDEQUEUE)
    End Class

    Public Class RZX2Functions
        Public Sub RZX2_OBJECT_DEQUEUE_CreateTables(ByRef eTable As RSZW_IPAR_OBJDEQUEUETable)
            eTable = New RSZW_IPAR_OBJDEQUEUETable
        End Sub

        ''' <summary>Removes the current user's locks of the rows with DEQUEUE_MODE = "X".</summary>
        Public Sub RZX2_OBJECT_DEQUEUE(ByRef eSubrc As Integer, ByVal iTable As RSZW_IPAR_OBJDEQUEUETable)
            If Not CommunicationFactory.Connected Then
                CommunicationFactory.LastMessage = "Not connected to the backend"
                eSubrc = 8
                Return
            End If
            For Each lRow As RSZW_IPAR_OBJDEQUEUE In iTable
                If lRow.DEQUEUE_MODE = "X" Then SetLock(lRow.OBJID, lRow.OBJTYPE, False)
            Next
            eSubrc = 0
        End Sub
    End Class

End Namespace
