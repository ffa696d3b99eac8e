Namespace Services.Search

    ''' <summary>
    ''' Values run from zero in declaration order; add new members only at the end.
    ''' </summary>
    Public Enum IncludeType
        All
        Any
        Exact
        Without
        Between
        FreeText
        Phrase
    End Enum

    Public Structure SearchResult
        Dim EntryId As Integer
        Dim Rank As Single
    End Structure

End Namespace
