Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports DotNetNuke
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Search
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Search.Entities

Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Business

''' <summary>
''' Shared helpers that create, test and remove the SQL Server linked server through which the
''' contents search reaches an indexing catalog; each parses the configured name with LinkedServer.
''' </summary>
Public Class Common

    ''' <summary>
    ''' Returns True when a one-row test query through OPENQUERY gets a reader back, and False when
    ''' any exception comes out of that query.
    ''' </summary>
    Public Shared Function ServerExists(ByVal ServerName As String) As Boolean
        ' A blank or all-space name returns False before any query is run.
        If ServerName.Trim = "" Then Return False
        Try
            ' If local catalog then query on catalog name
            ' If remote server then query on server name
            Dim LinkedServer As New LinkedServer(ServerName)
            If LinkedServer.Server = "" Then
                ' The bracketed linked-server name doubles "]" so the name cannot close the
                ' identifier early. The inner query's literal is written with doubled quotes
                ' because it sits inside OPENQUERY's quoted text.
                Using dr As IDataReader = DotNetNuke.Data.DataProvider.Instance(). _
                 ExecuteSQL("SELECT TOP 1 * FROM OPENQUERY([" & LinkedServer.Catalog.Replace("]", "]]") & _
                    "], 'SELECT Filename, Rank FROM SCOPE() WHERE FREETEXT(''extra'') ORDER BY Rank DESC') AS Docs")
                    ' Success rests on a reader being returned, not on any row coming back.
                    Return (dr IsNot Nothing)
                End Using
            Else
                ' A remote catalog is addressed as Server.Catalog..SCOPE() inside the
                ' passed-through query, so single quotes in that name are doubled for the
                ' surrounding literal.
                Using dr As IDataReader = DotNetNuke.Data.DataProvider.Instance(). _
                 ExecuteSQL("SELECT TOP 1 * FROM OPENQUERY([" & LinkedServer.Catalog.Replace("]", "]]") & _
                    "], 'SELECT Filename, Rank FROM " & (LinkedServer.Server & "." & LinkedServer.Catalog).Replace("'", "''") & _
                    "..SCOPE() WHERE FREETEXT(''extra'') ORDER BY Rank DESC') AS Docs")
                    Return (dr IsNot Nothing)

                End Using
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string on success, or error text taken from the script result or from the
    ''' exception.
    ''' </summary>
    Public Shared Function LinkServer(ByVal ServerName As String) As String
        Try
            Dim LinkedServer As New LinkedServer(ServerName)
            Dim retVal As String = ""
            ' If local catalog then link on catalog name
            If LinkedServer.Server = "" Then
                ' With no server part the whole name is the catalog, so it serves as both the
                ' linked-server name and the data source.
                retVal = DotNetNuke.Data.DataProvider.Instance().ExecuteScript("EXEC sp_addlinkedserver '" & ServerName.Replace("'", "''") & _
                "', 'Index Server', 'MSIDXS', '" & ServerName.Replace("'", "''") & "'")
            Else
                ' For "server.catalog", only the catalog becomes the linked-server name and data
                ' source. DropServer and the search query rely on this by using Catalog too.
                retVal = DotNetNuke.Data.DataProvider.Instance().ExecuteScript("EXEC sp_addlinkedserver @server='" & LinkedServer.Catalog.Replace("'", "''") & _
                "', @srvproduct='Index Server', @provider='MSIDXS', @datasrc='" & LinkedServer.Catalog.Replace("'", "''") & "'")
            End If
            ' The script result counts as an error only when it starts with the SqlException type
            ' name; any other returned text counts as success and yields "".
            If retVal.StartsWith("System.Data.SqlClient.SqlException: ") Then
                Return retVal
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Drops the linked server named after Catalog, the same name LinkServer created in both
    ''' branches, since a name without a dot has Catalog equal to the whole name.
    ''' </summary>
    Public Shared Function DropServer(ByVal ServerName As String) As String
        Try
            Dim LinkedServer As New LinkedServer(ServerName)
            Dim retVal As String = ""
            retVal = DotNetNuke.Data.DataProvider.Instance().ExecuteScript("EXEC sp_dropserver '" & LinkedServer.Catalog.Replace("'", "''") & "'")
            If retVal.StartsWith("System.Data.SqlClient.SqlException: ") Then
                Return retVal
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Parses "[alias=]server.catalog". For "idx=Box1.Docs", p = 8 gives Server "idx=Box1" and
    ''' Catalog "Docs", and the "=" at 3 then gives LocalAlias "idx" and Server "Box1". A name with
    ''' no dot, or whose first dot is at position 0, is all catalog, with empty Server and alias.
    ''' </summary>
    Structure LinkedServer
        Public LocalAlias As String
        Public Server As String
        Public Catalog As String
        Public Sub New(ByVal FullServerName As String)
            Dim p As Integer = FullServerName.IndexOf(".")
            If p > 0 Then
                Server = Left(FullServerName, p)
                ' Mid is 1-based, so p + 2 starts just after the dot. Only the first dot splits,
                ' so "a.b.c" keeps catalog "b.c".
                Catalog = Mid(FullServerName, p + 2)
                If Server.IndexOf("=") > 0 Then
                    LocalAlias = Left(Server, Server.IndexOf("="))
                    Server = Mid(Server, Server.IndexOf("=") + 2)
                Else
                    LocalAlias = ""
                End If
            Else
                LocalAlias = ""
                Server = ""
                Catalog = FullServerName
            End If
        End Sub
    End Structure
End Class

''' <summary>
''' Search provider that answers structured searches with one SQL query over the entry tables, using
''' the linked indexing catalog for the contents field.
''' </summary>
Public Class IndexingServiceSearchProvider
    Inherits SearchProvider

    ''' <summary>
    ''' Builds SELECT [TOP n] EntryId, 0 AS Rank from the entries, joined to a permission filter for
    ''' non-superusers, where the portal, version, collection and term conditions all hold.
    ''' </summary>
    Private Function GetSQL(ByVal PortalId As Integer, ByVal User As DotNetNuke.Entities.Users.UserInfo, ByVal PermissionKey As String, ByVal SearchTerms As List(Of SearchTerm), ByVal IncludeAllVersions As Boolean, ByVal CollectionId As Integer, ByVal MaxResults As Integer) As String
        Dim SelectStatement As String = "e.EntryId"
        Dim FromStatement As String = "{objectQualifier}DMX_Entries e"
        Dim Statement As String = "e.PortalId = " & PortalId.ToString
        ' Superusers skip the filter. Others keep only entries whose permission key is granted to
        ' the user, to a role the user holds, or to role id -1. DISTINCT keeps one row per entry
        ' when several grants match.
        If Not User.IsSuperUser Then
            FromStatement &= " INNER JOIN"
            FromStatement &= " (SELECT DISTINCT ep.EntryId FROM {databaseOwner}{objectQualifier}DMX_EntryPermissions ep INNER JOIN {databaseOwner}{objectQualifier}DMX_Permissions pt ON pt.PermissionId=ep.PermissionId"
            FromStatement &= " LEFT JOIN {databaseOwner}{objectQualifier}UserRoles r ON r.RoleId=ep.RoleId WHERE pt.PermissionKey='" & CleanSQL(PermissionKey) & "' AND (ep.UserId=" & User.UserID.ToString & " OR r.UserId=" & User.UserID.ToString & " OR ep.RoleId=-1)) perm ON perm.EntryId=e.EntryId"
        End If
        ' With all versions, every approved version is kept. Otherwise a row is kept only if it is
        ' the highest version in its LastVersionId family among those approved or owned by the
        ' user.
        If IncludeAllVersions Then
            Statement &= " AND e.IsApproved=1"
        Else
            Statement &= " AND (e.Version=" & _
                "(SELECT MAX(Version) FROM {databaseOwner}{objectQualifier}DMX_Entries e2 WHERE e2.LastVersionId=e.LastVersionId AND (e2.IsApproved=1 OR e2.Owner=" & _
                User.UserID.ToString & ")))"
        End If

        Dim Prefix As String
        Dim i As Integer = 0
        Dim SubTable As Boolean = False

        ' A positive CollectionId keeps only entries whose Path starts with the collection's Path.
        If CollectionId > 0 Then
            Prefix = Welnovel.DNN.Modules.DMX.Business.EntriesController.GetEntry(PortalId, CollectionId).Path
            Statement &= " AND e.Path LIKE '" & CleanSQL(Prefix) & "%'"
        End If
        ' All terms go inside one parenthesised group. The first term's Join is ignored, and each
        ' later term is joined by its own Join.
        Statement &= " AND ("
        For Each t As SearchTerm In SearchTerms
            If i > 0 Then
                If t.Join = JoinType.AndJoin Then
                    Statement &= " AND "
                Else
                    Statement &= " OR "
                End If
            End If
            ' OnlyNot negates the single term condition that follows.
            If t.Inclusion = IncludeType.OnlyNot Then
                Statement &= " NOT "
            End If
            Select Case t.Field.ToLower
                Case "title"
                    Statement &= "EXISTS(SELECT * FROM {databaseOwner}{objectQualifier}DMX_ShortTexts st WHERE st.ObjectId=e.EntryId"
                    Statement &= " AND st.[Text] LIKE '%" & CleanSQL(t.SearchString) & "%' AND st.TypeKey='ENT' AND st.SubTypeKey='TITLE')"
                Case "remarks"
                    Statement &= "EXISTS(SELECT * FROM {databaseOwner}{objectQualifier}DMX_LongTexts lt WHERE lt.ObjectId=e.EntryId"
                    Statement &= " AND lt.[Text] LIKE '%" & CleanSQL(t.SearchString) & "%' AND lt.TypeKey='ENT' AND lt.SubTypeKey='REMARKS')"
                ' These fields are entry columns, and the field name is written into the SQL as
                ' given.
                Case "author", "keywords", "originalfilename"
                    Statement &= "e." & t.Field & " LIKE '%" & CleanSQL(t.SearchString) & "%'"
                ' Contents is matched through the linked catalog: the entry counts when the
                ' catalog returns a document whose Path equals the entry's file location.
                Case "contents"
                    Dim SearchStatement As String = ""
                    Dim SearchWord As String = "CONTAINS"
                    If t.Join = JoinType.AndJoin And SearchWord = "FREETEXT" Then
                        For Each w As String In t.SearchString.Split(" ")
                            SearchStatement &= " AND FREETEXT(Contents, ''""" & CleanSQL(CleanSQL(w)) & """'')"
                        Next
                        SearchStatement = Mid(SearchStatement, 6)
                    Else
                        ' Double quotes are stripped so the string stays one quoted phrase. Single
                        ' quotes are doubled twice because the phrase sits in a literal inside
                        ' OPENQUERY's literal, so "it's" becomes "it''''s".
                        SearchStatement = SearchWord & "(Contents, ''""" & CleanSQL(CleanSQL(t.SearchString.Replace("""", ""))) & """'')"
                    End If
                    ' The catalog name is read from the portal settings for each contents term and
                    ' parsed as in ServerExists.
                    Dim Settings As New ProviderSettings(PortalId)
                    Dim LinkedServer As New Common.LinkedServer(Settings.IndexCatalog)
                    SimpleLog("Search Linked server: " & Settings.IndexCatalog, LinkedServer.LocalAlias, LinkedServer.Server, LinkedServer.Catalog)
                    If LinkedServer.Server = "" Then
                        Statement &= "EXISTS(SELECT * FROM OPENQUERY([" & LinkedServer.Catalog & "], 'SELECT Path, Rank FROM SCOPE() WHERE " & SearchStatement & "') AS Docs"
                    Else
                        Statement &= "EXISTS(SELECT * FROM OPENQUERY([" & LinkedServer.Catalog.Replace("]", "]]") & "], 'SELECT Path, Rank FROM " & LinkedServer.Server & "." & LinkedServer.Catalog & "..SCOPE() WHERE " & SearchStatement & "') AS Docs"
                    End If
                    ' The path compared is the portal's file base path in lower case, followed by
                    ' the entry's Entry column.
                    Statement &= " WHERE '" & CleanSQL((New FileStorageProvider).FileBasePath(PortalId).ToLower()) & "' + e.Entry = Docs.Path)"
                    SubTable = True
                Case Else
                    ' Any other field is taken as a custom attribute key. Aliases carry the term
                    ' index, so the third term uses a2 and ea2, and no two subqueries share names.
                    Statement &= "EXISTS(SELECT * FROM {objectQualifier}DMX_Attributes AS a" & i.ToString
                    Statement &= " INNER JOIN {objectQualifier}DMX_EntryAttributes AS ea" & i.ToString
                    Statement &= " ON ea" & i.ToString & ".AttributeId = a" & i.ToString & ".AttributeId"
                    Statement &= " WHERE a" & i.ToString & ".PortalId = " & PortalId.ToString & " AND a" & i.ToString & ".[Key] = '" & CleanSQL(t.Field) & "'"
                    Statement &= " AND ea" & i.ToString & ".EntryId = e.EntryId"
                    Statement &= " AND ea" & i.ToString & ".Value LIKE '%" & CleanSQL(t.SearchString) & "%')"
            End Select
            i += 1
        Next
        ' With no terms the group becomes "(1=1)", which matches every row, so the WHERE clause
        ' stays valid.
        Statement &= If(i = 0, "1=1)", ")")
        ' Rank is a constant 0, matching SupportsRanking returning False.
        SelectStatement &= ", 0 AS Rank"
        Dim FinalSQL As String = "SELECT "
        ' A MaxResults of zero or less adds no TOP, so every match is returned.
        If MaxResults > 0 Then
            FinalSQL &= "TOP " & MaxResults.ToString & " "
        End If
        FinalSQL &= SelectStatement & " FROM " & FromStatement & " WHERE (" & Statement & ")"
        ' The full SQL is logged only when host Debug is on.
        If HostSettings.GetHostSettings.Debug Then SimpleLog(FinalSQL)
        Return FinalSQL
    End Function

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
        RemoveDocument(Entry)
        AddDocument(Entry)
    End Sub

    Public Overrides Sub RemoveDocument(ByVal Entry As Welnovel.DNN.Modules.DMX.Business.EntryInfo)
        Try
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function Maintenance() As String
        Dim msg As String = ""
        Return msg
    End Function

    ''' <summary>
    ''' A failure while running or reading the query is logged, and the results read before it are
    ''' returned, possibly none.
    ''' </summary>
    Public Overrides Function Search(ByVal PortalId As Integer, ByVal User As DotNetNuke.Entities.Users.UserInfo, ByVal PermissionKey As String, ByVal SearchTerms As System.Collections.Generic.List(Of SearchTerm), ByVal IncludeAllVersions As Boolean, ByVal CollectionId As Integer, ByVal MaxResults As Integer) As System.Collections.Generic.List(Of SearchResult)
        Dim msg As String = ""
        Dim SQL As String = GetSQL(PortalId, User, PermissionKey, SearchTerms, IncludeAllVersions, CollectionId, MaxResults)
        Dim results As New List(Of SearchResult)
        Try
            Using dr As IDataReader = DotNetNuke.Data.DataProvider.Instance().ExecuteSQL(SQL)
                If dr IsNot Nothing Then
                    While dr.Read()
                        Dim result As New SearchResult
                        result.EntryId = CInt(dr("EntryId"))
                        result.Rank = CInt(dr("Rank"))
                        results.Add(result)
                    End While
                End If
            End Using
        Catch ex As Exception
            Exceptions.LogException(ex)
        End Try
        Return results
    End Function

    ''' <summary>
    ''' Raw search returns an empty list here, in line with SupportsRawSearch returning False.
    ''' </summary>
    Public Overrides Function Search(ByVal PortalId As Integer, ByVal User As DotNetNuke.Entities.Users.UserInfo, ByVal PermissionKey As String, ByVal RawSearch As String, ByVal IncludeAllVersions As Boolean, ByVal MaxResults As Integer) As System.Collections.Generic.List(Of SearchResult)
        Dim results As New List(Of SearchResult)
        Try
        Catch ex As Exception
        End Try
        Return results
    End Function

    Public Overrides Function SupportsRanking() As Boolean
        Return False
    End Function

    Public Overrides Function SupportsRawSearch() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Contents search is offered through the linked catalog used in GetSQL.
    ''' </summary>
    Public Overrides Function SupportsContentSearch() As Boolean
        Return True
    End Function

End Class

''' <summary>
''' Holds the provider's single portal setting, the catalog name, stored under the
''' "IndexingService_" prefix.
''' </summary>
Public Class ProviderSettings
    Private _settings As PortalSettings
    Private _IndexCatalog As String = ""
    Private Const SettingsPrefix As String = "IndexingService_"

    Public Sub New(ByVal PortalId As Integer)
        _settings = PortalSettings.GetPortalSettings(PortalId)
        ReadValue(_settings, SettingsPrefix & "IndexCatalog", IndexCatalog)
    End Sub

    ''' <summary>
    ''' The value is written into the settings before they are saved, so the saved copy holds the
    ''' current IndexCatalog.
    ''' </summary>
    Public Sub UpdateSettings()
        _settings(SettingsPrefix & "IndexCatalog") = IndexCatalog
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

Public Class IndexingServiceSettings
    Inherits DotNetNuke.Entities.Modules.ModuleSettingsBase

    Protected WithEvents plIndexCatalog As System.Web.UI.UserControl
    Protected WithEvents txtIndexCatalog As TextBox
    Protected WithEvents cmdDropServer As LinkButton
    Protected WithEvents cmdLinkServer As LinkButton
    Protected WithEvents lblHelp As Label
    Protected WithEvents lblError As Label

    Private _settings As ProviderSettings

    ''' <summary>
    ''' Settings are loaded on Init, before LoadSettings and the click handlers read _settings.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        _settings = New ProviderSettings(PortalId)
        LocalResourceFile = TemplateSourceDirectory & "/App_LocalResources/Settings"
    End Sub

#Region " Event Handlers "

    ''' <summary>
    ''' Links the typed name, then tests it with a query, and saves it only if the link works. On
    ''' failure the link is dropped again, and the error shows the message LinkServer returned.
    ''' </summary>
    Private Sub cmdLinkServer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdLinkServer.Click
        If txtIndexCatalog.Text <> "" Then
            Dim msg As String = Common.LinkServer(txtIndexCatalog.Text)
            If Common.ServerExists(txtIndexCatalog.Text) Then
                _settings.IndexCatalog = txtIndexCatalog.Text
                _settings.UpdateSettings()
            Else
                Common.DropServer(txtIndexCatalog.Text)
                lblError.Text = Localization.GetString("AttachFailure", LocalResourceFile) & " (Msg: " & msg & ")"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops first, then tests. The stored catalog is cleared only when the test query no longer
    ''' succeeds.
    ''' </summary>
    Private Sub cmdDropServer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDropServer.Click
        Dim msg As String = Common.DropServer(txtIndexCatalog.Text)
        If (Common.ServerExists(txtIndexCatalog.Text)) Then
            lblError.Text = Localization.GetString("DropFailure", LocalResourceFile) & " (Msg: " & msg & ")"
        Else
            _settings.IndexCatalog = ""
            _settings.UpdateSettings()
        End If
    End Sub

#End Region

#Region " Base Method Implementations "

    ''' <summary>
    ''' Shows the stored catalog name in the text box.
    ''' </summary>
    Public Overrides Sub LoadSettings()
        txtIndexCatalog.Text = _settings.IndexCatalog
        If Common.ServerExists(_settings.IndexCatalog) Then
        End If
    End Sub

    ''' <summary>
    ''' Saves the typed name as it is, without linking or testing it.
    ''' </summary>
    Public Overrides Sub UpdateSettings()
        _settings.IndexCatalog = txtIndexCatalog.Text
        _settings.UpdateSettings()
    End Sub

#End Region

End Class
