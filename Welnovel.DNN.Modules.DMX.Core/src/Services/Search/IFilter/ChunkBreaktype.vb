' Numbers 0 to 4 for the IFilter chunk break kinds: none, word, sentence, paragraph and chapter.
Namespace Services.Search.IFilter
    Public Enum ChunkBreaktype
        CHUNK_NO_BREAK = 0
        CHUNK_EOW = 1
        CHUNK_EOS = 2
        CHUNK_EOP = 3
        CHUNK_EOC = 4
    End Enum
End Namespace
