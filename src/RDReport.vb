' Holds one report's sections (blocks) in position order together with its page setup, and
' converts that model between the editor, a save-format XML element (GetSerializedNode and
' Deserialize) and an output report-item XML document (GenerateRIXML). Much of the state lives in
' RDReportCommon rather than in fields: the report registers itself there, and the page header and
' footer row patterns, the theme, the element registry and both XML documents are read from or
' written to it. Both constructors subscribe to two RDReportCommon events and re-raise them, so
' RemoveEventHandlers or Clear must run before the report is dropped. Deserialize adds the header,
' blocks, static blocks and footer under provisional keys, then BlockSequenceAlign renumbers them
' 1..n and SetCoordinates rebuilds the grid lookup. The insert methods switch event suppression on
' while they edit and raise a single ElementChanged at the end.
Imports System.Xml

Public Class RDReport


    ''' <summary>
    ''' Keyed by position in collection. The code casts it to SortedList, so enumeration follows key
    ''' order, and each block's PositionInCollection is kept equal to its key wherever this class
    ''' adds a block.
    ''' </summary>
    Private pBlocks As New RDBlocks
    ''' <summary>
    ''' Last dynamic block created from a query or read by Deserialize. It stays Nothing for a
    ''' report built with the name constructor until a dynamic block is loaded.
    ''' </summary>
    Private pDynBlock As RDBlock
    ''' <summary>
    ''' Re-raised from RDReportCommon.ElementChanged by ElementChangedHandler, without the command
    ''' object that the shared event carries.
    ''' </summary>
    Public Event ElementChanged(ByVal iRedrawMode As RDCommon.RedrawMode, ByVal iModifiedElement As IRD_Element)
    Public Event UndoStackChanged()
    ''' <summary>
    ''' Supplies Determine_RI_Version for the version attribute of V2.0 output. The context menu
    ''' handlers go through RDReportCommon.Controller instead.
    ''' </summary>
    Private WithEvents pController As RDController
    Private pTechName As String
    Private pDescription As String
    ''' <summary>
    ''' Starts True; nothing in this class sets it back, so callers own this flag, as they do
    ''' IsModified.
    ''' </summary>
    Private pIsNew As Boolean = True
    Private pIsModified As Boolean
    Private pPageSetup As New RDReportCommon.RDPageSetup
    ''' <summary>
    ''' Only read by isTemplate and written to the save format; this class never sets it.
    ''' </summary>
    Private pIsTemplate As Boolean = False
    Private pLoadVersion As Int32
    ''' <summary>
    ''' Unit the designer works in, kept apart from the page setup's own Unit. Both are saved inside
    ''' the PageSetup element and restored by Deserialize.
    ''' </summary>
    Private mDesignUnit As RDReportCommon.eUnit = RDReportCommon.eUnit.pixel

    ''' <summary>
    ''' Sets RDReportCommon.Report to this instance before any block is built, then creates a single
    ''' dynamic block from the query and names it after the query.
    ''' </summary>
    Public Sub New(ByVal iParent As RDController, ByVal iQuery As RDQuery)
        MyBase.New()
        pController = iParent
        RDReportCommon.Report = Me
        PageSetup = DefaultPageSetup()
        Dim lNewBlock As RDBlock = New RDBlock("dynamic")
        lNewBlock.CreateFromQuery(iQuery)
        lNewBlock.Name = iQuery.QueryName
        ' On the empty collection the key is Count + 1 = 1, and
        ' SetPositionInCollection(pBlocks.Count) after the Add also gives 1, so the key and the
        ' block's position agree.
        pBlocks.Add(pBlocks.Count + 1, lNewBlock)
        lNewBlock.SetPositionInCollection(pBlocks.Count)
        pDynBlock = lNewBlock

        ' These handlers subscribe to shared events, which keep a reference to this report until
        ' RemoveEventHandlers detaches them.
        AddHandler RDReportCommon.ElementChanged, AddressOf ElementChangedHandler
        AddHandler RDReportCommon.UndoStackChanged, AddressOf UndoStackChangedHandler

    End Sub

    ''' <summary>
    ''' Builds a report with no blocks, the form Deserialize expects to fill; pDynBlock stays
    ''' Nothing here.
    ''' </summary>
    Public Sub New(ByVal iParent As RDController, ByVal iTechname As String, ByVal iDescription As String)
        MyBase.New()
        pController = iParent
        RDReportCommon.Report = Me
        PageSetup = DefaultPageSetup()
        TechName = iTechname
        Description = iDescription

        AddHandler RDReportCommon.ElementChanged, AddressOf ElementChangedHandler
        AddHandler RDReportCommon.UndoStackChanged, AddressOf UndoStackChangedHandler
    End Sub

    ''' <summary>
    ''' Returns RDReportCommon.PageDinA4.Clone rather than the shared A4 setup itself. Each call
    ''' builds a new clone, which Deserialize relies on when it reads default width and height.
    ''' </summary>
    Private Function DefaultPageSetup() As RDReportCommon.RDPageSetup
        Dim lDefaultPageSetup As New RDReportCommon.RDPageSetup
        Return RDReportCommon.PageDinA4.Clone

    End Function

    Public Property TechName() As String
        Get

            Return pTechName
        End Get
        Set(ByVal value As String)
            pTechName = value
        End Set
    End Property

    Public Property Description() As String
        Get

            ' The comparison is also True for Nothing. The fallback is stored, so a description
            ' taken from TechName "R1" stays "R1" even if TechName later changes.
            If pDescription = "" Then
                pDescription = TechName
            End If
            Return pDescription

        End Get
        Set(ByVal value As String)
            pDescription = value
        End Set
    End Property

    Public Property IsNew() As Boolean
        Get
            Return pIsNew
        End Get
        Set(ByVal Value As Boolean)
            pIsNew = Value
        End Set
    End Property

    Public Property IsModified() As Boolean
        Get
            Return pIsModified
        End Get
        Set(ByVal value As Boolean)
            pIsModified = value
        End Set
    End Property

    ''' <summary>
    ''' Pixel width of the current page setup. It is written as ReportWidth, as the V1.0 pagewidth
    ''' attribute and as the V2.0 custom size.
    ''' </summary>
    Public ReadOnly Property Width() As Integer
        Get

            Return pPageSetup.WidthPixel

        End Get

    End Property

    Public ReadOnly Property Height() As Integer
        Get

            Return pPageSetup.HeightPixel

        End Get

    End Property

    ''' <summary>
    ''' Sums the row counts of every block in the collection, header and footer blocks included.
    ''' </summary>
    Public ReadOnly Property No_Rows() As Integer
        Get
            Dim lBlock As RDBlock
            Dim iRows As Integer
            For Each lBlock In Blocks.Values
                iRows = iRows + lBlock.GetRows.Count
            Next

            Return iRows
        End Get
    End Property

    ''' <summary>
    ''' Passes each block's row collection to RDRows.Add in key order, building a new RDRows on
    ''' every read.
    ''' </summary>
    Public ReadOnly Property GetRows() As RDRows
        Get

            Dim lAllRows As New RDRows
            Dim lBlock As RDBlock
            For Each lBlock In pBlocks.Values
                lAllRows.Add(lBlock.GetRows)
            Next

            Return lAllRows

        End Get
    End Property

    ''' <summary>
    ''' The result is keyed 1..k in filter order, not by PositionInCollection. With dynamic blocks
    ''' at positions 2 and 4, they come back under keys 1 and 2.
    ''' </summary>
    Public Function getDynamicBlocks() As RDBlocks

        Dim lDynBlocks As New RDBlocks
        For Each lBlock As RDBlock In pBlocks.Values
            If lBlock.BlockType = "dynamic" Then
                lDynBlocks.Add(lDynBlocks.Count + 1, lBlock)
            End If
        Next
        Return lDynBlocks

    End Function

    Public ReadOnly Property Blocks() As RDBlocks
        Get
            Return pBlocks
        End Get
    End Property

    ''' <summary>
    ''' Builds a new "Report" element in RDReportCommon.SerializeXMLDocument with IsTemplate,
    ''' ReportWidth, ReportHeight, PageSetup, the theme, PageHeader, the blocks and PageFooter.
    ''' Deserialize finds children by these names, so renaming one here needs the same change there.
    ''' </summary>
    Public ReadOnly Property GetSerializedNode() As Xml.XmlElement
        Get


            Dim lNode As Xml.XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("Report")
            Dim lSubNode As Xml.XmlElement

            lSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("IsTemplate")
            lSubNode.InnerText = pIsTemplate.ToString
            lNode.AppendChild(lSubNode)

            lSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("ReportWidth")
            ' Integer assigned to InnerText relies on implicit conversion to text; Deserialize
            ' reads it back with CInt.
            lSubNode.InnerText = Width
            lNode.AppendChild(lSubNode)

            lSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("ReportHeight")
            lSubNode.InnerText = Height
            lNode.AppendChild(lSubNode)

            Dim lSubSubNode As Xml.XmlElement

            'PageSetup
            Dim lNodePageSetup As Xml.XmlElement = RDReportCommon.SerializeXMLDocument.CreateElement("PageSetup")
            ' Read once into a local so all page setup values come from the same instance even if
            ' PageSetup is reassigned.
            Dim lPS As RDReportCommon.RDPageSetup

            lPS = PageSetup
            lSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("SizeName")
            lSubNode.InnerText = lPS.Name
            lNodePageSetup.AppendChild(lSubNode)

            lSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("Unit")
            lSubNode.InnerText = lPS.Unit.ToString
            lNodePageSetup.AppendChild(lSubNode)
            lSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("DesignUnit")
            ' DesignUnit is a report property but is stored inside PageSetup, and Deserialize
            ' reads it from there.
            lSubNode.InnerText = DesignUnit.ToString
            lNodePageSetup.AppendChild(lSubNode)


            lSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("Orientation")
            lSubNode.InnerText = lPS.PageOrientation.ToString
            lNodePageSetup.AppendChild(lSubNode)

            lSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("Margins")
            ' Margins go out as attributes of one element; Deserialize requires all four
            ' attributes to be present.
            lSubNode.SetAttribute("Left", lPS.MarginLeft)
            lSubNode.SetAttribute("Right", lPS.MarginRight)
            lSubNode.SetAttribute("Top", lPS.MarginTop)
            lSubNode.SetAttribute("Bottom", lPS.MarginBottom)
            lNodePageSetup.AppendChild(lSubNode)

            lNode.AppendChild(lNodePageSetup)

            ' Only the theme's name is saved; on load it is looked up again by that name.
            If RDReportCommon.userSelectedTheme IsNot Nothing Then
                lSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("BExTheme")
                lSubNode.InnerText = RDReportCommon.userSelectedTheme.Name
                lNode.AppendChild(lSubNode)
            End If

            'PageHeader, Footer
            If RDReportCommon.PageHeader IsNot Nothing Then

                lSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("PageHeader")
                ' The stored position lets Deserialize restore the header under its old key;
                ' without it the header gets a key above the lcountSectionIds offset.
                If RDReportCommon.PageHeader.GetCorrespondingBlock IsNot Nothing Then
                    lSubSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("PositionInCollection")
                    lSubSubNode.InnerText = RDReportCommon.PageHeader.GetCorrespondingBlock.PositionInCollection
                    lSubNode.AppendChild(lSubSubNode)
                End If


                ' Deserialize reads the header's row pattern from a RowPattern child of this
                ' PageHeader element.
                lSubNode.AppendChild(RDReportCommon.PageHeader.GetSerializedNode)

                lNode.AppendChild(lSubNode)
            End If

            'Blocks of Report
            For Each lBlock As RDBlock In Blocks.Values

                ' HeaderFooter blocks produce nothing in the loop because the header is written
                ' before it and the footer after it.
                Select Case lBlock.BlockType
                    Case "HeaderFooter"

                    Case "static"
                        ' Only static blocks whose section has an empty SectionType are written.
                        ' The first row pattern goes inside the block node, and Deserialize later
                        ' reads it as the RowPattern child of a staticBlock element.
                        If lBlock.StaticBlockSection.SectionType = "" Then


                            lSubNode = lBlock.GetSerializedNode

                            Dim cellSerializedNode As Xml.XmlNode = RDReportCommon.cRDRowPattern(lBlock.StaticBlockSection.RowPatterns(1)).GetSerializedNode
                            lSubNode.AppendChild(cellSerializedNode)
                            lNode.AppendChild(lSubNode)
                        End If
                    ' Dynamic blocks and any other type write their own node, which Deserialize
                    ' reads back from "Block" elements.
                    Case Else
                        lNode.AppendChild(lBlock.GetSerializedNode)
                End Select

            Next

            ' Written after the blocks so the footer node follows them, mirroring the header
            ' handling above.
            If RDReportCommon.PageFooter IsNot Nothing Then

                lSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("PageFooter")
                If RDReportCommon.PageFooter.GetCorrespondingBlock IsNot Nothing Then
                    lSubSubNode = RDReportCommon.SerializeXMLDocument.CreateElement("PositionInCollection")
                    lSubSubNode.InnerText = RDReportCommon.PageFooter.GetCorrespondingBlock.PositionInCollection
                    lSubNode.AppendChild(lSubSubNode)
                End If



                lSubNode.AppendChild(RDReportCommon.PageFooter.GetSerializedNode)
                lNode.AppendChild(lSubNode)
            End If

            Return lNode

        End Get
    End Property


    ''' <summary>
    ''' Indicates whether this report is a template
    ''' </summary>
    ReadOnly Property isTemplate() As Boolean
        Get
            Return pIsTemplate
        End Get
    End Property

    Public Property PageSetup() As RDReportCommon.RDPageSetup
        Get
            Return pPageSetup
        End Get
        Set(ByVal value As RDReportCommon.RDPageSetup)
            pPageSetup = value
        End Set
    End Property

    Public Property DesignUnit() As RDReportCommon.eUnit
        Get
            Return mDesignUnit
        End Get
        Set(ByVal Value As RDReportCommon.eUnit)
            mDesignUnit = Value
        End Set
    End Property

    Public Property LoadVersion() As Int32
        Get
            Return pLoadVersion
        End Get
        Set(ByVal Value As Int32)
            pLoadVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' Meant for a report built with the name constructor: the header, if any, is added first
    ''' without a duplicate check, which works because the collection is still empty. Every later
    ''' entry checks ContainsKey or uses an offset key.
    ''' </summary>
    Public Sub Deserialize(ByVal iNode As Xml.XmlElement)


        Dim lNode As Xml.XmlNode

        lNode = iNode.SelectSingleNode("ReportWidth")
        If lNode IsNot Nothing Then
            ' CInt throws on text that is not numeric.
            pPageSetup.Width = CInt(lNode.InnerText)
        End If
        ' Width 0, or a missing ReportWidth, falls back to the width of a fresh A4 clone.
        If pPageSetup.Width = 0 Then
            pPageSetup.Width = DefaultPageSetup.Width
        End If

        If lNode IsNot Nothing Then
            lNode = iNode.SelectSingleNode("ReportHeight")
            pPageSetup.Height = CInt(lNode.InnerText)
        End If

        If pPageSetup.Height = 0 Then
            pPageSetup.Height = DefaultPageSetup.Height
        End If

        'PageSetup
        lNode = iNode.SelectSingleNode("PageSetup")
        If lNode IsNot Nothing Then

            Dim lPageSetup As New RDReportCommon.RDPageSetup
            lPageSetup.Name = lNode.SelectSingleNode("SizeName").InnerText

            ' These read WidthPixel and HeightPixel of the current page setup after the width and
            ' height above were set, carrying them into the new setup.
            lPageSetup.Width = Me.Width
            lPageSetup.Height = Me.Height

            ' Matching is case-sensitive, and it compares against the enum names the serializer
            ' writes; any other text, such as "Cm", becomes pixel.
            Select Case lNode.SelectSingleNode("Unit").InnerText
                Case "cm"
                    lPageSetup.Unit = RDReportCommon.eUnit.cm
                Case "inch"
                    lPageSetup.Unit = RDReportCommon.eUnit.inch
                Case "pixel"
                    lPageSetup.Unit = RDReportCommon.eUnit.pixel
                Case "points"
                    lPageSetup.Unit = RDReportCommon.eUnit.points
                Case Else
                    lPageSetup.Unit = RDReportCommon.eUnit.pixel

            End Select

            ' Files without a DesignUnit element, as well as unknown values, get pixel.
            If (lNode.SelectSingleNode("DesignUnit")) IsNot Nothing Then
                Select Case lNode.SelectSingleNode("DesignUnit").InnerText
                    Case "cm"
                        Me.DesignUnit = RDReportCommon.eUnit.cm
                    Case "inch"
                        Me.DesignUnit = RDReportCommon.eUnit.inch
                    Case "pixel"
                        Me.DesignUnit = RDReportCommon.eUnit.pixel
                    Case "points"
                        Me.DesignUnit = RDReportCommon.eUnit.points
                    Case Else
                        Me.DesignUnit = RDReportCommon.eUnit.pixel
                End Select
            Else
                Me.DesignUnit = RDReportCommon.eUnit.pixel
            End If

            ' Only the exact Portrait enum name gives portrait; any other text, including empty,
            ' gives landscape.
            Select Case lNode.SelectSingleNode("Orientation").InnerText
                Case RDReportCommon.eOrientation.Portrait.ToString
                    lPageSetup.PageOrientation = RDReportCommon.eOrientation.Portrait
                Case Else
                    lPageSetup.PageOrientation = RDReportCommon.eOrientation.Landscape
            End Select

            ' SizeName, Unit, Orientation, Margins and each margin attribute are read without
            ' checks; a missing one raises NullReferenceException.
            Dim lSubNode As Xml.XmlNode = lNode.SelectSingleNode("Margins")
            lPageSetup.MarginLeft = CInt(lSubNode.Attributes("Left").InnerText)
            lPageSetup.MarginRight = CInt(lSubNode.Attributes("Right").InnerText)
            lPageSetup.MarginTop = CInt(lSubNode.Attributes("Top").InnerText)
            lPageSetup.MarginBottom = CInt(lSubNode.Attributes("Bottom").InnerText)

            ' Replaces the whole page setup, so width and height reach it only through the copy
            ' taken above.
            PageSetup = lPageSetup
        End If

        'BExTheme
        lNode = iNode.SelectSingleNode("BExTheme")
        If lNode IsNot Nothing Then
            ' Restores the theme found under the saved name into shared state.
            RDReportCommon.userSelectedTheme = common.BExThemes.Theme(lNode.InnerText)
        End If
        ' Offset for provisional keys. With 3 Block and 1 staticBlock nodes it is 3 + 1 + 2 = 6,
        ' so a block without a stored position added when 2 entries exist gets key 6 + 2 + 1 = 9.
        ' That sorts after the stored positions 1..6 and does not collide with them;
        ' BlockSequenceAlign renumbers everything later.
        Dim lcountSectionIds As Integer = iNode.SelectNodes("Block").Count + iNode.SelectNodes("staticBlock").Count + 2   ' add 2 for the optional header and the optional footer sections

        'PageHeader,Footer
        lNode = iNode.SelectSingleNode("PageHeader")
        If lNode IsNot Nothing Then

            'PageHeader
            Dim lNewRowpattern As New RDRowpattern(Nothing, True)
            lNewRowpattern.Deserialize(lNode.SelectSingleNode("RowPattern"), False, Nothing)
            lNewRowpattern.HeaderFooterType = RDCommon.eHeaderFooterType.PageHeader
            RDReportCommon.PageHeader = lNewRowpattern

            Dim lNewBlock As New RDBlock("")
            lNewBlock.DeserializeStaticBlock(lNode, False, Nothing)
            lNewBlock.CreateFromHeaderFooter(lNewRowpattern)

            'Add Block to Collection
            If lNode.SelectSingleNode("PositionInCollection") IsNot Nothing Then
                Dim lpos As Integer = CInt(lNode.SelectSingleNode("PositionInCollection").InnerText)

                lNewBlock.SetPositionInCollection(lpos)
                ' No ContainsKey check here: the header is the first entry added, so its key
                ' cannot clash.
                pBlocks.Add(lpos, lNewBlock)
            Else
                pBlocks.Add(lcountSectionIds + pBlocks.Count + 1, lNewBlock)
            End If
        End If

        'Blocks
        Dim lBlockNodes As Xml.XmlNodeList = iNode.SelectNodes("Block")


        For Each lNode In lBlockNodes
            Dim lNewBlock As New RDBlock("")
            lNewBlock.Deserialize(lNode, False, Nothing)

            ' When several dynamic blocks are loaded, the last one in document order stays in
            ' pDynBlock.
            If lNewBlock.BlockType = "dynamic" Then
                pDynBlock = lNewBlock
            End If

            If lNode.SelectSingleNode("PositionInCollection") IsNot Nothing Then
                Dim lpos As Integer = CInt(lNode.SelectSingleNode("PositionInCollection").InnerText)
                ' A position already taken falls back to the offset key instead of throwing on a
                ' duplicate key; the block keeps whatever position it had until BlockSequenceAlign
                ' sets it.
                If pBlocks.ContainsKey(lpos) = False Then
                    lNewBlock.SetPositionInCollection(lpos)
                    pBlocks.Add(lpos, lNewBlock)
                Else
                    pBlocks.Add(lcountSectionIds + pBlocks.Count + 1, lNewBlock)
                End If
            Else
                pBlocks.Add(lcountSectionIds + pBlocks.Count + 1, lNewBlock)
            End If
        Next

        'StaticBlocks
        lBlockNodes = iNode.SelectNodes("staticBlock")
        For Each lNode In lBlockNodes
            ' A static block's row pattern is deserialized first and then wrapped by the block
            ' through CreateStaticSection, the reverse of how the serializer nests it.
            Dim lNewRowpattern As New RDRowpattern(Nothing, True)
            lNewRowpattern.Deserialize(lNode.SelectSingleNode("RowPattern"), False, Nothing)
            Dim lNewBlock As New RDBlock("")
            lNewBlock.DeserializeStaticBlock(lNode, False, Nothing)
            lNewBlock.CreateStaticSection(lNewRowpattern)

            If lNode.SelectSingleNode("PositionInCollection") IsNot Nothing Then
                Dim lpos As Integer = CInt(lNode.SelectSingleNode("PositionInCollection").InnerText)
                If pBlocks.ContainsKey(lpos) = False Then
                    lNewBlock.SetPositionInCollection(lpos)
                    pBlocks.Add(lpos, lNewBlock)
                Else
                    pBlocks.Add(lcountSectionIds + pBlocks.Count + 1, lNewBlock)
                End If
            Else
                pBlocks.Add(lcountSectionIds + pBlocks.Count + 1, lNewBlock)
            End If
        Next

        'PageFooter
        lNode = iNode.SelectSingleNode("PageFooter")

        If lNode IsNot Nothing Then
            'pageFooter
            Dim lNewRowpattern As New RDRowpattern(Nothing, True)
            lNewRowpattern.Deserialize(lNode.SelectSingleNode("RowPattern"), False, Nothing)
            lNewRowpattern.HeaderFooterType = RDCommon.eHeaderFooterType.PageFooter
            ' Registered as the shared PageFooter so BlockSequenceAlign can find its block by Guid
            ' and move it last.
            RDReportCommon.PageFooter = lNewRowpattern

            'AddBlock to Collection
            Dim lNewBlock As New RDBlock("")
            lNewBlock.DeserializeStaticBlock(lNode, False, Nothing)
            lNewBlock.CreateFromHeaderFooter(lNewRowpattern)
            If lNode.SelectSingleNode("PositionInCollection") IsNot Nothing Then
                Dim lpos As Integer = CInt(lNode.SelectSingleNode("PositionInCollection").InnerText)
                If pBlocks.ContainsKey(lpos) = False Then
                    lNewBlock.SetPositionInCollection(lpos)
                    pBlocks.Add(lpos, lNewBlock)
                Else
                    pBlocks.Add(lcountSectionIds + pBlocks.Count + 1, lNewBlock)
                End If
            Else
                pBlocks.Add(lcountSectionIds + pBlocks.Count + 1, lNewBlock)
            End If
        End If

        ' In debug mode alignment errors propagate; otherwise they are logged and the provisional
        ' keys from above remain.
        If RDCommon.DebugMode Then
            BlockSequenceAlign()
        Else

            Try
                BlockSequenceAlign()
            Catch ex As Exception
                common.appl.Log.Trace.Exception(ex, "Error in aligning positions of report sections")
            End Try
        End If
        ' Runs after alignment so coordinates and the grid repository reflect the final block
        ' order.
        Me.SetCoordinates()

    End Sub

    Public ReadOnly Property GenerateRIXML_V2_0() As XmlDocument


        Get
            Return GenerateRIXML(RDReportCommon.RIVersion.V2_0)
        End Get
    End Property

    Public ReadOnly Property GenerateRIXML_V1_0() As XmlDocument


        Get
            Return GenerateRIXML(RDReportCommon.RIVersion.V1_0)
        End Get
    End Property

    ''' <summary>
    ''' Replaces RDReportCommon.RIXMLDocument on every call. Nodes appended under the sections, page
    ''' header and page footer elements must belong to this same document, which is why it is stored
    ''' in shared state before the blocks' Append_XML calls run.
    ''' </summary>
    Default Public ReadOnly Property GenerateRIXML(ByVal lReportXMLVersion As RDReportCommon.RIVersion) As XmlDocument

        Get

            RDReportCommon.RIXMLDocument = New XmlDocument
            With RDReportCommon.RIXMLDocument

                Dim xmlDec As XmlDeclaration = .CreateXmlDeclaration("1.0", Nothing, Nothing)
                xmlDec.Encoding = "UTF-8"
                xmlDec.Standalone = "no"
                .AppendChild(xmlDec)
                ' The generator comment carries the assembly version; it is left out in unit-test
                ' mode.
                If Not common.appl.Log.Trace.UnitTestsMode Then
                    .AppendChild(.CreateComment("Report Item XML generated by SAP BEx Report Designer " + RDCommon.RDAssemblyVersion))
                End If

                Dim lNode, lSubNode, lReportNode, lSubSubNode As Xml.XmlElement
                lReportNode = .CreateElement("report")
                lReportNode.SetAttribute("xmlns", "http://xml.sap.com/2005/01/bi/rd")
                lReportNode.SetAttribute("xmlns:bi", "http://xml.sap.com/2005/01/bi/wad/bisp")
                ' V1.0 writes the literal "1.0" and V2.0 asks the controller. Any other value logs
                ' a failure and leaves the version attribute off.
                Select Case lReportXMLVersion
                    Case RDReportCommon.RIVersion.V1_0
                        lReportNode.SetAttribute("version", "1.0")
                    Case RDReportCommon.RIVersion.V2_0
                        lReportNode.SetAttribute("version", pController.Determine_RI_Version)
                    Case Else
                        common.appl.Log.Trace.Fail("Unhandled RI XML Version", "")
                End Select

                ' V1.0 keeps the page size as attributes, written only when positive. V2.0 writes
                ' a defaultpage child with the size, the resolution and the four margins, with
                ' left and right written as lead and trail.
                Select Case lReportXMLVersion
                    Case RDReportCommon.RIVersion.V1_0
                        If Me.Height > 0 Then
                            lReportNode.SetAttribute("pageheight", Me.Height)
                        End If
                        If Me.Width > 0 Then
                            lReportNode.SetAttribute("pagewidth", Me.Width)
                        End If
                    Case RDReportCommon.RIVersion.V2_0
                        Dim lDefaultPageNode As Xml.XmlElement = .CreateElement("defaultpage")
                        lReportNode.AppendChild(lDefaultPageNode)

                        Dim lSizeNode As Xml.XmlElement = .CreateElement("size")
                        lDefaultPageNode.AppendChild(lSizeNode)


                        lSubSubNode = .CreateElement("custom")
                        lSizeNode.AppendChild(lSubSubNode)
                        lSubSubNode.SetAttribute("width", Me.Width)
                        lSubSubNode.SetAttribute("height", Me.Height)

                        lSubSubNode = .CreateElement("resolution")
                        lDefaultPageNode.AppendChild(lSubSubNode)
                        ' The resolution is fixed at 96 pixels per inch, stated alongside the
                        ' pixel width and height above.
                        lSubSubNode.SetAttribute("pixelsperinch", "96")

                        lSubSubNode = .CreateElement("margintop")
                        lDefaultPageNode.AppendChild(lSubSubNode)
                        lSubSubNode.SetAttribute("value", PageSetup.MarginTop)

                        lSubSubNode = .CreateElement("marginbottom")
                        lDefaultPageNode.AppendChild(lSubSubNode)
                        lSubSubNode.SetAttribute("value", PageSetup.MarginBottom)

                        lSubSubNode = .CreateElement("marginlead")
                        lDefaultPageNode.AppendChild(lSubSubNode)
                        lSubSubNode.SetAttribute("value", PageSetup.MarginLeft)

                        lSubSubNode = .CreateElement("margintrail")
                        lDefaultPageNode.AppendChild(lSubSubNode)
                        lSubSubNode.SetAttribute("value", PageSetup.MarginRight)

                    Case Else
                        common.appl.Log.Trace.Fail("Unhandled RI XML Version", "")
                End Select


                ' Styles come before the sections, listing the shared default head, detail and
                ' foot styles for cells and then for text, in that order.
                lNode = .CreateElement("styles")
                lReportNode.AppendChild(lNode)

                If RDReportCommon.userSelectedTheme IsNot Nothing Then
                    lNode.AppendChild(.CreateComment("Portal Theme: " + RDReportCommon.userSelectedTheme.Name))
                End If

                lSubNode = .CreateElement("cellstyles")
                lNode.AppendChild(lSubNode)


                RDReportCommon.DefaultHeadCellStyle.appendXML(lSubNode, False)
                RDReportCommon.DefaultDetailCellStyle.appendXML(lSubNode, False)
                RDReportCommon.DefaultFootCellStyle.appendXML(lSubNode, False)

                lSubNode = .CreateElement("textstyles")
                lNode.AppendChild(lSubNode)
                RDReportCommon.DefaultHeadTextStyle.appendXML(lSubNode, False)
                RDReportCommon.DefaultDetailTextStyle.appendXML(lSubNode, False)
                RDReportCommon.DefaultFootTextStyle.appendXML(lSubNode, False)

                If RDReportCommon.PageHeader IsNot Nothing Then

                    Dim lSubNodePageHeader As XmlElement = .CreateElement("pageheader")
                    ' GetCorrespondingBlock is used without a check, so a registered header must
                    ' have a block.
                    RDReportCommon.PageHeader.GetCorrespondingBlock.Append_XML(lReportXMLVersion, lSubNodePageHeader)
                    lReportNode.AppendChild(lSubNodePageHeader)
                End If

                'sections
                Dim lNodeSections As Xml.XmlElement = .CreateElement("sections")

                ' Blocks are emitted in key order, which BlockSequenceAlign keeps as header, body
                ' sections and footer.
                For Each lBlock As RDBlock In Blocks.Values

                    Select Case lBlock.BlockType
                        Case "dynamic"
                            lBlock.Append_XML(lReportXMLVersion, lNodeSections)
                        Case "static"
                            ' Static blocks are written only when their section Type is empty.
                            If lBlock.StaticBlockSection.Type = "" Then
                                lBlock.Append_XML(lReportXMLVersion, lNodeSections)
                            End If
                        ' The header and footer are emitted outside the sections element, before
                        ' and after it.
                        Case "HeaderFooter"

                        Case Else
                            common.appl.Log.Debug.Fail("Case Else", "")
                    End Select
                Next


                ' Appended after the loop, so the sections element sits between the page header
                ' and page footer elements.
                lReportNode.AppendChild(lNodeSections)


                If RDReportCommon.PageFooter IsNot Nothing Then
                    Dim lSubNodePageHeader As XmlElement = .CreateElement("pagefooter")
                    RDReportCommon.PageFooter.GetCorrespondingBlock.Append_XML(lReportXMLVersion, lSubNodePageHeader)
                    lReportNode.AppendChild(lSubNodePageHeader)
                End If

                .AppendChild(lReportNode)

            End With
            Return RDReportCommon.RIXMLDocument
        End Get
    End Property

    Public ReadOnly Property GetContextMenu() As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
        Get
            ' The menu has two entries, one for inserting a data provider and one for inserting a
            ' report section. Their image indices point into RDCommon.GlobalImageList.
            Dim lMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu = New Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
            lMenu.ParentBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem("")
            Dim lBarItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem

            'Data Provider
            lBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lBarItem.Text = RDCommon.GetTextFromBW("211", "Insert Dataprovider", "", "", "", "")
            lBarItem.ImageList = RDCommon.GlobalImageList
            lBarItem.ImageIndex = 238
            AddHandler lBarItem.Click, AddressOf ContextInsertDataProvider
            lMenu.ParentBarItem.Items.Add(lBarItem)

            'Report Section
            lBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lBarItem.Text = RDCommon.GetTextFromBW("088", "Insert Report Section", "", "", "", "")
            lBarItem.ImageList = RDCommon.GlobalImageList
            lBarItem.ImageIndex = 236
            AddHandler lBarItem.Click, AddressOf ContextInsertStaticSection
            lMenu.ParentBarItem.Items.Add(lBarItem)

            Return lMenu
        End Get
    End Property

    Private Sub ContextInsertDataProvider(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Handled by the shared controller with Nothing as its argument, not by pController.
        RDReportCommon.Controller.InsertSectionWithDataProvider(Nothing)
    End Sub

    Private Sub ContextInsertStaticSection(ByVal sender As Object, ByVal e As System.EventArgs)
        RDReportCommon.Controller.InsertStaticSection()
    End Sub

    ''' <summary>
    ''' The current SuppressEvents value is saved and put back afterwards rather than reset to
    ''' False, so a caller that already suppressed events keeps that state.
    ''' </summary>
    Public Sub InsertQueryBlock(ByVal iQuery As RDQuery)

        Dim lSupressEvts As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True

        Dim lBlock As RDBlock = RDReportCommon.CreateBlockAndGenerateCatalogBWFieldsAndFilterElementsForQuery(iQuery, True)

        Dim lPositionInCollection As Integer
        ' When a footer exists the new block takes position Count, the footer's place. With 4
        ' blocks and a footer at 4 it goes in at 4 rather than 5, which assumes the footer is
        ' last, as BlockSequenceAlign arranges.
        If RDReportCommon.PageFooter IsNot Nothing Then
            lPositionInCollection = pBlocks.Count
        Else
            lPositionInCollection = pBlocks.Count + 1
        End If

        Blocks.InsertAt(lBlock, lPositionInCollection)
        RDCommon.SuppressEvents = lSupressEvts
        ' Raised once, after the suppression flag has been restored.
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CommandExecute, Nothing, Nothing)


    End Sub


    ''' <summary>
    ''' The signature fits an event handler. It builds a static block from one row pattern at
    ''' position 1, holding one empty row and a clone of the default detail cell and text formats.
    ''' </summary>
    Public Sub InsertStaticBlock(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim lSupressEvts As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True

        Dim lRowPattern As New RDRowpattern(Nothing, False)
        Dim lBlock As New RDBlock("static")
        lRowPattern.Name =
        RDCommon.GetTextFromBW("0xx", "Static Block", "", "", "", "")
        lRowPattern.OwnFormat = New RDFormat(RDReportCommon.DefaultDetailCellStyle, RDReportCommon.DefaultDetailTextStyle).Clone
        lRowPattern.SetPositionInCollection(1)
        lRowPattern.CreateEmptyRow(1)
        lBlock.CreateStaticSection(lRowPattern)

        Dim lPositionInCollection As Integer
        ' Same footer rule as in InsertQueryBlock: the new block goes before an existing footer.
        If RDReportCommon.PageFooter IsNot Nothing Then
            lPositionInCollection = pBlocks.Count
        Else
            lPositionInCollection = pBlocks.Count + 1
        End If


        Blocks.InsertAt(lBlock, lPositionInCollection)
        RDCommon.SuppressEvents = lSupressEvts
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CommandExecute, Nothing, Nothing)


    End Sub

    ''' <summary>
    ''' The row pattern is set as the shared header or footer before the block is built from it. A
    ''' header block goes in at position 1 and a footer block after the last block.
    ''' </summary>
    Public Sub InsertHeaderFooter(ByVal iType As RDCommon.eHeaderFooterType)
        Dim lBlock As New RDBlock("static")
        Dim lSupressEvts As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True

        Dim lRowPattern As New RDRowpattern(Nothing, True)
        lRowPattern.HeaderFooterType = iType
        lRowPattern.Name = RDCommon.GetTextFromBW("0xx", "Header / Footer", "", "", "", "")
        lRowPattern.OwnFormat = New RDFormat(RDReportCommon.DefaultDetailCellStyle, RDReportCommon.DefaultDetailTextStyle).Clone
        lRowPattern.CreateEmptyRow(1)
        Select Case iType
            Case RDCommon.eHeaderFooterType.PageHeader
                RDReportCommon.PageHeader = lRowPattern
                pBlocks.InsertAt(lBlock, 1)
            Case RDCommon.eHeaderFooterType.PageFooter
                RDReportCommon.PageFooter = lRowPattern
                pBlocks.InsertAt(lBlock, pBlocks.Count + 1)
            Case Else
                common.appl.Log.Debug.Fail("type: " & CStr(iType), "")
        End Select

        lBlock.CreateFromHeaderFooter(lRowPattern)


        RDCommon.SuppressEvents = lSupressEvts
        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CommandExecute, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' The block is looked up and removed by its own PositionInCollection, so that value must match
    ''' its key. Positions of the remaining blocks are not renumbered here, and no ElementChanged is
    ''' raised.
    ''' </summary>
    Public Sub DeleteBlock(ByVal iBlock As RDBlock)

        Dim lSupressEvts As Boolean = RDCommon.SuppressEvents
        RDCommon.SuppressEvents = True

        Dim lBlock As RDBlock = RDReportCommon.cRDBlock(Blocks.Item(iBlock.PositionInCollection))
        lBlock.Delete_Children()
        Blocks.Remove(iBlock.PositionInCollection)
        iBlock.OwnFormat = Nothing
        ' Removes the block from the shared element registry by its Guid, after its children were
        ' deleted above.
        RDReportCommon.Elements_Remove(iBlock.Guid)
        Select Case iBlock.BlockType
            Case "HeaderFooter"

                ' A shared header or footer reference is cleared only when its block is the one
                ' being deleted.
                If RDReportCommon.PageHeader IsNot Nothing AndAlso RDReportCommon.PageHeader.GetCorrespondingBlock Is iBlock Then
                    RDReportCommon.PageHeader = Nothing
                End If
                If RDReportCommon.PageFooter IsNot Nothing AndAlso RDReportCommon.PageFooter.GetCorrespondingBlock Is iBlock Then
                    RDReportCommon.PageFooter = Nothing
                End If
            Case "static", "dynamic"
            Case Else
                common.appl.Log.Debug.Fail("Case Else", "")
        End Select
        iBlock = Nothing

        RDCommon.SuppressEvents = lSupressEvts

    End Sub


    ''' <summary>
    ''' Removes the entry at key iFrom and inserts it at iTo, then renumbers every block 1..n in
    ''' enumeration order so positions stay contiguous.
    ''' </summary>
    Public Sub MoveBlocks(ByVal iFrom As Integer, ByVal iTo As Integer)

        With Blocks
            Dim lItem As RDbElement = CType(.Item(iFrom), RDbElement)
            .Remove(iFrom)
            .InsertAt(lItem, iTo)
            Dim lPos As Integer = 1
            Dim lListEnumerator As IDictionaryEnumerator = .GetEnumerator
            Do While (lListEnumerator.MoveNext())
                Dim lEntry As DictionaryEntry = lListEnumerator.Current
                CType(lEntry.Value, RDbElement).SetPositionInCollection(lPos)
                lPos = lPos + 1
            Loop
        End With


    End Sub


    ''' <summary>
    ''' Forwards the shared event to this report's listeners and drops the command argument.
    ''' </summary>
    Private Sub ElementChangedHandler(ByVal iRedrawNeccessary As RDCommon.RedrawMode, ByVal iElement As IRD_Element, ByVal iCommand As RDCommandObject)

        common.appl.Log.Push(common.appl.Log.Level.Info, "Report: Event handler for RDReportCommon.ElementChanged", Nothing)
        RaiseEvent ElementChanged(iRedrawNeccessary, iElement)

    End Sub

    Public Sub SetCoordinates()


        ' Every block gets the same starting arguments (1, 1).
        For Each lBlock As RDBlock In Blocks.Values
            lBlock.setCoordinates(1, 1)
        Next

        ' The grid repository finds the elements by these coordinates (group-level bar).
        RDGridRepository.Clear()
        ' The repository is rebuilt from every element in the shared registry, so it must run
        ' after the block coordinates are set above.
        For Each lElement As IRD_Element In RDReportCommon.Elements.Values
            RDGridRepository.addItem(lElement, lElement.GetCoordinates)
        Next

    End Sub

    Public Sub UndoStackChangedHandler()
        RaiseEvent UndoStackChanged()
    End Sub

    ''' <summary>
    ''' RemoveHandler matches the delegates added in the constructors because they point at the same
    ''' instance methods.
    ''' </summary>
    Public Sub RemoveEventHandlers()

        RemoveHandler RDReportCommon.ElementChanged, AddressOf ElementChangedHandler
        RemoveHandler RDReportCommon.UndoStackChanged, AddressOf UndoStackChangedHandler
    End Sub

    Public Sub Clear()

        common.appl.Log.Push(common.appl.Log.Level.Info, "Clear Report", Nothing)
        ' Empties the collection through its SortedList base before detaching the events. The
        ' shared header and footer references are left untouched.
        DirectCast(Blocks, SortedList).Clear()
        RemoveEventHandlers()

    End Sub

    ''' <summary>
    ''' Builds a new collection with the registered header at 1, every non-HeaderFooter block in key
    ''' order renumbered from the next position, and the registered footer last. Keys {1 header, 3
    ''' dynamic, 9 static, 10 footer} become 1, 2, 3 and 4. HeaderFooter blocks that match neither
    ''' registered pattern are not carried over.
    ''' </summary>
    Private Sub BlockSequenceAlign()

        Dim lBlocksNew As New RDBlocks
        Dim lbEntry As DictionaryEntry
        Dim lblock As RDBlock
        If RDReportCommon.PageHeader IsNot Nothing Then

            Dim lLoopEnumerator As IDictionaryEnumerator = pBlocks.GetEnumerator

            While (lLoopEnumerator.MoveNext())

                lbEntry = lLoopEnumerator.Current
                lblock = RDReportCommon.cRDBlock(lbEntry.Value)

                If lblock.BlockType = "HeaderFooter" Then

                    If RDReportCommon.cRDRowPattern(lblock.StaticBlockSection.RowPatterns(1)).Guid = RDReportCommon.PageHeader.Guid Then
                        lblock.SetPositionInCollection(1)
                        lBlocksNew.Add(lblock.PositionInCollection, lblock)
                    End If
                    ' The scan stops at the first HeaderFooter block whether or not it matches the
                    ' header.
                    Exit While
                End If
            End While
        End If

        Dim lLoopEnumerator2 As IDictionaryEnumerator = pBlocks.GetEnumerator


        While (lLoopEnumerator2.MoveNext())

            lbEntry = lLoopEnumerator2.Current
            lblock = RDReportCommon.cRDBlock(lbEntry.Value)

            If lblock.BlockType <> "HeaderFooter" Then
                ' A position that differs from its new number is only logged; the block is
                ' renumbered either way.
                If lBlocksNew.Count + 1 <> lblock.PositionInCollection Then
                    common.appl.Log.Push(common.appl.Log.Level.Notice, "RDReport.BlockSequenceAlign: mismatch in order of sections: " & (lBlocksNew.Count + 1), Nothing)
                End If
                lblock.SetPositionInCollection(lBlocksNew.Count + 1)
                lBlocksNew.Add(lblock.PositionInCollection, lblock)
            End If
        End While


        If RDReportCommon.PageFooter IsNot Nothing Then
            Dim lLoopEnumerator3 As IDictionaryEnumerator = pBlocks.GetEnumerator

            While (lLoopEnumerator3.MoveNext())

                lbEntry = lLoopEnumerator3.Current
                lblock = RDReportCommon.cRDBlock(lbEntry.Value)

                If lblock.BlockType = "HeaderFooter" Then

                    If RDReportCommon.cRDRowPattern(lblock.StaticBlockSection.RowPatterns(1)).Guid = RDReportCommon.PageFooter.Guid Then
                        ' After a complete pass the footer's new position equals the old block
                        ' count; any other value means blocks were dropped or added, and it is
                        ' only logged.
                        If lBlocksNew.Count + 1 > pBlocks.Count Then
                            common.appl.Log.Push(common.appl.Log.Level.Warning, "RDReport.BlockSequenceAlign: mismatch in no. of sections: " & (lBlocksNew.Count + 1), Nothing)
                        ElseIf lBlocksNew.Count + 1 < Blocks.Count Then
                            common.appl.Log.Push(common.appl.Log.Level.Warning, "RDReport.BlockSequenceAlign: mismatch in no. of sections: " & (lBlocksNew.Count + 1), Nothing)
                        End If
                        lblock.SetPositionInCollection(lBlocksNew.Count + 1)
                        lBlocksNew.Add(lblock.PositionInCollection, lblock)
                        Exit While
                    End If

                End If
            End While

        End If

        ' The old list is emptied after the new one holds all kept blocks, and the field then
        ' points to the new list.
        DirectCast(pBlocks, SortedList).Clear()
        pBlocks = lBlocksNew

    End Sub

    ''' <summary>
    ''' For each rule row pattern that is not a conditional sum, checks whether its rule member is
    ''' still a Y-dimension catalog field of the block's query. If it is not, the cells are searched
    ''' for a field of the same query and row dimension whose member is still in the query's row
    ''' structure, and the first one found becomes the new rule and the pattern's name.
    ''' </summary>
    Public Sub RepairCondRowpatterns(ByVal iBlock As RDBlock)

        Dim lFoundField As Boolean

        If iBlock IsNot Nothing Then

            For Each lRowpattern As RDRowpattern In iBlock.RowPatterns.Values
                If lRowpattern.IsRule = True AndAlso lRowpattern.IsConditionalSum = False Then

                    Dim lValidField As Boolean = False
                    Dim lRule As RDMember = lRowpattern.StructMember
                    Dim lField As RDCellComponent

                    ' The check only logs; a Nothing rule would still fail at the comparison
                    ' below.
                    common.appl.Log.Debug.Assert(lRule IsNot Nothing, "Rule Member is nothing", "")
                    'check if rule exists in query / dataprovider
                    For Each lField In iBlock.Query.CatalogBWFields.Values
                        ' A rule counts as valid only for a DimensionY field whose X member equals
                        ' the rule's member.
                        If lField.CellContext.Type = RDResultSetContext.ResultSetType.DimensionY AndAlso lField.CellContext.MemberX.Member = lRule.Member Then
                            lValidField = True
                            Exit For
                        End If

                    Next

                    If lValidField = False Then

                        'Rule does not exist in Query --> repair condFormat
                        If lRowpattern.Cell_Coll IsNot Nothing Then

                            Dim lCell As RDCell
                            Dim lComp As RDCellComponent
                            For Each lCell In lRowpattern.Cell_Coll.Values

                                'find rowstructure field of cell
                                lFoundField = False
                                For Each lComp In lCell.Components.Values
                                    ' Only BW fields of this pattern's own query and row dimension
                                    ' are considered as replacement sources.
                                    If lComp.Type = RDCellComponent.eComponentType.BWField AndAlso (lComp.CellContext.QueryID = lRowpattern.GetCorrespondingBlock.Query.QueryID And lComp.CellContext.RowDimension.InfoObject = lRowpattern.RowDimension.InfoObject) Then

                                        'Compare Cell.RowStuctureMember with picked rule in DP.
                                        Dim lMember As RDMember
                                        For Each lMember In iBlock.Query.RowsStructureDimension.Members.Values
                                            If lComp.CellContext.MemberX IsNot Nothing Then
                                                'compare picked rule to selected rule
                                                If lMember.Member <> lComp.CellContext.MemberX.Member Then
                                                    'Not the same rule
                                                    Continue For

                                                Else
                                                    'set Rowstructuremember to be the same as Rowstructuremember of Celldefinition 
                                                    lRowpattern.StructMember = lComp.CellContext.MemberX
                                                    common.appl.Log.Debug.Assert(lRowpattern.StructMember IsNot Nothing, "RepairCondRowPatterns: New Rule Member is Nothing", "")
                                                    lRowpattern.Name = lRowpattern.StructMember.Text
                                                    lFoundField = True
                                                    common.appl.Log.Push(common.appl.Log.Level.Info, "repaired cond. formatting rowpattern: " + lRowpattern.GetCoordinates.ToString + ". New Struct. Member: " + lRowpattern.StructMember.Member, Nothing)
                                                    Exit For
                                                End If
                                            Else
                                                common.appl.Log.Push(common.appl.Log.Level.Debug, "Remove invalid field: " + lComp.DisplayString, Nothing)
                                            End If
                                        Next
                                        ' Finding a member ends the component loop and then the
                                        ' cell loop, so only the first match is used.
                                        If lFoundField = True Then
                                            Exit For
                                        End If
                                    End If

                                Next
                                If lFoundField = True Then
                                    Exit For
                                End If
                            Next
                        Else
                            common.appl.Log.Debug.StopHere("No information provided")
                        End If
                        If lFoundField = False Then
                            ' A rule that cannot be matched is logged with its position and left
                            ' unchanged.
                            common.appl.Log.Push(common.appl.Log.Level.Notice, "Query was changed --> Rule could not be repaired. At Position: " + lRowpattern.PositionInCollection.ToString, Nothing)
                        End If
                    End If
                End If
            Next

        End If
    End Sub


    ''' <summary>
    ''' Marks fields rather than removing them: every BW field of every block that belongs to this
    ''' query is flagged valid or invalid by whether the query still contains it. Fields of other
    ''' queries, and a Nothing query, change nothing.
    ''' </summary>
    Public Sub DeleteFieldsRemovedFromDP(ByVal iQuery As RDQuery)


        Dim lBlock As RDBlock
        Dim lComp As RDCellComponent
        If iQuery IsNot Nothing Then

            For Each lBlock In Me.Blocks.Values

                For Each lComp In lBlock.GetBWFields.Values
                    If lComp.CellContext.QueryID = iQuery.QueryID Then
                        If iQuery.ContainsBWField(lComp) Is Nothing Then
                            lComp.isValid = False
                        Else
                            lComp.isValid = True
                        End If
                    End If
                Next
            Next
        End If


    End Sub

End Class
