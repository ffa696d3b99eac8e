' Searches DMX entries by building one SQL query from the search terms and, when a term targets
' document contents, merging the SQL rows with hits from an OLE DB index catalog query. GetSQL
' adds conditions for portal, permissions, versions, collection and each term. Search runs that
' query through the DotNetNuke data provider and maps the rows to SearchResult objects. For a
' contents term the SQL condition stays neutral, and the catalog query supplies the matches and
' the rank, joined to entries by file name. ProviderSettings reads and writes the catalog name as
' a prefixed portal setting, and Search reads it on each call.
Imports System
Imports System.Data
Imports System.Web
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Cache
Imports DotNetNuke.Entities.Users
Imports OleDB.ApplicationBlocks.Data

Public Class ISRemoteSqlSearchProvider
    Inherits SearchProvider

    ''' <summary>
    ''' Returns a SELECT of EntryId, Entry and a constant Rank, with {databaseOwner} and
    ''' {objectQualifier} left as tokens in the text. Terms are chained left to right using each
    ''' term's own Join, so the first term's Join is ignored. For example, title=foo (And) then
    ''' author=bar (Or, Exclude) gives AND (EXISTS(... LIKE '%foo%' ...) OR NOT e.author LIKE
    ''' '%bar%').
    ''' </summary>
    Private Function GetSQL(ByVal PortalId As Integer, ByVal User As UserInfo, ByVal PermissionKey As String, ByVal SearchTerms As List(Of SearchTerm), ByVal IncludeAllVersions As Boolean, ByVal CollectionId As Integer, ByVal MaxResults As Integer) As String

        Dim strSQL As String

        Dim strFields As String = "e.EntryId, e.Entry"
        Dim strFromClause As String = "{objectQualifier}DMX_Entries e"
        Dim strWhereClause As String = "e.PortalId = " & PortalId.ToString

        ' Non-superusers see only entries joined to a derived set of entry ids whose grants for
        ' this permission key name the user, a role the user holds, or role -1. DISTINCT stops an
        ' entry from repeating once per matching grant.
        If User.IsSuperUser = False Then

            strFromClause &= " INNER JOIN"
            strFromClause &= " (SELECT DISTINCT ep.EntryId FROM {databaseOwner}{objectQualifier}DMX_EntryPermissions ep INNER JOIN {databaseOwner}{objectQualifier}DMX_Permissions pt ON pt.PermissionId=ep.PermissionId"
            ' A null permission key is compared as the empty string.
            strFromClause = strFromClause & " LEFT JOIN {databaseOwner}{objectQualifier}UserRoles r ON r.RoleId=ep.RoleId WHERE pt.PermissionKey='" _
                & CleanSQL(If(PermissionKey, "")) & "' AND (ep.UserId=" & User.UserID.ToString & " OR r.UserId=" & User.UserID.ToString & " OR ep.RoleId=-1)) perm ON perm.EntryId=e.EntryId"

        End If

        'Only have latest version
        If IncludeAllVersions = True Then

            ' With all versions included, any approved version row can match.
            strWhereClause &= " AND e.IsApproved=1"

        Else

            ' Otherwise only the highest Version in the entry's LastVersionId chain is kept. Only
            ' versions that are approved or owned by this user count, so an owner's newer
            ' unapproved version can take the place of the approved one.
            strWhereClause &= " AND (e.Version=(SELECT MAX(Version) FROM {databaseOwner}{objectQualifier}DMX_Entries e2 WHERE e2.LastVersionId=e.LastVersionId AND (e2.IsApproved=1 OR e2.Owner=" & User.UserID.ToString & ")))"

        End If

        ' Limits results to entries whose Path starts with the collection's path, which is the
        ' collection and everything below it.
        If CollectionId > 0 Then
            Dim ParentPath As String = Welnovel.DNN.Modules.DMX.Business.EntriesController.GetEntry(PortalId, CollectionId).Path
            strWhereClause &= " AND e.Path LIKE '" & CleanSQL(If(ParentPath, "")) & "%'"
        End If

        ' Opens the group of term conditions; the closing parenthesis is added after the loop.
        strWhereClause &= " AND ("

        Dim n As Integer = 0
        Dim AtLeastOne As Boolean = False

        Dim oTerm As SearchTerm

        For Each oTerm In SearchTerms

            If n > 0 Then
                If oTerm.Join = JoinType.And Then
                    strWhereClause &= " AND "
                Else
                    strWhereClause &= " OR "
                End If
            End If
            ' NOT negates only this term's condition, not the terms chained before it.
            If oTerm.Inclusion = IncludeType.Exclude Then
                strWhereClause &= " NOT "
            End If

            Select Case oTerm.Field.ToLower
                Case "title"

                    strWhereClause &= "EXISTS(SELECT * FROM {databaseOwner}{objectQualifier}DMX_ShortTexts st WHERE st.ObjectId=e.EntryId"
                    strWhereClause &= " AND st.[Text] LIKE '%" & CleanSQL(oTerm.SearchString) & "%' AND st.TypeKey='ENT' AND st.SubTypeKey='TITLE')"
                Case "remarks"

                    strWhereClause &= "EXISTS(SELECT * FROM {databaseOwner}{objectQualifier}DMX_LongTexts lt WHERE lt.ObjectId=e.EntryId"
                    strWhereClause &= " AND lt.[Text] LIKE '%" & CleanSQL(oTerm.SearchString) & "%' AND lt.TypeKey='ENT' AND lt.SubTypeKey='REMARKS')"
                Case "author", "keywords", "originalfilename"

                    ' The field is written into the SQL as a column of the entries table, but only
                    ' the three names listed in this Case reach it.
                    strWhereClause &= "e." & oTerm.Field & " LIKE '%" & CleanSQL(oTerm.SearchString) & "%'"
                Case "contents"

                    ' Contents matching is done against the catalog, so the SQL condition
                    ' stays neutral for this term.
                    strWhereClause &= If(oTerm.Inclusion = IncludeType.Exclude, "1=0", "1=1")
                Case Else

                    ' Any other field is treated as an attribute key. The aliases a0/ea0, a1/ea1
                    ' and so on carry the term index n, so each EXISTS subquery has its own names.
                    strWhereClause &= "EXISTS(SELECT * FROM {objectQualifier}DMX_Attributes AS a" & n.ToString
                    strWhereClause &= " INNER JOIN {objectQualifier}DMX_EntryAttributes AS ea" & n.ToString & " ON ea" & n.ToString & ".AttributeId = a" & n.ToString & ".AttributeId"
                    strWhereClause &= " WHERE a" & n.ToString & ".PortalId = " & PortalId.ToString & " AND a" & n.ToString & ".[Key] = '" & CleanSQL(oTerm.Field) & "'"
                    strWhereClause &= " AND ea" & n.ToString & ".EntryId = e.EntryId"
                    strWhereClause &= " AND ea" & n.ToString & ".Value LIKE '%" & CleanSQL(oTerm.SearchString) & "%')"

            End Select


            n += 1

        Next

        ' With no terms the group becomes (1=1) rather than empty parentheses.
        strWhereClause &= If(n = 0, "1=1)", ")")

        ' Placeholder rank of 0; Search replaces this column with catalog ranks when there is a
        ' contents term.
        strFields &= ", 0 AS Rank"

        strSQL = "SELECT "
        ' A MaxResults of zero or less means no limit. TOP cuts the SQL rows before any catalog
        ' filtering in Search, so a contents search can return fewer rows than the limit.
        If MaxResults > 0 Then
            strSQL &= "TOP " & MaxResults.ToString & " "
        End If
        strSQL = strSQL & strFields & " FROM " & strFromClause & " WHERE (" & strWhereClause & ")"

        If Welnovel.DNN.Modules.DMX.Common.Settings.HostSettings.GetHostSettings.Debug Then
            Welnovel.DNN.Modules.DMX.Common.Globals.SaveTextToFile(Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings.GetPortalSettings(PortalId).HomeDirectoryMapPath & "\LastSearchQuery.sql", strSQL)
        End If

        GetSQL = strSQL

    End Function

    ''' <summary>
    ''' Doubles single quotes so the value stays inside a SQL string literal. Callers coalesce
    ''' nullable values with If(..., "") first, because Replace on Nothing throws.
    ''' </summary>
    Private Function CleanSQL(ByVal strSQL As String) As String

        Return strSQL.Replace("'", "''")

    End Function

    Public Overrides Sub AddDocument(ByVal Entry As Welnovel.DNN.Modules.DMX.Business.EntryInfo, ByVal filePath As String)

        Try

        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Sub AddDocument(ByVal Entry As Welnovel.DNN.Modules.DMX.Business.EntryInfo)

        Try

        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Sub ModifyDocument(ByVal Entry As Welnovel.DNN.Modules.DMX.Business.EntryInfo)

        ' Removes before adding, so a modified entry is not indexed twice.
        RemoveDocument(Entry)
        AddDocument(Entry)

    End Sub

    Public Overrides Sub RemoveDocument(ByVal Entry As Welnovel.DNN.Modules.DMX.Business.EntryInfo)

        Try

        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Function Maintenance() As String

        Dim maintenanceMessage As String = ""


        Return maintenanceMessage

    End Function

    ''' <summary>
    ''' Always returns a list. If the query fails, the exception is logged and the list holds only
    ''' what was added before the failure.
    ''' </summary>
    Public Overrides Function Search(ByVal PortalId As Integer, ByVal User As UserInfo, ByVal PermissionKey As String, ByVal SearchTerms As List(Of SearchTerm), ByVal IncludeAllVersions As Boolean, ByVal CollectionId As Integer, ByVal MaxResults As Integer) As List(Of SearchResult)

        Dim searchResults As New List(Of SearchResult)
        Dim searchMsg As String = ""

        Dim strSQL As String = GetSQL(PortalId, User, PermissionKey, SearchTerms, IncludeAllVersions, CollectionId, MaxResults)

        Dim hasFullText As Boolean = False
        Dim fullTextTerm As New SearchTerm
        ' If several terms target contents, only the last one drives the catalog query. The
        ' earlier ones still add only their neutral 1=1 or NOT 1=0 to the SQL.
        For Each Term As SearchTerm In SearchTerms
            Select Case Term.Field.ToLower
                Case "contents"
                    fullTextTerm = Term
                    hasFullText = True
            End Select
        Next

        If (hasFullText = True) Then
            ' Loads the whole SQL result into a DataSet so the catalog rows can be related to it
            ' in memory.
            Dim ds As DataSet = DotNetNuke.Common.Globals.ConvertDataReaderToDataSet(DotNetNuke.Data.DataProvider.Instance.ExecuteSQL(strSQL))
            Dim tableName As String = ds.Tables(0).TableName
            Dim settings As ProviderSettings = New ProviderSettings(PortalId)
            Dim connString As String = "Provider=MSIDXS;Data Source=" & settings.IndexCatalog & ";"
            Dim searchSQL As String = ""
            Try
                Select Case fullTextTerm.Inclusion
                    Case IncludeType.Include
                        searchSQL = "SELECT Filename, Rank FROM SCOPE() WHERE CONTAINS(Contents, '" & CleanSQL(fullTextTerm.SearchString) & "')"

                    Case Else
                        ' An Exclude term asks the catalog for files that do not contain the
                        ' search string.
                        searchSQL = "SELECT Filename, Rank FROM SCOPE() WHERE NOT CONTAINS(Contents, '" & CleanSQL(fullTextTerm.SearchString) & "')"

                End Select
                ' Adds a second table, SearchResults, holding Filename and Rank from the catalog.
                OleDBHelper.FillDataset(connString, CommandType.Text, searchSQL, ds, New String() {"SearchResults"})

                ' Relates each entry's Entry value to catalog Filename without constraints (last
                ' argument False), so catalog rows that match no entry raise no error.
                ds.Relations.Add("FullTextRelation", ds.Tables(tableName).Columns("entry"), ds.Tables("SearchResults").Columns("filename"), False)
                ' Counts the catalog rows matching each entry. The constant Rank is then swapped
                ' for a computed sum of those rows' ranks; for example, one matching file with
                ' rank 800 gives HitFullText 1 and Rank 800.
                ds.Tables(tableName).Columns.Add("HitFullText", GetType(Integer), "Count(Child(FullTextRelation).filename)")
                ds.Tables(tableName).Columns.Remove("Rank")
                ds.Tables(tableName).Columns.Add("Rank", GetType(Integer), "Sum(Child(FullTextRelation).rank)")

                Dim tempStr As String = ""
                Select Case fullTextTerm.Join
                    Case JoinType.And
                        ' With And, only entries with exactly one catalog hit are kept. With Or
                        ' the filter stays empty and all SQL rows remain, so the contents term
                        ' adds rank without narrowing the results.
                        tempStr = "HitFullText = 1"
                End Select

                Dim dv As New DataView(ds.Tables(tableName), tempStr, "", DataViewRowState.CurrentRows)
                Using dv
                    For Each dr As DataRowView In dv
                        Dim sr As New SearchResult
                        sr.EntryId = CInt(dr("EntryId"))
                        sr.Rank = CInt(dr("Rank"))
                        searchResults.Add(sr)
                    Next
                End Using
                ds.Dispose()

                If Welnovel.DNN.Modules.DMX.Common.Settings.HostSettings.GetHostSettings.Debug Then
                    Welnovel.DNN.Modules.DMX.Common.Globals.SaveTextToFile(Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings.GetPortalSettings(PortalId).HomeDirectoryMapPath & "\LastSearchQueryIS.sql", searchSQL)
                End If

            Catch ex As Exception
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
            End Try
        Else
            Try
                ' With no contents term, rows are read straight from the reader and Rank stays at
                ' the constant 0.
                Using dr As IDataReader = DotNetNuke.Data.DataProvider.Instance.ExecuteSQL(strSQL)
                    If dr IsNot Nothing Then
                        While dr.Read
                            Dim sr As New SearchResult
                            sr.EntryId = CInt(dr("EntryId"))
                            sr.Rank = CInt(dr("Rank"))
                            searchResults.Add(sr)
                        End While
                    End If
                End Using


            Catch ex As Exception
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
            End Try
        End If

        Return searchResults

    End Function

    ''' <summary>
    ''' Returns an empty list; SupportsRawSearch reports False for this provider.
    ''' </summary>
    Public Overrides Function Search(ByVal PortalId As Integer, ByVal User As UserInfo, ByVal PermissionKey As String, ByVal RawSearch As String, ByVal IncludeAllVersions As Boolean, ByVal MaxResults As Integer) As List(Of SearchResult)

        Dim searchResults As New List(Of SearchResult)
        Try


        Catch ex As Exception

        End Try

        Return searchResults

    End Function

    Public Overrides Function SupportsRanking() As Boolean
        ' Contents searches fill Rank from catalog ranks; other searches give every result Rank 0.
        Return True
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Does this provider support a raw search.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function SupportsRawSearch() As Boolean
        Return False
    End Function

    Public Overrides Function SupportsContentSearch() As Boolean
        Return True
    End Function

End Class

''' <summary>
''' Holds the index catalog name for one portal, stored in the DMX portal settings under the key
''' IndexingService_IndexCatalog.
''' </summary>
Public Class ProviderSettings

    Private _settings As Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings
    Private _IndexCatalog As String = ""

#Region "Declarations"

    Private Const SettingsPrefix As String = "IndexingService_"

#End Region

    Public Sub New(ByVal PortalId As Integer)

        _settings = Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings.GetPortalSettings(PortalId)

        Welnovel.DNN.Modules.DMX.Common.Settings.Settingscontroller.Readvalue( _
        _settings, _
        SettingsPrefix & "IndexCatalog", _
        IndexCatalog _
        )

    End Sub

    Public Sub UpdateSettings()

        ' The value is first written into the settings collection, then UpdateSettings persists
        ' it; both steps are needed to save it.
        _settings(SettingsPrefix & "IndexCatalog", False) = IndexCatalog

        _settings.UpdateSettings()

    End Sub

    Public Property IndexCatalog() As String
        Get
            Return _IndexCatalog
        End Get
        Set(ByVal value As String)
            _IndexCatalog = value
        End Set
    End Property

End Class
