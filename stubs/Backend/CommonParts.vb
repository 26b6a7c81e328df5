' Stands in for the parts of the maker's common libraries that depend on the backend:
' dramevel.bi.et.common.BExObjects (object types), .BExMsg (backend messages and their dialog),
' .BExTextsServices (the central text pool of the backend and its maintenance dialog) and
' .BExTools (the host's query designer, a tool that is not rebuilt: its launch is only recorded).
Imports System.IO
Imports System.Xml
Imports dramevel.bi.et.Communication

Namespace dramevel.bi.et.common.BExObjects
    Public Enum BExObjectType
        Query
        QueryView
        WebTemplate
        enterprisereport
        BiReport3
    End Enum
End Namespace

Namespace dramevel.bi.et.common.BExMsg

    Public Class BExMessage
        Public Property Type As String
        Public Property Text As String
    End Class

    Public Class BExMessages
        Public ReadOnly Property Items As New List(Of BExMessage)
        Public ReadOnly Property Success As Boolean

        Public Sub New(ByVal iTable As BExMessageTable, ByVal iSuccess As Boolean)
            Success = iSuccess
            If iTable IsNot Nothing Then
                For Each lRow As BICS_PROV_S_MESSAGE In iTable
                    Add(lRow.MSGTY, lRow.MESSAGE)
                Next
            End If
        End Sub

        Public Sub New(ByVal iOther As BExMessages, ByVal iSuccess As Boolean)
            Success = iSuccess
            If iOther IsNot Nothing Then Items.AddRange(iOther.Items)
        End Sub

        Friend Sub New(ByVal iSuccess As Boolean)
            Success = iSuccess
        End Sub

        Friend Sub Add(ByVal iType As String, ByVal iText As String)
            Items.Add(New BExMessage With {.Type = iType, .Text = iText})
        End Sub
    End Class

    Public NotInheritable Class BExMessageGlobal
        ''' <summary>Shows the messages (type, text) under iTitle in a dialog captioned iCaption (else the
        ''' tool name); iHeader, when given, replaces iTitle; iErrorsOnly hides the non-error messages;
        ''' iModeless shows it without waiting.</summary>
        Public Shared Function BExMsgBox(ByVal iMessages As BExMessages, ByVal iTitle As String, ByVal iCaption As String, ByVal iOwner As IWin32Window,
                                         ByVal iModeless As Boolean, ByVal iHeader As String, ByVal iErrorsOnly As Boolean) As DialogResult
            Dim lForm As New StandInForm(If(String.IsNullOrEmpty(iCaption), BExAssertMessagePopup.ToolName, iCaption), "Type", "Message")
            lForm.List.Columns(1).Width = 500
            lForm.MessageLabel.Text = If(String.IsNullOrEmpty(iHeader), iTitle, iHeader)
            lForm.CancelButton = lForm.OkButton
            If iMessages IsNot Nothing Then
                For Each lMessage As BExMessage In iMessages.Items
                    If Not iErrorsOnly OrElse lMessage.Type = "E" Then lForm.AddRow(lMessage, lMessage.Type, lMessage.Text)
                Next
            End If
            If iModeless Then
                lForm.Show(iOwner)
                Return DialogResult.None
            End If
            Using lForm
                Return lForm.ShowModal(iOwner)
            End Using
        End Function
    End Class

    Public NotInheritable Class BExAssertMessagePopup
        Public Shared ReadOnly Property ToolName As String = "BEx Report Designer"

        Public Shared Sub ChangeToolName(ByVal iName As String)
            _ToolName = iName
        End Sub
    End Class

End Namespace

Namespace dramevel.bi.et.common.BExTextsServices

    Public Class dtsBExTextPoolTexts
        Public Class DTABEXTEXTPOOLRow
            Friend Sub New(ByVal iKey As String, ByVal iLangu As String, ByVal iText As String)
                KEY = iKey
                LANGU = iLangu
                TEXT = iText
            End Sub
            Public ReadOnly Property KEY As String
            Public ReadOnly Property LANGU As String
            Public ReadOnly Property TEXT As String
        End Class
    End Class

    ''' <summary>The central text pool: Backend\TextPool.xml, TEXT elements with key and langu.</summary>
    Public NotInheritable Class BExdlgTextpoolMaintenance

        Public Shared Function DTABEXTexts() As List(Of dtsBExTextPoolTexts.DTABEXTEXTPOOLRow)
            Dim lRows As New List(Of dtsBExTextPoolTexts.DTABEXTEXTPOOLRow)
            For Each lText As XmlElement In Children(LoadXml(BackendFile("TextPool.xml"), "TEXTPOOL").DocumentElement, "TEXT")
                lRows.Add(New dtsBExTextPoolTexts.DTABEXTEXTPOOLRow(lText.GetAttribute("key"), lText.GetAttribute("langu"), lText.InnerText))
            Next
            Return lRows
        End Function

        ''' <summary>Maintains the texts of the logon language (Apply stores the key/text shown,
        ''' Delete removes the key); OK stores the shown text and returns its key, Cancel String.Empty.
        ''' Named controls: lvItems, txtKey, txtText, btnApply, btnDelete, btnOK, btnCancel.</summary>
        Public Shared Function MaintainBExTextpool(ByVal iOwner As Object) As String
            Dim lLanguage As String = CurrentLanguage()
            Using lForm As New StandInForm("Maintain Text Pool (" & lLanguage & ")", "Key", "Text")
                Dim lKey As TextBox = lForm.AddField(Of TextBox)("txtKey", "Key", "")
                Dim lText As TextBox = lForm.AddField(Of TextBox)("txtText", "Text", "")
                Dim lFill As Action =
                    Sub()
                        lForm.List.Items.Clear()
                        For Each lRow As dtsBExTextPoolTexts.DTABEXTEXTPOOLRow In DTABEXTexts()
                            If lRow.LANGU = lLanguage Then lForm.AddRow(lRow, lRow.KEY, lRow.TEXT).Selected = (lRow.KEY = lKey.Text.Trim)
                        Next
                    End Sub
                AddHandler lForm.List.SelectedIndexChanged,
                    Sub(s, e)
                        Dim lRow As dtsBExTextPoolTexts.DTABEXTEXTPOOLRow = TryCast(lForm.SelectedTag, dtsBExTextPoolTexts.DTABEXTEXTPOOLRow)
                        If lRow IsNot Nothing Then lKey.Text = lRow.KEY : lText.Text = lRow.TEXT
                    End Sub
                lForm.AddButton("btnApply", "Apply", Sub(s, e)
                                                         SetText(lKey.Text.Trim, lLanguage, lText.Text)
                                                         lFill()
                                                     End Sub)
                lForm.AddButton("btnDelete", "Delete", Sub(s, e)
                                                           SetText(lKey.Text.Trim, lLanguage, Nothing)
                                                           lFill()
                                                       End Sub)
                lFill()
                If lForm.ShowModal(TryCast(iOwner, IWin32Window)) <> DialogResult.OK OrElse lKey.Text.Trim = "" Then Return String.Empty
                If lText.Text <> "" Then SetText(lKey.Text.Trim, lLanguage, lText.Text)
                Return lKey.Text.Trim
            End Using
        End Function

        ''' <summary>Sets the text of a key in a language; Nothing deletes it.</summary>
        Private Shared Sub SetText(ByVal iKey As String, ByVal iLanguage As String, ByVal iText As String)
            If iKey = "" Then Return
            Dim lFile As String = BackendFile("TextPool.xml")
            Dim lDoc As XmlDocument = LoadXml(lFile, "TEXTPOOL")
            For Each lOld As XmlElement In Children(lDoc.DocumentElement, "TEXT", "key", iKey)
                If lOld.GetAttribute("langu") = iLanguage Then lDoc.DocumentElement.RemoveChild(lOld)
            Next
            If iText IsNot Nothing Then AddElement(lDoc.DocumentElement, "TEXT", "key", iKey, "langu", iLanguage).InnerText = iText
            SaveXml(lDoc, lFile)
        End Sub
    End Class

End Namespace

Namespace dramevel.bi.et.common.BExTools

    Public Interface IQueryDesigner
        Property QueryName As String
        Sub Run()
    End Interface

    Public Module QueryDesignerHost
        ''' <summary>The query designer installed in iInstallDir, or in the folder of the setting
        ''' QUERY_DESIGNER_DIR when set; Nothing when that folder does not exist.</summary>
        Public Function QueryDesigner(ByVal iInstallDir As String) As IQueryDesigner
            Dim lDir As String = Setting("QUERY_DESIGNER_DIR")
            If String.IsNullOrEmpty(lDir) Then lDir = iInstallDir
            If String.IsNullOrEmpty(lDir) OrElse Not Directory.Exists(NormPath(lDir)) Then Return Nothing
            Return New QueryDesignerLauncher
        End Function

        ''' <summary>Records the launch with the query in the store's launch log.</summary>
        Private Class QueryDesignerLauncher
            Implements IQueryDesigner
            Public Property QueryName As String = "" Implements IQueryDesigner.QueryName
            Public Sub Run() Implements IQueryDesigner.Run
                LogLaunch("QUERY_DESIGNER query=" & QueryName)
            End Sub
        End Class
    End Module

End Namespace
