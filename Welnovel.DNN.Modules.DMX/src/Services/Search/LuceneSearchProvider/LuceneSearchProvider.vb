' Indexes file entries into a per-portal Lucene index kept on disk under the portal home
' directory, and turns search terms into Lucene query strings that SearchResultReader runs against
' that index. Each add builds a document with exact-match id fields, adds extracted text when the
' file type and size allow, then writes it through a stemming writer chosen from the current
' culture and through a standard-analyzer writer. Each writer is opened, committed and closed for
' a single document, so only one holds the index at a time. Removal deletes by the id term, and
' Maintenance clears old extracted files from each portal's Temp folder.
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.Lucene.Net.Analysis.Snowball
Imports Welnovel.Lucene.Net.Analysis.Standard
Imports Welnovel.Lucene.Net.Documents
Imports Welnovel.Lucene.Net.Index
Imports Welnovel.Lucene.Net.QueryParsers
Imports Welnovel.Lucene.Net.Search
Imports Welnovel.Lucene.Net.Store
Imports Welnovel.Lucene.Net.Util
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities

Namespace Services.Search.LuceneSearchProvider
  Public Class LuceneSearchProvider
    Inherits SearchProvider

    ''' <summary>
    ''' The [HOMEDIRECTORY] placeholder is replaced with the portal's home directory in
    ''' LuceneBasePath.
    ''' </summary>
    Dim _luceneBasePathPattern As String = "[HOMEDIRECTORY]/DMX/Lucene/"
    ''' <summary>
    ''' 100 * 1024 * 1024 = 104,857,600 bytes; a file this size or larger is still indexed by its id
    ''' fields, but no text is extracted from it.
    ''' </summary>
    Dim _maxFileLength As Long = 100 * 1024 * 1024
    ''' <summary>
    ''' Stays -1 until the ProviderID setter assigns a value.
    ''' </summary>
    Dim _providerId As Integer = -1

    ''' <summary>
    ''' Builds the key stored in the "id" field, which RemoveDocument matches exactly. Portal 0,
    ''' entry 42, version 3 with LastVersionId -1 gives "0-42-3"; with LastVersionId 40 it gives
    ''' "0-40-3".
    ''' </summary>
    Private Function DocumentId(ByVal Entry As EntryInfo) As String
      If Entry.LastVersionId = -1 Then
        Return Entry.PortalId.ToString & "-" & Entry.EntryId.ToString & "-" & Entry.Version.ToString
      Else
        Return Entry.PortalId.ToString & "-" & Entry.LastVersionId.ToString & "-" & Entry.Version.ToString
      End If
    End Function

    Private ReadOnly Property LuceneBasePath(ByVal PortalId As Integer) As String
      Get
        Dim _luceneBasePath As String = String.Empty
        ' The local variable starts empty, so this branch runs on every call; only the DataCache
        ' entry keyed per portal saves rebuilding the path.
        If String.IsNullOrEmpty(_luceneBasePath) Then
          Try
            ' Any failure while reading the cache is ignored, and the path is built from the
            ' pattern instead.
            _luceneBasePath = CStr(DataCache.GetCache("IndexBasePath" & PortalId.ToString))
          Catch ex As Exception

          End Try

          If String.IsNullOrEmpty(_luceneBasePath) Then
            _luceneBasePath = _luceneBasePathPattern
            If _luceneBasePath.Contains("[HOMEDIRECTORY]") Then
              Dim Portal As DotNetNuke.Entities.Portals.PortalInfo = (New DotNetNuke.Entities.Portals.PortalController).GetPortal(PortalId)
              _luceneBasePath = _luceneBasePath.Replace("[HOMEDIRECTORY]", Portal.HomeDirectory)
            End If
            ' The default pattern has no [PORTALID], so this replacement only matters for a
            ' pattern that contains it.
            _luceneBasePath = _luceneBasePath.Replace("[PORTALID]", PortalId.ToString)
            _luceneBasePath = _luceneBasePath.Replace("\", "/")
            ' A path that is not rooted is treated as relative to the application root.
            ' Example: home directory "Portals/0" gives "Portals/0/DMX/Lucene/", then
            ' that path under ApplicationMapPath.
            If Not Path.IsPathRooted(_luceneBasePath) Then
              _luceneBasePath = Path.Combine(DotNetNuke.Common.Globals.ApplicationMapPath, _luceneBasePath)
            End If
            ' Callers append "Index/" or "Temp/" directly, so the trailing slash must be present.
            If Not _luceneBasePath.EndsWith("/") Then _luceneBasePath &= "/"
            DataCache.SetCache("IndexBasePath" & PortalId.ToString, _luceneBasePath)
          End If
        End If
        ' This runs even when the path came from the cache, so a deleted folder is recreated on
        ' the next access.
        If Not System.IO.Directory.Exists(_luceneBasePath) Then
          System.IO.Directory.CreateDirectory(_luceneBasePath)
        End If
        Return _luceneBasePath
      End Get
    End Property

    Private Function IndexDirectoryLocation(ByVal PortalId As Integer) As String
      ' The folder is created if it is missing, so opening the FSDirectory and calling
      ' ClearPortalIndex both get a path that exists.
      Dim strIndexDirectoryLocation As String = LuceneBasePath(PortalId) & "Index/"
      If Not System.IO.Directory.Exists(strIndexDirectoryLocation) Then
        System.IO.Directory.CreateDirectory(strIndexDirectoryLocation)
      End If
      Return strIndexDirectoryLocation
    End Function

    Private ReadOnly Property IndexDirectory(ByVal PortalId As Integer) As Welnovel.Lucene.Net.Store.Directory
      Get
        ' Opens a new FSDirectory on every access rather than reusing one.
        Return FSDirectory.Open(New DirectoryInfo(IndexDirectoryLocation(PortalId)))
      End Get
    End Property

    Private ReadOnly Property TempDirectory(ByVal PortalId As Integer) As String
      Get
        ' Holds files extracted from storage for text extraction; Maintenance deletes those not
        ' named with today's date.
        Dim strTempDirectoryLocation As String = LuceneBasePath(PortalId) & "Temp/"
        If Not System.IO.Directory.Exists(strTempDirectoryLocation) Then
          System.IO.Directory.CreateDirectory(strTempDirectoryLocation)
        End If
        Return strTempDirectoryLocation
      End Get
    End Property

    Private Function CreateIndexDocument(ByVal Entry As EntryInfo) As Document

      Dim objdoc As New Document

      ' NOT_ANALYZED keeps the whole id as one term, which the Term("id", ...) delete in
      ' RemoveDocument depends on.
      objdoc.Add(New Field("id", DocumentId(Entry).ToString() _
                 , Field.Store.YES _
                 , Field.Index.NOT_ANALYZED))

      objdoc.Add(New Field("entryid" _
                            , Entry.EntryId.ToString() _
                            , Field.Store.YES _
                            , Field.Index.NOT_ANALYZED))
      Return objdoc
    End Function

    Private Function EscapeSpecialChars(ByVal input As String) As String
      ' Matches each single Lucene special character, or a doubled && or ||; the replacement puts
      ' a backslash before the match, so "a+b" becomes "a\+b".
      Dim specialChars As String = "[\\\:\?\*\~\""\^\[\]\(\){}!\+-]|[&\|]{2}"
      Return Regex.Replace(input, specialChars, "\$0")
    End Function

    ''' <summary>
    ''' Indexes a file that is already on disk at filePath; entries that are not files are ignored.
    ''' </summary>
    Public Overrides Sub AddDocument(ByVal Entry As EntryInfo, filePath As String)
      If Entry.IsFile Then
        Try

          'Create Index Document
          Dim objdoc As Document = CreateIndexDocument(Entry)

          ' Entries whose type does not start with "File", or that reach the size limit, take the
          ' Else branch and are indexed with only the id fields.
          If Entry.EntryType.StartsWith("File") AndAlso Entry.FileSize < _maxFileLength Then
            Try
              ' The content handler is chosen from the extension of filePath, not from the entry's
              ' original file name.
              Select Case Path.GetExtension(filePath).ToLower
                Case ".txt", ".htm", ".html", ".xml"
                  Using sr As New StreamReader(filePath)
                    objdoc.Add(New Field("contents" _
                                           , sr.ReadToEnd() _
                                           , Field.Store.YES _
                                           , Field.Index.ANALYZED _
                                           , Field.TermVector.WITH_POSITIONS_OFFSETS))
                  End Using
                Case ".jpg", ".gif", ".png", ".avi", ".mpg", ".bmp"
                  '' Support for filtering out irrelevant file types, keeps index smaller and and shorter crawling time.
                  Exit Sub
                Case Else
                  Dim contents As String = ""
                  Dim errorMessage As String = ""
                  If SearchController.TryGetContents(Entry, filePath, contents, errorMessage) Then
                    objdoc.Add(New Field("contents" _
                                         , contents _
                                         , Field.Store.YES _
                                         , Field.Index.ANALYZED _
                                         , Field.TermVector.WITH_POSITIONS_OFFSETS))
                  Else
                    ' Throwing sends the failure to the inner catch, which logs it; the document
                    ' is then still indexed, but without contents.
                    Throw New Exception(errorMessage)
                  End If
              End Select
            Catch ex As Exception
              LoggingController.LogMessage(Entry.PortalId, LogApplications.[SEARCH], ex, SimpleLogger.Level.Error, "Failed to add contents of file {0}", Entry.Title)
            End Try
            ' The localized writer goes first and is closed inside AddDocumentToIndex before the
            ' default writer opens the same directory, since Lucene allows one writer per index at
            ' a time.
            Dim LocalizedWriter As IndexWriter = GetLocalizedIndexWriter(Entry.PortalId)
            AddDocumentToIndex(LocalizedWriter, objdoc)

            ' Both writers target the same index directory, so each one adds this document once.
            Dim DefaultWriter As IndexWriter = GetDefaultIndexWriter(Entry.PortalId)
            AddDocumentToIndex(DefaultWriter, objdoc)
          Else
            Dim LocalizedWriter As IndexWriter = GetLocalizedIndexWriter(Entry.PortalId)
            AddDocumentToIndex(LocalizedWriter, objdoc)

            Dim DefaultWriter As IndexWriter = GetDefaultIndexWriter(Entry.PortalId)
            AddDocumentToIndex(DefaultWriter, objdoc)
          End If
        Catch ex As Exception
          LoggingController.LogMessage(Entry.PortalId, LogApplications.[SEARCH], ex, SimpleLogger.Level.Error, "Indexer exception in AddDocument(Entry, String)")
        End Try
      End If

    End Sub

    ''' <summary>
    ''' Same flow as the overload above, but the content comes from the storage provider instead of
    ''' a path the caller supplies.
    ''' </summary>
    Public Overrides Sub AddDocument(ByVal Entry As EntryInfo)
      If Entry.IsFile Then
        Try

          'Create Index Document
          Dim objdoc As Document = CreateIndexDocument(Entry)

          If Entry.EntryType.StartsWith("File") AndAlso Entry.FileSize < _maxFileLength Then
            Try
              Try
                ' The extension is taken from OriginalFileName because the stored entry has no
                ' local path.
                Select Case Path.GetExtension(Entry.OriginalFileName).ToLower
                  Case ".txt", ".htm", ".html", ".xml"
                    Using sr As New StreamReader(StorageController.RetrieveFile(Entry))
                      objdoc.Add(New Field("contents" _
                                           , sr.ReadToEnd() _
                                           , Field.Store.YES _
                                           , Field.Index.ANALYZED _
                                           , Field.TermVector.WITH_POSITIONS_OFFSETS))
                    End Using
                  Case ".jpg", ".gif", ".png", ".avi", ".mpg", ".bmp"
                    '' Support for filtering out irrelevant file types, keeps index smaller and and shorter crawling time.
                    Exit Sub
                  Case Else
                    ' The temp name is "fileout" plus the current date as yyyyMMdd, plus a random
                    ' string and the original extension; Maintenance keeps files whose names start
                    ' with today's "fileout" date prefix.
                    Dim fileName As String = StorageController.WriteFileToDisk(Entry.PortalId, Entry.Entry, Entry.StorageProviderID, TempDirectory(Entry.PortalId) & "fileout" & String.Format("{0:yyyyMMdd}", Now) & Common.Globals.RandomString(5, 7) & Path.GetExtension(Entry.OriginalFileName))
                    Dim contents As String = ""
                    Dim errorMessage As String = ""
                    If SearchController.TryGetContents(Entry, fileName, contents, errorMessage) Then
                      objdoc.Add(New Field("contents" _
                                           , contents _
                                           , Field.Store.YES _
                                           , Field.Index.ANALYZED _
                                           , Field.TermVector.WITH_POSITIONS_OFFSETS))
                    Else
                      ' This throw also skips the File.Delete below, so a file whose extraction
                      ' failed stays in Temp until Maintenance removes it on a later day.
                      Throw New Exception(errorMessage)
                    End If

                    ' A failed delete is logged and does not stop indexing.
                    Try
                      File.Delete(fileName)
                    Catch ex As Exception
                      LoggingController.LogMessage(Entry.PortalId, LogApplications.[SEARCH], ex, SimpleLogger.Level.Error, "Could not delete {0}", fileName)
                    End Try
                End Select
              Catch ex As Exception
                LoggingController.LogMessage(Entry.PortalId, LogApplications.[SEARCH], ex, SimpleLogger.Level.Error, "Failed to add contents of file {0}", Entry.Title)
              End Try
              Dim LocalizedWriter As IndexWriter = GetLocalizedIndexWriter(Entry.PortalId)
              AddDocumentToIndex(LocalizedWriter, objdoc)

              Dim DefaultWriter As IndexWriter = GetDefaultIndexWriter(Entry.PortalId)
              AddDocumentToIndex(DefaultWriter, objdoc)
            Catch ex As Exception
              LoggingController.LogMessage(Entry.PortalId, LogApplications.[SEARCH], ex, SimpleLogger.Level.Error, "Indexer exception in AddDocument")
            End Try
          Else
            Dim LocalizedWriter As IndexWriter = GetLocalizedIndexWriter(Entry.PortalId)
            AddDocumentToIndex(LocalizedWriter, objdoc)

            Dim DefaultWriter As IndexWriter = GetDefaultIndexWriter(Entry.PortalId)
            AddDocumentToIndex(DefaultWriter, objdoc)
          End If

        Catch ex As Exception
          LoggingController.LogMessage(Entry.PortalId, LogApplications.[SEARCH], ex, SimpleLogger.Level.Error, "Indexer exception in AddDocument(Entry)")
        End Try
      End If
    End Sub

    Public Overrides Sub ModifyDocument(ByVal Entry As EntryInfo)
      ' Removal must come first: both calls use the same DocumentId, so adding first would let the
      ' delete remove the new document too.
      RemoveDocument(Entry)
      AddDocument(Entry)
    End Sub

    ''' <summary>
    ''' Deletes every document whose "id" term equals this entry's DocumentId; any exception,
    ''' including a failure to get a writer, is silently ignored.
    ''' </summary>
    Public Overrides Sub RemoveDocument(ByVal Entry As EntryInfo)
      'First remove the document if it exists
      Try
        Dim LocalizedWriter As IndexWriter = GetLocalizedIndexWriter(Entry.PortalId)
        Try
          Dim tid As New Term("id", DocumentId(Entry))
          LocalizedWriter.DeleteDocuments(tid)
          ' Commit makes the deletion visible to readers before Close releases the index lock.
          LocalizedWriter.Commit()
        Finally
          If LocalizedWriter IsNot Nothing Then LocalizedWriter.Close()
        End Try
      Catch ex As Exception

      End Try
    End Sub

    ''' <summary>
    ''' Returns a text summary with one cleaning line and one count line per portal.
    ''' </summary>
    Public Overrides Function Maintenance() As String
      Dim Summary As String = ""
      ' now clean up temp directory
      'Cleanup
      Dim objportalcontroler As New DotNetNuke.Entities.Portals.PortalController
      For Each portal As DotNetNuke.Entities.Portals.PortalInfo In objportalcontroler.GetPortals
        Summary &= "Cleaning Temp Directory for portal " & portal.PortalName & vbCrLf
        Dim di As New DirectoryInfo(TempDirectory(portal.PortalID))
        'hang onto todays out folder
        Dim ofolder As String = "fileout" & String.Format("{0:yyyyMMdd}", Now)
        Dim deletedCount As Integer = 0
        ' Each file that cannot be deleted is skipped silently and is not counted.
        For Each fi As FileInfo In di.GetFiles("*.*")
          If Not fi.Name.StartsWith(ofolder) Then
            Try
              fi.Delete()
              deletedCount += 1
            Catch
            End Try
          End If
        Next
        Summary &= "Deleted " & deletedCount.ToString & " documents" & vbCrLf
      Next
      Return Summary
    End Function

    ''' <summary>
    ''' The query only ever targets the "contents" field.
    ''' </summary>
    Public Overrides Function Search(ByVal PortalId As Integer, ByVal SearchId As String, ByVal SearchTerm As SearchTerm) As IDataReader

      Dim luceneQuery As String = ""
      ' Escaping the whole string first leaves spaces alone, so the Split below still separates
      ' words.
      Dim escapedString As String = QueryParser.Escape(SearchTerm.SearchString)

      Select Case SearchTerm.Inclusion
        Case IncludeType.Must
          ' "red car" with Must becomes " AND contents:red AND contents:car".
          Dim substrings As String() = escapedString.Split(New [Char]() {" "c})
          For Each substring As String In substrings
            luceneQuery += (String.Format(" AND contents:{0}", substring))
          Next
          Exit Select
        Case IncludeType.MayBe
          Dim substrings As String() = escapedString.Split(New [Char]() {" "c})
          For Each substring As String In substrings
            luceneQuery += (String.Format(" OR contents:{0}", substring))
          Next
          Exit Select
        Case IncludeType.MustNot
          ' The whole string, with outer quotes trimmed, is searched as one quoted phrase and
          ' joined with AND like the Must terms.
          luceneQuery += (String.Format(" AND contents:""{0}""", QueryParser.Escape(SearchTerm.SearchString.Trim(""""c))))
          Exit Select
        Case IncludeType.Special
          ' Special and unknown inclusion types leave the query empty; the Trim and Mid below then
          ' leave it as "".
          Exit Select
        Case Else
          Exit Select
      End Select

      ' trim preceding AND/OR
      luceneQuery = luceneQuery.Trim
      ' Mid is 1-based, so starting at IndexOf(" ") + 2 skips the first word and its space. "AND
      ' contents:red" has IndexOf 3, so Mid starts at position 5, giving "contents:red".
      luceneQuery = Mid(luceneQuery, luceneQuery.IndexOf(" ") + 2)

      ' The reader receives the query string and the index directory and produces the results.
      Dim searchResultReader As New SearchResultReader(PortalId, IndexDirectory(PortalId), luceneQuery, SearchId)
      Return searchResultReader

    End Function

    Public Overrides Function SupportsRanking() As Boolean
      Return True
    End Function

    ''' <summary>
    ''' Returns False when the recursive delete throws, for example while an index file is still
    ''' open.
    ''' </summary>
    Public Overrides Function ClearPortalIndex(PortalId As Integer) As Boolean
      Try
        System.IO.Directory.Delete(IndexDirectoryLocation(PortalId), True)
        Return True
      Catch
        Return False
      End Try
    End Function

#Region " Private Methods "

    Private Function GetLocalizedIndexWriter(ByVal PortalId As Integer) As IndexWriter

      Dim Writer As IndexWriter = Nothing

      Try
        ' Uses the first two letters of the thread culture name, so "de-DE" selects "German". The
        ' extra codes "dk" and "se" map to Danish and Swedish as well.
        Dim Analyzer As String = Left(Thread.CurrentThread.CurrentCulture.Name, 2)
        Select Case Analyzer
          Case "dk", "da"
            Analyzer = "Danish"
          Case "nl"
            Analyzer = "Dutch"
          Case "fi"
            Analyzer = "Finnish"
          Case "fr"
            Analyzer = "French"
          Case "de"
            Analyzer = "German"
          Case "it"
            Analyzer = "Italian"
          Case "no"
            Analyzer = "Norwegian"
          Case "pt"
            Analyzer = "Portuguese"
          Case "ru"
            Analyzer = "Russian"
          Case "es"
            Analyzer = "Spanish"
          Case "se", "sv"
            Analyzer = "Swedish"
          Case "en"
            Analyzer = "English"
          Case Else
            ' No stemmer is available for other cultures, such as "ja-JP", so Nothing is returned
            ' and AddDocumentToIndex skips this writer.
            Analyzer = ""
        End Select

        If Analyzer <> "" Then
          ' create=False only opens an existing index. When no index exists yet, the exception is
          ' swallowed and Nothing is returned, so a first add is written through the default
          ' writer only.
          Writer = New IndexWriter(IndexDirectory(PortalId), New SnowballAnalyzer(Analyzer) _
                                                             , False _
                                                             , New KeepOnlyLastCommitDeletionPolicy _
                                                             , IndexWriter.MaxFieldLength.UNLIMITED)

        End If
      Catch ex As Exception
      End Try
      Return Writer
    End Function

    Private Function GetDefaultIndexWriter(ByVal PortalId As Integer) As IndexWriter
      Dim Writer As IndexWriter

      Try
        ' Opens the existing index with the standard analyzer, using the LUCENE_29 version
        ' setting.
        Writer = New IndexWriter(IndexDirectory(PortalId), New StandardAnalyzer(Welnovel.Lucene.Net.Util.Version.LUCENE_29) _
                                                          , False _
                                                          , New KeepOnlyLastCommitDeletionPolicy _
                                                          , IndexWriter.MaxFieldLength.UNLIMITED)
      Catch ex As Exception
        ' If Index not exists, we will get an exception here
        LoggingController.LogMessage(PortalId, LogApplications.[SEARCH], ex, SimpleLogger.Level.Error, "Writer exception")
        ' create=True starts a new empty index in the directory, replacing what was there, so the
        ' first add to a portal creates the index.
        Writer = New IndexWriter(IndexDirectory(PortalId), New StandardAnalyzer(Welnovel.Lucene.Net.Util.Version.LUCENE_29) _
                                                          , True _
                                                          , New KeepOnlyLastCommitDeletionPolicy _
                                                          , IndexWriter.MaxFieldLength.UNLIMITED)
      End Try

      Return Writer
    End Function

    ''' <summary>
    ''' A Nothing writer is skipped, so callers can pass the localized writer unchecked.
    ''' </summary>
    Private Sub AddDocumentToIndex(ByRef writer As IndexWriter, ByVal doc As Document)
      If writer IsNot Nothing Then
        Try
          'write the document to the index
          writer.AddDocument(doc)
          ' Commit makes the document visible to searches. The Finally block closes the writer
          ' even when the add fails, releasing the lock so the next writer can open.
          writer.Commit()
        Finally
          writer.Close()
        End Try
      End If
    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Holds the ID that was assigned; -1 means none has been set.
    ''' </summary>
    Public Overrides Property ProviderID() As Integer
      Get
        Return _providerId
      End Get
      Set(ByVal value As Integer)
        _providerId = value
      End Set
    End Property

#End Region

  End Class
End Namespace
