' Stands in for the maker's Open/Save services (dramevel.bi.et.BExOpenSaveServices): the open,
' save-as and delete dialogs over the objects of the backend store (enterprise reports in
' Backend\Reports, queries and query views in Queries\BICS_*.xml), favourites and history
' (Backend\Favorites.xml, Backend\History.xml, per user), where-used (Backend\WhereUsed.xml).
Imports System.IO
Imports System.Xml
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.common.BExObjects
Imports dramevel.bi.et.common.BExMsg

Namespace dramevel.bi.et.BExOpenSaveServices

    Public Enum OSDataProvType
        Backend
        BEImodel
    End Enum

    Public Enum OSFolderView
        MyFavorites
    End Enum

    Public Class OSObjectInfo
        Public Property ObjTechName As String = ""
        Public Property ObjText As String = ""
        Public Property ObjType As BExObjectType
    End Class

    Public Class OSOpenResult
        Public Property SelectedObjectInfo As OSObjectInfo
    End Class

    Public Class OSSaveAsNewResult
        Public Property ObjectInfo As OSObjectInfo
        Public Property ObjectSelectedForOverwrite As Boolean
    End Class

    Public Class OSCheckResult
        Public Property Authorized As Boolean
        Public Property ObjLockedByUser As Boolean
        Public Property OverallOK As Boolean
        Public Property WhereUsedList As New List(Of String)
    End Class

    Public Class OSDeleteResult
        Public Property Deleted As Boolean
        Public Property CheckResult As New OSCheckResult
    End Class

    Public Interface IOSServicesProvider
        Property B4HANA As Boolean
        Function OpenObject(ByVal iType As BExObjectType, Optional ByVal iAllowedTypes() As BExObjectType = Nothing, Optional ByVal iOwner As Form = Nothing, Optional ByVal iTitle As String = "") As OSOpenResult
        Function SaveObjectAsNew(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iText As String, ByVal iOwner As Form, ByVal iTitle As String) As OSSaveAsNewResult
        Sub PostProcessSaveAsNew(ByVal iResult As OSSaveAsNewResult)
        Sub UpdateHistoryEntry(ByVal iType As BExObjectType, ByVal iTechName As String)
        Function DeleteObject(ByVal iType As BExObjectType, ByVal iTechName As String, Optional ByVal iOwner As Form = Nothing, Optional ByVal iTitle As String = "",
                              Optional ByVal iWithChecks As Boolean = True, Optional ByVal iIgnoreWhereUsed As Boolean = False, Optional ByVal iCaption As String = "",
                              Optional ByRef eMessages As BExMessages = Nothing) As OSDeleteResult
        Function CreateObjectRefInFolder(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iText As String, ByVal iFolder As OSFolderView,
                                         ByVal iSubFolder As String, ByVal iCaption As String, ByRef eMessages As BExMessages) As Boolean
    End Interface

    Public NotInheritable Class OSServicesFactory
        Public Shared Function GetOpenSaveServicesProvider(ByVal iKind As OSDataProvType) As IOSServicesProvider
            Return New OSServicesProvider
        End Function
    End Class

    Friend Class OSServicesProvider
        Implements IOSServicesProvider

        Public Property B4HANA As Boolean Implements IOSServicesProvider.B4HANA

        ''' <summary>Lists the objects of the allowed types (view: all, history, favourites); the pick, or
        ''' the typed technical name, comes back; Nothing on cancel. Named controls: cmbView, txtTechName.</summary>
        Public Function OpenObject(ByVal iType As BExObjectType, Optional ByVal iAllowedTypes() As BExObjectType = Nothing, Optional ByVal iOwner As Form = Nothing,
                                   Optional ByVal iTitle As String = "") As OSOpenResult Implements IOSServicesProvider.OpenObject
            If Not CommunicationFactory.Connected Then Throw New InvalidOperationException("Not connected to the backend")
            Dim lTypes() As BExObjectType = If(iAllowedTypes, New BExObjectType() {iType})
            Dim lObjects As List(Of OSObjectInfo) = ListObjects(lTypes)
            Using lForm As New StandInForm(If(iTitle = "", "Open", iTitle), "Technical Name", "Description", "Type")
                Dim lView As ComboBox = lForm.AddField(Of ComboBox)("cmbView", "View", "")
                lView.DropDownStyle = ComboBoxStyle.DropDownList
                lView.Items.AddRange(New Object() {"All", "History", "My Favorites"})
                Dim lName As TextBox = lForm.AddField(Of TextBox)("txtTechName", "Technical Name", "")
                lName.CharacterCasing = CharacterCasing.Upper
                AddHandler lView.SelectedIndexChanged,
                    Sub(s, e)
                        lForm.List.Items.Clear()
                        Dim lFile As String = If(lView.SelectedIndex = 1, "History.xml", "Favorites.xml")
                        For Each lInfo As OSObjectInfo In lObjects
                            If lView.SelectedIndex = 0 OrElse FindEntry(LoadXml(BackendFile(lFile), "ENTRIES"), lInfo.ObjType, lInfo.ObjTechName) IsNot Nothing Then
                                lForm.AddRow(lInfo, lInfo.ObjTechName, lInfo.ObjText, lInfo.ObjType.ToString)
                            End If
                        Next
                    End Sub
                AddHandler lForm.List.SelectedIndexChanged,
                    Sub(s, e)
                        If lForm.SelectedTag IsNot Nothing Then lName.Text = CType(lForm.SelectedTag, OSObjectInfo).ObjTechName
                    End Sub
                lView.SelectedIndex = 0
                If lForm.ShowModal(iOwner) <> DialogResult.OK Then Return Nothing
                Dim lPick As OSObjectInfo = lObjects.Find(Function(o) o.ObjTechName = lName.Text.Trim)
                If lPick Is Nothing Then
                    lPick = New OSObjectInfo With {.ObjTechName = lName.Text.Trim, .ObjType = iType}
                Else
                    UpdateHistoryEntry(lPick.ObjType, lPick.ObjTechName)
                End If
                Return New OSOpenResult With {.SelectedObjectInfo = lPick}
            End Using
        End Function

        ''' <summary>Asks technical name (A-Z, 0-9, _; at most 30) and description, proposing the given
        ''' ones; picking or typing an existing name flags the overwrite. Nothing on cancel.
        ''' Named controls: txtTechName, txtText.</summary>
        Public Function SaveObjectAsNew(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iText As String, ByVal iOwner As Form,
                                        ByVal iTitle As String) As OSSaveAsNewResult Implements IOSServicesProvider.SaveObjectAsNew
            If Not CommunicationFactory.Connected Then Throw New InvalidOperationException("Not connected to the backend")
            Dim lObjects As List(Of OSObjectInfo) = ListObjects(New BExObjectType() {iType})
            Using lForm As New StandInForm(If(iTitle = "", "Save As", iTitle), "Technical Name", "Description")
                For Each lInfo As OSObjectInfo In lObjects
                    lForm.AddRow(lInfo, lInfo.ObjTechName, lInfo.ObjText)
                Next
                Dim lName As TextBox = lForm.AddField(Of TextBox)("txtTechName", "Technical Name", If(iTechName, "").ToUpperInvariant)
                lName.CharacterCasing = CharacterCasing.Upper
                Dim lText As TextBox = lForm.AddField(Of TextBox)("txtText", "Description", iText)
                AddHandler lForm.List.SelectedIndexChanged,
                    Sub(s, e)
                        Dim lInfo As OSObjectInfo = TryCast(lForm.SelectedTag, OSObjectInfo)
                        If lInfo IsNot Nothing Then lName.Text = lInfo.ObjTechName : lText.Text = lInfo.ObjText
                    End Sub
                AddHandler lForm.FormClosing,
                    Sub(s, e)
                        If lForm.DialogResult <> DialogResult.OK Then Return
                        Dim lOther As String = If(IsValidName(lName.Text.Trim), LockedByOther(lName.Text.Trim, "ERPT"), "")
                        If Not IsValidName(lName.Text.Trim) Then
                            lForm.MessageLabel.Text = "Technical name: A-Z, 0-9 and _, at most 30 characters"
                        ElseIf lText.Text.Trim = "" Then
                            lForm.MessageLabel.Text = "Enter a description"
                        ElseIf lOther <> "" Then
                            lForm.MessageLabel.Text = lName.Text.Trim & " is locked by user " & lOther
                        Else
                            Return
                        End If
                        e.Cancel = True
                    End Sub
                If lForm.ShowModal(iOwner) <> DialogResult.OK Then Return Nothing
                Return New OSSaveAsNewResult With {
                    .ObjectInfo = New OSObjectInfo With {.ObjTechName = lName.Text.Trim, .ObjText = lText.Text.Trim, .ObjType = iType},
                    .ObjectSelectedForOverwrite = lObjects.Exists(Function(o) o.ObjTechName = lName.Text.Trim)}
            End Using
        End Function

        Public Sub PostProcessSaveAsNew(ByVal iResult As OSSaveAsNewResult) Implements IOSServicesProvider.PostProcessSaveAsNew
            If iResult IsNot Nothing Then UpdateHistoryEntry(iResult.ObjectInfo.ObjType, iResult.ObjectInfo.ObjTechName)
        End Sub

        ''' <summary>Puts the object first in the current user's history.</summary>
        Public Sub UpdateHistoryEntry(ByVal iType As BExObjectType, ByVal iTechName As String) Implements IOSServicesProvider.UpdateHistoryEntry
            Dim lFile As String = BackendFile("History.xml")
            Dim lDoc As XmlDocument = LoadXml(lFile, "ENTRIES")
            Dim lOld As XmlElement = FindEntry(lDoc, iType, iTechName)
            If lOld IsNot Nothing Then lDoc.DocumentElement.RemoveChild(lOld)
            Dim lEntry As XmlElement = AddElement(lDoc.DocumentElement, "ENTRY", "user", CurrentUser(), "type", Kind(iType), "name", iTechName, "time", DateTime.Now.ToString("s"))
            lDoc.DocumentElement.PrependChild(lEntry)
            SaveXml(lDoc, lFile)
        End Sub

        ''' <summary>Deletes an enterprise report from the store. With iWithChecks it is deleted only when
        ''' the user is authorized, nothing uses it (unless iIgnoreWhereUsed) and no other user locks it;
        ''' otherwise the failed checks are shown.</summary>
        Public Function DeleteObject(ByVal iType As BExObjectType, ByVal iTechName As String, Optional ByVal iOwner As Form = Nothing, Optional ByVal iTitle As String = "",
                                     Optional ByVal iWithChecks As Boolean = True, Optional ByVal iIgnoreWhereUsed As Boolean = False, Optional ByVal iCaption As String = "",
                                     Optional ByRef eMessages As BExMessages = Nothing) As OSDeleteResult Implements IOSServicesProvider.DeleteObject
            Dim lResult As New OSDeleteResult
            eMessages = New BExMessages(False)
            Dim lCheck As OSCheckResult = lResult.CheckResult
            If Not CommunicationFactory.Connected OrElse Kind(iType) <> "ERPT" OrElse Not ReportExists(iTechName) Then
                eMessages.Add("E", "Object " & iTechName & " does not exist or cannot be deleted")
                Return lResult
            End If
            lCheck.Authorized = Authorized("delete")
            For Each lUse As XmlElement In Children(LoadXml(BackendFile("WhereUsed.xml"), "WHEREUSED").DocumentElement, "USE", "object", iTechName)
                lCheck.WhereUsedList.Add(lUse.GetAttribute("usedBy"))
            Next
            Dim lOther As String = LockedByOther(iTechName, "ERPT")
            lCheck.ObjLockedByUser = lOther <> ""
            lCheck.OverallOK = lCheck.Authorized AndAlso lCheck.WhereUsedList.Count = 0 AndAlso Not lCheck.ObjLockedByUser
            If Not lCheck.Authorized Then eMessages.Add("E", "No authorization to delete " & iTechName)
            If lCheck.WhereUsedList.Count > 0 Then eMessages.Add(If(iIgnoreWhereUsed, "W", "E"), iTechName & " is used in " & String.Join(", ", lCheck.WhereUsedList))
            If lCheck.ObjLockedByUser Then eMessages.Add("E", iTechName & " is locked by user " & lOther)
            If iWithChecks AndAlso Not (lCheck.Authorized AndAlso Not lCheck.ObjLockedByUser AndAlso (iIgnoreWhereUsed OrElse lCheck.WhereUsedList.Count = 0)) Then
                ' The checks that refuse the deletion are shown to the user here, not by the caller.
                BExMessageGlobal.BExMsgBox(eMessages, iTechName & " was not deleted", iCaption, iOwner, False, iTitle, False)
                Return lResult
            End If

            File.Delete(ReportFile(iTechName))
            SetLock(iTechName, "ERPT", False)
            For Each lName As String In New String() {"History.xml", "Favorites.xml"}
                Dim lDoc As XmlDocument = LoadXml(BackendFile(lName), "ENTRIES")
                For Each lEntry As XmlElement In Children(lDoc.DocumentElement, "ENTRY", "name", iTechName)
                    If lEntry.GetAttribute("type") = "ERPT" Then lDoc.DocumentElement.RemoveChild(lEntry)
                Next
                SaveXml(lDoc, BackendFile(lName))
            Next
            lResult.Deleted = True
            eMessages.Add("S", "Report " & iTechName & " deleted")
            Return lResult
        End Function

        ''' <summary>Adds a reference to an existing object to a folder of the current user.</summary>
        Public Function CreateObjectRefInFolder(ByVal iType As BExObjectType, ByVal iTechName As String, ByVal iText As String, ByVal iFolder As OSFolderView,
                                                ByVal iSubFolder As String, ByVal iCaption As String, ByRef eMessages As BExMessages) As Boolean Implements IOSServicesProvider.CreateObjectRefInFolder
            eMessages = New BExMessages(False)
            If Not CommunicationFactory.Connected OrElse Not ListObjects(New BExObjectType() {iType}).Exists(Function(o) o.ObjTechName = iTechName) Then
                eMessages.Add("E", "Object " & iTechName & " does not exist")
                Return False
            End If
            Dim lFolder As String = iFolder.ToString & If(String.IsNullOrEmpty(iSubFolder), "", "/" & iSubFolder)
            Dim lFile As String = BackendFile("Favorites.xml")
            Dim lDoc As XmlDocument = LoadXml(lFile, "ENTRIES")
            If FindEntry(lDoc, iType, iTechName, lFolder) Is Nothing Then
                AddElement(lDoc.DocumentElement, "ENTRY", "user", CurrentUser(), "type", Kind(iType), "name", iTechName, "text", iText, "folder", lFolder)
                SaveXml(lDoc, lFile)
            End If
            eMessages = New BExMessages(True)
            eMessages.Add("S", iTechName & " is in " & lFolder)
            Return True
        End Function

        ''' <summary>Object kind as stored: both report types are enterprise reports.</summary>
        Private Shared Function Kind(ByVal iType As BExObjectType) As String
            Return If(iType = BExObjectType.enterprisereport OrElse iType = BExObjectType.BiReport3, "ERPT", iType.ToString)
        End Function

        Private Shared Function FindEntry(ByVal iDoc As XmlDocument, ByVal iType As BExObjectType, ByVal iName As String, Optional ByVal iFolder As String = Nothing) As XmlElement
            For Each lEntry As XmlElement In Children(iDoc.DocumentElement, "ENTRY", "name", iName)
                If lEntry.GetAttribute("user") = CurrentUser() AndAlso lEntry.GetAttribute("type") = Kind(iType) AndAlso (iFolder Is Nothing OrElse lEntry.GetAttribute("folder") = iFolder) Then Return lEntry
            Next
            Return Nothing
        End Function

        ''' <summary>The store's objects of the given types.</summary>
        Private Shared Function ListObjects(ByVal iTypes() As BExObjectType) As List(Of OSObjectInfo)
            Dim lResult As New List(Of OSObjectInfo)
            For Each lType As BExObjectType In iTypes
                If Kind(lType) = "ERPT" Then
                    Dim lDir As String = BackendFile("Reports")
                    If Not Directory.Exists(lDir) Then Continue For
                    For Each lFile As String In Directory.GetFiles(lDir, "*.xml")
                        Dim lAttributes As Dictionary(Of String, String) = RootAttributes(lFile)
                        lResult.Add(New OSObjectInfo With {.ObjTechName = lAttributes("id"), .ObjText = lAttributes("text"), .ObjType = lType})
                    Next
                ElseIf lType = BExObjectType.Query OrElse lType = BExObjectType.QueryView Then
                    Dim lDir As String = Path.Combine(NormPath(CommunicationFactory.StoreFolder), "Queries")
                    If Not Directory.Exists(lDir) Then Continue For
                    For Each lFile As String In Directory.GetFiles(lDir, "BICS_*.xml")
                        Dim lAttributes As Dictionary(Of String, String) = RootAttributes(lFile)
                        If (lAttributes("type") = "QUERY_VIEW") = (lType = BExObjectType.QueryView) Then
                            lResult.Add(New OSObjectInfo With {.ObjTechName = lAttributes("name"), .ObjText = lAttributes("text"), .ObjType = lType})
                        End If
                    Next
                End If
            Next
            lResult.Sort(Function(a, b) String.CompareOrdinal(a.ObjTechName, b.ObjTechName))
            Return lResult
        End Function

        ''' <summary>The attributes of the root element (missing ones are "").</summary>
        Private Shared Function RootAttributes(ByVal iFile As String) As Dictionary(Of String, String)
            Dim lResult As New Dictionary(Of String, String)
            For Each lName As String In New String() {"id", "name", "text", "type"}
                lResult(lName) = ""
            Next
            Using lReader As XmlReader = XmlReader.Create(iFile)
                lReader.MoveToContent()
                While lReader.MoveToNextAttribute()
                    lResult(lReader.Name) = lReader.Value
                End While
            End Using
            Return lResult
        End Function
    End Class

End Namespace
