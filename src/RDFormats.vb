' Keeps the report's cell and text styles in one list keyed by Guid, and writes or restores the
' six shared default styles held in RDReportCommon. AddFormat and RemoveFormat accept either a
' single style or a composite RDFormat, whose cell style and text style become separate entries.
' AddFormat never replaces an existing entry, and RemoveFormat refuses to remove a default.
' GetSerializedNode emits references to the six defaults plus their bodies. Deserialize reverses
' this in a fixed order: it registers the default styles, repoints the shared defaults, then
' blanks style links in the surrounding XML that point to styles not in the list.
Imports System.Xml
Imports dramevel.bi.et.common.appl

''' <summary>
''' Keys are style Guid strings and values are RDbFormat objects; SortedList keeps them ordered by
''' Guid, so enumerating Values follows key order, not insertion order.
''' </summary>
Public Class RDFormats
    Inherits SortedList

    Sub New()
        MyBase.New()
    End Sub

    '--------------------------------------------------------------------
    '--- Add/Remove & Get    ------------------------------------------
    '--------------------------------------------------------------------
    '------------------------------------------------------------------
    Public Sub AddFormat(ByVal iFormat As RDbFormat)
        ' add format to Formatlist
        Try
            ' Cell and text styles are keyed by their own Guid. On a duplicate Guid the stored
            ' entry is kept and the new object is dropped. The clash is reported only when the
            ' stored entry is not a default format, so registering a default style again passes
            ' quietly.
            If TypeOf (iFormat) Is RDCellStyle Then
                If Not Me.ContainsKey(iFormat.Guid) Then
                    Add(iFormat.Guid, iFormat)
                Else
                    If Not CType(Me(iFormat.Guid), RDbFormat).isDefaultFormat Then
                        log.Debug.Fail("Not default format is used twice!", "")
                    End If
                End If
            ElseIf TypeOf (iFormat) Is RDTextStyle Then
                If Not Me.ContainsKey(iFormat.Guid) Then
                    Add(iFormat.Guid, iFormat)
                Else
                    If Not CType(Me(iFormat.Guid), RDbFormat).isDefaultFormat Then
                        log.Debug.Fail("Not default format is used twice!", "")
                    End If
                End If
            ElseIf TypeOf (iFormat) Is RDFormat Then
                ' An RDFormat itself is never stored; only its cell and text styles are, each
                ' checked on its own, so a format with only a text style adds one entry and one
                ' with both adds two.
                If (RDReportCommon.cRDFormat(iFormat).HasCellStyle) Then
                    If Not Me.ContainsKey(RDReportCommon.cRDFormat(iFormat).CellStyle.Guid) Then
                        Add(RDReportCommon.cRDFormat(iFormat).CellStyle.Guid, RDReportCommon.cRDFormat(iFormat).CellStyle)
                    Else
                        If Not CType(Me(RDReportCommon.cRDFormat(iFormat).CellStyle.Guid), RDbFormat).isDefaultFormat Then
                            log.Debug.Fail("Not default format is used twice!", "")
                        End If
                    End If
                End If
                If (RDReportCommon.cRDFormat(iFormat).HasTextStyle) Then
                    If Not Me.ContainsKey(RDReportCommon.cRDFormat(iFormat).TextStyle.Guid) Then
                        Add(RDReportCommon.cRDFormat(iFormat).TextStyle.Guid, RDReportCommon.cRDFormat(iFormat).TextStyle)
                    Else
                        If Not CType(Me(RDReportCommon.cRDFormat(iFormat).TextStyle.Guid), RDbFormat).isDefaultFormat Then
                            log.Debug.Fail("Not default format is used twice!", "")
                        End If
                    End If
                End If
            Else
                ' Other RDbFormat types are not stored; the call only traces and returns.
                log.Trace.Fail("Unknown Format Type!", "")
            End If
        Catch ex As Exception
            ' Exceptions are logged and swallowed, so callers get no signal of failure, and
            ' entries added before the failure stay in the list.
            log.Debug.Exception(ex, Nothing)

        End Try

    End Sub
    '------------------------------------------------------------------
    Public Sub RemoveFormat(ByVal iFormat As RDbFormat)
        ' remove format from Formatlist
        Try
            ' Default status is read from the stored entry with this Guid, not from the argument,
            ' so a default style cannot be removed through another object carrying its Guid; a
            ' Guid that is not listed is only logged.
            If TypeOf (iFormat) Is RDCellStyle Then
                If Me.ContainsKey(iFormat.Guid) Then
                    If Not CType(Me(RDReportCommon.cRDCellStyle(iFormat).Guid), RDbFormat).isDefaultFormat Then
                        Remove(iFormat.Guid)
                    Else
                        log.Debug.Fail("Default format cannot be removed!", "")
                    End If
                Else
                    log.Debug.Fail("Format not in the list!: " & RDReportCommon.cRDCellStyle(iFormat).Guid, "")
                End If
            ElseIf TypeOf (iFormat) Is RDTextStyle Then
                If Me.ContainsKey(iFormat.Guid) Then
                    If Not CType(Me(RDReportCommon.cRDTextStyle(iFormat).Guid), RDbFormat).isDefaultFormat Then
                        Remove(iFormat.Guid)
                    Else
                        log.Debug.Fail("Default format cannot be removed!", "")
                    End If
                Else
                    log.Debug.Fail("Format not in the list!: " & RDReportCommon.cRDTextStyle(iFormat).Guid, "")
                End If
            ElseIf TypeOf (iFormat) Is RDFormat Then
                ' The two styles of an RDFormat are removed independently: a protected or missing
                ' cell style does not stop removal of the text style.
                If (RDReportCommon.cRDFormat(iFormat).HasCellStyle) Then
                    If Me.ContainsKey(RDReportCommon.cRDFormat(iFormat).CellStyle.Guid) Then
                        If Not CType(Me(RDReportCommon.cRDFormat(iFormat).CellStyle.Guid), RDbFormat).isDefaultFormat Then
                            Remove(RDReportCommon.cRDFormat(iFormat).CellStyle.Guid)
                        Else
                            log.Debug.Fail("Default format cannot be removed!", "")
                        End If
                    Else
                        log.Debug.Fail("Format not in the list!: " & RDReportCommon.cRDFormat(iFormat).CellStyle.Guid, "")
                    End If
                End If
                If (RDReportCommon.cRDFormat(iFormat).HasTextStyle) Then
                    If Me.ContainsKey(RDReportCommon.cRDFormat(iFormat).TextStyle.Guid) Then
                        If Not CType(Me(RDReportCommon.cRDFormat(iFormat).TextStyle.Guid), RDbFormat).isDefaultFormat Then
                            Remove(RDReportCommon.cRDFormat(iFormat).TextStyle.Guid)
                        Else
                            log.Debug.Fail("Default format cannot be removed!", "")
                        End If
                    Else
                        log.Debug.Fail("Format not in the list!: " & RDReportCommon.cRDFormat(iFormat).TextStyle.Guid, "")
                    End If
                End If
            Else
                log.Trace.Fail("Unknown Format Type!", "")
            End If
        Catch ex As Exception
            log.Debug.Exception(ex, Nothing)
        End Try

    End Sub
    '------------------------------------------------------------------
    Public Sub RemoveFormat(ByVal iGuid As String)
        '-- remove format of iGUID
        Me.Remove(iGuid)
    End Sub
    '-------------------------------------------------------------------
    Default Public Overloads ReadOnly Property GetFormat(ByVal iGuid As String) As IRD_Format
        Get
            ' SortedList throws on a Nothing key in ContainsKey, so Nothing is answered here
            ' before the lookup, without logging.
            If iGuid Is Nothing Then
                Return Nothing
            End If
            ' An unlisted Guid is traced and yields Nothing, which callers such as Deserialize
            ' receive as the style.
            If Me.ContainsKey(iGuid) Then
                Return CType(MyBase.Item(iGuid), IRD_Format)
            Else
                log.Trace.Fail("Alarm: format not in the list!: " & iGuid, "")
                Return Nothing
            End If
        End Get
    End Property

    '--------------------------------------------------------------------
    '--- Serialisation     ------------------------------------------
    '--------------------------------------------------------------------
    '------------------------------------------------------------------
    Public ReadOnly Property GetSerializedNode() As XmlElement
        Get
            ' Builds a new Formats element on every access, created by
            ' RDReportCommon.SerializeXMLDocument so it belongs to that document. Only the six
            ' shared default styles are written; other entries in this list are not serialized
            ' here.
            Dim fNod, lNode As XmlElement

            fNod = RDReportCommon.SerializeXMLDocument.CreateElement("Formats")
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("DefaultHeadCellStyle")
            ' Each reference element holds only the Guid of the current default; Deserialize looks
            ' up these same six element names to restore the defaults.
            lNode.InnerText = RDReportCommon.DefaultHeadCellStyle.Guid
            fNod.AppendChild(lNode)
            ' These assertions check that each default is also registered in this list; they only
            ' log, and the element is written regardless.
            log.Debug.Assert(Me.ContainsKey(RDReportCommon.DefaultHeadCellStyle.Guid), "Format not in the list!: " & RDReportCommon.DefaultHeadCellStyle.Guid, "")
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("DefaultFootCellStyle")
            lNode.InnerText = RDReportCommon.DefaultFootCellStyle.Guid
            fNod.AppendChild(lNode)
            log.Debug.Assert(Me.ContainsKey(RDReportCommon.DefaultFootCellStyle.Guid), "Format not in the list!: " & RDReportCommon.DefaultHeadCellStyle.Guid, "")
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("DefaultDetailCellStyle")
            lNode.InnerText = RDReportCommon.DefaultDetailCellStyle.Guid
            fNod.AppendChild(lNode)
            log.Debug.Assert(Me.ContainsKey(RDReportCommon.DefaultDetailCellStyle.Guid), "Format not in the list!: " & RDReportCommon.DefaultHeadCellStyle.Guid, "")
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("DefaultHeadTextStyle")
            lNode.InnerText = RDReportCommon.DefaultHeadTextStyle.Guid
            fNod.AppendChild(lNode)
            log.Debug.Assert(Me.ContainsKey(RDReportCommon.DefaultHeadTextStyle.Guid), "Format not in the list!: " & RDReportCommon.DefaultHeadCellStyle.Guid, "")
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("DefaultFootTextStyle")
            lNode.InnerText = RDReportCommon.DefaultFootTextStyle.Guid
            fNod.AppendChild(lNode)
            log.Debug.Assert(Me.ContainsKey(RDReportCommon.DefaultFootTextStyle.Guid), "Format not in the list!: " & RDReportCommon.DefaultHeadCellStyle.Guid, "")
            lNode = RDReportCommon.SerializeXMLDocument.CreateElement("DefaultDetailTextStyle")
            lNode.InnerText = RDReportCommon.DefaultDetailTextStyle.Guid
            fNod.AppendChild(lNode)
            log.Debug.Assert(Me.ContainsKey(RDReportCommon.DefaultDetailTextStyle.Guid), "Format not in the list!: " & RDReportCommon.DefaultHeadCellStyle.Guid, "")

            ' The full style bodies follow the references: cell styles for head, foot and detail
            ' first, then text styles in the same order.
            fNod.AppendChild(RDReportCommon.DefaultHeadCellStyle.Serialize)
            fNod.AppendChild(RDReportCommon.DefaultFootCellStyle.Serialize)
            fNod.AppendChild(RDReportCommon.DefaultDetailCellStyle.Serialize)
            fNod.AppendChild(RDReportCommon.DefaultHeadTextStyle.Serialize)
            fNod.AppendChild(RDReportCommon.DefaultFootTextStyle.Serialize)
            fNod.AppendChild(RDReportCommon.DefaultDetailTextStyle.Serialize)

            Return fNod
        End Get
    End Property
    ''' <summary>
    ''' For each of six fixed names, appends the first default format with that name, in the order
    ''' head cell, head text, detail cell, detail text, foot cell, foot text. Values enumerate in
    ''' Guid order, so "first" means lowest Guid. A name with no default match is silently skipped,
    ''' and each name costs a full pass over the list.
    ''' </summary>
    Private Sub GetSerializedNodeOnlyForUnitTests(ByVal lRoot As XmlElement)
        For Each iFormat As IRD_Format In Me.Values
            If iFormat.isDefaultFormat AndAlso iFormat.Name = "DefaultHeadCell" Then
                lRoot.AppendChild(iFormat.Serialize)
                Exit For
            End If
        Next iFormat
        For Each iFormat As IRD_Format In Me.Values
            If iFormat.isDefaultFormat AndAlso iFormat.Name = "DefaultHeadText" Then
                lRoot.AppendChild(iFormat.Serialize)
                Exit For
            End If
        Next iFormat
        For Each iFormat As IRD_Format In Me.Values
            If iFormat.isDefaultFormat AndAlso iFormat.Name = "DefaultDetailCell" Then
                lRoot.AppendChild(iFormat.Serialize)
                Exit For
            End If
        Next iFormat
        For Each iFormat As IRD_Format In Me.Values
            If iFormat.isDefaultFormat AndAlso iFormat.Name = "DefaultDetailText" Then
                lRoot.AppendChild(iFormat.Serialize)
                Exit For
            End If
        Next iFormat
        For Each iFormat As IRD_Format In Me.Values
            If iFormat.isDefaultFormat AndAlso iFormat.Name = "DefaultFootCell" Then
                lRoot.AppendChild(iFormat.Serialize)
                Exit For
            End If
        Next iFormat
        For Each iFormat As IRD_Format In Me.Values
            If iFormat.isDefaultFormat AndAlso iFormat.Name = "DefaultFootText" Then
                lRoot.AppendChild(iFormat.Serialize)
                Exit For
            End If
        Next iFormat
    End Sub
    '------------------------------------------------------------------
    Public Sub Deserialize(ByVal iFormatsNode As XmlNode)

        Dim lNodeList As XmlNodeList
        Dim lNode As XmlNode
        Dim lCelll As RDCellStyle
        Dim lText As RDTextStyle
        ' The first pass rebuilds every CellStyle and TextStyle child of the Formats node, but
        ' registers only those flagged as default after their own Deserialize; all others are
        ' discarded. They go into the shared RDReportCommon.RDFormats list, which the default
        ' lookups below also read.
        lNodeList = iFormatsNode.SelectNodes("CellStyle")
        For Each lNode In lNodeList
            lCelll = New RDCellStyle(False, RDbFormat.eStyleContext.Custom, "")
            lCelll.Deserialize(lNode)
            If lCelll.isDefaultFormat Then
                RDReportCommon.RDFormats.AddFormat(lCelll)
            End If
        Next
        lNodeList = iFormatsNode.SelectNodes("TextStyle")
        For Each lNode In lNodeList
            lText = New RDTextStyle(False, RDbFormat.eStyleContext.Head, "")
            lText.Deserialize(lNode)
            If lText.isDefaultFormat Then
                RDReportCommon.RDFormats.AddFormat(lText)
            End If
        Next
        ' The second pass repoints the six shared defaults at the registered styles named by Guid.
        ' It must follow the first pass or the lookups find nothing. A missing reference element
        ' leaves that default unchanged. A Guid that is not listed makes the indexer return
        ' Nothing, which is then passed to the cast and assigned.
        lNode = iFormatsNode.SelectSingleNode("DefaultHeadCellStyle")
        If Not lNode Is Nothing Then
            log.Debug.Assert(Me.ContainsKey(lNode.InnerText), "Format not in the list! : " & lNode.InnerText, "")
            RDReportCommon.DefaultHeadCellStyle = RDReportCommon.cRDCellStyle(RDReportCommon.RDFormats(lNode.InnerText))
        End If
        lNode = iFormatsNode.SelectSingleNode("DefaultFootCellStyle")
        If Not lNode Is Nothing Then
            log.Debug.Assert(Me.ContainsKey(lNode.InnerText), "Format not in the list! : " & lNode.InnerText, "")
            RDReportCommon.DefaultFootCellStyle = RDReportCommon.cRDCellStyle(RDReportCommon.RDFormats(lNode.InnerText))
        End If
        lNode = iFormatsNode.SelectSingleNode("DefaultDetailCellStyle")
        If Not lNode Is Nothing Then
            log.Debug.Assert(Me.ContainsKey(lNode.InnerText), "Format not in the list! : " & lNode.InnerText, "")
            RDReportCommon.DefaultDetailCellStyle = RDReportCommon.cRDCellStyle(RDReportCommon.RDFormats(lNode.InnerText))
        End If
        lNode = iFormatsNode.SelectSingleNode("DefaultHeadTextStyle")
        If Not lNode Is Nothing Then
            log.Debug.Assert(Me.ContainsKey(lNode.InnerText), "Format not in the list! : " & lNode.InnerText, "")
            RDReportCommon.DefaultHeadTextStyle = RDReportCommon.cRDTextStyle(RDReportCommon.RDFormats(lNode.InnerText))
        End If
        lNode = iFormatsNode.SelectSingleNode("DefaultFootTextStyle")
        If Not lNode Is Nothing Then
            log.Debug.Assert(Me.ContainsKey(lNode.InnerText), "Format not in the list! : " & lNode.InnerText, "")
            RDReportCommon.DefaultFootTextStyle = RDReportCommon.cRDTextStyle(RDReportCommon.RDFormats(lNode.InnerText))
        End If
        lNode = iFormatsNode.SelectSingleNode("DefaultDetailTextStyle")
        If Not lNode Is Nothing Then
            log.Debug.Assert(Me.ContainsKey(lNode.InnerText), "Format not in the list! : " & lNode.InnerText, "")
            RDReportCommon.DefaultDetailTextStyle = RDReportCommon.cRDTextStyle(RDReportCommon.RDFormats(lNode.InnerText))
        End If

        ' The link check spans the whole parent node, not just Formats, so style links anywhere
        ' under it are covered.
        Dim lRoot As XmlNode = iFormatsNode.ParentNode
        log.Debug.Assert(Not lRoot Is Nothing, "Parent cannot be nothing", "")


        ' Any CellStyle whose DefaultStyle link names a Guid not registered above has that link
        ' blanked in the input XML itself, so later reading of that style finds no link rather
        ' than a dangling one. For example, a link to a non-default style discarded by the first
        ' pass is cleared. Empty links are left as they are.
        lNodeList = lRoot.SelectNodes(".//CellStyle/DefaultStyle")
        For Each lNode In lNodeList
            If lNode.InnerText <> String.Empty Then
                ' The assertion expects a 25-character Guid string but only logs; the lookup runs
                ' whatever the length.
                log.Debug.Assert(lNode.InnerText.Length = 25, "Must be guid", "")
                If Not RDReportCommon.RDFormats.ContainsKey(lNode.InnerText) Then
                    log.Debug.Fail("Format with link to default that is not listed!", "")
                    lNode.InnerText = ""
                End If
            End If
        Next lNode

        ' The same dangling-link cleanup, applied to TextStyle links.
        lNodeList = lRoot.SelectNodes(".//TextStyle/DefaultStyle")
        For Each lNode In lNodeList
            If lNode.InnerText <> String.Empty Then
                log.Debug.Assert(lNode.InnerText.Length = 25, "Must be guid", "")
                If Not RDReportCommon.RDFormats.ContainsKey(lNode.InnerText) Then
                    log.Debug.Fail("Format with link to default that is not listed!", "")
                    lNode.InnerText = ""
                End If
            End If
        Next lNode


    End Sub


End Class
