' Keeps a per-portal Lucene index of document entries and answers searches against it.
' CreateIndexDocument turns an entry into a Lucene Document, the AddDocument overloads add file
' contents when they can and write it through an IndexWriter, and RemoveDocument deletes by the
' exact "id" term that DocumentId builds. ModifyDocument relies on that shared id: it must remove
' before it adds. Both Search overloads open an IndexReader on IndexDirectory(PortalId), parse a
' query with "title" as the default field, and keep hits whose stored portal and version fields
' match. Maintenance clears old temporary files left by the extraction path of AddDocument(Entry).
#Region " Namespaces "

Imports Welnovel.DNN.Modules.DMX.Common.Security
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Modules
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports System.IO

Imports Welnovel.DNN.Modules.DMX.Business
Imports Welnovel.Lucene.Net.Documents
Imports Welnovel.Lucene.Net.Index
Imports Welnovel.Lucene.Net.Analysis
Imports Welnovel.Lucene.Net.Analysis.Standard
Imports Welnovel.Lucene.Net.Search
Imports Welnovel.Lucene.Net.QueryParsers

#End Region

''' <summary>
''' LuceneSearchProvider class.  Wrapper for Lucene indexing/search functionality
''' </summary>
''' -----------------------------------------------------------------------------
Partial Public Class LuceneSearchProvider
    Inherits SearchProvider

#Region " Private variables "
    ''' <summary>
    ''' Template for the index folder; LuceneBasePath replaces the [HOMEDIRECTORY] and [PORTALID]
    ''' tokens in it before use.
    ''' </summary>
    Private _luceneBasePathPattern As String = "[HOMEDIRECTORY]\DMX\Lucene\"
    ''' <summary>
    ''' This is 100 × 1024 × 1024 and is compared with Entry.FileSize. The test is strict, so a file
    ''' of exactly this size or larger is still indexed, but without extracted contents.
    ''' </summary>
    Dim _maxFileLength As Long = 104857600
