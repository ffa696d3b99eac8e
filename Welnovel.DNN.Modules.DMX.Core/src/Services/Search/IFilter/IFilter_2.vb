' ChunkState uses single bits (1, 2, 4) so values can be combined. FilterFlags holds one flag for
' OLE properties.
Namespace Services.Search.IFilter
    Public Enum ChunkState
        CHUNK_TEXT = &H1
        CHUNK_VALUE = &H2
        CHUNK_FILTER_OWNED_VALUE = &H4
    End Enum

    <Flags()> _
    Public Enum FilterFlags
        IFILTER_FLAGS_OLE_PROPERTIES = 1
    End Enum
End Namespace
