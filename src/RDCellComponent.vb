' Models one element placed inside a report cell: a query field, a custom or language-dependent
' text, a query text, filter or variable element, a page field, an image or a chart. It carries
' what is needed to draw, edit, save and export that element. The Create* methods set the
' component type and display string, derive Name, and register the element in the shared
' RDReportCommon tables. Append_XML exports it through GenerateFieldXML, GenerateBindXML and
' GenerateKeyFigureXML, which read the RDResultSetContext to pick axis nodes. GetSerializedNode
' and Deserialize save and restore designer state, and Clone and Copy reuse that round trip.
' Images may grow the parent cell's row and column after loading.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Xml
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports Syncfusion.Windows.Forms.Tools
Imports dramevel.bi.et.common.BExTextsServices


''' <summary>
''' Holds one component of a cell. pParent is the owning RDCell, and Level copies the parent's
''' level; the XML generators use Level to choose between group-level bindings (Level &gt; 0) and
''' top-level ones. Most fields are type specific: only those matching pComponentType are filled by
''' the Create* methods or written by GetSerializedNode.
''' </summary>
Public Class RDCellComponent
    Inherits RDbElement

    ''' <summary>
    ''' Shared by all instances and evaluated once, when the type is first used. GenerateName joins
    ''' it with the raw display string. With the default text "Field", a display string of "Chart"
    ''' gives the Name "Field: Chart".
    ''' </summary>
    Private Shared mNamePrefix As String = RDCommon.GetTextFromBW("918", "Field", "", "", "", "")

    ''' <summary>
    ''' Kind of value kept in ComponentVariable.Type; nothing in this class branches on it.
    ''' </summary>
    Public Enum eVariableElementType
        INFO_OBJECT_MEMBER = 0
        TEXT
        [OBJECT]
        [DOUBLE]
    End Enum

    ''' <summary>
    ''' Describes a query variable passed to CreateVariableElement. Text becomes the visible label
    ''' inside angle brackets. TechName becomes Name, which GenerateFieldXML exports as the
    ''' variable's name. Being a structure, it is copied into pComponentVariable, so later changes
    ''' to the caller's value do not reach the component.
    ''' </summary>
    Public Structure ComponentVariable
        Public Text As String
        Public TechName As String
        Public Type As eVariableElementType
        Public isStateVariable As Boolean
    End Structure


    ''' <summary>
    ''' Query text elements offered by CreateTextElement. Member names are written verbatim in two
    ''' places: the "name" attribute of the exported textelement node, and the TextElementType node
    ''' of saved designs, which Deserialize reads back with Enum.Parse. Renaming a member therefore
    ''' changes the export and stops older saves from loading that value.
    ''' </summary>
    Public Enum eTextElementType
        author
        lastchangesby
        infocube
        querytechnicalname
        queryname
        duedatetime
        lastchangesdatetime
        rollupdatetime
        requestby
        requestdatetime
    End Enum


    ''' <summary>
    ''' Page-level fields created by CreateReportField. GenerateFieldXML maps them to "pagenumber"
    ''' and "totalpagecount" nodes, and they are saved by name for Deserialize to parse back.
    ''' </summary>
    Public Enum eReportFieldType
        PageNumber = 0
        TotalPageCount
    End Enum


    ''' <summary>
    ''' Source of a CustomText component's text. CustomText is the literal display string.
    ''' ReportText, BExText and ProgramText keep a key in pLangTextLocal, pLangTextCentral and
    ''' pLangTextABAPReport respectively. The name is saved as CustomTextType, and on load a missing
    ''' or unknown value falls back to CustomText.
    ''' </summary>
    Public Enum eCustomTextType
        CustomText = 0
        ProgramText
        BExText
        ReportText
    End Enum

    ''' <summary>
    ''' Drives every Select Case in the class through pComponentType. Values start at 1, and the
    ''' last three continue implicitly as 7, 8 and 9. Saved designs store the member name, except
    ''' that ExpanderImage is saved as Image; Deserialize recognises it again by a ResultSetContext
    ''' child.
    ''' </summary>
    Public Enum eComponentType
        BWField = 1
        CustomText = 2
        Image = 3
        ExpanderImage = 4
        BWChart = 5
        TextElement = 6
        FilterElement
        VariableElement
        ReportField
    End Enum

    ''' <summary>
    ''' Exported as the "type" attribute of image nodes. undefined means neither the MIME type nor
    ''' the file extension identified gif or jpg; Append_XML then writes a placeholder type and logs
    ''' an error.
    ''' </summary>
    Public Enum eImageType
        jpg = 0
        gif = 1
        undefined = 2
    End Enum

    ''' <summary>
    ''' Key and text of a ReportText custom text. Only Key is saved, as the LocalKey attribute;
    ''' Deserialize refills Text from the display string.
    ''' </summary>
    Public Structure TextLocal
        Public Key As String
        Public Text As String
    End Structure

    ''' <summary>
    ''' Key and text of a BExText custom text. GenerateFieldXML exports only Key, as the bextextkey
    ''' attribute of the text fragment.
    ''' </summary>
    Public Structure TextCentral
        Public Key As String
        Public Text As String
    End Structure

    ''' <summary>
    ''' Program name and key of a ProgramText custom text. Both go into the exported text fragment
    ''' as the program and key attributes, and both are saved in CustomTextDetails.
    ''' </summary>
    Public Structure TextABAPReport
        Public ReportName As String
        Public Key As String
        Public Text As String
    End Structure

    ''' <summary>
    ''' Leaves the parent unset and Level at its default, so the state has to come from a later
    ''' Deserialize or Create* call.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Links the component to its cell and copies the cell's Level. GenerateBindXML,
    ''' GenerateKeyFigureXML and the chart export all branch on Level. Without a parent, Level is 0,
    ''' which selects the top-level binding rules.
    ''' </summary>
    Public Sub New(ByVal iParent As RDCell)
        pParent = iParent
        If pParent IsNot Nothing Then
            Level = pParent.Level
        Else
            Level = 0
        End If
    End Sub

    ''' <summary>
    ''' Result-set position the component is bound to: query ID, row dimension, members and
    ''' presentation. The bind and key-figure generators dereference it without checks. Report
    ''' fields keep it Nothing, and a new chart has none until InsertDataProviderForChart assigns
    ''' one.
    ''' </summary>
    Private pCellContext As RDResultSetContext
    Private pTextElementType As eTextElementType
    Private pReportFieldType As eReportFieldType
    Private pComponentType As eComponentType

    ''' <summary>
    ''' Image path. Assigning through Link also re-derives the display string and Name. In the
    ''' export, a value starting with "http" becomes a url source and anything else a mime source.
    ''' </summary>
    Private pLink As String
    Private pImage As System.Drawing.Image
    ''' <summary>
    ''' Pixel size of images and charts, starting at 200 x 100 until a Create* method, the MIME
    ''' browser or Deserialize sets it. Charts also export it as the WIDTH and HEIGHT parameters.
    ''' </summary>
    Private pImageWidth As Integer = 200
    Private pImageHeight As Integer = 100
    ''' <summary>
    ''' Starts undefined so that ExtractImageTypeFromExtension falls back to the file extension.
    ''' Once set, it takes precedence over the extension in GetImageName.
    ''' </summary>
    Private pImageType As eImageType = eImageType.undefined
    Private pKeepRatio As Boolean = True

    ''' <summary>
    ''' Set for report fields. It is not part of the serialized node, so Clone copies it across by
    ''' hand.
    ''' </summary>
    Private pIsCatalogField As Boolean = False
    Private pComponentVariable As ComponentVariable
    Private pCustomTextType As eCustomTextType = eCustomTextType.CustomText
    Private pLangTextLocal As TextLocal
    Private pLangTextCentral As TextCentral
    Private pLangTextABAPReport As TextABAPReport
    ''' <summary>
    ''' Keys read from CustomTextDetails in Deserialize. They start empty and are reset to empty
    ''' when a saved custom text has no details node. Export reads the LangText structures instead.
    ''' </summary>
    Private pCustomText_BExKey As String = ""
    Private pCustomText_ProgramName As String = ""
    Private pCustomText_ProgramKey As String = ""

    ''' <summary>
    ''' Chart customizing XML as edited in RDfChartDialog. It is assigned as InnerXml both in the
    ''' export and in the saved node, so it has to be well-formed markup or those assignments throw.
    ''' </summary>
    Private pChartXML As String

    ''' <summary>
    ''' Chart options. ChartWrapperXml exports them as "X" or empty parameters, and they are saved
    ''' only when the backend check in GetSerializedNode passes. pGrpLvlChart also makes Append_XML
    ''' restrict a chart at Level &gt; 0 to the row characteristic.
    ''' </summary>
    Private pGrpLvlChart As Boolean = False
    Private pSwapAxes As Boolean = False
    Private pResultVisible As Boolean = False
    Private pShowExceptions As Boolean = True
    Private pShowExpHierNodes As Boolean = True

    ' This is used only for Queries R/3-Fields
    Private pValid As Boolean = True

    ''' <summary>
    ''' Sets up an expander icon bound to iCellcontext, sized from the shared icon so the drawn area
    ''' matches the picture. Unlike the image and chart factories, it does not register in
    ''' CommonComponents, and Append_XML exports nothing for this type.
    ''' </summary>
    Public Overloads Sub CreateExpanderImageField(ByVal iCellcontext As RDResultSetContext)
        DisplayString = "Expander"
        pCellContext = iCellcontext
        pComponentType = eComponentType.ExpanderImage
        Image = BExSharedImageList.Image(BExImage.iTOENZ)
        ImageHeight = Image.Height
        ImageWidth = Image.Width
        GenerateName()
    End Sub


    Public Overloads Sub CreateImageField()
        ' The localized "Image" text assigned here is replaced a few lines later. The Link setter
        ' derives the display string from the placeholder path: its last segment "..." has no real
        ' extension and ImageType is still undefined, so GetImageName yields the localized "Image
        ' (undefined)".
        DisplayString = RDCommon.GetTextFromBW("251", "Image", "", "", "", "")
        pComponentType = eComponentType.Image

        Image = BExSharedImageList.Image(BExImage.iDocInsert)
        ImageHeight = Image.Height
        ImageWidth = Image.Width
        Link = "bwmimerep:///sap/bw/mime/Customer/Images/..."
        Level = 0

        GenerateName()

        ' Registered by Guid in CommonComponents. Copy removes cloned components from that table
        ' again, so clipboard copies do not stay registered.
        RDReportCommon.CommonComponents_Add(Guid, Me)
    End Sub


    ''' <summary>
    ''' Creates a chart placeholder with the chart icon and a fixed 300 x 300 area. CellContext
    ''' stays Nothing until InsertDataProviderForChart or a caller assigns one. Until then
    ''' Append_XML writes an empty dataprovider attribute.
    ''' </summary>
    Public Overloads Sub CreateChartField()
        pComponentType = eComponentType.BWChart


        DisplayString = "Chart"
        Image = BExSharedImageList.Image(BExImage.iZone)
        ImageHeight = 300
        ImageWidth = 300

        Level = 0
        GenerateName()

        RDReportCommon.CommonComponents_Add(Guid, Me)
    End Sub

    Public Sub CreateTextField()
        ' This Name is overwritten by GenerateName below. With default texts, the final Name reads
        ' "Field: [Custom Text]", built from the prefix and the bracketed display string.
        Name = RDCommon.GetTextFromBW("252", "Custom Text", "", "", "", "")
        pComponentType = eComponentType.CustomText

        DisplayString = "[" & RDCommon.GetTextFromBW("252", "Custom Text", "", "", "", "") & "]"

        Image = Nothing
        Level = 0

        GenerateName()

        RDReportCommon.CommonComponents_Add(Guid, Me)
    End Sub

    ''' <summary>
    ''' Creates a query text element whose display string is a localized label in angle brackets.
    ''' For example, queryname gives "&lt; Query Description &gt;" with the default text. Name is
    ''' "TextElement " plus the enum name, e.g. "TextElement queryname". The element joins
    ''' TextElements, and setCoordinates fills its tree node.
    ''' </summary>
    Public Overloads Sub CreateTextElement(ByVal iType As eTextElementType)
        pTextElementType = iType
        pComponentType = eComponentType.TextElement

        Select Case iType
            Case eTextElementType.querytechnicalname
                DisplayString = "< " & RDCommon.GetTextFromBW("063", "Technical Name of Query", "", "", "", "") & " >"
            Case eTextElementType.queryname
                DisplayString = "< " & RDCommon.GetTextFromBW("064", "Query Description", "", "", "", "") & " >"
            Case eTextElementType.infocube
                DisplayString = "< " & RDCommon.GetTextFromBW("062", "InfoProvider", "", "", "", "") & " >"
            Case eTextElementType.duedatetime
                DisplayString = "< " & RDCommon.GetTextFromBW("065", "Key Date", "", "", "", "") & " >"
            Case eTextElementType.author
                DisplayString = "< " & RDCommon.GetTextFromBW("060", "Created By", "", "", "", "") & " >"
            Case eTextElementType.lastchangesdatetime
                DisplayString = "< " & RDCommon.GetTextFromBW("066", "Changed On", "", "", "", "") & " >"
            Case eTextElementType.lastchangesby
                DisplayString = "< " & RDCommon.GetTextFromBW("061", "Last Changed By", "", "", "", "") & " >"
            Case eTextElementType.requestby
                DisplayString = "< " & RDCommon.GetTextFromBW("068", "Current User", "", "", "", "") & " >"
            Case eTextElementType.requestdatetime
                DisplayString = "< " & RDCommon.GetTextFromBW("069", "Date of Request", "", "", "", "") & " >"
            Case eTextElementType.rollupdatetime
                DisplayString = "< " & RDCommon.GetTextFromBW("067", "Last Refresh", "", "", "", "") & " >"
            Case Else
                ' Reached only with a value outside the enum, such as an integer cast to
                ' eTextElementType; the display string then keeps its previous value.
                Log.Debug.Fail("Case Else", "")
        End Select

        ' Name is set directly here and not through GenerateName, so text elements carry no
        ' "Field:" prefix.
        Name = "TextElement " & pTextElementType.ToString

        RDReportCommon.TextElements_Add(Me)
        setCoordinates(0, 0)
    End Sub

    ''' <summary>
    ''' Binds a filter text to a dimension. Name holds the dimension's InfoObject, because
    ''' GenerateFieldXML exports Name as the characname of the filtertextelement node.
    ''' </summary>
    Public Overloads Sub CreateFilterElement(ByVal iDimension As RDDimension, ByVal iCellContext As RDResultSetContext)
        pCellContext = iCellContext
        pComponentType = eComponentType.FilterElement
        Name = iDimension.InfoObject
        DisplayString = "< " & iDimension.Text & " >"
        setCoordinates(0, 0)
    End Sub

    ''' <summary>
    ''' Binds a variable text. Name holds the variable's technical name, which GenerateFieldXML
    ''' exports as the variabletextelement name. The full structure is kept for the Variable
    ''' property.
    ''' </summary>
    Public Overloads Sub CreateVariableElement(ByVal iVariable As ComponentVariable, ByVal iCellContext As RDResultSetContext)
        pCellContext = iCellContext
        pComponentType = eComponentType.VariableElement
        Name = iVariable.TechName
        DisplayString = "< " & iVariable.Text & " >"
        setCoordinates(0, 0)

        pComponentVariable = iVariable
    End Sub

    ''' <summary>
    ''' Creates a page number or total page count field. It has no cell context and no own format
    ''' and is marked as a catalog field. It is added to ReportFields and removed from Elements by
    ''' Guid, so lookups for it go through ReportFields.
    ''' </summary>
    Overloads Sub CreateReportField(ByVal iFieldType As eReportFieldType)
        pComponentType = eComponentType.ReportField
        pReportFieldType = iFieldType

        Dim lMyText As String
        Select Case iFieldType

            Case eReportFieldType.PageNumber
                lMyText = RDCommon.GetTextFromBW("485", "Page Number", "", "", "", "")
            Case eReportFieldType.TotalPageCount
                lMyText = RDCommon.GetTextFromBW("486", "Total Page Count", "", "", "", "")
            Case Else
                ' Fallback label for an out-of-range value; Name then holds the numeric value as
                ' text, because ToString of an undefined enum value gives the number.
                lMyText = "Unknown report field"
                Log.Debug.Fail("unknown report field", "")

        End Select
        Name = iFieldType.ToString
        DisplayString = "< " & lMyText & " >"
        pIsCatalogField = True
        pCellContext = Nothing
        OwnFormat = Nothing
        setCoordinates(0, 0)

        RDReportCommon.ReportFields.Add(Guid, Me)
        RDReportCommon.Elements_Remove(Guid)
    End Sub

    ' This method is used for Queries R/3-Fields
    Public Overloads Sub CreateFromQuery(ByVal iCompType As eComponentType, ByVal iDisplayString As String, ByVal iCellContext As RDResultSetContext)
        ' Used for fields built from a query. The display string goes straight into
        ' pDisplaystring, bypassing the setter, and then Name is derived from it. The caller
        ' supplies the type, and no registration or tree update happens here.
        pCellContext = iCellContext
        pComponentType = iCompType
        pDisplaystring = iDisplayString
        GenerateName()
    End Sub

    Public Overloads Sub CreateFromXML()
        ' Only re-derives Name from the display string currently held.
        GenerateName()
    End Sub