#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Builds the key that RemoveDocument later matches exactly, for example portal 0,
    ''' LastVersionId 42 and Version 3 give "0-42-3".
    ''' </summary>
    Private Function DocumentId(ByVal Entry As EntryInfo) As String
        Return Entry.PortalId.ToString & "-" & Entry.LastVersionId.ToString & "-" & Entry.Version.ToString
    End Function

    ''' <summary>
    ''' Gets the base path of the Lucene index
    ''' </summary>
    Private ReadOnly Property LuceneBasePath(ByVal PortalId As Integer) As String
        Get
            ' The value starts empty on every call, so the block below always runs and any caching
            ' comes from the DNN data cache, not from this local.
            Dim _luceneBasePath As String = String.Empty
            If _luceneBasePath = String.Empty Then
                Try
                    ' Any exception from the cache lookup is swallowed; a miss returns Nothing,
                    ' which triggers the rebuild below.
                    _luceneBasePath = DotNetNuke.Common.Utilities.DataCache.GetCache("IndexBasePath" & PortalId.ToString())
                Catch ex As Exception
                End Try
                ' Worked case: HomeDirectory "Portals/0/" turns the pattern into
                ' "Portals/0/\DMX\Lucene\". The slash swap then gives "Portals\0\\DMX\Lucene\",
                ' and because there is no ":\" it is joined onto ApplicationMapPath.
                If _luceneBasePath Is Nothing Then
                    _luceneBasePath = _luceneBasePathPattern
                    If _luceneBasePath.Contains("[HOMEDIRECTORY]") Then
                        Dim objPortalController As New PortalController
                        Dim objPortalInfo As PortalInfo = objPortalController.GetPortal(PortalId)
                        _luceneBasePath = _luceneBasePath.Replace("[HOMEDIRECTORY]", objPortalInfo.HomeDirectory)
                    End If
                    _luceneBasePath = _luceneBasePath.Replace("[PORTALID]", PortalId.ToString)
                    _luceneBasePath = _luceneBasePath.Replace("/", "\")
                    ' A path containing a drive marker such as "C:\" counts as absolute and is
                    ' left alone; anything else is taken relative to the web application root.
                    If (Not _luceneBasePath.Contains(":\")) Then
                        _luceneBasePath = Path.Combine(DotNetNuke.Common.Globals.ApplicationMapPath, _luceneBasePath)
                    End If
                    If (Not _luceneBasePath.EndsWith("\")) Then
                        _luceneBasePath = _luceneBasePath & "\"
                    End If
                    ' The finished path is cached per portal, so later calls skip the portal
                    ' lookup and string rewriting.
                    DotNetNuke.Common.Utilities.DataCache.SetCache("IndexBasePath" & PortalId.ToString(), _luceneBasePath)
                End If
            End If
            ' Runs on every call, cache hit or not, so the folder is recreated if it was removed
            ' after caching.
            If Not Directory.Exists(_luceneBasePath) Then
                Directory.CreateDirectory(_luceneBasePath)
            End If
            Return _luceneBasePath
        End Get
    End Property


    Private Function CreateIndexDocument(ByVal Entry As EntryInfo) As Document
        Dim doc As New Document
        ' Stored untokenized, so the whole DocumentId string is a single term that
        ' RemoveDocument's Term("id", ...) can match.
        doc.Add(New Field("id", DocumentId(Entry), Field.Store.YES, Field.Index.UN_TOKENIZED))
        doc.Add(New Field("entryid", Entry.EntryId.ToString, Field.Store.YES, Field.Index.UN_TOKENIZED))
        doc.Add(New Field("author", Entry.Author, Field.Store.YES, Field.Index.TOKENIZED))
        doc.Add(New Field("entrytype", Entry.EntryType, Field.Store.YES, Field.Index.TOKENIZED))
        doc.Add(New Field("keywords", Entry.Keywords, Field.Store.YES, Field.Index.TOKENIZED))
        ' DateTools stores the time at minute resolution as a fixed-width digit string, so values
        ' compare and sort correctly as plain text.
        doc.Add(New Field("lastmodified", DateTools.DateToString(Entry.LastModified, DateTools.Resolution.MINUTE), Field.Store.YES, Field.Index.UN_TOKENIZED))
        ' Stored but not indexed: Search reads it back to compare with entryid, but no query can
        ' match on it.
        doc.Add(New Field("lastversionid", Entry.LastVersionId.ToString, Field.Store.YES, Field.Index.NO))
        doc.Add(New Field("originalfilename", Entry.OriginalFileName, Field.Store.YES, Field.Index.TOKENIZED))
        ' Untokenized, so Search's PrefixQuery on "path" compares against the full path string.
        doc.Add(New Field("path", Entry.Path, Field.Store.YES, Field.Index.UN_TOKENIZED))
        doc.Add(New Field("portalid", Entry.PortalId.ToString, Field.Store.YES, Field.Index.NO))
        doc.Add(New Field("remarks", Entry.RemarksML.ToStringConcatenated, Field.Store.YES, Field.Index.TOKENIZED))
        doc.Add(New Field("title", Entry.TitleML.ToStringConcatenated, Field.Store.YES, Field.Index.TOKENIZED))

        'Add Permissions
        Dim permissions As New EntryPermissionCollection(EntryPermissionController.GetPermissionsByEntryId(Entry.PortalId, Entry.EntryId))
        ' Adds one field per permission defined for the portal, named "permission" plus the
        ' lower-cased key. Entries therefore get a field for every portal permission, whether or
        ' not they hold it.
        For Each permission As PermissionInfo In PermissionsController.GetPermissionsByPortal(Entry.PortalId).Values
            doc.Add(New Field("permission" & permission.PermissionKey.ToLower, permissions.ToString(permission.PermissionKey), Field.Store.YES, Field.Index.TOKENIZED))
        Next

        'Add Custom Attributes
        For Each eaiCustomAttribute As EntryAttributeInfo In Entry.CustomAttributes
            ' Field names are the lower-cased attribute names. An attribute whose field cannot be
            ' built is skipped, and the rest of the document is still indexed.
            Try
                doc.Add(New Field(eaiCustomAttribute.Attribute.Name.ToLower, eaiCustomAttribute.Value, Field.Store.YES, Field.Index.TOKENIZED))
            Catch
                'Do nothing
            End Try
        Next

        Return doc
    End Function

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' The caller supplies filePath to read contents from, so no temporary copy is written or
    ''' deleted here, unlike the other overload.
    ''' </summary>
    Public Overrides Sub AddDocument(ByVal Entry As EntryInfo, ByVal filePath As String)
        Try
            Dim doc As Document = CreateIndexDocument(Entry)
            ' Only entries whose type starts with "File" and whose size is under the limit get a
            ' "contents" field; all others are indexed from metadata alone.
            If Entry.EntryType.StartsWith("File") AndAlso Entry.FileSize < _maxFileLength Then
                'If this is a file, extract and index the contents

                Try
                    ' If extraction fails, the failure is only logged in debug mode and the
                    ' document is still added without contents.
                    doc.Add(New Field("contents", Services.Search.Lucene.IFilterProcessor.Extract(filePath), Field.Store.YES, Field.Index.TOKENIZED))
                Catch ex As Exception
                    If Common.Settings.HostSettings.GetHostSettings.Debug Then
                        Services.Logging.LoggingController.SimpleLog("Failed to add contents of file " & Entry.Title, ex.Message)
                    End If
                End Try

                'Add the index entry to the Lucene Index
                Dim writer As IndexWriter
                Try
                    ' The False flag opens the existing index. If that throws, for example because
                    ' no index exists yet, the catch opens it with True, and in Lucene that
                    ' creates a fresh index in place of whatever was there.
                    writer = New IndexWriter(Me.IndexDirectory(Entry.PortalId), New StandardAnalyzer, False)
                Catch ex As Exception
                    If Common.Settings.HostSettings.GetHostSettings.Debug Then
                        Services.Logging.LoggingController.SimpleLog("Writer exception", ex.Message)
                    End If
                    writer = New IndexWriter(Me.IndexDirectory(Entry.PortalId), New StandardAnalyzer, True)
                End Try
                Try
                    writer.AddDocument(doc)
                Finally
                    ' Closing in Finally flushes the added document and releases the index write
                    ' lock even when AddDocument throws.
                    writer.Close()
                End Try
            Else
                Dim writer As IndexWriter
                Try
                    writer = New IndexWriter(Me.IndexDirectory(Entry.PortalId), New StandardAnalyzer, False)
                Catch ex As Exception
                    If Common.Settings.HostSettings.GetHostSettings.Debug Then
                        Services.Logging.LoggingController.SimpleLog("Writer exception", ex.Message)
                    End If
                    writer = New IndexWriter(Me.IndexDirectory(Entry.PortalId), New StandardAnalyzer, True)
                End Try
                Try
                    writer.AddDocument(doc)
                Finally
                    writer.Close()
                End Try
            End If

        Catch ex As Exception
            ' Every failure ends here and is logged only in debug mode, so callers never see an
            ' exception from indexing.
            If Common.Settings.HostSettings.GetHostSettings.Debug Then
                Services.Logging.LoggingController.SimpleLog("Indexer exception in AddDocument(Entry, String)", ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Gets the file bytes from storage into a temporary file first, then extracts text from that
    ''' copy; the copy is removed in the Finally below.
    ''' </summary>
    Public Overrides Sub AddDocument(ByVal Entry As EntryInfo)
        Try
            Dim doc As Document = CreateIndexDocument(Entry)
            If Entry.EntryType.StartsWith("File") AndAlso Entry.FileSize < _maxFileLength Then
                'If this is a file, extract and index the contents
                Dim uniqueName As String = ""

                Try
                    ' The name is "fileout" plus today's date as yyyyMMdd, a random string and the
                    ' original file's extension. Maintenance matches that prefix to decide which
                    ' temporary files to keep.
                    uniqueName = Storage.StorageController.WriteFileToDisk(Entry.PortalId, Entry.Entry, TempDirectory(Entry.PortalId) _
                        & "fileout" & String.Format("{0:yyyyMMdd}", Now) & Common.Globals.RandomString(5, 7) _
                        & Path.GetExtension(Entry.OriginalFileName))

                    Try
                        doc.Add(New Field("contents", Services.Search.Lucene.IFilterProcessor.Extract(uniqueName), Field.Store.YES, Field.Index.TOKENIZED))
                    Catch ex As Exception
                        If Common.Settings.HostSettings.GetHostSettings.Debug Then
                            Services.Logging.LoggingController.SimpleLog("Failed to add contents of file " & Entry.Title, ex.Message)
                        End If
                    End Try

                    'Add the index entry to the Lucene Index
                    Dim writer As IndexWriter
                    Try
                        writer = New IndexWriter(Me.IndexDirectory(Entry.PortalId), New StandardAnalyzer, False)
                    Catch ex As Exception
                        If Common.Settings.HostSettings.GetHostSettings.Debug Then
                            Services.Logging.LoggingController.SimpleLog("Writer exception", ex.Message)
                        End If
                        writer = New IndexWriter(Me.IndexDirectory(Entry.PortalId), New StandardAnalyzer, True)
                    End Try
                    Try
                        writer.AddDocument(doc)
                    Finally
                        writer.Close()
                    End Try
                Catch ex As Exception
                    If Common.Settings.HostSettings.GetHostSettings.Debug Then
                        Services.Logging.LoggingController.SimpleLog("Indexer exception in AddDocument", ex.Message)
                    End If
                Finally
                    ' Runs whether extraction and writing succeeded or not, so the temporary copy
                    ' does not outlive this call.
                    File.Delete(uniqueName)
                End Try
            Else
                Dim writer As IndexWriter
                Try
                    writer = New IndexWriter(Me.IndexDirectory(Entry.PortalId), New StandardAnalyzer, False)
                Catch ex As Exception
                    If Common.Settings.HostSettings.GetHostSettings.Debug Then
                        Services.Logging.LoggingController.SimpleLog("Writer exception", ex.Message)
                    End If
                    writer = New IndexWriter(Me.IndexDirectory(Entry.PortalId), New StandardAnalyzer, True)
                End Try
                Try
                    writer.AddDocument(doc)
                Finally
                    writer.Close()
                End Try
            End If

        Catch ex As Exception
            If Common.Settings.HostSettings.GetHostSettings.Debug Then
                Services.Logging.LoggingController.SimpleLog("Indexer exception in AddDocument(Entry)", ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: both steps use the same DocumentId, so adding first and then removing would
    ''' delete the new document too.
    ''' </summary>
    Public Overloads Overrides Sub ModifyDocument(ByVal Entry As EntryInfo)
        'This is really hacky as Lucene.net Index.Document class is not as robust as it's java counterpart
        'Delete the existing document
        RemoveDocument(Entry)

        'Add the document back in
        AddDocument(Entry)

    End Sub

    Public Overloads Overrides Sub RemoveDocument(ByVal Entry As EntryInfo)
        Dim reader As IndexReader
        Try
            ' If no reader can be opened, such as when the portal has no index yet, there is
            ' nothing to delete and the method returns quietly.
            reader = IndexReader.Open(IndexDirectory(Entry.PortalId))
        Catch ex As Exception
            'We can't open the reader, just return
            Return
        End Try
        Try
            Dim idTerm As New Term("id", DocumentId(Entry))
            Dim numDeleted As Integer
            ' Deletes every document whose "id" term equals this entry's DocumentId, so a
            ' duplicate add is removed in one call.
            numDeleted = reader.DeleteDocuments(idTerm)
        Catch ex As Exception
            If Common.Settings.HostSettings.GetHostSettings.Debug Then
                Services.Logging.LoggingController.SimpleLog("Indexer exception in RemoveDocument", ex.Message)
            End If
        Finally
            ' Closing the reader releases it and writes out the deletions it made.
            reader.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Maintains the index
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Maintenance() As String
        Dim strResult As String = ""

        'Delete old Temp Files
        Dim objPortalController As New PortalController
        ' For each portal, deletes every temporary file whose name does not start with today's
        ' "fileout" date prefix. Files written today are kept, so extractions that are still
        ' running are not disturbed.
        For Each objPortal As PortalInfo In objPortalController.GetPortals
            strResult &= "Cleaning Temp Directory for portal " & objPortal.PortalName & vbCrLf
            Dim objDI As New DirectoryInfo(TempDirectory(objPortal.PortalID))
            Dim strFilename As String = "fileout" & String.Format("{0:yyyyMMdd}", Now)
            Dim intDeleted As Integer = 0
            ' A file that cannot be deleted, for instance because it is still open, is skipped and
            ' not counted in the total.
            For Each objFI As FileInfo In objDI.GetFiles("*.*")
                If Not objFI.Name.StartsWith(strFilename) Then
                    Try
                        objFI.Delete()
                        intDeleted += 1
                    Catch
                        'do nothing
                    End Try
                End If
            Next
            strResult &= "Deleted " & intDeleted.ToString & " documents" & vbCrLf
        Next
        Return strResult
    End Function

    Public Overrides Function Search(ByVal PortalId As Integer, ByVal User As DotNetNuke.Entities.Users.UserInfo, ByVal PermissionKey As String, ByVal SearchTerms As System.Collections.Generic.List(Of SearchTerm), ByVal IncludeAllVersions As Boolean, ByVal CollectionId As Integer, ByVal MaxResults As Integer) As System.Collections.Generic.List(Of SearchResult)
        Dim strSearch As String = ""
        Dim pathQuery As Query = Nothing
        ' A positive CollectionId limits results to entries whose stored path begins with that
        ' collection's path; zero or less means no path limit.
        If CollectionId > 0 Then
            Dim strPath As String = Business.EntriesController.GetEntry(PortalId, CollectionId).Path
            pathQuery = New PrefixQuery(New Term("path", strPath))
        End If
        Dim strBody As String = ""
        ' Each term adds a join word and then field:value. Required terms use AND or OR from their
        ' Join, and excluded terms always use AND NOT.
        For Each searchItem As SearchTerm In SearchTerms
            If searchItem.Inclusion = IncludeType.Require Then
                If searchItem.Join = JoinType.And Then
                    strBody &= "AND "
                Else
                    strBody &= "OR "
                End If
            Else
                strBody &= "AND NOT "
            End If
            strBody &= searchItem.Field.ToLower & ":"
            ' A value with spaces becomes a range in brackets when it contains " TO " in any case,
            ' for example "a TO m" gives [a TO m]; otherwise it becomes a quoted phrase. A single
            ' word gets a trailing * and turns into a prefix match.
            If searchItem.SearchString.Contains(" ") Then
                If searchItem.SearchString.ToUpper.Contains(" TO ") Then
                    strBody &= "[" & searchItem.SearchString & "]"
                Else
                    strBody &= """" & searchItem.SearchString & """"
                End If
            Else
                strBody &= searchItem.SearchString & "* "
            End If
        Next
        ' Strips the leading join word, because Mid is 1-based. From "AND title:report* AND NOT
        ' author:"a b"", IndexOf(" ") is 3 and Mid starts at 5, giving "title:report* AND NOT
        ' author:"a b"". With no terms, IndexOf is -1, the body stays empty, and "()" goes to the
        ' parser.
        strBody = Mid(strBody, strBody.IndexOf(" ") + 2)
        strSearch &= "(" & strBody & ")"
        Dim sr As New List(Of SearchResult)
        Dim reader As IndexReader = Nothing
        Try
            reader = IndexReader.Open(IndexDirectory(PortalId))
            Dim idxSearcher As Searcher = New IndexSearcher(reader)
            Dim stdAnalyzer As Analyzer = New StandardAnalyzer
            ' Every clause built above names its field, so "title" is only the fallback for
            ' unqualified text.
            Dim qp As New QueryParser("title", stdAnalyzer)
            Dim q As Query = qp.Parse(strSearch)
            If pathQuery IsNot Nothing Then
                ' Both clauses are MUST, so a hit has to satisfy the parsed terms and lie under
                ' the collection path.
                Dim bq As New BooleanQuery
                bq.Add(pathQuery, BooleanClause.Occur.MUST)
                bq.Add(q, BooleanClause.Occur.MUST)
                q = bq
            End If
            Dim searchHits As Hits = idxSearcher.Search(q)

            Dim intReturn As Integer = 0
            Dim i As Integer
            For i = 0 To searchHits.Length() - 1
                ' The loop stops once MaxResults results are collected. For example, 10
                ' allows 10, and 0 returns none.
                If intReturn >= MaxResults Then Exit For
                Dim doc As Document = searchHits.Doc(i)
                ' These fields were stored as integers in text form by CreateIndexDocument and are
                ' parsed back here.
                Dim intEntry As Integer = Integer.Parse(doc.Get("entryid"))
                Dim intLast As Integer = Integer.Parse(doc.Get("lastversionid"))
                Dim intPortal As Integer = Integer.Parse(doc.Get("portalid"))
                ' Hits come in score order. With IncludeAllVersions off, only documents whose
                ' entryid equals the stored lastversionid are kept, and any hit from another
                ' portal is dropped.
                If intPortal = PortalId And (IncludeAllVersions Or intEntry = intLast) Then
                    Dim result As New SearchProvider.SearchResult
                    result.EntryId = intEntry
                    result.Rank = searchHits.Score(i)
                    sr.Add(result)
                    intReturn += 1
                End If
            Next
        Catch e As System.Exception
            'there are no documents, do nothing
        Finally
            If reader IsNot Nothing Then reader.Close()
        End Try
        Return sr
    End Function

    ''' <summary>
    ''' Parses the caller's query text as it is, so any word without a field name is searched in
    ''' "title". No collection path filter is applied.
    ''' </summary>
    Public Overrides Function Search(ByVal PortalId As Integer, ByVal User As DotNetNuke.Entities.Users.UserInfo, ByVal PermissionKey As String, ByVal RawSearch As String, ByVal IncludeAllVersions As Boolean, ByVal MaxResults As Integer) As System.Collections.Generic.List(Of SearchResult)
        Dim sr As New List(Of SearchResult)
        Dim reader As IndexReader = Nothing
        Try
            reader = IndexReader.Open(IndexDirectory(PortalId))
            Dim idxSearcher As Searcher = New IndexSearcher(reader)
            Dim stdAnalyzer As Analyzer = New StandardAnalyzer
            Dim qp As New QueryParser("title", stdAnalyzer)
            Dim q As Query = qp.Parse(RawSearch)
            Dim searchHits As Hits = idxSearcher.Search(q)

            Dim intReturn As Integer = 0
            Dim i As Integer
            For i = 0 To searchHits.Length() - 1
                ' MaxResults counts only the hits that pass the portal and version check below,
                ' not every hit that is read.
                If intReturn >= MaxResults Then Exit For
                Dim doc As Document = searchHits.Doc(i)
                Dim intEntry As Integer = Integer.Parse(doc.Get("entryid"))
                Dim intLast As Integer = Integer.Parse(doc.Get("lastversionid"))
                Dim intPortal As Integer = Integer.Parse(doc.Get("portalid"))
                If intPortal = PortalId And (IncludeAllVersions Or intEntry = intLast) Then
                    Dim result As New SearchProvider.SearchResult
                    result.EntryId = intEntry
                    result.Rank = searchHits.Score(i)
                    sr.Add(result)
                    intReturn += 1
                End If
            Next
        Catch e As System.Exception
            'there are no documents, do nothing
        Finally
            If reader IsNot Nothing Then reader.Close()
        End Try
        Return sr
    End Function

    Public Overrides Function SupportsRanking() As Boolean
        Return True
    End Function

    Public Overrides Function SupportsRawSearch() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Content search is reported as supported only when the configured trust setting is not
    ''' partial trust.
    ''' </summary>
    Public Overrides Function SupportsContentSearch() As Boolean
        Return Not Common.Settings.Configuration.GetConfiguration.PartialTrust
    End Function

#End Region

End Class

''' <summary>
''' Settings control for this provider; its load handler does nothing.
''' </summary>
Public Class LuceneSettings
    Inherits ModuleSettingsBase
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
End Class
