' Runs one query against a Lucene index when the object is built and exposes the sorted hits as a
' forward-only IDataReader with five columns: SearchId, EntryId, Rank, Extract and Hits. The
' constructor opens the index directory read-only, parses the query text against the "contents"
' field, and sorts by the stored "entryid" field, taking the direction and result cap from the
' portal's provider settings. Read advances through hits.scoreDocs and loads each stored document
' into doc, skipping neighbouring hits that share an entry id. The column accessors then read from
' scoreDoc, doc and the highlighter. Close or Dispose releases the searcher and its reader.
Imports System.Data
Imports Welnovel.Lucene.Net.Analysis
Imports Welnovel.Lucene.Net.Analysis.Standard
Imports Welnovel.Lucene.Net.Documents
Imports Welnovel.Lucene.Net.Index
Imports Welnovel.Lucene.Net.QueryParsers
Imports Welnovel.Lucene.Net.Search
Imports Welnovel.Lucene.Net.Highlight
Imports Welnovel.Lucene.Net.Util
Imports Welnovel.Lucene.Net.Store

Namespace Services.Search.LuceneSearchProvider

    Public Class SearchResultReader
        Implements IDataReader


        ''' <summary>
        ''' The constructor opens the reader, and Close shuts it after the searcher that wraps it.
        ''' </summary>
        Dim reader As IndexReader = Nothing
        Dim searcher As Searcher = Nothing
        Dim analyzer As Analyzer = Nothing
        Dim parser As QueryParser = Nothing
        Dim query As Query = Nothing

        ''' <summary>
        ''' Built after the search from the same parsed query, so the Extract column marks only the
        ''' terms of this search.
        ''' </summary>
        Dim highlighter As Highlighter = Nothing
        ''' <summary>
        ''' Starts at -1 so the first call to Read moves to position 0 before it loads anything.
        ''' </summary>
        Dim current As Integer = -1
        Dim length As Integer = 0

        ''' <summary>
        ''' Stays Nothing if setup fails before the search runs; Read and RecordsAffected then
        ''' report no rows.
        ''' </summary>
        Dim hits As TopDocs = Nothing
        ''' <summary>
        ''' scoreDoc and doc hold the current row and are valid only after Read has returned True.
        ''' </summary>
        Dim scoreDoc As Lucene.Net.Search.ScoreDoc = Nothing
        Dim doc As Document = Nothing

        'Columns: SearchId String, EntryId Int32, Rank Single, Extract String, Hits Int32

        Sub New(ByVal PortalId As Integer, ByVal IndexDirectory As Directory, queryToParse As String, ByVal searchId As String)
            ' Loaded before the Try, so a failure here reaches the caller, while later setup
            ' failures are swallowed by the empty Catch.
            Dim _providerSettings As ProviderSettings = ProviderSettings.GetProviderSettings(PortalId)
            Try

                _searchId = searchId

                ' The second argument opens the index read-only, since this reader only searches.
                reader = IndexReader.Open(IndexDirectory, True)

                searcher = New IndexSearcher(reader)
                analyzer = New StandardAnalyzer(Version.LUCENE_29)

                parser = New QueryParser(Version.LUCENE_29, "contents", analyzer)
                query = parser.Parse(queryToParse)


                ' Sorting on entryid as an integer keeps hits for the same entry next to each
                ' other, which lets Read drop repeats by comparing only with the previous row. For
                ' example, entry ids 7, 3, 7 sorted ascending become 3, 7, 7, and Read yields 3
                ' and 7.
                Dim sort As New Sort(New SortField("entryid", SortField.INT, _providerSettings.SearchDescending))
                ' No filter is used, and at most MaxContentsSearchResults top documents are kept
                ' in scoreDocs.
                hits = searcher.Search(query, Nothing, _providerSettings.MaxContentsSearchResults, sort)

                highlighter = New Highlighter(New SimpleHTMLFormatter("<strong>", "</strong>"), New QueryScorer(query))
                ' Splits the stored contents into fragments of about 200 characters before they
                ' are scored for the Extract column.
                highlighter.SetTextFragmenter(New SimpleFragmenter(200))

            Catch ex As System.Exception

            End Try
        End Sub

        Public Sub Close() Implements IDataReader.Close
            If searcher IsNot Nothing Then
                searcher.Close()
            End If
            If reader IsNot Nothing Then
                reader.Close()
            End If
        End Sub

        Public ReadOnly Property Depth As Integer Implements IDataReader.Depth
            Get
                Return 0
            End Get
        End Property

        Public Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
            Return Nothing
        End Function

        Public ReadOnly Property IsClosed As Boolean Implements IDataReader.IsClosed
            Get
                Return False
            End Get
        End Property

        Public Function NextResult() As Boolean Implements IDataReader.NextResult
            ' There is only one result set; rows are advanced by Read.
            Return False
        End Function

        Public Function Read() As Boolean Implements IDataReader.Read
            ' Increments before any check, so each call, including each recursive skip, uses up
            ' one position.
            current += 1

            If hits Is Nothing Then
                Return False
            Else
                Try
                    If current < hits.totalHits Then

                        scoreDoc = hits.scoreDocs(current)
                        doc = searcher.Doc(scoreDoc.doc)

                        ' GetInt64(1) parses the stored entryid of the document just loaded, and
                        ' the result is compared with the id of the last row returned.
                        If GetInt64(1) = _lastEntryId Then
                            ' Recurses to move past a repeated entry, so the caller only sees the
                            ' first hit for each entry id.
                            Return Read()
                        Else

                            _lastEntryId = GetInt64(1)
                            Return True
                        End If
                    End If
                    ' Running past the end, or any exception while loading or parsing, ends the
                    ' reader with False.
                    Return False
                Catch ex As Exception

                    Return False
                End Try
            End If
        End Function

        Public ReadOnly Property RecordsAffected As Integer Implements IDataReader.RecordsAffected
            Get
                If hits Is Nothing Then
                    Return 0
                End If
                ' The total count of matching documents from the search, which can be larger than
                ' the number of rows Read returns because of the result cap and skipped repeats.
                Return hits.totalHits
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer Implements IDataRecord.FieldCount
            Get
                ' Matches ordinals 0 to 4, which GetName, GetOrdinal and the Item properties use.
                Return 5
            End Get
        End Property

        Public Function GetBoolean(i As Integer) As Boolean Implements IDataRecord.GetBoolean
            Return False
        End Function

        Public Function GetByte(i As Integer) As Byte Implements IDataRecord.GetByte
            Return Nothing
        End Function

        Public Function GetBytes(i As Integer, fieldOffset As Long, buffer() As Byte, bufferoffset As Integer, length As Integer) As Long Implements IDataRecord.GetBytes
            Return Nothing
        End Function

        Public Function GetChar(i As Integer) As Char Implements IDataRecord.GetChar
            Return Nothing
        End Function

        Public Function GetChars(i As Integer, fieldoffset As Long, buffer() As Char, bufferoffset As Integer, length As Integer) As Long Implements IDataRecord.GetChars
            Return Nothing
        End Function

        Public Function GetData(i As Integer) As IDataReader Implements IDataRecord.GetData
            Return Nothing
        End Function

        Public Function GetDataTypeName(i As Integer) As String Implements IDataRecord.GetDataTypeName
            ' Agrees with GetFieldType; an ordinal outside 0 to 4 returns Nothing.
            Select Case i
                Case 1, 4
                    Return GetType(Int32).ToString
                Case 2
                    Return GetType(Single).ToString
                Case 0, 3
                    Return GetType(String).ToString
            End Select
            Return Nothing
        End Function

        Public Function GetDateTime(i As Integer) As Date Implements IDataRecord.GetDateTime
            Return Nothing
        End Function

        Public Function GetDecimal(i As Integer) As Decimal Implements IDataRecord.GetDecimal
            Return Nothing
        End Function

        Public Function GetDouble(i As Integer) As Double Implements IDataRecord.GetDouble
            Select Case i
                Case 2
                    ' Widens the Single score from the current hit; other ordinals return 0.
                    Return CType(scoreDoc.score, Double)
            End Select
            Return Nothing
        End Function

        Public Function GetFieldType(i As Integer) As Type Implements IDataRecord.GetFieldType
            Select Case i
                Case 1, 4
                    Return GetType(Int32)
                Case 2
                    Return GetType(Single)
                Case 0, 3
                    Return GetType(String)
            End Select
            Return Nothing
        End Function

        Public Function GetFloat(i As Integer) As Single Implements IDataRecord.GetFloat
            Select Case i
                Case 2
                    Return scoreDoc.score
            End Select
            Return Nothing
        End Function

        Public Function GetGuid(i As Integer) As System.Guid Implements IDataRecord.GetGuid
            Return Nothing
        End Function

        Public Function GetInt16(i As Integer) As Short Implements IDataRecord.GetInt16
            Select Case i
                Case 1
                    ' Int16.Parse throws OverflowException for entry ids above 32767.
                    Return Int16.Parse(doc.Get("entryid"))
            End Select
            Return Nothing
        End Function

        Public Function GetInt32(i As Integer) As Integer Implements IDataRecord.GetInt32
            Select Case i
                Case 1
                    Return Int32.Parse(doc.Get("entryid"))
            End Select
            Return Nothing
        End Function

        Public Function GetInt64(i As Integer) As Long Implements IDataRecord.GetInt64
            Select Case i
                Case 1
                    Return Int64.Parse(doc.Get("entryid"))
            End Select
            Return Nothing
        End Function

        Public Function GetName(i As Integer) As String Implements IDataRecord.GetName
            Select Case i
                Case 0
                    Return "SearchId"
                Case 1
                    Return "EntryId"
                Case 2
                    Return "Rank"
                Case 3
                    Return "Extract"
                Case 4
                    Return "Hits"
            End Select
            Return Nothing
        End Function

        Public Function GetOrdinal(name As String) As Integer Implements IDataRecord.GetOrdinal
            ' Names are matched case-insensitively. An unknown name returns Nothing, which becomes
            ' 0 as an Integer, the SearchId ordinal.
            Select Case name.ToLower
                Case "searchid"
                    Return 0
                Case "entryid"
                    Return 1
                Case "rank"
                    Return 2
                Case "extract"
                    Return 3
                Case "hits"
                    Return 4
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Passed in by the caller and returned unchanged for every row.
        ''' </summary>
        Private _searchId As String = ""
        ''' <summary>
        ''' Starts at -1 so the first hit is never treated as a repeat unless its entry id is -1.
        ''' </summary>
        Private _lastEntryId As Long = -1

        Public Function GetString(ByVal i As Integer) As String Implements IDataRecord.GetString
            Select Case i
                Case 0
                    Return _searchId
                Case 1
                    Return doc.Get("entryid")
                Case 2
                    ' A score that is not greater than zero, including NaN, is reported as "0".
                    If scoreDoc.score > 0 Then
                        Return scoreDoc.score.ToString
                    Else
                        Return "0"
                    End If
                Case 3
                    ' Takes up to three of the best highlighted fragments of the stored contents
                    ' and joins them. For example, fragments "a" and "b" become "a ... b", with
                    ' matched terms wrapped in strong tags.
                    Return String.Join(" ... ", highlighter.GetBestFragments(analyzer, doc.Get("contents"), 3))
                Case 4
                    ' Each returned row counts as one hit.
                    Return "1"
            End Select
            Return Nothing
        End Function

        Public Function GetValue(i As Integer) As Object Implements IDataRecord.GetValue
            Select Case i
                Case 0
                    Return _searchId
                Case 1
                    ' Returns a boxed Int32 to match the type that GetFieldType reports for
                    ' EntryId.
                    Return Int32.Parse(doc.Get("entryid"))
                Case 2
                    If scoreDoc.score > 0 Then
                        Return scoreDoc.score
                    Else
                        Return 0
                    End If
                Case 3
                    Return String.Join(" ... ", highlighter.GetBestFragments(analyzer, doc.Get("contents"), 3))
                Case 4
                    Return 1
            End Select
            Return Nothing
        End Function

        Public Function GetValues(values() As Object) As Integer Implements IDataRecord.GetValues
            Return Nothing
        End Function

        Public Function IsDBNull(i As Integer) As Boolean Implements IDataRecord.IsDBNull
            Return Nothing
        End Function

        Default Public ReadOnly Property Item(i As Integer) As Object Implements IDataRecord.Item
            Get
                ' Uses the same ordinal mapping as GetValue.
                Select Case i
                    Case 0
                        Return _searchId
                    Case 1
                        Return Int32.Parse(doc.Get("entryid"))
                    Case 2
                        If scoreDoc.score > 0 Then
                            Return scoreDoc.score
                        Else
                            Return 0
                        End If
                    Case 3
                        Return String.Join(" ... ", highlighter.GetBestFragments(analyzer, doc.Get("contents"), 3))
                    Case 4
                        Return 1
                End Select
                Return Nothing
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object Implements IDataRecord.Item
            Get
                ' Matches column names case-insensitively, like GetOrdinal; an unknown name
                ' returns Nothing.
                Select Case name.ToLower
                    Case "searchid"
                        Return _searchId
                    Case "entryid"
                        Return Int32.Parse(doc.Get("entryid"))
                    Case "rank"
                        If scoreDoc.score > 0 Then
                            Return scoreDoc.score
                        Else
                            Return 0
                        End If
                    Case "extract"
                        Return String.Join(" ... ", highlighter.GetBestFragments(analyzer, doc.Get("contents"), 3))
                    Case "hits"
                        Return 1
                End Select
                Return Nothing
            End Get
        End Property

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Close runs only on the first call made with disposing set to True. The flag is set
            ' either way, so later calls do nothing.
            If Not Me.disposedValue Then
                ' Close releases the searcher and reader; then the references are dropped.
                If disposing Then
                    Close()
                    highlighter = Nothing
                    scoreDoc = Nothing
                    doc = Nothing
                    hits = Nothing
                    reader = Nothing
                    searcher = Nothing
                    analyzer = Nothing
                    parser = Nothing
                    query = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            ' Dispose has already released the resources, so finalization is suppressed.
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
