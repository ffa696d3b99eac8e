' Defines the search match modes and a result record pairing an entry id with a rank. The extra
' names are aliases for the seven base values, so, for example, MustNot equals Exact and AnyWords
' equals Any.
Namespace Services.Search

    Public Enum IncludeType
        All
        Any
        Exact
        Without
        Between
        FreeText
        Phrase
        ' Names of the older providers, by the value they stand for.
        AllWords = All
        AnyWord = Any
        AnyWords = Any
        ExactPhrase = Exact
        RegExp = Without
        Must = All
        MayBe = Any
        MustNot = Exact
        Special = Without
        None = Without
        NotWords = Without
        PartialOK = Between
        Intelligent = FreeText
    End Enum

    ''' <summary>
    ''' A value type, so copies hold their own EntryId and Rank.
    ''' </summary>
    Public Structure SearchResult
        Dim EntryId As Integer
        Dim Rank As Single
    End Structure

End Namespace
