''' <summary>
''' constant definitions
''' </summary>
''' <remarks></remarks>
Public Class RDConstants

    Public Const gcMinSaveVersion As Integer = 22
    Public Const gcMaxSaveVersion As Integer = 31

    'Development Packages
    Public Const gcEHP1_SP18 As String = "70118"

    '' <summary>
    '' Meta Data : Grid versions
    '' </summary>
    '' <remarks></remarks>
    Public Const GenericColumnDimension As String = "GenericColumnDimension["
    ''' <summary>
    ''' Each grid prefix ends with an opening bracket and no closing one, so it can only match the
    ''' start of a longer name.
    ''' </summary>
    Public Const GenericRowDimension As String = "GenericRowDimension["
    Public Const GenericKeyFigure As String = "GenericKeyFigure["
    Public Const GenericMember As String = "GenericMember["

    'define constants for TlogoObjects
    Public Const gcTlogoERPT As String = "ERPT"
    Public Const gcTlogoEREL As String = "EREL"

    Public Const gcEnqueueWrite As String = "X"
    Public Const gcDequeue As String = ""

    ' <summary>
    ' Summary attributes of elements
    ' </summary>
    ' <remarks></remarks>
    Public Const gcTotals As String = "SUMME"


    ' <summary>
    ' other constant definitions
    ' </summary>
    ' <remarks></remarks>
    Public Const gcLengthReport_ID As Integer = 30

    '''<summary>
    ''' Summary types of presentation
    '''</summary>
    '''
    Public Class RDBlocktypes
        ''' <summary>
        ''' No As clause is given, so these constants take String from their literals.
        ''' </summary>
        Public Const RDBlockStatic = "static"
        Public Const RDBlockDynamic = "dynamic"
        Public Const RDBlockHeaderFooter = "HeaderFooter"
    End Class


    Public Class RDbElementypes
        Public Const RDbElementGroup As String = "group"
        Public Const RDbElementSection As String = "section"
    End Class

    ''
    ''<Summary>
    ''Summary of DataElements types
    ''<Summary / >
    Public Class RDSectionTypes
        ''' <summary>
        ''' Values differ in case ("header" versus "PageHeader"), so case-sensitive comparisons must
        ''' use these exact spellings.
        ''' </summary>
        Public Const Head As String = "header"
        Public Const Detail As String = "detail"
        Public Const Foot As String = "footer"
        Public Const PageHeader As String = "PageHeader"
        Public Const PageFooter As String = "PageFooter"
        Public Const None As String = ""
    End Class
    ''
    ''<Summary>
    '' IObject Structure Presentation
    ''<Summary / >
    Public Class RDIobjPresentations
        ''
        ''<Summary>
        '' Key and Text
        ''<Summary / >
        Public Const KeyAndText As String = "0"
        ''
        ''<Summary>
        '' Text
        ''<Summary / >
        Public Const Text As String = "1"
        ''
        ''<Summary>
        '' Key
        ''<Summary / >
        Public Const Key As String = "2"
        ''
        ''<Summary>
        '' Text and Key
        ''<Summary / >
        Public Const TextAndKey As String = "3"
        ''
        ''<Summary>
        '' Long Descriptor Only
        ''<Summary / >
        Public Const LongText As String = "4"
        ''
        ''<Summary>
        '' Medium Descriptor Only
        ''<Summary / >
        Public Const MiddelText As String = "5"
        ''
        ''<Summary>
        '' No Display
        ''<Summary / >
        Public Const NoDisplay As String = "6"
        ''
        ''<Summary>
        '' Short Descriptor Only
        ''<Summary / >
        Public Const ShortText As String = "7"
        ''
        ''<Summary>
        '' Text and Key (Short Descriptor)
        ''<Summary / >
        Public Const TextAndKeyShort As String = "B"
        ''
        ''<Summary>
        '' Text and Key (Medium Descriptor)
        ''<Summary / >
        Public Const TextAndKeyMiddle As String = "C"
        ''
        ''<Summary>
        '' Text and Key (Long Descriptor)
        ''<Summary / >
        Public Const TextAndKeyLong As String = "D"
        ''
        ''<Summary>
        '' Key and Text (Short Descriptor)
        ''<Summary / >
        Public Const KeyAndTextshort As String = "E"
        ''
        ''<Summary>
        '' Key and Text (Medium Descriptor)
        ''<Summary / >
        Public Const KeyAndTextMiddle As String = "F"
        ''
        ''<Summary>
        '' Key and Text (Long Descriptor)
        ''<Summary / >
        Public Const KeyAndTextLong As String = "G"
    End Class
End Class