#Region "Properties"
    Public Property CellContext() As RDResultSetContext
        Get
            Return pCellContext
        End Get
        Set(ByVal Value As RDResultSetContext)
            pCellContext = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the query ID of the bound context, or -1 when there is none, as for report fields
    ''' and plain images.
    ''' </summary>
    Public Overrides ReadOnly Property DataProviderId() As Integer
        Get
            If pCellContext IsNot Nothing Then
                Return (pCellContext.QueryID)
            Else
                Return (-1)
            End If
        End Get
    End Property

    Public ReadOnly Property Variable() As ComponentVariable
        Get
            Return pComponentVariable
        End Get
    End Property


    ''' <summary>
    ''' The getter makes sure OwnFormat exists, then calls ClearGuids on it before returning it. The
    ''' setter stores a clone with CellStyle removed, so a component keeps only text formatting. The
    ''' cell style is read from Parent, as the context menu does. A Nothing or empty format removes
    ''' the own format.
    ''' </summary>
    Public Overrides Property Format() As RDFormat
        Get
            InitializeFormatIfNotYetDone()
            Format = OwnFormat
            Format.ClearGuids()
        End Get

        Set(ByVal Value As RDFormat)
            If Value Is Nothing OrElse Value.IsEmpty Then
                OwnFormat = Nothing
            Else
                OwnFormat = Value.Clone
                OwnFormat.CellStyle = Nothing
            End If

        End Set
    End Property

    ''' <summary>
    ''' Returns the same object as the Format getter: OwnFormat after initialization and ClearGuids.
    ''' </summary>
    Public Overrides ReadOnly Property FormatForToolbarCommands() As RDFormat
        Get
            InitializeFormatIfNotYetDone()
            FormatForToolbarCommands = OwnFormat
            FormatForToolbarCommands.ClearGuids()
        End Get
    End Property

    ''' <summary>
    ''' Borders belong to cells, and CanBorder is False for components. This override only reports a
    ''' debug failure and changes nothing.
    ''' </summary>
    Public Overrides Sub ApplyOuterBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, _
         ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, _
         Optional ByVal lUserDefinedBorderStyle As Boolean = True, _
         Optional ByVal lUserDefinedBorderWidth As Boolean = True, _
         Optional ByVal lUserDefinedBorderColor As Boolean = True, _
         Optional ByVal lUserDefinedPadding As Boolean = True)
        Log.Debug.Fail("NI", "")
    End Sub

    ''' <summary>
    ''' Internal borders likewise do not apply to a single component and only report a debug
    ''' failure.
    ''' </summary>
    Public Overrides Sub ApplyInternalBorders(ByVal iBorderType As RDReportCommon.eBorderOrientation, ByVal lStyle As RDCellStyle.eBorderStyle, ByVal lWidth As Integer, _
        ByVal lColor As System.Drawing.Color, ByVal lPadding As Integer, _
        Optional ByVal lUserDefinedBorderStyle As Boolean = True, _
        Optional ByVal lUserDefinedBorderWidth As Boolean = True, _
        Optional ByVal lUserDefinedBorderColor As Boolean = True, _
        Optional ByVal lUserDefinedPadding As Boolean = True)

        Log.Debug.Fail("NI", "")
    End Sub

    ' interface functions for Properties and merge with the corresponding format
    Public Overrides ReadOnly Property CanFormat() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanBorder() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanCopy() As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' A component never accepts pasted elements; Paste below is not implemented either.
    ''' </summary>
    Default Public Overrides ReadOnly Property CanPasteInto(ByVal iElement As IRD_Element) As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanDelete() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property IsCatalogField() As Boolean
        Get
            Return pIsCatalogField
        End Get
        Set(ByVal Value As Boolean)
            pIsCatalogField = Value
        End Set
    End Property

    ' This is used only for Queries R/3-Fields
    Public Property isValid() As Boolean
        Get
            Return pValid
        End Get
        Set(ByVal Value As Boolean)
            pValid = Value
        End Set
    End Property

    Public Overrides ReadOnly Property HasHorizontalInternalBorders() As Boolean
        Get
            Return (False)
        End Get
    End Property

    Public Overrides ReadOnly Property HasVerticalInternalBorders() As Boolean
        Get
            Return (False)
        End Get
    End Property

    Public Overrides ReadOnly Property HasComponents() As Boolean
        Get
            Log.Debug.Fail("not expected here", "")
            Return (True)
        End Get
    End Property


    Public Overrides ReadOnly Property HasMergedCells() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the tree node whose text, tag and icon setCoordinates maintains.
    ''' </summary>
    Public Overrides ReadOnly Property GetTreenode() As Syncfusion.Windows.Forms.Tools.TreeNodeAdv
        Get
            Return pTreeNode
        End Get
    End Property


    ''' <summary>
    ''' Components are leaves and expose no child collection.
    ''' </summary>
    Public Overrides ReadOnly Property GetChildCollection() As IRD_Elements
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Row pattern of the parent cell. The chart export uses it for group-level charts, and it
    ''' requires Parent to be an RDCell.
    ''' </summary>
    Public ReadOnly Property GetRowPattern() As RDRowpattern
        Get
            Return RDReportCommon.cRDCell(Parent).GetRowPattern
        End Get
    End Property

    Public Overrides ReadOnly Property GetTypeofMe() As System.Type
        Get
            Return GetType(RDCellComponent)
        End Get
    End Property

    ''' <summary>
    ''' A component has no height or width of its own: the getters return -1 and setting reports a
    ''' debug failure. Image and chart sizes live in ImageHeight and ImageWidth.
    ''' </summary>
    Public Overrides Property Height() As Integer
        Get
            Return -1
        End Get
        Set(ByVal Value As Integer)
            Log.Debug.Fail("not applicable", "")
        End Set
    End Property

    Public Overrides Property Width() As Integer
        Get
            Return -1
        End Get
        Set(ByVal Value As Integer)
            Log.Debug.Fail("not applicable", "")
        End Set
    End Property

    ''' <summary>
    ''' Builds a pipe-separated description: the text style or "NO_FORMAT", then the display string
    ''' and type name. Charts and images add their sizes, and fields on expandable hierarchy nodes
    ''' add "|Expander". A chart without own format, displayed as "Chart" at 300 x 300, gives
    ''' "NO_FORMAT|Chart|BWChart|300|300". With a text style, the style text is followed by "||",
    ''' because its separator meets the next one.
    ''' </summary>
    Public Overloads Function ToVisualizedString() As String
        Dim lResult As String = ""

        If OwnFormat IsNot Nothing AndAlso OwnFormat.TextStyle IsNot Nothing Then
            lResult &= OwnFormat.TextStyle.ToString & "|"
        Else
            lResult &= "NO_FORMAT"
        End If

        lResult = lResult & "|" & DisplayString & "|" & Type.ToString

        Select Case Type
            Case eComponentType.BWChart
                lResult &= "|" & ImageWidth & "|" & ImageHeight
            Case eComponentType.Image
                lResult &= "|" & ImageWidth & "|" & ImageHeight
            Case eComponentType.BWField
            Case eComponentType.CustomText
            Case eComponentType.TextElement
            Case eComponentType.FilterElement
            Case eComponentType.VariableElement
            Case eComponentType.ReportField
        End Select

        If CellContext IsNot Nothing AndAlso CellContext.HierNode IsNot Nothing AndAlso CellContext.HierNode.HasExpander Then
            lResult &= "|Expander"
        End If

        Return lResult
    End Function

    Public Overrides Function ToString() As String
        ' Concatenates Guid, visible format, display string and type name without separators;
        ' ToStringShort leaves out the format.
        Return Guid & VisibleFormat.ToString & DisplayString & Type.ToString
    End Function

    Public Function ToStringShort() As String
        Return Guid & DisplayString & Type.ToString
    End Function

    ' This is used only for Queries R/3-Fields
    Public Overrides Property DisplayString() As String
        Get
            ' Invalid fields are shown with the localized prefix, e.g. "Invalid: Revenue" with the
            ' default text. The setter stores the raw value. GenerateName and GetSerializedNode
            ' use pDisplaystring directly, so the prefix never reaches Name or saved designs.
            If isValid Then
                Return pDisplaystring
            Else
                Return RDCommon.GetTextFromBW("773", "Invalid", "", "", "", "") & ": " & pDisplaystring
            End If
        End Get
        Set(ByVal Value As String)
            pDisplaystring = Value
        End Set
    End Property

#End Region

    Public Overrides ReadOnly Property getDetailType() As String
        Get
            ' Both getDetailType and SectionType are delegated to the parent and need one to be
            ' set.
            Return (pParent.getDetailType)
        End Get
    End Property


    Public Overrides ReadOnly Property SectionType() As String
        Get
            Return Parent.SectionType
        End Get
    End Property

    ''' <summary>
    ''' The setter asks the parent to move this child from its current position to Value. The getter
    ''' only reads pPositionInCollection, which this class never writes itself.
    ''' </summary>
    Public Overrides Property PositionInCollection() As Integer
        Get
            Return pPositionInCollection
        End Get
        Set(ByVal Value As Integer)
            Parent.MoveChild(PositionInCollection, Value)
        End Set
    End Property


    Public ReadOnly Property Type() As eComponentType
        Get
            Return pComponentType
        End Get
    End Property

    ''' <summary>
    ''' Builds Name from the shared prefix and the raw display string, e.g. "Field: logo" after the
    ''' Link setter derived "logo". Assigning DisplayString alone does not update Name; only the
    ''' Create* methods, CreateFromXML and the Link setter call this.
    ''' </summary>
    Private Sub GenerateName()
        Name = mNamePrefix & ": " & pDisplaystring
    End Sub


    Public Property ImageHeight() As Integer
        Get
            Return pImageHeight
        End Get
        Set(ByVal Value As Integer)
            pImageHeight = Value
        End Set
    End Property

    Public Property ImageWidth() As Integer
        Get
            Return pImageWidth
        End Get
        Set(ByVal Value As Integer)
            pImageWidth = Value
        End Set
    End Property


    ''' <summary>
    ''' The setter re-derives the display string and Name from the new path, so a DisplayString
    ''' assigned earlier is replaced. Deserialize and CreateImageField rely on this order.
    ''' </summary>
    Public Property Link() As String
        Get
            Return pLink
        End Get
        Set(ByVal Value As String)
            ' Keeps the caller's SuppressEvents value so it can be restored as it was, not forced
            ' to False; a caller that already suppressed events stays suppressed.
            Dim viewer As Boolean

            viewer = RDCommon.SuppressEvents
            RDCommon.SuppressEvents = True

            pLink = Value
            ' GetImageName reads Link, which now returns the value just stored in pLink.
            DisplayString = GetImageName(pLink)

            GenerateName()

            RDCommon.SuppressEvents = viewer
        End Set
    End Property

    Public Property ImageType() As eImageType
        Get
            Return pImageType
        End Get
        Set(ByVal Value As eImageType)
            pImageType = Value
        End Set
    End Property

    Public Property KeepRatio() As Boolean
        Get
            Return pKeepRatio
        End Get
        Set(ByVal Value As Boolean)
            pKeepRatio = Value
        End Set
    End Property

    Public Property Image() As System.Drawing.Image
        Get
            Return pImage
        End Get
        Set(ByVal Value As System.Drawing.Image)
            pImage = Value
        End Set
    End Property

    Private Function GetImageName(ByVal iLink As String) As String
        Dim ImageName As String

        Try
            ' Takes the text after the last "/", e.g. "logo.gif". With no "/", LastIndexOf returns
            ' -1 and the whole path is used.
            ImageName = Link.Substring(Link.LastIndexOf("/") + 1)

            Dim lResult As String = ImageName
            ' Cuts at the first dot, so "logo.v2.gif" becomes "logo", and "..." becomes an empty
            ' string.
            If ImageName.IndexOf(".") > -1 Then
                lResult = ImageName.Substring(0, ImageName.IndexOf("."))
            End If

            ' Type detection receives the full file name. An ImageType that is already set wins
            ' over the extension, so a jpg-typed image whose path ends in ".gif" still shows its
            ' base name.
            Select Case ExtractImageTypeFromExtension(ImageName)
                Case eImageType.gif
                    Return lResult
                Case eImageType.jpg
                    Return lResult
                Case eImageType.undefined
                    Return (RDCommon.GetTextFromBW("251", "Image", "", "", "", "") & " (" & RDCommon.GetTextFromBW("M10", "undefined", "", "", "", "") & ")")
            End Select

        Catch ex As System.Exception
            Return (RDCommon.GetTextFromBW("251", "Image", "", "", "", "") & " (" & RDCommon.GetTextFromBW("M10", "undefined", "", "", "", "") & ")")
        End Try
    End Function

    ''' <summary>
    ''' Maps a MIME type reported for a file to eImageType. "image/jpeg" and "image/jpg" both give
    ''' jpg, "image/gif" gives gif, and anything else, such as "image/png", gives undefined.
    ''' </summary>
    Private Function ExtractImageType(ByVal iMimeType As String) As eImageType

        Select Case iMimeType
            Case "image/jpeg", "image/jpg"
                Return eImageType.jpg
            Case "image/gif"
                Return eImageType.gif
        End Select

        Return eImageType.undefined
    End Function

    ''' <summary>
    ''' Returns ImageType when it is already set. Otherwise it lower-cases the name and checks the
    ''' extension, so "Logo.JPEG" gives jpg. Names ending in "..." (the placeholder path of
    ''' CreateImageField), names without a known extension, and a Nothing name (its exception is
    ''' caught) give undefined.
    ''' </summary>
    Private Function ExtractImageTypeFromExtension(ByVal iLink As String) As eImageType
        Try
            If ImageType <> eImageType.undefined Then
                Return ImageType
            End If

            iLink = iLink.ToLower()
            If iLink.EndsWith(".gif") Then
                Return eImageType.gif
            ElseIf iLink.EndsWith(".jpg") OrElse iLink.EndsWith(".jpeg") Then
                Return eImageType.jpg
            ElseIf iLink.EndsWith("...") Then
                Return eImageType.undefined
            End If

        Catch ex As System.Exception
        End Try

        Return eImageType.undefined
    End Function

    Public Property CustomTextType() As eCustomTextType
        Get
            Return pCustomTextType
        End Get
        Set(ByVal Value As eCustomTextType)
            pCustomTextType = Value
        End Set
    End Property


    Public ReadOnly Property LangTextLocal() As TextLocal
        Get
            Return pLangTextLocal
        End Get
    End Property

    Public ReadOnly Property LangTextABAPReport() As TextABAPReport
        Get
            Return pLangTextABAPReport
        End Get
    End Property

    Public ReadOnly Property LangTextCentral() As TextCentral
        Get
            Return pLangTextCentral
        End Get
    End Property

    ''' <summary>
    ''' Plain stores for the keys restored by Deserialize. The export and SetLanguageText work with
    ''' the LangText structures instead.
    ''' </summary>
    Public Property CustomText_BExKey() As String
        Get
            Return (pCustomText_BExKey)
        End Get
        Set(ByVal Value As String)
            pCustomText_BExKey = Value
        End Set
    End Property

    Public Property CustomText_ProgramName() As String
        Get
            Return (pCustomText_ProgramName)
        End Get
        Set(ByVal Value As String)
            pCustomText_ProgramName = Value
        End Set
    End Property

    Public Property CustomText_ProgramKey() As String
        Get
            Return (pCustomText_ProgramKey)
        End Get
        Set(ByVal Value As String)
            pCustomText_ProgramKey = Value
        End Set
    End Property


    Public ReadOnly Property TextElementType() As eTextElementType
        Get
            Return pTextElementType
        End Get
    End Property

    Public ReadOnly Property ReportFieldType() As eReportFieldType
        Get
            Return pReportFieldType
        End Get
    End Property


#Region "Chart"
    Public Property ChartXML() As String
        Get
            Return pChartXML
        End Get

        Set(ByVal Value As String)
            pChartXML = Value
        End Set
    End Property


    Public Property GrpLvlChart() As Boolean
        Get
            Return pGrpLvlChart
        End Get
        Set(ByVal Value As Boolean)
            pGrpLvlChart = Value
        End Set
    End Property

    Public Property SwapAxes() As Boolean
        Get
            Return pSwapAxes
        End Get
        Set(ByVal Value As Boolean)
            pSwapAxes = Value
        End Set
    End Property

    Public Property ResultVisible() As Boolean
        Get
            Return pResultVisible
        End Get
        Set(ByVal Value As Boolean)
            pResultVisible = Value
        End Set
    End Property

    Public Property ShowExceptions() As Boolean
        Get
            Return pShowExceptions
        End Get

        Set(ByVal Value As Boolean)
            pShowExceptions = Value
        End Set
    End Property


    Public Property ShowExpHierNodes() As Boolean
        Get
            Return pShowExpHierNodes
        End Get
        Set(ByVal Value As Boolean)
            pShowExpHierNodes = Value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Exports the component below iParentNode, creating every node in the shared
    ''' RDReportCommon.RIXMLDocument. Text-like types become a "text" node with text style and a
    ''' "bind" child. Images become an "image" node with a source, and charts a "chart" node with
    ''' data and customizing parameters. lVersion matters only for custom texts.
    ''' </summary>
    Public Overloads Overrides Sub Append_XML(ByVal lVersion As RDReportCommon.RIVersion, ByVal iParentNode As XmlElement)
        Dim lRIElement As XmlElement = Nothing
        Dim lvarCell As XmlElement
        Dim xmlbind As XmlElement
        Dim lBindNode As XmlElement

        Select Case pComponentType

            Case eComponentType.BWField, eComponentType.CustomText, eComponentType.TextElement, eComponentType.FilterElement, eComponentType.VariableElement, eComponentType.ReportField
                ' A bound field on a hierarchy node with an expander first gets a separate
                ' "expander" node. It is named "expander_" plus the Guid, bound to the row
                ' characteristic of the block's query, and placed in iParentNode before the text
                ' node.
                If CellContext IsNot Nothing AndAlso CellContext.HierNode IsNot Nothing AndAlso CellContext.HierNode.HasExpander Then
                    Dim iNode As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("expander")
                    iNode.SetAttribute("name", "expander_" & pGuid)

                    Dim lBind As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("expanderbind")
                    lBind.SetAttribute("dataprovider", GetCorrespondingBlock.Query.QueryID)
                    lBind.SetAttribute("axis", "row")
                    lBind.SetAttribute("characname", CellContext.RowDimension.InfoObject)
                    iNode.AppendChild(lBind)

                    iParentNode.AppendChild(iNode)
                End If

                ' The text node is named by the same Guid that the expander node above uses with
                ' its prefix.
                xmlbind = RDReportCommon.RIXMLDocument.CreateElement("text")
                xmlbind.SetAttribute("name", pGuid)

                ' Text style attributes are put on the text node before the bind child is added;
                ' GenerateFieldXML then fills the bind child according to the type.
                GenerateTextStyleXML(xmlbind)

                lBindNode = RDReportCommon.RIXMLDocument.CreateElement("bind")
                GenerateFieldXML(pComponentType, lBindNode, lVersion)

                xmlbind.AppendChild(lBindNode)
                lRIElement = xmlbind


            Case eComponentType.ExpanderImage
                ' Expander images produce no output: the method returns before anything, not even
                ' the node at the end, is appended to iParentNode.
                Log.Debug.Fail("component type 'Expander Image' is removed", "")
                Return


            Case eComponentType.Image
                Dim lNodeImage As XmlElement
                Dim lvarNode As XmlElement
                Dim lVarSourceNode As XmlElement

                lNodeImage = RDReportCommon.RIXMLDocument.CreateElement("image")
                lNodeImage.SetAttribute("name", pGuid)

                ' Size attributes are the stored pixel values, which can differ from the size of
                ' the loaded picture when the user edited them.
                lNodeImage.SetAttribute("width", pImageWidth.ToString())
                lNodeImage.SetAttribute("height", pImageHeight.ToString())

                'suppored types are:
                Select Case ImageType
                    Case eImageType.gif
                        lNodeImage.SetAttribute("type", "gif")
                    Case eImageType.jpg
                        lNodeImage.SetAttribute("type", "jpg")
                    ' An undefined type is still exported, with a placeholder type value; an error
                    ' is logged, but the export goes on.
                    Case eImageType.undefined
                        lNodeImage.SetAttribute("type", "-not supported image type-")
                        Log.Push(Log.Level.Error, "unsupported image type", Nothing)
                End Select

                lVarSourceNode = RDReportCommon.RIXMLDocument.CreateElement("source")
                lNodeImage.AppendChild(lVarSourceNode)

                ' The source type is "url" for paths starting with "http", which includes "https",
                ' and "mime" otherwise. A Nothing Link throws on StartsWith and is caught, which
                ' also gives "mime".
                Try
                    If Link.StartsWith("http") Then
                        lVarSourceNode.SetAttribute("type", "url")
                    ElseIf Link.StartsWith("bwmimerep") Then
                        lVarSourceNode.SetAttribute("type", "mime")
                    Else
                        lVarSourceNode.SetAttribute("type", "mime")
                    End If
                Catch ex As Exception
                    'setting default
                    lVarSourceNode.SetAttribute("type", "mime")
                End Try

                lvarNode = RDReportCommon.RIXMLDocument.CreateElement("bind")
                lVarSourceNode.AppendChild(lvarNode)

                lvarCell = RDReportCommon.RIXMLDocument.CreateElement("statictext")
                lvarNode.AppendChild(lvarCell)

                lvarCell.InnerText = Link
                lRIElement = lNodeImage

            Case eComponentType.BWChart
                Dim lNodeChart As XmlElement
                Dim lDataNode As XmlElement
                Dim lParamListNode As XmlElement

                lNodeChart = RDReportCommon.RIXMLDocument.CreateElement("chart")
                lNodeChart.SetAttribute("name", pGuid)
                lNodeChart.SetAttribute("width", pImageWidth.ToString())
                lNodeChart.SetAttribute("height", pImageHeight.ToString())

                lDataNode = RDReportCommon.RIXMLDocument.CreateElement("data")

                ' Without a data provider the chart still exports a data node, with an empty
                ' dataprovider attribute.
                If CellContext IsNot Nothing Then
                    lDataNode.SetAttribute("dataprovider", CellContext.QueryID.ToString)
                    ' A group-level chart below level 0 is restricted to the row characteristic of
                    ' the parent's row pattern. At level 0, or with the flag off, only the data
                    ' provider is written.
                    If Level > 0 AndAlso pGrpLvlChart Then
                        Log.Debug.Assert(GetRowPattern.RowDimension IsNot Nothing, "No information provided", "")
                        lDataNode.SetAttribute("characname", GetRowPattern.RowDimension.InfoObject)
                        lDataNode.SetAttribute("axis", "row")
                    End If
                Else
                    lDataNode.SetAttribute("dataprovider", "")
                End If
                lNodeChart.AppendChild(lDataNode)

                ' Backends that fail the isEHPMinSP check get the raw customizing XML in
                ' "customxml", with no size or option parameters. The others get a "chartxml"
                ' wrapper around the parameter list from ChartWrapperXml.
                If Not Info.Backend.isEHPMinSP("70118") Then
                    lParamListNode = RDReportCommon.RIXMLDocument.CreateElement("customxml")

                    If pChartXML IsNot Nothing Then
                        lParamListNode.InnerXml = pChartXML
                    End If

                Else
                    ' chart options 2.0

                    lParamListNode = RDReportCommon.RIXMLDocument.CreateElement("chartxml")    ' <chartxml> wrapper

                    lParamListNode.AppendChild(ChartWrapperXml())

                End If

                lNodeChart.AppendChild(lParamListNode)

                lRIElement = lNodeChart

            Case Else
                Log.Debug.Fail("Case Else", "")
        End Select

        ' The built node is appended last, so an expander node added above precedes it.
        iParentNode.AppendChild(lRIElement)
    End Sub


    ' chart options 2.0
    Private Function ChartWrapperXml() As XmlElement
        ' Builds the parameterList inside the "chartxml" wrapper: seven param nodes in a fixed
        ' order. CHART_CUSTOMIZING holds the customizing XML as content, WIDTH and HEIGHT hold
        ' pixels, and four flags follow. Each flag is "X" when true and empty when false. A 300 x
        ' 300 chart with swapped axes gets WIDTH "300", HEIGHT "300" and AXES_SWAPPED "X".
        Dim pXMLParamList As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("parameterList")

        ' CHART_CUSTOMIZING
        Dim pXMLParam As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("param")
        pXMLParam.SetAttribute("name", "CHART_CUSTOMIZING")
        If pChartXML IsNot Nothing Then
            pXMLParam.InnerXml = pChartXML
        End If
        pXMLParamList.AppendChild(pXMLParam)

        ' WIDTH
        pXMLParam = RDReportCommon.RIXMLDocument.CreateElement("param")
        pXMLParam.SetAttribute("name", "WIDTH")
        pXMLParam.SetAttribute("value", pImageWidth.ToString())
        pXMLParamList.AppendChild(pXMLParam)

        ' HEIGHT
        pXMLParam = RDReportCommon.RIXMLDocument.CreateElement("param")
        pXMLParam.SetAttribute("name", "HEIGHT")
        pXMLParam.SetAttribute("value", pImageHeight.ToString())
        pXMLParamList.AppendChild(pXMLParam)

        ' AXES_SWAPPED
        pXMLParam = RDReportCommon.RIXMLDocument.CreateElement("param")
        pXMLParam.SetAttribute("name", "AXES_SWAPPED")
        pXMLParam.SetAttribute("value", IIf(pSwapAxes, "X", ""))
        pXMLParamList.AppendChild(pXMLParam)

        ' RESULTS_VISIBLE
        pXMLParam = RDReportCommon.RIXMLDocument.CreateElement("param")
        pXMLParam.SetAttribute("name", "RESULTS_VISIBLE")
        pXMLParam.SetAttribute("value", IIf(pResultVisible, "X", ""))
        pXMLParamList.AppendChild(pXMLParam)

        ' OPEN_HIERARCHY_NODES_VISIBLE
        pXMLParam = RDReportCommon.RIXMLDocument.CreateElement("param")
        pXMLParam.SetAttribute("name", "OPEN_HIERARCHY_NODES_VISIBLE")
        pXMLParam.SetAttribute("value", IIf(pShowExpHierNodes, "X", ""))
        pXMLParamList.AppendChild(pXMLParam)

        ' EXCEPTIONS_VISIBLE
        pXMLParam = RDReportCommon.RIXMLDocument.CreateElement("param")
        pXMLParam.SetAttribute("name", "EXCEPTIONS_VISIBLE")
        pXMLParam.SetAttribute("value", IIf(pShowExceptions, "X", ""))
        pXMLParamList.AppendChild(pXMLParam)

        Return pXMLParamList
    End Function

    ''' <summary>
    ''' Writes the text style of the visible format onto the text node. Nothing is written when
    ''' there is no format or it has no text style.
    ''' </summary>
    Private Sub GenerateTextStyleXML(ByVal iXMLText As XmlElement)
        Dim lVisibleFormat As RDFormat

        lVisibleFormat = VisibleFormat
        If lVisibleFormat IsNot Nothing AndAlso lVisibleFormat.HasTextStyle Then
            lVisibleFormat.TextStyle.appendXML(iXMLText, True)
        End If
    End Sub


    ''' <summary>
    ''' Fills the bind node of a query field from CellContext, which must be set. Above level 0:
    ''' DimensionY writes a characteristic or attribute member on the y axis, Data delegates to
    ''' GenerateKeyFigureXML, and Sum writes an aggregate. At level 0: ColHeadY writes a
    ''' characteristic or attribute caption, ColHeadX a column member on the x axis, and Sum a
    ''' total. Other context types at level 0 add nothing.
    ''' </summary>
    Private Sub GenerateBindXML(ByVal iXMLBind As XmlElement)
        Dim pCurrentNode As XmlElement
        Dim lnewElement As XmlElement
        Dim lAxisTupleNode As XmlElement
        Dim lnewAxisTupleElement As XmlElement
        Dim lStructure As RDDimension
        Dim lDimension As String

        lStructure = Nothing
        lDimension = Nothing

        pCurrentNode = iXMLBind

        With RDReportCommon.RIXMLDocument
            If Level > 0 Then
                Select Case CellContext.Type
                    Case RDResultSetContext.ResultSetType.DimensionY
                        ' Attribute members need the attribute name in addition to the
                        ' characteristic, which is set for both kinds below.
                        If Not CellContext.IsAttribute Then
                            lnewElement = .CreateElement("characteristicmember")
                        Else
                            lnewElement = .CreateElement("attributemember")
                            lnewElement.SetAttribute("attribname", CellContext.Attribute.AttributeName)
                        End If
                        lnewElement.SetAttribute("characname", CellContext.RowDimension.InfoObject)
                        lnewElement.SetAttribute("dataprovider", CellContext.QueryID)
                        pCurrentNode.AppendChild(lnewElement)
                        pCurrentNode = lnewElement

                        ' Backends passing isMinimumSP12 get the full presentation through
                        ' MapPresentationToRIXML. Older ones get a "displaykey" presentation only
                        ' when the key is shown, and no presentation node otherwise.
                        If Info.Backend.isMinimumSP12 Then
                            pCurrentNode.AppendChild(MapPresentationToRIXML(CellContext.Presentation))
                        ElseIf CellContext.Presentation.IsKey Then
                            lnewElement = .CreateElement("presentation")
                            lnewElement.SetAttribute("type", "displaykey")
                            pCurrentNode.AppendChild(lnewElement)
                        End If
                        lnewElement = .CreateElement("y")
                        pCurrentNode.AppendChild(lnewElement)
                        pCurrentNode = lnewElement

                        ' Chooses between the "current" member and an explicit axis tuple. The
                        ' tuple is written only when the query has exactly one row dimension and
                        ' that dimension holds the key figures or is a structure. Every other
                        ' combination uses "current", e.g. two row dimensions with key figures, or
                        ' one plain characteristic.
                        Dim lQuery = RDReportCommon.getFromQueryCollection(CellContext.QueryID)
                        If Not CellContext.RowDimension.ContainsKeyfigure And Not (lQuery.RowDimensions.Count = 1 And CellContext.RowDimension.IsStructure) Then
                            'There is no keyfigure for a dimension without subdimensions
                            lnewElement = .CreateElement("current")
                            pCurrentNode.AppendChild(lnewElement)
                        Else
                            If CellContext.RowDimension.ContainsKeyfigure And lQuery.RowDimensions.Count > 1 Then
                                lnewElement = .CreateElement("current")
                                pCurrentNode.AppendChild(lnewElement)
                            Else
                                'shortcut: for Queries with 1 row dimension and no keyfigures in the row all values are printed with summation
                                lAxisTupleNode = .CreateElement("axistuple")
                                pCurrentNode.AppendChild(lAxisTupleNode)
                                lnewElement = .CreateElement("axistupleelement")
                                lnewElement.SetAttribute("characname", CellContext.RowDimension.InfoObject)
                                ' Without a member, the characteristic's own name is written as
                                ' the member name.
                                If CellContext.MemberX IsNot Nothing Then
                                    lnewElement.SetAttribute("characmembername", CellContext.MemberX.Member)
                                Else
                                    lnewElement.SetAttribute("characmembername", CellContext.RowDimension.InfoObject)
                                End If
                                lAxisTupleNode.AppendChild(lnewElement)
                            End If
                        End If

                    Case RDResultSetContext.ResultSetType.Data
                        GenerateKeyFigureXML(iXMLBind, False)

                    Case RDResultSetContext.ResultSetType.Sum
                        ' Data cells in a total row become aggregated key figures; other total
                        ' cells aggregate the row characteristic.
                        If CellContext.IsDataCell Then
                            GenerateKeyFigureXML(iXMLBind, True)
                        Else
                            lnewElement = .CreateElement("characteristicmember")
                            lnewElement.SetAttribute("characname", CellContext.RowDimension.InfoObject)
                            lnewElement.SetAttribute("dataprovider", CellContext.QueryID)
                            pCurrentNode.AppendChild(lnewElement)
                            pCurrentNode = lnewElement
                            lnewElement = .CreateElement("y")
                            pCurrentNode.AppendChild(lnewElement)
                            pCurrentNode = lnewElement
                            ' A plain characteristic aggregates over the current group. A
                            ' structure instead names the row dimension one level further down as
                            ' aggregation characteristic, e.g. Level 1 reads RowDimensions(2) of
                            ' the block's query. That branch also needs MemberX.
                            If Not CellContext.RowDimension.IsStructure Then
                                lnewElement = .CreateElement("currentaggregate")
                            Else
                                lStructure = GetCorrespondingBlock.Query.RowDimensions(Level + 1)
                                lnewElement = .CreateElement("currentstructaggregate")
                                lnewElement.SetAttribute("aggcharacname", lStructure.InfoObject)
                                lnewElement.SetAttribute("structcharacname", CellContext.RowDimension.InfoObject)
                                lnewElement.SetAttribute("structcharacmembername", CellContext.MemberX.Member)
                            End If
                            pCurrentNode.AppendChild(lnewElement)
                        End If

                    Case Else
                        Log.Debug.Fail("Case Else", "")
                End Select
            Else
                ' At level 0, everything except totals is a column header.
                If CellContext.Type <> RDResultSetContext.ResultSetType.Sum Then
                    If CellContext.Type = RDResultSetContext.ResultSetType.ColHeadY Then
                        If Not CellContext.IsAttribute Then
                            lnewElement = .CreateElement("characteristic")
                        Else
                            lnewElement = .CreateElement("attribute")
                            lnewElement.SetAttribute("attribname", CellContext.Attribute.AttributeName)
                        End If

                        lDimension = CellContext.RowDimension.InfoObject
                        lnewElement.SetAttribute("characname", lDimension)
                        lnewElement.SetAttribute("dataprovider", CellContext.QueryID)
                        pCurrentNode.AppendChild(lnewElement)
                        pCurrentNode = lnewElement

                        If Info.Backend.isMinimumSP12 Then
                            pCurrentNode.AppendChild(MapPresentationToRIXML(CellContext.Presentation))
                        ElseIf CellContext.Presentation.IsKey Then
                            lnewElement = .CreateElement("presentation")
                            ' Older backends use "key" for the header caption, unlike the
                            ' "displaykey" used for members.
                            lnewElement.SetAttribute("type", "key")
                            pCurrentNode.AppendChild(lnewElement)
                        End If

                        lnewElement = .CreateElement("y")
                        pCurrentNode.AppendChild(lnewElement)
                    ElseIf CellContext.Type = RDResultSetContext.ResultSetType.ColHeadX Then
                        lnewElement = .CreateElement("characteristicmember")
                        lnewElement.SetAttribute("dataprovider", CellContext.QueryID)
                        ' The first column dimension supplies the characteristic name; it may be a
                        ' dimension (InfoObject) or an attribute (AttributeName).
                        If CellContext.ColDimensions.Count > 0 Then
                            If TypeOf (CellContext.ColDimensions(1)) Is RDDimension Then
                                lDimension = CType(CellContext.ColDimensions(1), RDDimension).InfoObject
                            ElseIf TypeOf (CellContext.ColDimensions(1)) Is RDAttribute Then
                                lDimension = (CType(CellContext.ColDimensions(1), RDAttribute)).AttributeName
                            Else
                                lnewElement.SetAttribute("characname", "ERROR")
                            End If
                            lnewElement.SetAttribute("characname", lDimension)
                            pCurrentNode.AppendChild(lnewElement)
                            pCurrentNode = lnewElement

                            If Info.Backend.isMinimumSP12 Then
                                pCurrentNode.AppendChild(MapPresentationToRIXML(CellContext.Presentation))
                            Else
                                If CellContext.Presentation.IsKey Then
                                    lnewElement = .CreateElement("presentation")
                                    lnewElement.SetAttribute("type", "displaykey")
                                    pCurrentNode.AppendChild(lnewElement)
                                End If
                            End If

                            lnewElement = .CreateElement("x")
                            pCurrentNode.AppendChild(lnewElement)

                            ' The x axis gets a tuple only when members exist. Only a first entry
                            ' of type RDMember becomes an axistupleelement, under the same
                            ' characteristic name.
                            If CellContext.Members.Count > 0 Then
                                lAxisTupleNode = .CreateElement("axistuple")
                                lnewElement.AppendChild(lAxisTupleNode)

                                If TypeOf (CellContext.Members(1)) Is RDMember Then
                                    lnewAxisTupleElement = .CreateElement("axistupleelement")
                                    lAxisTupleNode.AppendChild(lnewAxisTupleElement)
                                    lnewAxisTupleElement.SetAttribute("characname", lDimension)
                                    lnewAxisTupleElement.SetAttribute("characmembername", CType(CellContext.Members(1), RDMember).Member)
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Level-0 totals: data cells become aggregated key figures, and other cells
                    ' address the overall result of the row characteristic.
                    If CellContext.IsDataCell Then
                        GenerateKeyFigureXML(iXMLBind, True)
                    Else
                        lnewElement = .CreateElement("characteristicmember")
                        lnewElement.SetAttribute("characname", CellContext.RowDimension.InfoObject)
                        lnewElement.SetAttribute("dataprovider", CellContext.QueryID)
                        pCurrentNode.AppendChild(lnewElement)
                        pCurrentNode = lnewElement
                        lnewElement = .CreateElement("y")
                        pCurrentNode.AppendChild(lnewElement)
                        pCurrentNode = lnewElement
                        ' A plain characteristic total at level 0 addresses the overall result
                        ' through the fixed member name "SUMME". A structure uses
                        ' currentstructaggregate instead, with the block query's first row
                        ' dimension as the aggregation characteristic.
                        If Not CellContext.RowDimension.IsStructure Then
                            lAxisTupleNode = .CreateElement("axistuple")
                            pCurrentNode.AppendChild(lAxisTupleNode)
                            lnewElement = .CreateElement("axistupleelement")
                            lnewElement.SetAttribute("characname", CellContext.RowDimension.InfoObject)
                            lnewElement.SetAttribute("characmembername", "SUMME")

                            lAxisTupleNode.AppendChild(lnewElement)
                        Else
                            lStructure = GetCorrespondingBlock.Query.RowDimensions(1)
                            lnewElement = .CreateElement("currentstructaggregate")
                            lnewElement.SetAttribute("aggcharacname", lStructure.InfoObject)
                            lnewElement.SetAttribute("structcharacname", CellContext.RowDimension.InfoObject)
                            lnewElement.SetAttribute("structcharacmembername", CellContext.MemberX.Member)
                            pCurrentNode.AppendChild(lnewElement)
                        End If
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Writes a keyfigure node for a data or total cell. The x axis always gets one tuple element
    ''' naming the first column dimension, which must be an RDDimension, plus its first member when
    ''' that is an RDMember. The y axis depends on isAggregate: GenerateBindXML passes False for
    ''' data cells and True for totals.
    ''' </summary>
    Private Sub GenerateKeyFigureXML(ByVal iXMLBind As XmlElement, ByVal isAggregate As Boolean)
        Dim lKeyFigureNode As XmlElement
        Dim pCurrentNode As XmlElement
        Dim lnewElement As XmlElement
        Dim lnewAxisTupleElement As XmlElement
        Dim lAxisTupleNode As XmlElement
        Dim lQuery As RDQuery

        With RDReportCommon.RIXMLDocument
            lKeyFigureNode = .CreateElement("keyfigure")
            lKeyFigureNode.SetAttribute("dataprovider", CellContext.QueryID)
            iXMLBind.AppendChild(lKeyFigureNode)
            pCurrentNode = lKeyFigureNode

            lnewElement = .CreateElement("x")
            pCurrentNode.AppendChild(lnewElement)

            lAxisTupleNode = .CreateElement("axistuple")
            lnewElement.AppendChild(lAxisTupleNode)

            lnewAxisTupleElement = lAxisTupleNode
            lnewAxisTupleElement = .CreateElement("axistupleelement")
            lnewAxisTupleElement.SetAttribute("characname", CType(CellContext.ColDimensions(1), RDDimension).InfoObject)
            If CellContext.Members.Count > 0 Then
                If TypeOf (CellContext.Members(1)) Is RDMember Then
                    lnewAxisTupleElement.SetAttribute("characmembername", CType(CellContext.Members(1), RDMember).Member)
                End If
            End If
            lAxisTupleNode.AppendChild(lnewAxisTupleElement)

            lnewElement = .CreateElement("y")
            lKeyFigureNode.AppendChild(lnewElement)
            pCurrentNode = lnewElement

            ' With no row dimension, the y node stays empty.
            If CellContext.RowDimension IsNot Nothing Then
                If Not isAggregate Then
                    ' Same rule as in GenerateBindXML: an axis tuple only for a single row
                    ' dimension that holds key figures or is a structure, and "current" otherwise.
                    ' Here the query is looked up through QueryCollection.
                    lQuery = RDReportCommon.QueryCollection(CellContext.QueryID)
                    If Not CellContext.RowDimension.ContainsKeyfigure And Not (lQuery.RowDimensions.Count = 1 And CellContext.RowDimension.IsStructure) Then
                        'There is no keyfigure for a dimension without subdimensions

                        lnewAxisTupleElement = .CreateElement("current")
                        pCurrentNode.AppendChild(lnewAxisTupleElement)
                    Else
                        If (CellContext.RowDimension.ContainsKeyfigure And lQuery.RowDimensions.Count > 1) Then

                            lnewAxisTupleElement = .CreateElement("current")
                            pCurrentNode.AppendChild(lnewAxisTupleElement)
                        Else
                            'shortcut: for Queries with 1 row dimension and no keyfigures in the row all values are printed with summation
                            lAxisTupleNode = .CreateElement("axistuple")
                            pCurrentNode.AppendChild(lAxisTupleNode)
                            lnewAxisTupleElement = .CreateElement("axistupleelement")
                            lAxisTupleNode.AppendChild(lnewAxisTupleElement)
                            lnewAxisTupleElement.SetAttribute("characname", CellContext.RowDimension.InfoObject)
                            If CellContext.MemberX IsNot Nothing Then
                                lnewAxisTupleElement.SetAttribute("characmembername", CellContext.MemberX.Member)
                            Else
                                lnewAxisTupleElement.SetAttribute("characmembername", CellContext.RowDimension.InfoObject)
                            End If
                        End If
                    End If
                Else
                    ' Aggregates without a structure member use currentaggregate over the row
                    ' characteristic inside groups, and the fixed "SUMME" member at level 0. With
                    ' MemberX present, a currentstructaggregate is written whose structure is
                    ' MemberX's own dimension.
                    If CellContext.MemberX Is Nothing Then
                        If Level > 0 Then
                            lnewAxisTupleElement = .CreateElement("currentaggregate")
                            lnewAxisTupleElement.SetAttribute("characname", CellContext.RowDimension.InfoObject)
                            pCurrentNode.AppendChild(lnewAxisTupleElement)
                        Else
                            lAxisTupleNode = .CreateElement("axistuple")
                            pCurrentNode.AppendChild(lAxisTupleNode)
                            lnewAxisTupleElement = .CreateElement("axistupleelement")
                            lAxisTupleNode.AppendChild(lnewAxisTupleElement)

                            lnewAxisTupleElement.SetAttribute("characname", CellContext.RowDimension.InfoObject)
                            lnewAxisTupleElement.SetAttribute("characmembername", "SUMME")
                        End If
                    Else
                        lnewAxisTupleElement = .CreateElement("currentstructaggregate")
                        lnewAxisTupleElement.SetAttribute("aggcharacname", CellContext.RowDimension.InfoObject)
                        lnewAxisTupleElement.SetAttribute("structcharacname", CellContext.MemberX.Dimension.InfoObject)
                        lnewAxisTupleElement.SetAttribute("structcharacmembername", CellContext.MemberX.Member)
                        pCurrentNode.AppendChild(lnewAxisTupleElement)
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fills the bind node according to component type. Image, expander and chart types add nothing
    ''' here, because Append_XML handles them separately; iVersion is consulted only for custom
    ''' texts.
    ''' </summary>
    Private Sub GenerateFieldXML(ByVal iFieldType As eComponentType, ByRef eXmlBind As XmlElement, ByVal iVersion As RDReportCommon.RIVersion)
        Dim lnewElement As XmlElement

        Select Case iFieldType

            Case eComponentType.BWField
                GenerateBindXML(eXmlBind)

            Case eComponentType.CustomText
                ' Version 1.0 output keeps the text in one piece. An all-blank text becomes a
                ' whitespace node with its length, e.g. three spaces give times="3", and any other
                ' text becomes a single statictext node.
                If iVersion = RDReportCommon.RIVersion.V1_0 Then
                    If DisplayString.Trim = "" Then
                        lnewElement = RDReportCommon.RIXMLDocument.CreateElement("whitespace")
                        lnewElement.SetAttribute("times", CStr(DisplayString.Length & ""))
                        eXmlBind.AppendChild(lnewElement)
                    Else
                        lnewElement = RDReportCommon.RIXMLDocument.CreateElement("statictext")
                        lnewElement.InnerText = DisplayString
                        eXmlBind.AppendChild(lnewElement)
                    End If
                Else
                    Select Case CustomTextType
                        Case eCustomTextType.CustomText

                            Dim SearchString As String
                            Dim CurrentString As String
                            Dim Found As Boolean

                            ' Later versions split the text into alternating runs of spaces and
                            ' non-spaces. For "  ab c" the loop emits whitespace times="2",
                            ' statictext "ab", whitespace times="1" and statictext "c". An empty
                            ' display string emits nothing.
                            SearchString = DisplayString

                            Do While Len(SearchString) > 0
                                CurrentString = GetSubStringOfSpacesOrNonSpaces(SearchString, Found)

                                If Found Then
                                    lnewElement = RDReportCommon.RIXMLDocument.CreateElement("whitespace")
                                    lnewElement.SetAttribute("times", CStr(Len(CurrentString)))
                                    eXmlBind.AppendChild(lnewElement)
                                Else
                                    lnewElement = RDReportCommon.RIXMLDocument.CreateElement("statictext")
                                    lnewElement.InnerText = CurrentString
                                    eXmlBind.AppendChild(lnewElement)
                                End If

                                ' Drops the run just emitted from the front. Each run has at least
                                ' one character, so the string always shortens and the loop ends.
                                SearchString = Right(SearchString, Len(SearchString) - Len(CurrentString))
                            Loop

                        ' Builds a namespaced bi:text fragment carrying the program name and key,
                        ' loads it into a separate document, and copies the wrapper's inner XML,
                        ' i.e. the bi:text element, into the statictext node.
                        Case eCustomTextType.ProgramText
                            lnewElement = RDReportCommon.RIXMLDocument.CreateElement("statictext")
                            Dim mtemp As BExXMLServices.BExXMLDoc = New BExXMLServices.BExXMLDoc
                            Try
                                mtemp.LoadXml("<bi:fragment xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" ><bi:text program=""" & pLangTextABAPReport.ReportName & """ key=""" & pLangTextABAPReport.Key & """ /></bi:fragment>")

                            Catch ex As System.Exception
                                Log.Trace.Exception(ex, Nothing)
                            End Try
                            Dim mstring As String
                            mstring = mtemp.FirstChild.InnerXml.ToString
                            lnewElement.InnerXml = mstring

                            eXmlBind.AppendChild(lnewElement)

                        Case eCustomTextType.BExText

                            ' Same approach as ProgramText, with only the central text key as the
                            ' bextextkey attribute.
                            lnewElement = RDReportCommon.RIXMLDocument.CreateElement("statictext")
                            Dim mtemp As BExXMLServices.BExXMLDoc = New BExXMLServices.BExXMLDoc
                            Try
                                mtemp.LoadXml("<bi:fragment xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" ><bi:text bextextkey=""" & pLangTextCentral.Key & """ /></bi:fragment>")
                            Catch ex As System.Exception
                                Log.Trace.Exception(ex, Nothing)
                            End Try
                            Dim mstring As String
                            mstring = mtemp.FirstChild.InnerXml.ToString
                            lnewElement.InnerXml = mstring

                            eXmlBind.AppendChild(lnewElement)

                        Case eCustomTextType.ReportText
                            lnewElement = RDReportCommon.RIXMLDocument.CreateElement("statictext")
                            lnewElement.InnerText = "not implemented"
                        Case Else
                            Log.Trace.Fail("not supported", "")
                    End Select
                End If

            Case eComponentType.TextElement
                ' Text, filter and variable elements write the query ID as data provider, or "1"
                ' when the ID is 0 or negative, e.g. -1.
                lnewElement = RDReportCommon.RIXMLDocument.CreateElement("textelement")
                If CellContext.QueryID > 0 Then
                    lnewElement.SetAttribute("dataprovider", CellContext.QueryID)
                Else
                    lnewElement.SetAttribute("dataprovider", "1")
                End If

                lnewElement.SetAttribute("name", TextElementType.ToString())

                eXmlBind.AppendChild(lnewElement)

            Case eComponentType.FilterElement
                ' The filtered characteristic is taken from Name, which CreateFilterElement set to
                ' the dimension's InfoObject; "effectiveselection" is always written as the filter
                ' type.
                lnewElement = RDReportCommon.RIXMLDocument.CreateElement("filtertextelement")
                If CellContext.QueryID > 0 Then
                    lnewElement.SetAttribute("dataprovider", CellContext.QueryID)
                Else
                    lnewElement.SetAttribute("dataprovider", "1")
                End If

                lnewElement.SetAttribute("characname", Name)
                lnewElement.SetAttribute("filtertype", "effectiveselection")

                eXmlBind.AppendChild(lnewElement)

            Case eComponentType.VariableElement
                ' The variable is identified by Name, i.e. the technical name set in
                ' CreateVariableElement.
                lnewElement = RDReportCommon.RIXMLDocument.CreateElement("variabletextelement")
                If CellContext.QueryID > 0 Then
                    lnewElement.SetAttribute("dataprovider", CellContext.QueryID)
                Else
                    lnewElement.SetAttribute("dataprovider", "1")
                End If

                lnewElement.SetAttribute("name", Name)
                ' Variablearten: Wert, Intervall
                lnewElement.SetAttribute("type", "value")
                eXmlBind.AppendChild(lnewElement)

            Case eComponentType.ReportField

                ' Page fields map one to one onto "pagenumber" and "totalpagecount" nodes without
                ' attributes.
                Select Case ReportFieldType
                    Case eReportFieldType.PageNumber
                        lnewElement = RDReportCommon.RIXMLDocument.CreateElement("pagenumber")
                    Case eReportFieldType.TotalPageCount
                        lnewElement = RDReportCommon.RIXMLDocument.CreateElement("totalpagecount")
                    Case Else
                        Log.Trace.Fail("unsupported ", "")
                        lnewElement = Nothing
                End Select

                eXmlBind.AppendChild(lnewElement)
            Case eComponentType.Image, eComponentType.ExpanderImage, eComponentType.BWChart

            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Maps the presentation enum to its export keyword, e.g. DISPLAY_KEY_NOT_COMPOUND to
    ''' "keynotcompound". An unknown value stops in debug mode and falls back to "text". CUSTOM also
    ''' carries the presentation's Name as value.
    ''' </summary>
    Private Function MapPresentationToRIXML(ByVal iPresentation As RDPresentation) As XmlElement
        Dim ptype As String = "text"

        Dim xpresentation As XmlElement = RDReportCommon.RIXMLDocument.CreateElement("presentation")
        Select Case iPresentation.Type
            Case RDPresentation.ePresentation.DISPLAY_KEY
                ptype = "displaykey"
            Case RDPresentation.ePresentation.DISPLAY_KEY_MIXED_COMPOUNDMENT
                ptype = "displaykeymixedcompoundment"
            Case RDPresentation.ePresentation.DISPLAY_KEY_NOT_COMPOUND
                ptype = "keynotcompound"
            Case RDPresentation.ePresentation.TEXT
                ptype = "text"
            Case RDPresentation.ePresentation.SHORT_TEXT
                ptype = "shorttext"
            Case RDPresentation.ePresentation.MIDDLE_TEXT
                ptype = "middletext"
            Case RDPresentation.ePresentation.LONG_TEXT
                ptype = "longtext"
            Case RDPresentation.ePresentation.CUSTOM
                ptype = "custom"
            Case Else
                Log.Debug.StopHere("unknown Presentation")
        End Select
        xpresentation.SetAttribute("type", ptype)
        If iPresentation.Type = RDPresentation.ePresentation.CUSTOM Then
            xpresentation.SetAttribute("value", iPresentation.Name)
        End If
        Return xpresentation
    End Function

    ''' <summary>
    ''' Saves the designer state as a "Component" node in the shared
    ''' RDReportCommon.SerializeXMLDocument: base data, display string, optional ChartXML, component
    ''' type and type-specific children. Deserialize reads the same element names, so names here and
    ''' there have to change together.
    ''' </summary>
    Public Overrides ReadOnly Property GetSerializedNode() As XmlElement
        Get
            Dim xmlCMP As XmlElement
            Dim xmlDisp As XmlElement


            xmlCMP = RDReportCommon.SerializeXMLDocument.CreateElement("Component")
            SerializeBase(xmlCMP)

            xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("DisplayString")
            ' A whitespace-only display string is also saved as a count in "spaces", e.g. three
            ' blanks give spaces="3" and an empty string gives "0". Deserialize rebuilds the
            ' string from that count instead of the element text.
            If pDisplaystring.Trim = "" Then
                xmlDisp.SetAttribute("spaces", CStr(pDisplaystring.Length & ""))
            End If
            xmlDisp.InnerText = pDisplaystring

            xmlCMP.AppendChild(xmlDisp)

            If pChartXML IsNot Nothing Then
                xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("ChartXML")
                xmlDisp.InnerXml = (pChartXML)
                xmlCMP.AppendChild(xmlDisp)
            End If

            ' The Name attribute keeps the real type, while the inner text that Deserialize parses
            ' maps ExpanderImage to Image. Deserialize turns such an Image back into an
            ' ExpanderImage when a ResultSetContext child is present.
            xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("ComponentType")
            xmlDisp.SetAttribute("Name", pComponentType.ToString())
            If pComponentType = eComponentType.ExpanderImage Then
                xmlDisp.InnerText = eComponentType.Image.ToString
            Else
                xmlDisp.InnerText = pComponentType.ToString()
            End If

            xmlCMP.AppendChild(xmlDisp)


            Select Case pComponentType

                Case eComponentType.BWField, eComponentType.FilterElement, eComponentType.VariableElement
                    If pCellContext IsNot Nothing Then
                        xmlCMP.AppendChild(pCellContext.GetSerializedNode)
                    End If

                    ' create virtual element
                    If RDReportCommon.Version >= 24 And RDReportCommon.Version < 26 Then
                        ' Written only when RDReportCommon.Version is 24 or 25, and read back by
                        ' Deserialize for any version below 26. CellContext has to be set at this
                        ' point.
                        If CellContext.Presentation IsNot Nothing Then
                            xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("Presentation")
                            xmlDisp.InnerText = CellContext.Presentation.Type.ToString
                            xmlCMP.AppendChild(xmlDisp)
                        End If
                    End If

                    If Not isValid Then
                        xmlCMP.SetAttribute("isValid", "false")
                    End If

                Case eComponentType.TextElement
                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("TextElementType")
                    xmlDisp.InnerText = pTextElementType.ToString
                    xmlCMP.AppendChild(xmlDisp)

                    If pCellContext IsNot Nothing Then
                        xmlCMP.AppendChild(pCellContext.GetSerializedNode)
                    End If

                Case eComponentType.ReportField
                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("ReportFieldType")
                    xmlDisp.InnerText = pReportFieldType.ToString
                    xmlCMP.AppendChild(xmlDisp)

                ' Expander images and charts share the trailing Link, Width, Height and KeepRatio
                ' children. Chart options are saved only when the isEHPMinSP check passes;
                ' otherwise they load back as their defaults.
                Case eComponentType.ExpanderImage, eComponentType.BWChart
                    If Type = eComponentType.ExpanderImage Then
                        Log.Trace.Assert(CellContext IsNot Nothing, "No information provided")
                        'Context can be null when element is deleted
                        If pCellContext IsNot Nothing Then
                            xmlCMP.AppendChild(pCellContext.GetSerializedNode)
                        End If
                    ElseIf Type = eComponentType.BWChart Then

                        If CellContext IsNot Nothing Then
                            xmlCMP.AppendChild(CellContext.GetSerializedNode)
                        End If

                        If Info.Backend.isEHPMinSP("70118") Then
                            ' Group Level Chart (Characteristic values restriction)
                            xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("ContextsensitiveChart")
                            xmlDisp.InnerText = pGrpLvlChart.ToString
                            xmlCMP.AppendChild(xmlDisp)

                            ' Swap Axes X-Y (column layout)
                            xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("SwapAxes")
                            xmlDisp.InnerText = pSwapAxes.ToString
                            xmlCMP.AppendChild(xmlDisp)

                            ' Results Visible (Combined Chart)
                            xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("ResultVisible")
                            xmlDisp.InnerText = pResultVisible.ToString
                            xmlCMP.AppendChild(xmlDisp)

                            'Show exception in chart
                            xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("ShowExceptions")
                            xmlDisp.InnerText = ShowExceptions.ToString
                            xmlCMP.AppendChild(xmlDisp)

                            ' Show hierarchy nodes in chart
                            xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("ShowHierNodes")
                            xmlDisp.InnerText = pShowExpHierNodes.ToString
                            xmlCMP.AppendChild(xmlDisp)
                        End If
                    Else
                        Log.Debug.Fail("not supported", "")
                    End If

                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("Link")
                    xmlDisp.InnerText = pLink
                    xmlCMP.AppendChild(xmlDisp)

                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("Width")
                    xmlDisp.InnerText = ImageWidth.ToString
                    xmlCMP.AppendChild(xmlDisp)

                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("Height")
                    xmlDisp.InnerText = pImageHeight.ToString()
                    xmlCMP.AppendChild(xmlDisp)

                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("KeepRatio")
                    xmlDisp.InnerText = pKeepRatio.ToString
                    xmlCMP.AppendChild(xmlDisp)

                Case eComponentType.Image
                    ' Plain images carry no context. ImageType is saved as Type, but Deserialize
                    ' does not read it; ReloadImageFromMime derives it again.
                    Log.Trace.Assert(CellContext Is Nothing, "No information provided")

                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("Link")
                    xmlDisp.InnerText = pLink
                    xmlCMP.AppendChild(xmlDisp)

                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("Width")
                    xmlDisp.InnerText = ImageWidth.ToString
                    xmlCMP.AppendChild(xmlDisp)

                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("Height")
                    xmlDisp.InnerText = pImageHeight.ToString()
                    xmlCMP.AppendChild(xmlDisp)

                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("Type")
                    xmlDisp.InnerText = pImageType.ToString
                    xmlCMP.AppendChild(xmlDisp)

                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("KeepRatio")
                    xmlDisp.InnerText = pKeepRatio.ToString
                    xmlCMP.AppendChild(xmlDisp)

                Case eComponentType.CustomText
                    ' CustomTextDetails is appended only for ReportText, BExText and ProgramText.
                    ' A literal CustomText has no details, and Deserialize then clears the three
                    ' CustomText_* keys.
                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("CustomTextType")
                    xmlDisp.InnerText = CustomTextType.ToString
                    xmlCMP.AppendChild(xmlDisp)

                    xmlDisp = RDReportCommon.SerializeXMLDocument.CreateElement("CustomTextDetails")
                    Select Case CustomTextType
                        Case eCustomTextType.ReportText
                            xmlDisp.SetAttribute("LocalKey", LangTextLocal.Key)
                            xmlCMP.AppendChild(xmlDisp)


                        Case eCustomTextType.BExText
                            xmlDisp.SetAttribute("BExKey", LangTextCentral.Key)
                            xmlCMP.AppendChild(xmlDisp)


                        Case eCustomTextType.ProgramText
                            xmlDisp.SetAttribute("ProgramName", LangTextABAPReport.ReportName)
                            xmlDisp.SetAttribute("ProgramKey", LangTextABAPReport.Key)
                            xmlCMP.AppendChild(xmlDisp)

                    End Select

                Case Else
                    Log.Debug.Fail("Case Else", "")
            End Select

            Return xmlCMP
        End Get
    End Property

    ''' <summary>
    ''' Restores state written by GetSerializedNode into this instance, after DeserializeBase. The
    ''' display string and component type are read first, because the type decides which children
    ''' follow. It also decides which table the element joins: CommonComponents for custom texts,
    ''' images and charts. An unknown type name leaves pComponentType unchanged and only fails in
    ''' debug.
    ''' </summary>
    Public Overrides Sub Deserialize(ByVal iNode As XmlElement, ByVal iClone As Boolean, ByVal iParent As RDbElement)
        Dim CIText As String
        Dim lText As String
        Dim lSpacesCount As Integer
        Dim Ind As Integer

        DeserializeBase(iNode, iClone)

        ' # of spaces at the beginning of the display string with
        ' the spaces - 1 and a character


        If iNode.SelectSingleNode("DisplayString").Attributes.GetNamedItem("spaces") IsNot Nothing Then
            ' Rebuilds the whitespace-only display string from the saved count, e.g. spaces="3"
            ' gives three blanks.
            lText = ""
            lSpacesCount = Integer.Parse(iNode.SelectSingleNode("DisplayString").Attributes.GetNamedItem("spaces").Value)

            For Ind = 1 To lSpacesCount
                lText &= " "
            Next
            pDisplaystring = lText
        Else
            pDisplaystring = iNode.SelectSingleNode("DisplayString").InnerText
        End If

        CIText = iNode.SelectSingleNode("ComponentType").InnerText
        If System.Enum.IsDefined(GetType(eComponentType), CIText) Then
            pComponentType = CType(System.Enum.Parse(GetType(eComponentType), CIText), eComponentType)
        Else
            Log.Debug.Fail("undefined Component Type: " & CIText, "")
        End If

        ' Reads the inner XML of the first child of ChartXML. The chart branch below replaces it
        ' with the full inner XML of the ChartXML node.
        If iNode.SelectSingleNode("ChartXML") IsNot Nothing Then
            pChartXML = iNode.SelectSingleNode("ChartXML").FirstChild().InnerXml
        End If

        Select Case pComponentType
            Case eComponentType.BWField, eComponentType.FilterElement, eComponentType.VariableElement
                ' Field, filter and variable components always get a fresh context, filled from
                ' ResultSetContext when that child exists.
                pCellContext = New RDResultSetContext
                If iNode.SelectSingleNode("ResultSetContext") IsNot Nothing Then
                    pCellContext.Deserialize(iNode.SelectSingleNode("ResultSetContext"))
                End If
                If RDReportCommon.Version < 26 Then
                    ' retriev the virtual element
                    If iNode.SelectSingleNode("Presentation") IsNot Nothing Then
                        CIText = iNode.SelectSingleNode("Presentation").InnerText
                        If System.Enum.IsDefined(GetType(RDPresentation.ePresentation), CIText) Then
                            CellContext.Presentation = New RDPresentation(CType(System.Enum.Parse(GetType(RDPresentation.ePresentation), CIText), RDPresentation.ePresentation))
                        Else
                            Log.Debug.Fail("undefined Component Type: " & CIText, "")
                        End If
                    End If
                End If
                ' Repair the character header texts
                If iNode.SelectSingleNode("ResultSetContext") IsNot Nothing Then
                    ' Header texts are repaired only when a context was saved, since
                    ' RepairCharactAttributeHeaderTexts reads its type and presentation.
                    RepairCharactAttributeHeaderTexts()
                End If

                ' Validity comes from the saved attribute or from a display string starting with
                ' "DELETE_". On a fresh instance, DisplayString still returns the raw text here,
                ' because pValid keeps its default True until this assignment.
                If iNode.GetAttribute("isValid") = "false" Then
                    isValid = False
                ElseIf DisplayString.StartsWith("DELETE_") Then
                    isValid = False
                Else
                    isValid = True
                End If

            Case eComponentType.TextElement
                pCellContext = New RDResultSetContext
                If iNode.SelectSingleNode("TextElementType") IsNot Nothing Then
                    CIText = iNode.SelectSingleNode("TextElementType").InnerText
                    If System.Enum.IsDefined(GetType(eTextElementType), CIText) Then
                        pTextElementType = CType(System.Enum.Parse(GetType(eTextElementType), CIText), eTextElementType)
                    Else
                        Log.Debug.Fail("undefined TextElementType: " & CIText, "")
                    End If
                End If

                If iNode.SelectSingleNode("ResultSetContext") IsNot Nothing Then
                    pCellContext.Deserialize(iNode.SelectSingleNode("ResultSetContext"))
                End If

            Case eComponentType.CustomText
                ' Custom texts join CommonComponents, as they do on creation in CreateTextField.
                RDReportCommon.CommonComponents_Add(Guid, Me)

                If iNode.SelectSingleNode("CustomTextType") IsNot Nothing Then
                    CIText = iNode.SelectSingleNode("CustomTextType").InnerText
                    If System.Enum.IsDefined(GetType(eCustomTextType), CIText) Then
                        CustomTextType = CType(System.Enum.Parse(GetType(eCustomTextType), CIText), eCustomTextType)
                    Else
                        CustomTextType = eCustomTextType.CustomText
                    End If
                Else
                    CustomTextType = eCustomTextType.CustomText
                End If

                If iNode.SelectSingleNode("CustomTextDetails") IsNot Nothing Then
                    Dim lNode As XmlNode

                    lNode = iNode.SelectSingleNode("CustomTextDetails")

                    ' The key attributes are copied into the CustomText_* properties and the
                    ' LangText structures whatever the type. The switch below then fills the Text
                    ' part from the display string.
                    If lNode.Attributes.GetNamedItem("ProgramName") IsNot Nothing Then
                        CustomText_ProgramName = lNode.Attributes.GetNamedItem("ProgramName").Value
                        pLangTextABAPReport.ReportName = CustomText_ProgramName
                    End If

                    If lNode.Attributes.GetNamedItem("ProgramKey") IsNot Nothing Then
                        CustomText_ProgramKey = lNode.Attributes.GetNamedItem("ProgramKey").Value
                        pLangTextABAPReport.Key = CustomText_ProgramKey
                    End If

                    If lNode.Attributes.GetNamedItem("BExKey") IsNot Nothing Then
                        CustomText_BExKey = lNode.Attributes.GetNamedItem("BExKey").Value
                        pLangTextCentral.Key = CustomText_BExKey
                    End If

                    Select Case CustomTextType
                        Case eCustomTextType.ReportText
                            If lNode.Attributes.GetNamedItem("LocalKey") IsNot Nothing Then
                                pLangTextLocal.Key = lNode.Attributes.GetNamedItem("LocalKey").Value
                            Else
                                Log.Debug.Fail("Load XML: Node 'LocalKey' missing", "")
                            End If

                            pLangTextLocal.Text = DisplayString

                        Case eCustomTextType.BExText
                            ' BExKey is read without a presence check, so a BExText details node
                            ' has to carry that attribute.
                            pLangTextCentral.Key = lNode.Attributes.GetNamedItem("BExKey").Value
                            pLangTextCentral.Text = DisplayString

                        Case eCustomTextType.ProgramText

                            If lNode.Attributes.GetNamedItem("ProgramName") IsNot Nothing Then
                                pLangTextABAPReport.ReportName = lNode.Attributes.GetNamedItem("ProgramName").Value
                            Else
                                Log.Debug.Fail("Load XML: Node 'ProgramName' missing", "")
                            End If

                            If lNode.Attributes.GetNamedItem("ProgramKey") IsNot Nothing Then
                                pLangTextABAPReport.Key = lNode.Attributes.GetNamedItem("ProgramKey").Value
                            Else
                                Log.Debug.Fail("Load XML: Node 'ProgramKey' missing", "")
                            End If

                            pLangTextABAPReport.Text = DisplayString


                    End Select
                Else
                    CustomText_ProgramName = ""
                    CustomText_ProgramKey = ""
                    CustomText_BExKey = ""
                End If


            Case eComponentType.ReportField
                ' Report fields never keep a context, matching CreateReportField.
                pCellContext = Nothing
                If iNode.SelectSingleNode("ReportFieldType") IsNot Nothing Then
                    CIText = iNode.SelectSingleNode("ReportFieldType").InnerText
                    If System.Enum.IsDefined(GetType(eReportFieldType), CIText) Then
                        pReportFieldType = CType(System.Enum.Parse(GetType(eReportFieldType), CIText), eReportFieldType)
                    Else
                        Log.Debug.Fail("undefined ReportFieldType: " & CIText, "")
                    End If
                Else
                    Log.Trace.Fail("Error when deserializing Report Field", "")
                End If

            Case eComponentType.ExpanderImage
                ' Saved expander images carry "Image" as type text, so this name should not appear
                ' in input; it is only logged.
                Log.Trace.Fail("not allowed due to compatibility with SP 9", "")

            Case eComponentType.Image, eComponentType.BWChart
                Select Case pComponentType
                    Case eComponentType.Image

                        ' An Image with a saved ResultSetContext was an expander image. The type
                        ' is switched back and the method returns, so neither the context nor the
                        ' image data is read.
                        If iNode.SelectSingleNode("ResultSetContext") IsNot Nothing Then
                            pComponentType = eComponentType.ExpanderImage
                            Return
                        End If

                        RDReportCommon.CommonComponents_Add(Guid, Me)
                        ' Assigning Link runs its setter, which replaces the display string read
                        ' above with the name derived from the path and regenerates Name.
                        Link = iNode.SelectSingleNode("Link").InnerText
                        pImageHeight = CInt(iNode.SelectSingleNode("Height").InnerText)
                        pImageWidth = CInt(iNode.SelectSingleNode("Width").InnerText)

                        ' Loads the picture and derives ImageType without a message and without
                        ' resizing, so the saved Width and Height stay in effect.
                        ReloadImageFromMime(False, False)

                        If iNode.SelectSingleNode("KeepRatio") IsNot Nothing Then
                            pKeepRatio = CBool(iNode.SelectSingleNode("KeepRatio").InnerText)
                        End If

                    Case eComponentType.BWChart

                        RDReportCommon.CommonComponents_Add(Guid, Me)

                        ' The designer shows the chart icon; the real chart is not loaded here.
                        Image = BExSharedImageList.Image(BExImage.iZone)
                        pImageHeight = CInt(iNode.SelectSingleNode("Height").InnerText)
                        pImageWidth = CInt(iNode.SelectSingleNode("Width").InnerText)
                        If iNode.SelectSingleNode("ResultSetContext") IsNot Nothing Then
                            pCellContext = New RDResultSetContext
                            pCellContext.Deserialize(iNode.SelectSingleNode("ResultSetContext"))
                        End If

                        If iNode.SelectSingleNode("ChartXML") IsNot Nothing Then
                            pChartXML = iNode.SelectSingleNode("ChartXML").InnerXml
                        End If

                        If iNode.SelectSingleNode("ContextsensitiveChart") IsNot Nothing Then
                            pGrpLvlChart = CBool(iNode.SelectSingleNode("ContextsensitiveChart").InnerText)
                        End If
                        If iNode.SelectSingleNode("SwapAxes") IsNot Nothing Then
                            pSwapAxes = CBool(iNode.SelectSingleNode("SwapAxes").InnerText)
                        End If
                        If iNode.SelectSingleNode("ResultVisible") IsNot Nothing Then
                            pResultVisible = CBool(iNode.SelectSingleNode("ResultVisible").InnerText)
                        End If
                        If iNode.SelectSingleNode("ShowExceptions") IsNot Nothing Then
                            pShowExceptions = CBool(iNode.SelectSingleNode("ShowExceptions").InnerText)
                        End If
                        If iNode.SelectSingleNode("ShowHierNodes") IsNot Nothing Then
                            pShowExpHierNodes = CBool(iNode.SelectSingleNode("ShowHierNodes").InnerText)
                        End If


                    Case Else
                        Log.Trace.Fail("undefined component type", "")
                End Select

            Case Else
                Log.Debug.Fail("Case Else", "")
        End Select
    End Sub

    ''' <summary>
    ''' Applies only to top-level column headers (ColHeadY) that currently show the key. When the
    ''' row dimension's first presentation is DISPLAY_KEY (for attributes, the attribute's first
    ''' presentation), the context switches to TEXT. The display string's ".Key" then becomes
    ''' ".Text", e.g. "Customer.Key" becomes "Customer.Text". Exceptions are logged and not passed
    ''' on.
    ''' </summary>
    Private Sub RepairCharactAttributeHeaderTexts()
        Try
            If CellContext Is Nothing Then
                Exit Sub
            End If

            If Level = 0 Then

                If CellContext.Type = RDResultSetContext.ResultSetType.ColHeadY AndAlso CellContext.Presentation.IsKey = True Then

                    If Not (CellContext.IsAttribute) Then
                        If (CType(RDReportCommon.cRDPresentation(CellContext.RowDimension.Presentations(1)), RDPresentation)).Type = RDPresentation.ePresentation.DISPLAY_KEY Then
                            'This code covers the problem for the backend 7.00 for the text case. It ensures that the display in the
                            ' design is the same

                            CellContext.Presentation = New RDPresentation(RDPresentation.ePresentation.TEXT)
                            ' This means that automatically Key.Text which is being transformed into Key.Key will be changed to key.Text
                            DisplayString = Replace(DisplayString, ".Key", ".Text")

                        End If
                    Else
                        If (CType(RDReportCommon.cRDPresentation(CellContext.Attribute.Presentations(1)), RDPresentation)).Type = RDPresentation.ePresentation.DISPLAY_KEY Then
                            'This code covers the problem for the backend 7.00 for the text case. It ensures that the display in the
                            ' design is the same
                            ' This means that automatically Key.Text which is being transformed into Key.Key will be changed to key.Text
                            CellContext.Presentation = New RDPresentation(RDPresentation.ePresentation.TEXT)
                            DisplayString = Replace(DisplayString, ".Key", ".Text")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex, "Error when repairing Characteristic / Attibute Header Texts")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the leading run of iSearchString made only of spaces or only of non-spaces, and
    ''' reports the kind through eIsSpace. "  ab c" gives "  " with True; "ab c" gives "ab" with
    ''' False. Only the space character counts, so tabs belong to non-space runs. iSearchString must
    ''' not be empty, since Right with a negative length throws; the caller's loop ensures that.
    ''' </summary>
    Private Function GetSubStringOfSpacesOrNonSpaces(ByVal iSearchString As String, ByRef eIsSpace As Boolean) As String
        Dim lFirstChar As String
        Dim lRestStr As String

        lFirstChar = Left(iSearchString, 1)
        eIsSpace = (lFirstChar = " ")

        lRestStr = Right(iSearchString, Len(iSearchString) - 1)

        If eIsSpace Then
            Do While Len(lRestStr) > 0 And Left(lRestStr, 1) = " "
                lFirstChar = lFirstChar & Left(lRestStr, 1)
                lRestStr = Right(lRestStr, Len(lRestStr) - 1)
            Loop
        Else
            Do While Len(lRestStr) > 0 And Left(lRestStr, 1) <> " "
                lFirstChar = lFirstChar & Left(lRestStr, 1)
                lRestStr = Right(lRestStr, Len(lRestStr) - 1)
            Loop
        End If

        Return lFirstChar
    End Function

#Region "Context Menus"

    ''' <summary>
    ''' The normal context menu is the unrestricted variant.
    ''' </summary>
    Friend Overrides Sub CreateContextMenu()
        Call CreateContextMenuInternal(False)
    End Sub

    ''' <summary>
    ''' Builds the restricted variant and hands back the menu it stored in pContextMenu.
    ''' </summary>
    Public Function getContextMenuRestricted() As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
        Call CreateContextMenuInternal(True)
        Return pContextMenu
    End Function

    ''' <summary>
    ''' Rebuilds pContextMenu from scratch on every call. The order is: copy and paste items, a
    ''' debug properties item, type-specific edit items, Delete Field, then the items of the format
    ''' menu for this component and its cell.
    ''' </summary>
    Private Overloads Sub CreateContextMenuInternal(ByVal iRestricted As Boolean)
        Dim xpBarItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        Dim nRDFormat As RDFormat
        Dim lNewPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu

        pContextMenu = New Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu

        pContextMenu.ParentBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem("")
        AddCopyPasteMenu()

        If RDCommon.DebugMode Then
            Dim lXPBarItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            lXPBarItem = GetElementPropertiesItem()

            pContextMenu.ParentBarItem.Items.Add(lXPBarItem)
            pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))
        End If

        ' Custom texts get Edit Text, though only the unrestricted menu shows it. Charts and
        ' images get their edit items only on backends passing isMinimumSP12, plus extra
        ' debug-only entries.
        If pComponentType = eComponentType.CustomText Then
            xpBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            xpBarItem.Text = RDCommon.GetTextFromBW("915", "Edit Text", "", "", "", "") & "..."
            xpBarItem.ImageList = RDCommon.GlobalImageList
            xpBarItem.ImageIndex = BExImage.iText
            If iRestricted Then
                AddHandler xpBarItem.Click, AddressOf ContextMenuEditTextRestricted
            Else
                AddHandler xpBarItem.Click, AddressOf ContextMenuEditText
                pContextMenu.ParentBarItem.Items.Add(xpBarItem)
                pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))
            End If
        ElseIf Info.Backend.isMinimumSP12 AndAlso pComponentType = eComponentType.BWChart Then
            xpBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            xpBarItem.Text = RDCommon.GetTextFromBW("917", "Edit Chart", "", "", "", "") & "..."
            xpBarItem.ImageList = RDCommon.GlobalImageList
            xpBarItem.ImageIndex = BExImage.iZone
            AddHandler xpBarItem.Click, AddressOf ContextMenuEditChart
            pContextMenu.ParentBarItem.Items.Add(xpBarItem)

            If RDCommon.DebugMode Then
                xpBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                xpBarItem.Text = RDCommon.GetTextFromBW("000", "DEBUG: Insert Data Provider", "", "", "", "") & "..."
                AddHandler xpBarItem.Click, AddressOf ContextMenuInsertDataProviderForChart
                pContextMenu.ParentBarItem.Items.Add(xpBarItem)
            End If

            pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))

        ElseIf Info.Backend.isMinimumSP12 AndAlso pComponentType = eComponentType.Image Then
            'This part of the if is triggered only for type Image and not for ExpanderImage
            xpBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
            xpBarItem.Text = RDCommon.GetTextFromBW("692", "Edit Image", "", "", "", "") & "..."
            xpBarItem.ImageList = RDCommon.GlobalImageList
            xpBarItem.ImageIndex = BExImage.iDocInsert
            AddHandler xpBarItem.Click, AddressOf ContextMenuSelectImage
            pContextMenu.ParentBarItem.Items.Add(xpBarItem)

            If RDCommon.DebugMode Then
                xpBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                xpBarItem.Text = RDCommon.GetTextFromBW("000", "DEBUG: Set Image Link", "", "", "", "") & "..."
                AddHandler xpBarItem.Click, AddressOf ContextMenuSetImageLink
                pContextMenu.ParentBarItem.Items.Add(xpBarItem)

                xpBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
                xpBarItem.Text = RDCommon.GetTextFromBW("000", "DEBUG: Set Image Type", "", "", "", "") & "..."
                AddHandler xpBarItem.Click, AddressOf ContextMenuSetImageType
                pContextMenu.ParentBarItem.Items.Add(xpBarItem)
            End If

            pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))
        End If

        xpBarItem = New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
        xpBarItem.Text = RDCommon.GetTextFromBW("020", "Delete Field", "", "", "", "")
        xpBarItem.ImageList = RDCommon.GlobalImageList
        xpBarItem.ImageIndex = BExImage.iDelComp
        AddHandler xpBarItem.Click, AddressOf ContextMenuDeleteField
        pContextMenu.ParentBarItem.Items.Add(xpBarItem)
        pContextMenu.ParentBarItem.Items.Add(New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem("-"))

        ' A temporary RDFormat combines the parent cell's style with this component's text style.
        ' It is owned by both, lists both Guids and is marked temporary and artificially attached.
        ' The format menu built from it therefore acts on the cell and the component together.
        nRDFormat = New RDFormat
        nRDFormat.CellStyle = Parent(False).CellStyle
        nRDFormat.TextStyle = ToolbarFormat(False).TextStyle

        nRDFormat.OwnerElement = Me
        nRDFormat.CellStyle.OwnerElement = Parent
        nRDFormat.TextStyle.OwnerElement = Me

        nRDFormat.AddElementGuid(Guid)
        nRDFormat.AddElementGuid(Parent.Guid)

        nRDFormat.CellFormatIsArtificiallyAttached = True
        nRDFormat.OwnerElementCreatedManually = True
        nRDFormat.IsTemporary = True
        CType(Parent, RDbElement).AddEventsToCellStyle(nRDFormat)
        AddEventsToTextStyle(nRDFormat)

        ' The default indexer of RDFormat returns a format popup menu, whose items are moved into
        ' this menu below.
        lNewPopupMenu = nRDFormat(True, True, False)


        ' Add the items into the main popupmenu to simulate a popupmenu on the element plus its cell ...
        While lNewPopupMenu.ParentBarItem.Items.Count > 0
            Dim lBarItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem

            ' Always takes the first item and removes it from the source before adding it here.
            ' The loop ends when the format menu is empty, and each item ends up in exactly one
            ' menu.
            lBarItem = lNewPopupMenu.ParentBarItem.Items(0)
            lNewPopupMenu.ParentBarItem.Items.Remove(lBarItem)

            pContextMenu.ParentBarItem.Items.Add(lBarItem)
        End While

        ' With trace recording on, the menu is registered under the block position, the cell's
        ' top, and the cell's left joined to this component's position by a backslash, e.g. "3\1".
        If RDCommon.Trace.Recorder.RecordTrace Then
            RDCommon.Trace.Recorder.AddTraceListener(pContextMenu, "COMPONENT", GetCorrespondingBlock.PositionInCollection.ToString, Parent.GetCoordinates.Top.ToString, Parent.GetCoordinates.Left.ToString & "\" & PositionInCollection.ToString)
        End If

    End Sub


    ''' <summary>
    ''' Clears the selection first, then asks the parent cell to delete this component.
    ''' </summary>
    Private Sub ContextMenuDeleteField(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RDReportCommon.OnClearSelection()
        CType(Parent, RDCell).DeleteField(Me, True)
    End Sub

    Private Sub ContextMenuEditText(ByVal sender As System.Object, ByVal e As System.EventArgs)
        CType(Parent, RDCell).RaiseEventEditText(Me)
    End Sub

    Private Sub ContextMenuEditTextRestricted(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Log.Trace.Fail("not implemented", "")
    End Sub

    ''' <summary>
    ''' A resized cell changes its row and column, so the whole block is redrawn; otherwise only
    ''' this element is redrawn. Nothing is redrawn when the selection was cancelled.
    ''' </summary>
    Private Sub ContextMenuSelectImage(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim lCellChanged As Boolean = False
            If SelectImageFromMime(lCellChanged) Then
                If lCellChanged Then
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellWithComponents, GetCorrespondingBlock, Nothing)
                Else
                    RDReportCommon.OnElementChanged(RDCommon.RedrawMode.SelectedElement, Me, Nothing)
                End If
            End If
        Catch ex As System.Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    Private Sub ContextMenuEditChart(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            LaunchChartEditior()
        Catch ex As System.Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Unit-test entry that reloads the image with message and size from the test input. True from
    ''' ReloadImageFromMime means the cell grew, so the block is redrawn; the components tree is
    ''' refreshed in both cases.
    ''' </summary>
    Private Sub ContextMenuSetImageLink(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If Not Log.Trace.UnitTestsMode Then
                Log.Trace.Fail("this method is only for unit tests", "")
            End If

            If ReloadImageFromMime(True, True) Then
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.CellWithComponents Or RDCommon.RedrawMode.ComponentsTree, GetCorrespondingBlock, Nothing)
            Else
                RDReportCommon.OnElementChanged(RDCommon.RedrawMode.SelectedElement Or RDCommon.RedrawMode.ComponentsTree, Me, Nothing)
            End If
        Catch ex As System.Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub
    Private Sub ContextMenuSetImageType(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If Not Log.Trace.UnitTestsMode Then
                Log.Trace.Fail("this method is only for unit tests", "")
            End If

            Select Case Log.Trace.Unit.InputString
                Case "gif"
                    ImageType = eImageType.gif
                Case "jpeg"
                    ImageType = eImageType.jpg
                Case "undefined"
                    ImageType = eImageType.undefined
                Case Else
                    Log.Trace.Fail("NI", "")
            End Select

            ' Re-assigning Link runs its setter again, so the display string and Name are
            ' recomputed with the new ImageType. A path ending in "logo" without an extension
            ' shows "Image (undefined)" until the type is set to gif, after which it shows "logo".
            Link = Link

            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.SelectedElement Or RDCommon.RedrawMode.ComponentsTree, Me, Nothing)
        Catch ex As System.Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' Debug entry that assigns a data provider to the chart and refreshes the components tree.
    ''' </summary>
    Private Sub ContextMenuInsertDataProviderForChart(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            InsertDataProviderForChart()

            RDReportCommon.OnElementChanged(RDCommon.RedrawMode.ComponentsTree, Nothing, Nothing)

        Catch ex As System.Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Opens the chart dialog with the current customizing XML and keeps the dialog's XML only when
    ''' it closes with OK. The grid is redrawn either way.
    ''' </summary>
    Public Sub LaunchChartEditior()
        Log.Trace.Assert(Type = eComponentType.BWChart, "No information provided")
        Dim dlg As New RDfChartDialog

        If ChartXML IsNot Nothing Then
            dlg.CustomizingXML = ChartXML
        End If

        If dlg.Run() = MsgBoxResult.Ok Then
            ChartXML = dlg.CustomizingXML
        End If

        RDReportCommon.OnElementChanged(RDCommon.RedrawMode.Grid, Me, Nothing)
    End Sub

    ''' <summary>
    ''' Coordinates come from the parent cell, not from the arguments, so Create methods that pass
    ''' (0, 0) still end up with the parent's position. The tree node then gets the display text,
    ''' this instance as Tag, and a type-specific icon.
    ''' </summary>
    Public Overrides Sub setCoordinates(ByVal Top As Integer, ByVal left As Integer)
        If pParent IsNot Nothing Then
            pCoordinates = Parent.GetCoordinates
        End If

        If DisplayString IsNot Nothing Then
            pTreeNode.Text = DisplayString
        End If
        pTreeNode.Tag = Me

        Select Case pComponentType
            Case eComponentType.BWField
                RDReportCommon.SetNodeImage(pTreeNode, BExImage.iKPIBasic, 0, 0)
            Case eComponentType.BWChart
                RDReportCommon.SetNodeImage(pTreeNode, BExImage.iZone, 0, 0)
            Case eComponentType.Image
                RDReportCommon.SetNodeImage(pTreeNode, BExImage.iDocInsert, 0, 0)
            Case eComponentType.ExpanderImage
                RDReportCommon.SetNodeImage(pTreeNode, BExImage.iTOENZ, 0, 0)
            Case eComponentType.CustomText
                RDReportCommon.SetNodeImage(pTreeNode, BExImage.iCharact, 0, 0)
            Case eComponentType.TextElement
                RDReportCommon.SetNodeImage(pTreeNode, BExImage.iVarNotMand, 0, 0)
            Case eComponentType.FilterElement
                RDReportCommon.SetNodeImage(pTreeNode, BExImage.iSlice, 0, 0)
            Case eComponentType.VariableElement
                RDReportCommon.SetNodeImage(pTreeNode, BExImage.iString, 0, 0)
            Case eComponentType.ReportField
                ' Report fields get no icon.
                RDReportCommon.SetNodeImage(pTreeNode, -1, 0, 0)

            Case Else
                Log.Debug.Fail("Case Else", "")

        End Select

    End Sub

    ''' <summary>
    ''' Copies by serializing into a new shared SerializeXMLDocument and deserializing into a new
    ''' component under the same parent cell; iWithSubObjects is not used. Replacing
    ''' RDReportCommon.SerializeXMLDocument means Clone must not run while another caller is still
    ''' building nodes in that document. Deserialization registers custom texts, images and charts
    ''' in CommonComponents, which Copy undoes.
    ''' </summary>
    Public Overrides Function Clone(Optional ByVal iWithSubObjects As Boolean = False) As IRD_Element

        Dim nRDComponent As New RDCellComponent(RDReportCommon.cRDCell(Parent))

        RDReportCommon.SerializeXMLDocument = New XmlDocument
        Dim lXmlElement As System.Xml.XmlElement = GetSerializedNode

        nRDComponent.Deserialize(lXmlElement, True, RDReportCommon.cRDCell(Parent))
        ' IsCatalogField is not part of the serialized node, so it is copied by hand.
        nRDComponent.IsCatalogField = IsCatalogField
        Return nRDComponent


    End Function
    ''' <summary>
    ''' The context is the only dependent object a component holds, so deleting children just drops
    ''' it.
    ''' </summary>
    Public Overrides Sub Delete_Children()
        pCellContext = Nothing
    End Sub

    ''' <summary>
    ''' Asks the controller for a query. When one is chosen, the chart gets a new context carrying
    ''' only that query ID and True is returned. Cancelling leaves the context unchanged and returns
    ''' False.
    ''' </summary>
    Public Function InsertDataProviderForChart() As Boolean

        Dim lCellContentQuery As RDQuery = RDReportCommon.Controller.RDControl.InsertDataProviderForChart()
        Dim lCellContext As RDResultSetContext

        If lCellContentQuery IsNot Nothing Then
            lCellContext = New RDResultSetContext
            lCellContext.QueryID = lCellContentQuery.QueryID
            CellContext = lCellContext
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets the visible text and stores key and text in the structure matching the current
    ''' CustomTextType, so CustomTextType has to be set before calling. ProgramText needs a
    ''' non-empty iProgram. A literal CustomText only updates the display string.
    ''' </summary>
    Public Overloads Sub SetLanguageText(ByVal iKey As String, ByVal iText As String, Optional ByVal iProgram As String = "")

        DisplayString = iText

        Select Case CustomTextType

            Case eCustomTextType.ReportText
                pLangTextLocal.Key = iKey
                pLangTextLocal.Text = iText
            Case eCustomTextType.BExText
                pLangTextCentral.Key = iKey
                pLangTextCentral.Text = iText
            Case eCustomTextType.ProgramText
                Log.Debug.Assert(iProgram.Equals("") = False, "No information provided", "")
                pLangTextABAPReport.ReportName = iProgram
                pLangTextABAPReport.Key = iKey
                pLangTextABAPReport.Text = iText

            Case eCustomTextType.CustomText
            Case Else
                Log.Debug.Fail("not supported", "")
        End Select

    End Sub


    ''' <summary>
    ''' Marks a key without a translation by wrapping it in square brackets, e.g. "GREETING" becomes
    ''' "[GREETING]"; GetBExKeyFromTable strips them again.
    ''' </summary>
    Public Function FormatUntranslatedText(ByVal iText As String) As String
        Return "[" + iText + "]"
    End Function

    ''' <summary>
    ''' Looks up the text for iKey in the text pool, in the logon language, with exact
    ''' case-sensitive comparisons. When not connected or not found, eText becomes the bracketed
    ''' key, e.g. "[GREETING]", and False is returned.
    ''' </summary>
    Public Function GetBExTextFromTable(ByVal iKey As String, ByRef eText As String) As Boolean
        If Communication.CommunicationFactory.Connected Then
            For Each lRow As BExTextsServices.dtsBExTextPoolTexts.DTABEXTEXTPOOLRow In BExTextsServices.BExdlgTextpoolMaintenance.DTABEXTexts()
                If lRow.KEY.Equals(iKey) And lRow.LANGU.Equals(Communication.CommunicationFactory.SAPConnection.BWLanguage) Then
                    eText = lRow.TEXT
                    Return True
                End If
            Next
        End If


        eText = FormatUntranslatedText(iKey)
        Return False
    End Function

    ''' <summary>
    ''' Reverse lookup of a key by its text in the logon language. If that fails, a bracketed text
    ''' is treated as an untranslated key: "[GREETING]" gives "GREETING" and "[]" gives an empty
    ''' key, both with True. Any other text gives an empty key and False.
    ''' </summary>
    Public Function GetBExKeyFromTable(ByVal iText As String, ByRef iKey As String) As Boolean
        If Communication.CommunicationFactory.Connected Then
            For Each lRow As BExTextsServices.dtsBExTextPoolTexts.DTABEXTEXTPOOLRow In BExTextsServices.BExdlgTextpoolMaintenance.DTABEXTexts()
                If lRow.TEXT.Equals(iText) And lRow.LANGU.Equals(Communication.CommunicationFactory.SAPConnection.BWLanguage) Then
                    iKey = lRow.KEY
                    Return True
                End If
            Next
        End If

        If iText.StartsWith("[") AndAlso iText.EndsWith("]") Then
            iKey = iText.Substring(1, iText.Length - 2)
            Return True
        Else
            iKey = ""
            Return False
        End If
    End Function

    ''' <summary>
    ''' Lets the user pick an image and copies its type, path, size and picture into the component,
    ''' then offers to grow the cell. lCellChanged tells the caller whether the row or column was
    ''' resized. False means cancelled, not connected, or failed with a logged exception.
    ''' </summary>
    Public Function SelectImageFromMime(ByRef lCellChanged As Boolean) As Boolean

        ' Backends that do not pass isMinimumSP12 report success without changing anything.
        If Not Info.Backend.isMinimumSP12 Then
            Return True
        End If

        Try
            Dim lBrowse = New BexMime.Browser()
            Dim lList = New Hashtable()
            Dim lResult As DialogResult = DialogResult.Cancel
            Dim lMimeFile As BexMime.Services.BExMimeFile = Nothing

            lBrowse.Path = Link
            lList.Add("image/gif", "image/gif")
            lList.Add("image/jpeg", "image/jpeg")
            lBrowse.Filters = lList

            If Log.Trace.UnitTestsMode Then
                Dim lNewPath As String = Log.Trace.Unit.InputString
                Dim lPathItem() As String = lNewPath.Split("\"c)
                If lNewPath = "CANCEL" Then
                    Return False
                End If

                ' Test input has the form "name\width\height\answer". The answer part is left in
                ' InputString as the next test input. The MIME type comes from the text after the
                ' last underscore of the name, e.g. "logo_gif" gives "image/gif".
                If lPathItem.Length <> 4 Then 'Wrong Input
                    Throw (New Exception("wrong usage!, should be 'name\width\height\YES-NO'"))
                End If
                Log.Trace.Unit.InputString = lPathItem(3)
                lMimeFile = New BexMime.Services.BExMimeFile
                lMimeFile.Url = lPathItem(0)
                lMimeFile.FullPath = "/sap/bw/Customer/Images/" & lPathItem(0)
                lMimeFile.CurrentWidth = Integer.Parse(lPathItem(1))
                lMimeFile.CurrentHeight = Integer.Parse(lPathItem(2))
                lMimeFile.Image = CType(BExSharedImageList.Image(BExImage.iDocInsert), System.Drawing.Bitmap)
                lMimeFile.DumpImageToFile(BExFileServices.GetTempPathFN() & "\tt\" & lPathItem(0))
                If lMimeFile.Url.LastIndexOf("_") > -1 Then
                    lMimeFile.Type = "image/" & lMimeFile.Url.Substring(lMimeFile.Url.LastIndexOf("_") + 1)
                Else
                    lMimeFile.Type = "unknown"
                End If
                lResult = DialogResult.OK

            Else
                ' BW connection to the box
                If Not Communication.CommunicationFactory.Connected Then
                    ' Logs on when needed; if the connection still fails, False is returned
                    ' without showing the browser.
                    Communication.CommunicationFactory.LogOn(Nothing, False, CType(-1, Communication.BExSAPConnection.BExDebugLevel))
                End If

                If Communication.CommunicationFactory.Connected Then
                    lResult = lBrowse.ShowDialog()
                    lMimeFile = lBrowse.SelectedImage
                Else
                    Return (False)
                End If

            End If

            If lResult = DialogResult.OK Then
                pImageType = ExtractImageType(lMimeFile.Type)
                Link = "bwmimerep://" & lMimeFile.FullMimePath
                ImageWidth = lMimeFile.CurrentWidth
                ImageHeight = lMimeFile.CurrentHeight
                Image = lMimeFile.Image

                CheckForCellResizeAfterImageInsertion(lCellChanged)

                Return True
            Else
                Return False
            End If

        Catch ex As System.Exception
            Log.Trace.Exception(ex, Nothing)
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Reloads the picture for the current Link and re-derives ImageType. On backends that do not
    ''' pass isMinimumSP12, or when the file or its picture is missing, the placeholder icon is
    ''' used. The return value is True only when iWithSize caused the cell to be resized, and False
    ''' on every other path.
    ''' </summary>
    Public Function ReloadImageFromMime(Optional ByVal iWithMessage As Boolean = False, Optional ByVal iWithSize As Boolean = False) As Boolean
        pImageType = eImageType.undefined 'reset til next branch fits

        If Info.Backend.isMinimumSP12 Then
            Dim lMimeFile As BexMime.Services.BExMimeFile
            ' In unit-test mode, the test input replaces the lookup, with the same
            ' "name\width\height\answer" format as SelectImageFromMime.
            If Log.Trace.UnitTestsMode AndAlso iWithMessage Then
                lMimeFile = New BexMime.Services.BExMimeFile
                Dim lPathItem() As String = Log.Trace.Unit.InputString.Split("\"c)
                If lPathItem.Length <> 4 Then 'Wrong Input
                    Throw (New Exception("wrong usage!, should be 'name\width\height\YES-NO'"))
                End If
                Log.Trace.Unit.InputString = lPathItem(3)
                lMimeFile = New BexMime.Services.BExMimeFile
                lMimeFile.Url = lPathItem(0)
                lMimeFile.FullPath = "/sap/bw/Customer/Images/" & lPathItem(0)
                lMimeFile.CurrentWidth = Integer.Parse(lPathItem(1))
                lMimeFile.CurrentHeight = Integer.Parse(lPathItem(2))
                lMimeFile.Image = CType(BExSharedImageList.Image(BExImage.iDocInsert), System.Drawing.Bitmap)
                lMimeFile.DumpImageToFile(BExFileServices.GetTempPathFN() & "\tt\temp.gif")
            Else
                Dim lFullPath As String = Link
                Dim lError As Exception = Nothing
                ' Loads the file for the current Link. The error output is not examined; a Nothing
                ' result counts as not found.
                lMimeFile = BexMime.Services.GetBExMimeFile(lFullPath, lError)


            End If
            If lMimeFile IsNot Nothing Then
                If lMimeFile.Image IsNot Nothing Then
                    Image = lMimeFile.Image
                    ' Only with iWithSize does the stored size follow the picture and the cell
                    ' possibly grow; otherwise the saved size is kept.
                    If iWithSize Then
                        ImageHeight = lMimeFile.CurrentHeight
                        ImageWidth = lMimeFile.CurrentWidth

                        Dim lCellChanged As Boolean = False
                        CheckForCellResizeAfterImageInsertion(lCellChanged)
                        ReloadImageFromMime = lCellChanged
                    End If
                Else
                    Image = BExSharedImageList.Image(BExImage.iDocInsert)

                End If
                ' The type comes from the MIME type of the file even when only the placeholder
                ' picture could be shown.
                pImageType = ExtractImageType(lMimeFile.Type)
            Else
                If iWithMessage Then
                    Message.Warning(RDCommon.GetTextFromBW("774", "Image not found", "", "", "", ""), RDCommon.GetTextFromBW("775", "Image '&1' could not be loaded. Please check the mime path.", Link, "", "", ""))
                End If

                Image = BExSharedImageList.Image(BExImage.iDocInsert)

            End If
        Else


            Image = BExSharedImageList.Image(BExImage.iDocInsert)


        End If

        ' When neither the file nor the backend gave a type, the extension of Link decides, e.g.
        ' ".jpeg" gives jpg.
        If ImageType = eImageType.undefined Then
            pImageType = ExtractImageTypeFromExtension(Link)
        End If
    End Function

    ''' <summary>
    ''' Compares the image with the cell's inner size plus padding and borders on each axis.
    ''' Example: a cell 20 high, with padding 2 and 2 and borders 1 and 1, has a limit of 26, so a
    ''' 40-high image triggers the question. Yes sets the row height to 40 + 2 + 2 + 1 + 1 = 46.
    ''' When the image fits, lCellChanged keeps the caller's value.
    ''' </summary>
    Private Sub CheckForCellResizeAfterImageInsertion(ByRef lCellChanged As Boolean)
        Dim lCell = RDReportCommon.cRDCell(Parent)
        Dim lFormat = lCell.VisibleFormat

        If ImageHeight > lCell.Height + lFormat.PaddingTop + lFormat.PaddingBottom + lFormat.CellStyle.BorderWidthTop + lFormat.CellStyle.BorderWidthBottom OrElse ImageWidth > lCell.Width + lFormat.PaddingLead + lFormat.PaddingTrail + lFormat.CellStyle.BorderWidthLead + lFormat.CellStyle.BorderWidthTrail Then
            Dim lAnswer As MsgBoxResult = Message.QuestionYesNo(RDCommon.GetTextFromBW("694", "Insert Image", "", "", "", ""), RDCommon.GetTextFromBW("695", "Image size is bigger than the cell size.", "", "", "", "") & " " & RDCommon.GetTextFromBW("696", "Do you want to resize the cell?", "", "", "", ""))
            If lAnswer = MsgBoxResult.Yes Then
                If ImageWidth > lCell.Width + lFormat.PaddingLead + lFormat.PaddingTrail + lFormat.CellStyle.BorderWidthLead + lFormat.CellStyle.BorderWidthTrail Then
                    ' The column is found through the block by the cell's left coordinate, and
                    ' gets the image width plus the same padding and borders, e.g. 120 + 2 + 2 + 1
                    ' + 1 = 126.
                    RDReportCommon.cRDColumn(GetCorrespondingBlock.GetColumns(RDReportCommon.cRDCell(Parent).GetCoordinates.Left)).Width = ImageWidth + lFormat.PaddingLead + lFormat.PaddingTrail + lFormat.CellStyle.BorderWidthLead + lFormat.CellStyle.BorderWidthTrail
                End If
                If ImageHeight > lCell.Height + lFormat.PaddingTop + lFormat.PaddingBottom + lFormat.CellStyle.BorderWidthTop + lFormat.CellStyle.BorderWidthBottom Then
                    RDReportCommon.cRDRow(RDReportCommon.cRDCell(Parent).Parent).Height = ImageHeight + lFormat.PaddingTop + lFormat.PaddingBottom + lFormat.CellStyle.BorderWidthTop + lFormat.CellStyle.BorderWidthBottom
                End If
                lCellChanged = True
            ElseIf lAnswer = MsgBoxResult.No Then
                lCellChanged = False
            Else
                ' Any answer other than Yes or No leaves lCellChanged unchanged.
                Log.Debug.Fail("N?!", "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts a copy of this component, wrapped in a new detached cell of the same row, on the
    ''' clipboard. The helper cell and the cloned component are taken out of the report's tables, so
    ''' the copy exists only on the clipboard. In cut mode, the original is remembered for later
    ''' removal.
    ''' </summary>
    Public Overrides Sub Copy(ByVal iCutMode As Boolean)
        Dim nRDCellComp As RDCellComponent
        Dim nRDCell As New RDCell(RDReportCommon.cRDRow(Parent.Parent))
        ' The helper cell is removed from Elements right away and gets no format, so it serves
        ' only as the clipboard container.
        RDReportCommon.Elements_Remove(nRDCell.Guid)
        nRDCell.Format = Nothing
        nRDCell.setCoordinates(GetCoordinates.Top, GetCoordinates.Left)

        nRDCellComp = RDReportCommon.cRDCellComponent(Clone(True))

        ' Clone's deserialization may have registered the copy in CommonComponents or Elements;
        ' these removals undo that.
        RDReportCommon.Elements_Remove(nRDCellComp.Guid)
        Try
            If RDReportCommon.CommonComponents.ContainsValue(nRDCellComp) Then
                RDReportCommon.CommonComponents_Remove(nRDCellComp.Guid)
            End If

            If (RDReportCommon.Elements.ContainsKey(nRDCellComp.Guid)) Then RDReportCommon.Elements_Remove(nRDCellComp.Guid)

            If RDReportCommon.TextElements.ContainsValue(nRDCellComp) Then
                Log.Debug.Fail("what this call makes here?", "")
            End If

        Catch ex As System.Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

        ' The copy keeps the original's look by taking its visible format as its own format. The
        ' Format setter stores it without cell style.
        nRDCellComp.Format = VisibleFormat

        nRDCell.InsertComponent(nRDCellComp, True)

        RDClipBoard.SetClipBoardEntry(New RDSelection(nRDCell), iCutMode)
        ' Marks the clipboard entry as a component copy, not a cell copy.
        RDClipBoard.IsComponentCopy = True
        If iCutMode Then
            RDClipBoard.OriginalComponentForCut = Me
        End If

    End Sub

    Public Overloads Overrides Sub Paste(ByVal iElement As RDSelection, ByVal iCut As Boolean, ByVal iOnlyContents As Boolean)
        ' Pasting into a component is not supported; CanPasteInto returns False.
        Log.Trace.Fail("NI", "")
        Return

    End Sub


End Class
