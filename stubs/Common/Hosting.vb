' Stand-in for the maker's host-tool interface (dramevel.bi.et.common.BExTools.IReportDesigner, what a
' host calls to run the designer), the web application designer's data-source exchange
' (WAD.hosted) and the query-model enums and member type of the analyzer API
' (dramevel.bi.et.analyzer.api).
Namespace dramevel.bi.et.common.BExTools

    Public Interface IReportDesigner
        Property ReportName() As String
        Property ReportText() As String
        Property ReportHeight() As Integer
        Property ReportWidth() As Integer
        ''' <summary>Holds WAD.hosted.IMultiDataProviderHostedForm.DataSource elements.</summary>
        Property DATA_SOURCES_MAPPING() As System.Array
        Property HeaderFooterVisible() As Boolean
        Property InitialPage() As Integer
        Sub Run()
        Sub Run(ByVal iOfflinemode As Boolean)
        Sub Run(ByVal iQuery As String, ByVal iInfoProvider As String)
        Sub Run(ByVal iQueryView As String)
        Function RunFromWAD() As DialogResult
    End Interface

End Namespace

' In the root namespace: the program writes "wad.hosted...", which reaches WAD.hosted as long as no
' namespace dramevel.bi.et.WAD exists.
Namespace WAD.hosted

    Public Interface IMultiDataProviderHostedForm

        ''' <summary>One data provider exchanged with the host, carrying the host's cookie.</summary>
        Class DataSource
            Public Enum EnumDPType
                QUERY = 0
                QUERY_VIEW = 1
            End Enum

            Public Property DPType() As EnumDPType
            Public Property TechName() As String
            Public Property Text() As String
            Public Property Cookie() As Object
        End Class

    End Interface

End Namespace

Namespace dramevel.bi.et.analyzer.api

    Public Class BExDimension
        ''' <summary>Persisted by number in the report XML.</summary>
        Public Enum BExAxis
            ROWS = 0
            COLUMN = 1
        End Enum

        ''' <summary>1-based position of a dimension on its axis.</summary>
        Public Enum BExPosition
            FIRST = 1
        End Enum
    End Class

    Public Class BExMember
        Public Property Member() As String
        Public Property Position() As Integer
        Public Property Text() As String
    End Class

End Namespace
