' Holds one search condition on a field, either a text match or a start and end range, together
' with how it is included. Clone returns a copy, optionally with new search text.
Namespace Services.Search
    Public Structure SearchTerm
        Public Field As String
        Public SearchString As String
        Public StartValue As String
        Public EndValue As String
        Public Inclusion As IncludeType

        ''' <summary>
        ''' SearchTerm is a structure, so assignment also copies it; Clone makes the copy explicit.
        ''' </summary>
        Public Function Clone() As SearchTerm
            Return New SearchTerm With {
                    .EndValue = EndValue,
                    .Field = Field,
                    .Inclusion = Inclusion,
                    .SearchString = SearchString,
                    .StartValue = StartValue
                    }
        End Function

        ''' <summary>
        ''' All other fields carry over, so a term keeps its field, range and inclusion under
        ''' rewritten search text.
        ''' </summary>
        Public Function Clone(newSearchString As String) As SearchTerm
            Return New SearchTerm With {
                    .EndValue = EndValue,
                    .Field = Field,
                    .Inclusion = Inclusion,
                    .SearchString = newSearchString,
                    .StartValue = StartValue
                    }
        End Function


    End Structure

End Namespace
