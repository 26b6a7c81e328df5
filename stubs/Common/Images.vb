' Stand-in for the maker's shared icon provider (dramevel.bi.et.common.BExSharedImageList) and the
' image-index enums SharedImageList and ImageKey. The art is missing: every image is a blank 16x16
' placeholder, but all indexes the program uses (up to 472) exist.
Namespace dramevel.bi.et.common

    Public NotInheritable Class BExSharedImageList
        Private Const cCount As Integer = 500
        Private Shared mList As ImageList

        Public Enum BExImage
            CHARACTERPine = 476
            STYLE_CELL
            ExpanderCollapse_9x9
            ImageNotAvailable
            iCharact
            iDelComp
            iDocInsert
            iKPIBasic
            iSlice
            iString
            iText
            iTOENZ
            iVarNotMand
            iZone
        End Enum

        ''' <summary>The 16x16 image list all ImageIndex values of the program index.</summary>
        Public Shared ReadOnly Property SmallImageList() As ImageList
            Get
                If mList Is Nothing Then
                    Dim lList As New ImageList With {.ImageSize = New Size(16, 16), .ColorDepth = ColorDepth.Depth32Bit}
                    For i As Integer = 1 To cCount
                        lList.Images.Add(New Bitmap(16, 16))
                    Next
                    mList = lList
                End If
                Return mList
            End Get
        End Property

        Public Shared Function Image(ByVal iImage As BExImage) As System.Drawing.Image
            Return SmallImageList.Images(CInt(iImage))
        End Function
    End Class

    ''' <summary>Indexes into BExSharedImageList.SmallImageList of the text-style buttons.</summary>
    Public Enum SharedImageList
        TextColor = 473
        FontBold
        FontItalic
    End Enum

    ''' <summary>Indexes into BExSharedImageList.SmallImageList of the field and format tree nodes.</summary>
    Public Enum ImageKey
        CustomFields = 490
        Filter
        FormatDefault
        FormatSpecific
        QueryFields
        ReportField
        TextElement
        Variable
    End Enum

End Namespace
