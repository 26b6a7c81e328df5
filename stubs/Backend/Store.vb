' Stand-in infrastructure of the backend stand-in (no original counterpart): the backend's state folder
' (the "store", see CommunicationFactory.StoreFolder), the settings, and the small WinForms dialog frame
' the stand-in's dialogs use, with a hook (StandInDialogs.DialogShown) that lets tests answer them.
Imports System.IO
Imports System.Xml
Imports System.Configuration

Namespace dramevel.bi.et.Communication

    ''' <summary>Raised with the dialog form as sender each time a stand-in dialog is shown. A handler
    ''' (e.g. a test) may fill the named controls and close it, e.g. by clicking "btnOK" or "btnCancel".</summary>
    Public NotInheritable Class StandInDialogs
        Public Shared Event DialogShown As EventHandler

        Friend Shared Sub Raise(ByVal iForm As Form)
            RaiseEvent DialogShown(iForm, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>Settings and file helpers over the store folder.</summary>
    Friend Module Store

        ''' <summary>A setting: the environment variable RD_name wins over the app setting name.</summary>
        Function Setting(ByVal iName As String) As String
            Dim lValue As String = Environment.GetEnvironmentVariable("RD_" & iName)
            If String.IsNullOrEmpty(lValue) Then lValue = ConfigurationManager.AppSettings(iName)
            Return lValue
        End Function

        ''' <summary>Backslash paths work on every platform.</summary>
        Function NormPath(ByVal iPath As String) As String
            If iPath Is Nothing OrElse Path.DirectorySeparatorChar = "\"c Then Return iPath
            Return iPath.Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        Function BackendFile(ParamArray iParts() As String) As String
            Return Path.Combine(NormPath(CommunicationFactory.StoreFolder), "Backend", Path.Combine(iParts))
        End Function

        Function LoadXml(ByVal iFile As String, ByVal iRoot As String) As XmlDocument
            Dim lDoc As New XmlDocument
            If File.Exists(iFile) Then lDoc.Load(iFile) Else lDoc.AppendChild(lDoc.CreateElement(iRoot))
            Return lDoc
        End Function

        Sub SaveXml(ByVal iDoc As XmlDocument, ByVal iFile As String)
            Directory.CreateDirectory(Path.GetDirectoryName(iFile))
            iDoc.Save(iFile)
        End Sub

        ''' <summary>Appends a child element with attributes given as name/value pairs.</summary>
        Function AddElement(ByVal iParent As XmlNode, ByVal iName As String, ParamArray iAttributes() As String) As XmlElement
            Dim lDoc As XmlDocument = If(TypeOf iParent Is XmlDocument, CType(iParent, XmlDocument), iParent.OwnerDocument)
            Dim lElement As XmlElement = lDoc.CreateElement(iName)
            For i As Integer = 0 To iAttributes.Length - 2 Step 2
                lElement.SetAttribute(iAttributes(i), If(iAttributes(i + 1), ""))
            Next
            iParent.AppendChild(lElement)
            Return lElement
        End Function

        ''' <summary>The child elements whose attribute iName equals iValue.</summary>
        Function Children(ByVal iParent As XmlNode, ByVal iElement As String, Optional ByVal iName As String = Nothing, Optional ByVal iValue As String = Nothing) As List(Of XmlElement)
            Dim lResult As New List(Of XmlElement)
            If iParent Is Nothing Then Return lResult
            For Each lNode As XmlNode In iParent.ChildNodes
                Dim lElement As XmlElement = TryCast(lNode, XmlElement)
                If lElement IsNot Nothing AndAlso lElement.Name = iElement AndAlso (iName Is Nothing OrElse lElement.GetAttribute(iName) = iValue) Then lResult.Add(lElement)
            Next
            Return lResult
        End Function

        ''' <summary>The logged-on user, else the configured or operating-system user.</summary>
        Function CurrentUser() As String
            If CommunicationFactory.SAPConnection IsNot Nothing Then Return CommunicationFactory.SAPConnection.User
            Dim lUser As String = Setting("BACKEND_USER")
            Return If(String.IsNullOrEmpty(lUser), Environment.UserName, lUser).ToUpperInvariant
        End Function

        Function CurrentLanguage() As String
            Return If(CommunicationFactory.SAPConnection Is Nothing, "EN", CommunicationFactory.SAPConnection.BWLanguage)
        End Function

        ''' <summary>Appends a line "time TAB user TAB what" to Backend\launched.log.</summary>
        Sub LogLaunch(ByVal iWhat As String)
            Dim lFile As String = BackendFile("launched.log")
            Directory.CreateDirectory(Path.GetDirectoryName(lFile))
            File.AppendAllText(lFile, DateTime.Now.ToString("s") & vbTab & CurrentUser() & vbTab & iWhat & Environment.NewLine)
        End Sub

        ''' <summary>Texts of the values of an InfoObject (Backend\Members.xml): key -> text, in file order.</summary>
        Function MemberValues(ByVal iInfoObject As String) As List(Of String())
            Dim lResult As New List(Of String())
            Dim lDoc As XmlDocument = LoadXml(BackendFile("Members.xml"), "MEMBERS")
            For Each lObject As XmlElement In Children(lDoc.DocumentElement, "INFOOBJECT", "name", iInfoObject)
                For Each lValue As XmlElement In Children(lObject, "VALUE")
                    Dim lExt As String = lValue.GetAttribute("ext")
                    lResult.Add(New String() {lValue.GetAttribute("key"), If(lExt = "", lValue.GetAttribute("key"), lExt), lValue.GetAttribute("text")})
                Next
            Next
            Return lResult
        End Function

        ''' <summary>The hierarchy element of Backend\Hierarchies.xml, or Nothing.</summary>
        Function FindHierarchy(ByVal iName As String, ByVal iInfoObject As String) As XmlElement
            Dim lDoc As XmlDocument = LoadXml(BackendFile("Hierarchies.xml"), "HIERARCHIES")
            For Each lHier As XmlElement In Children(lDoc.DocumentElement, "HIERARCHY", "name", iName)
                If iInfoObject Is Nothing OrElse lHier.GetAttribute("infoObject") = iInfoObject Then Return lHier
            Next
            Return Nothing
        End Function

        ''' <summary>Text of a hierarchy node: its own text, else the text of its value.</summary>
        Function NodeText(ByVal iNode As XmlElement) As String
            If iNode.GetAttribute("text") <> "" Then Return iNode.GetAttribute("text")
            For Each lValue As String() In MemberValues(iNode.GetAttribute("iobj"))
                If lValue(0) = iNode.GetAttribute("name") Then Return lValue(2)
            Next
            Return iNode.GetAttribute("name")
        End Function
    End Module

    ''' <summary>The frame of the stand-in dialogs: a list, optional fields, OK/Cancel.
    ''' Named controls: lvItems, btnOK, btnCancel, lblMessage, and the names given to fields and buttons.</summary>
    Friend Class StandInForm
        Inherits Form

        Public ReadOnly List As New ListView With {.Name = "lvItems", .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False, .Dock = DockStyle.Fill}
        Public ReadOnly OkButton As New Button With {.Name = "btnOK", .Text = "OK", .DialogResult = DialogResult.OK}
        Public ReadOnly MessageLabel As New Label With {.Name = "lblMessage", .AutoSize = True, .ForeColor = Color.DarkRed}
        Private ReadOnly mButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        Private ReadOnly mFields As New TableLayoutPanel With {.Dock = DockStyle.Bottom, .ColumnCount = 2, .AutoSize = True}

        Public Sub New(ByVal iTitle As String, ParamArray iColumns() As String)
            Text = iTitle
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(580, 400)
            MinimizeBox = False
            ShowInTaskbar = False
            For Each lColumn As String In iColumns
                List.Columns.Add(lColumn, 180)
            Next
            Dim lCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
            mButtons.Controls.Add(lCancel)
            mButtons.Controls.Add(OkButton)
            mButtons.Controls.Add(MessageLabel)
            AcceptButton = OkButton
            CancelButton = lCancel
            AddHandler List.DoubleClick, Sub(s, e) If List.SelectedItems.Count > 0 Then OkButton.PerformClick()
            Controls.Add(List)
            Controls.Add(mFields)
            Controls.Add(mButtons)
            AddHandler Shown, Sub(s, e) StandInDialogs.Raise(Me)
        End Sub

        Public Function AddRow(ByVal iTag As Object, ParamArray iValues() As String) As ListViewItem
            Dim lItem As New ListViewItem(iValues) With {.Tag = iTag}
            List.Items.Add(lItem)
            Return lItem
        End Function

        Public Function AddField(Of T As {Control, New})(ByVal iName As String, ByVal iLabel As String, ByVal iValue As String) As T
            Dim lControl As New T With {.Name = iName, .Text = iValue, .Width = 400}
            mFields.Controls.Add(New Label With {.Text = iLabel, .AutoSize = True, .Anchor = AnchorStyles.Left})
            mFields.Controls.Add(lControl)
            Return lControl
        End Function

        Public Function AddButton(ByVal iName As String, ByVal iText As String, ByVal iClick As EventHandler) As Button
            Dim lButton As New Button With {.Name = iName, .Text = iText}
            AddHandler lButton.Click, iClick
            mButtons.Controls.Add(lButton)
            mButtons.Controls.SetChildIndex(lButton, 2)
            Return lButton
        End Function

        Public ReadOnly Property SelectedTag As Object
            Get
                Return If(List.SelectedItems.Count = 0, Nothing, List.SelectedItems(0).Tag)
            End Get
        End Property

        Public Function ShowModal(ByVal iOwner As IWin32Window) As DialogResult
            Return If(iOwner Is Nothing, ShowDialog(), ShowDialog(iOwner))
        End Function
    End Class

End Namespace
