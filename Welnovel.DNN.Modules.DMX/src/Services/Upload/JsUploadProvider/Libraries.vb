' Implements upload and search plug-ins for a DotNetNuke document module. The first upload control
' collects files that a client-side jQuery uploader has already stored, reading a JSON list named
' by the posted upload id. The second control saves a single ASP.NET FileUpload post itself. Both
' fill the inherited Uploads collection and set EntryType from the files. The search part builds
' SQL that asks an Indexing Service catalog, reached through a linked server on the database,
' which entry files match a term; the settings class supplies that catalog name and a file path
' per portal, cached under a per-portal key.
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.Services.Logging

Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Localization
Imports System.IO
Imports System.Threading

Imports Newtonsoft.Json


#Region "Jason Providers"
Namespace Services.Upload.JsUploadProvider
    Public Class Upload
        Inherits UploadControl

#Region " Private Members "

        ''' <summary>
        ''' Shape of one item in the JSON list file read on postback. Property names are lower case
        ''' so they match the JSON keys, and key is the stored file name without its .resources
        ''' suffix.
        ''' </summary>
        Public Class FilesStatus
            Public Property name As String
            Public Property key As String
            Public Property size As Integer
            Public Property [error] As String
        End Class

#End Region

#Region " Event Handlers "

        Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
            LocalResourceFile = TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/Upload"
            AddDnnServicesFrameWork()
            AddScript("jquery.ui.widget")
            AddScript("jquery.iframe-transport")
            ' jquery.fileupload builds on the jQuery UI widget factory, so the widget script is
            ' requested before it, and the provider's own script is requested last.
            AddScript("jquery.fileupload")
            AddScript("dmx.jsuplprov")
        End Sub

        ''' <summary>
        ''' Loads the compiled ClientResources.resx for this portal and the current thread's culture
        ''' through the DNN localization provider, and returns it as one JSON string, so the result
        ''' follows the culture of the request.
        ''' </summary>
        Public Function SerializedResources() As String
            Return JsonConvert.SerializeObject(DotNetNuke.ComponentModel.ComponentBase(Of DotNetNuke.Services.Localization.ILocalizationProvider, DotNetNuke.Services.Localization.LocalizationProvider).Instance().GetCompiledResourceFile(PortalSettings, _
           "/DesktopModules/Welnovel/DMX/Providers/UploadProviders/JsUploadProvider/App_LocalResources/ClientResources.resx", _
           Thread.CurrentThread.CurrentCulture.Name))
        End Function

        Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
            If IsPostBack Then
                'The file has already been uploaded via the AJAX uploader, and we are now processing the properties for it.
                'So what we need to do is deserialize the files, and then add their information to the Uploads collection.
                Dim uplid As String = Request.Form("uploadid")
                ' Example: an upload id of abc gives the path of the upload folder followed by
                ' abc.resources; the mapped path is concatenated directly, so it is expected to
                ' end with a separator.
                Dim filelist As String = $"{Common.Paths.GetMappedPath(Common.Paths.PathTypes.Upload)}{uplid}.resources"
                ' uploadid comes from the posted form, so the list file is read only if its
                ' resolved path stays inside the upload folder.
                If IsInsideFolder(Common.Paths.GetMappedPath(Common.Paths.PathTypes.Upload), filelist) AndAlso System.IO.File.Exists(filelist) Then
                    Dim files As List(Of FilesStatus) = JsonConvert.DeserializeObject(Of List(Of FilesStatus))(System.IO.File.ReadAllText(filelist))
                    Dim uplpath As String = Common.Paths.GetMappedPath(Common.Paths.PathTypes.Upload)
                    For Each file As FilesStatus In files
                        ' Items whose error is set are skipped, and so is any key that would
                        ' resolve outside the upload folder, so only files the uploader reported
                        ' as good are added.
                        If String.IsNullOrEmpty(file.error) AndAlso IsInsideFolder(uplpath, $"{uplpath}{file.key}.resources") Then
                            Dim up As New Services.Upload.Upload
                            up.OriginalFilename = file.name
                            ' The stored path is rebuilt from the key here rather than taken from
                            ' the JSON, so it always has the same folder and suffix as the check
                            ' above.
                            up.UploadedFile = $"{uplpath}{file.key}.resources"
                            Uploads.Add(up)
                        End If
                    Next

                    ' With no files accepted, EntryType is left as it was.
                    If Uploads.Count > 1 Then
                        EntryType = "File" ' if more than one upload, treat it as a generic File only (can be adjusted in Edit Entry cycling thru all files)
                    ElseIf Uploads.Count > 0 Then
                        ' With exactly one file, the type comes from the original name's
                        ' extension, not from the stored .resources name.
                        EntryType = Common.Globals.GetFileType(PortalId, Path.GetExtension(Uploads(0).OriginalFilename))
                    End If

                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when candidate, after GetFullPath resolves any ".." parts, starts with
        ''' the base folder, compared without regard to case. Any exception from an invalid path
        ''' gives False.
        ''' </summary>
        Private Shared Function IsInsideFolder(baseFolder As String, candidate As String) As Boolean
            Try
                Dim baseDir As String = Path.GetDirectoryName(Path.GetFullPath(If(baseFolder, "") & "_"))
                If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                    baseDir &= Path.DirectorySeparatorChar
                End If
                Return Path.GetFullPath(candidate).StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Sub Upload_PreRender(sender As Object, e As EventArgs) Handles MyBase.PreRender
            'this sub exists to handle a common scenario where there is no selection made for the control
            'In these situations an empty entry object is created.
            If CurrentEntry Is Nothing Then
                ' An empty entry stands in when nothing was selected, so later code that reads
                ' CurrentEntry during rendering has an object to use.
                CurrentEntry = New Entries.EntryInfo
            End If

        End Sub

#End Region

    End Class
End Namespace
#End Region

#Region "ASPNET Provider"
Namespace Services.Upload.AspnetUploadProvider

    Public Class AspnetUploadProvider
        Inherits UploadProvider

        Public Overrides ReadOnly Property UploadControl() As String
            Get
                Return "~/DesktopModules/Welnovel/DMX/Providers/UploadProviders/AspnetUploadProvider/Upload.ascx"
            End Get
        End Property

        ''' <summary>
        ''' No settings control path is given for this provider.
        ''' </summary>
        Public Overrides ReadOnly Property SettingsControl() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property SupportsMultipleFileUpload() As Boolean
            Get
                ' False matches the single FileUpload control that this provider's Upload.ascx
                ' uses.
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property ProviderName As String
            Get
                Return "AspnetUploadProvider"
            End Get
        End Property

    End Class

    Public Class Upload
        Inherits UploadControl

#Region " Web Form Designer Generated Code "

        Protected WithEvents ctlUpload As System.Web.UI.WebControls.FileUpload
        Protected WithEvents lblErrorMessage As System.Web.UI.WebControls.Label

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            LocalResourceFile = Me.TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/Upload"
        End Sub

#End Region

#Region " Event Handlers "

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If IsPostBack Then
                Try
                    'Check to see if there is a file to upload
                    If ctlUpload.HasFile Then
                        'Add Uploaded File to Uploads Collection
                        Dim up As New Services.Upload.Upload
                        ' GetFileName drops any client-side folder part that a browser may send
                        ' with the name.
                        up.OriginalFilename = System.IO.Path.GetFileName(ctlUpload.FileName)

                        'Validate file extension
                        If Settings.PortalSettings.AllowAllFileTypes = False Then
                            ' The check runs only when the portal does not allow all file types. A
                            ' refused extension throws, which skips the save and lands in the
                            ' Catch below.
                            If Not Welnovel.DNN.Modules.DMX.Core8.Common.FileUtilities.IsAllowedExtension(up.OriginalFilename) Then
                                Throw New Welnovel.DNN.Modules.DMX.Core8.Common.InvalidFileExtensionException(String.Format(DotNetNuke.Services.Localization.Localization.GetExceptionMessage("AddFileExtensionNotAllowed", "The extension '{0}' is not allowed. The file has not been added."), Path.GetExtension(up.OriginalFilename)))
                            End If
                        End If
                        'File name
                        Dim strFileName As String = System.IO.Path.GetFileNameWithoutExtension(up.OriginalFilename)
                        Dim strFileExtension As String = System.IO.Path.GetExtension(up.OriginalFilename)
                        Dim intCount As Integer = 1
                        ' Finds the first free numeric suffix starting at 1, so a name always gets
                        ' one. Example: with report_1.pdf already present, report.pdf is stored as
                        ' report_2.pdf.
                        While File.Exists(Settings.PortalSettings.UploadMapPath & strFileName & "_" & intCount.ToString() & strFileExtension)
                            intCount += 1
                        End While
                        up.UploadedFile = Settings.PortalSettings.UploadMapPath & strFileName & "_" & intCount.ToString() & strFileExtension

                        ' The file is written before it is added to Uploads, so the collection
                        ' holds only saved files. Only the extension exception is caught here; a
                        ' failing SaveAs propagates.
                        ctlUpload.SaveAs(up.UploadedFile)
                        Uploads.Add(up)

                        'Determine EntryType
                        EntryType = Common.Globals.GetFileType(PortalId, Path.GetExtension(up.OriginalFilename))
                    End If
                Catch exc As Welnovel.DNN.Modules.DMX.Core8.Common.InvalidFileExtensionException
                    ' The localized message names the refused extension, and nothing is added to
                    ' Uploads.
                    lblErrorMessage.Text = exc.Message
                End Try
            End If

            'Disables the upload control if a file is already uploaded.
            If Uploads.Count > 0 Then
                ' This runs on every load, postback or not, so once Uploads holds a file the
                ' picker stays hidden.
                ctlUpload.Visible = False
            End If

        End Sub

#End Region

    End Class

End Namespace
#End Region

#Region "Indexing Service Search Provider"
Namespace Services.Search.IndexingServiceSearchProvider
	Public Class Common
		''' <summary>
		''' Splits a name of the form alias=server.catalog. Example: "al=srv.cat" has its dot at
		''' index 6, so Server is first "al=srv" and Catalog is Mid from 8, "cat". Then "=" at index
		''' 2 gives LocalAlias "al" and Server Mid from 4, "srv".
		''' </summary>
		Public Structure LinkedServer
			Public LocalAlias As String
			Public Server As String
			Public Catalog As String

			Public Sub New(ByVal FullServerName As String)
				Dim pos As Integer = FullServerName.IndexOf(".")
				' A name without a dot, or with a dot as its first character (index 0), is taken
				' whole as the catalog with an empty server.
				If pos > 0 Then
					Server = Left(FullServerName, pos)
					Catalog = Mid(FullServerName, pos + 2)
					' An "=" at index 0 is not split, so it stays part of Server.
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


        Public Shared Function ServerExists(ByVal ServerName As String) As Boolean

            ' A blank name gives False. For any other name, any failure of the probe query, such
            ' as an unknown linked server, is caught and also gives False.
            If ServerName.Trim() = "" Then
                Return False
            Else
                Try
                    Dim sv As New LinkedServer(ServerName)
                    ' Without a server part the linked server is addressed by the catalog name and
                    ' SCOPE() is used unqualified. Return inside the Using exits here, so the
                    ' second query runs only when a server part exists.
                    If sv.Server = "" Then
                        'try the currect host as server name to validate the index server exists
                        Using ServerExistReader As IDataReader = DotNetNuke.Data.DataProvider.Instance.ExecuteSQL("SELECT TOP 1 * FROM OPENQUERY([" & sv.Catalog.Replace("]", "]]") & "], 'SELECT Filename, Rank FROM SCOPE() WHERE FREETEXT(''extra'') ORDER BY Rank DESC') AS Docs")
                            Return (ServerExistReader IsNot Nothing)
                        End Using
                    End If

                    ' The catalog is bracketed as the linked server name with "]" doubled. The
                    ' server.catalog scope sits inside the quoted inner query, so its apostrophes
                    ' are doubled.
                    Using ServerExistReader As IDataReader = DotNetNuke.Data.DataProvider.Instance.ExecuteSQL("SELECT TOP 1 * FROM OPENQUERY([" & sv.Catalog.Replace("]", "]]") & "], 'SELECT Filename, Rank FROM " & (sv.Server & "." & sv.Catalog).Replace("'", "''") & "..SCOPE() WHERE FREETEXT(''extra'') ORDER BY Rank DESC') AS Docs")
                        Return (ServerExistReader IsNot Nothing)
                    End Using

                Catch exc As Exception
                    Return False
                End Try
            End If

        End Function

        ''' <summary>
        ''' Registers an MSIDXS linked server. An empty return means success; otherwise it returns
        ''' the SqlException text that ExecuteScript produced, or the message of any exception
        ''' thrown.
        ''' </summary>
        Public Shared Function LinkServer(ByVal ServerName As String) As String
            Try
                Dim sv As New LinkedServer(ServerName)

                Dim strResult As String = ""

                If sv.Server = "" Then
                    ' Without a server part the whole name is used as linked server name and data
                    ' source. With no dot this equals Catalog, so the name matches what GetSQL and
                    ' DropServer use.
                    strResult = Data.DataProvider.Instance.ExecuteScript("EXEC sp_addlinkedserver '" + ServerName.Replace("'", "''") + "', 'Index Server', 'MSIDXS', '" + ServerName.Replace("'", "''") + "'")
                Else
                    ' With a server part, only the catalog names the linked server, and this is
                    ' the name GetSQL later puts in OPENQUERY.
                    strResult = Data.DataProvider.Instance.ExecuteScript("EXEC sp_addlinkedserver @server='" & sv.Catalog.Replace("'", "''") & "', @srvproduct='Index Server', @provider='MSIDXS', @datasrc='" & sv.Catalog.Replace("'", "''") & "'")
                End If

                ' ExecuteScript reports SQL errors in its returned text rather than by throwing,
                ' so the text is tested by this prefix.
                If strResult.StartsWith("System.Data.SqlClient.SqlException: ") = True Then
                    Return strResult
                Else
                    Return ""
                End If

            Catch exc As Exception
                Return exc.Message
            End Try
        End Function

        Public Shared Function DropServer(ByVal ServerName As String) As String
            Try
                Dim sv As New LinkedServer(ServerName)

                Dim strResult As String = ""
                ' Drops the linked server named by the catalog, matching the name LinkServer gave
                ' it, and reports the result the same way LinkServer does.
                strResult = Data.DataProvider.Instance.ExecuteScript("EXEC sp_dropserver '" + sv.Catalog.Replace("'", "''") + "'")

                If strResult.StartsWith("System.Data.SqlClient.SqlException: ") = True Then
                    Return strResult
                Else
                    Return ""
                End If

            Catch exc As Exception
                Return exc.Message
            End Try
        End Function

	End Class

	Public Class IndexingServiceSearchProvider
		Inherits SearchProvider

		''' <summary>
		''' Stays -1 until the host assigns an id.
		''' </summary>
		Private _providerId As Integer = -1

		Public Overrides Property ProviderID() As Integer
			Get
				Return _providerId
			End Get
			Set(ByVal value As Integer)
				_providerId = value
			End Set
		End Property

        ''' <summary>
        ''' Builds one SELECT that returns the id of each portal entry whose file the index reports
        ''' as matching. On any exception it logs the message and stack trace and returns an empty
        ''' string.
        ''' </summary>
        Private Function GetSQL(ByVal PortalId As Integer, ByVal st As SearchTerm, ByVal SearchId As String) As String
            Try
                ' Settings are read fresh from storage here rather than through the cached
                ' GetProviderSettings.
                Dim objSettings As New ProviderSettings(PortalId)
                Dim sv As New Common.LinkedServer(objSettings.IndexCatalog)
                Dim filePath As String = objSettings.LocalFilePath
                ' Without a configured local path, the storage provider's path for the portal is
                ' used in lower case, and it becomes the prefix matched against the index paths
                ' below.
                If filePath = "" Then
                    Dim fp As New Services.Storage.FileStorageProvider.FileStorageProvider()
                    filePath = fp(PortalId).ToLower()
                End If

                LoggingController.LogMessage(PortalId, LogApplications.SEARCH, Nothing, SimpleLogger.Level.Info, "Search Start")
                LoggingController.LogMessage(PortalId, LogApplications.SEARCH, Nothing, SimpleLogger.Level.Info, "Search Text :" & st.SearchString)
                LoggingController.LogMessage(PortalId, LogApplications.SEARCH, Nothing, SimpleLogger.Level.Info, "Catalog :" & sv.Catalog)
                LoggingController.LogMessage(PortalId, LogApplications.SEARCH, Nothing, SimpleLogger.Level.Info, "Server :" & sv.Server)

                Dim strFilter As String = ""

                Select Case st.Inclusion
                    Case IncludeType.AllWords
                        For Each strSearchItem As String In st.SearchString.Split(" ")
                            ' Each word is wrapped as "%word%". Splitting on single spaces means
                            ' that doubled spaces give empty items.
                            strFilter += " AND ""%" & CleanSQL(strSearchItem) & "%"""
                        Next
                        ' Mid from 6 strips the leading " AND " (5 characters). Example: "red car"
                        ' becomes CONTAINS(Contents,'"%red%" AND "%car%"').
                        strFilter = String.Format("CONTAINS(Contents,'{0}')", Mid(strFilter, 6))
                    Case IncludeType.AnyWords
                        For Each strSearchItem As String In st.SearchString.Split(" ")
                            strFilter += " OR ""%" & CleanSQL(strSearchItem) & "%"""
                        Next
                        ' Mid from 5 strips the leading " OR " (4 characters).
                        strFilter = String.Format("CONTAINS(Contents,'{0}')", Mid(strFilter, 5))
                    Case IncludeType.Exact
                        strFilter = String.Format("CONTAINS(Contents,'""%{0}%""')", CleanSQL(st.SearchString))
                    Case IncludeType.NotWords
                        For Each strSearchItem As String In st.SearchString.Split(" ")
                            strFilter += " ANDNOT ""%" & CleanSQL(strSearchItem) & "%"""
                        Next
                        ' Mid from 9 strips the leading " ANDNOT " (8 characters).
                        strFilter = String.Format("CONTAINS(Contents,'{0}')", Mid(strFilter, 9))
                    Case IncludeType.Intelligent
                        ' An inclusion type not listed here leaves the filter empty.
                        strFilter = String.Format("FREETEXT(Contents,'""{0}""')", CleanSQL(st.SearchString))
                End Select

                LoggingController.LogMessage(PortalId, LogApplications.SEARCH, Nothing, SimpleLogger.Level.Info, "Text Filter :" & strFilter)

                Dim strSQL As String = ""

                If sv.Server = "" Then
                    ' The filter's apostrophes were doubled once by CleanSQL and are doubled again
                    ' here because it sits inside the OPENQUERY string. Example: O'Neil becomes
                    ' O''''Neil in the outer SQL, O''Neil in the inner query and O'Neil in the
                    ' text condition. Doubled braces leave {databaseOwner}{objectQualifier} as
                    ' literal tokens for the data provider.
                    strSQL = String.Format("SELECT e.EntryId, '{1}' AS SearchId, 1 AS Hits FROM {{databaseOwner}}{{objectQualifier}}DMX_Entries e WHERE e.PortalId={0} AND EXISTS(SELECT * FROM OPENQUERY([{2}], 'SELECT Path, Rank FROM SCOPE() WHERE {3}') AS Docs WHERE '{4}' + e.Entry = Docs.Path)", PortalId, CleanLiteral(SearchId), CleanIdentifier(sv.Catalog), CleanLiteral(strFilter), CleanLiteral(filePath))
                Else
                    ' Here the linked server is named by the catalog, as LinkServer adds it, and the
                    ' scope is qualified with server and catalog.
                    strSQL = String.Format("SELECT e.EntryId, '{1}' AS SearchId, 1 AS Hits FROM {{databaseOwner}}{{objectQualifier}}DMX_Entries e WHERE e.PortalId={0} AND EXISTS(SELECT * FROM OPENQUERY([{2}], 'SELECT Path, Rank FROM {3}.{4}..SCOPE() WHERE {5}') AS Docs WHERE '{6}' + e.Entry = Docs.Path)", PortalId, CleanLiteral(SearchId), CleanIdentifier(sv.Catalog), CleanLiteral(sv.Server), CleanLiteral(sv.Catalog), CleanLiteral(strFilter), CleanLiteral(filePath))
                End If

                ' The full SQL text is logged at Info level on each search.
                LoggingController.LogMessage(PortalId, LogApplications.SEARCH, Nothing, SimpleLogger.Level.Info, strSQL)

                Return strSQL

            Catch exc As Exception
                LoggingController.LogMessage(PortalId, LogApplications.SEARCH, Nothing, SimpleLogger.Level.Info, exc.Message)
                LoggingController.LogMessage(PortalId, LogApplications.SEARCH, Nothing, SimpleLogger.Level.Info, exc.StackTrace)
                Return ""
            End Try

        End Function


		''' <summary>
		''' Double quotes are removed because every term is wrapped in double quotes inside
		''' CONTAINS, and apostrophes are doubled for the quoted filter. A Nothing input throws,
		''' unlike the two helpers below.
		''' </summary>
		Private Function CleanSQL(ByVal strSQL As String) As String
			Return strSQL.Replace("""", "").Replace("'", "''")
		End Function

		''' <summary>
		''' Nothing passes through unchanged; otherwise apostrophes are doubled for use inside a
		''' single-quoted SQL literal.
		''' </summary>
		Private Function CleanLiteral(ByVal value As String) As String
			If value Is Nothing Then
				Return Nothing
			End If
			Return value.Replace("'", "''")
		End Function

		''' <summary>
		''' Doubles "]" so the value stays inside one bracketed identifier.
		''' </summary>
		Private Function CleanIdentifier(ByVal value As String) As String
			If value Is Nothing Then
				Return Nothing
			End If
			Return value.Replace("]", "]]")
		End Function

        Public Overrides Sub AddDocument(ByVal Entry As Entries.EntryInfo, ByVal filePath As String)
            'Not needed
        End Sub

        Public Overrides Sub AddDocument(ByVal Entry As Entries.EntryInfo)
            'Not needed
        End Sub

		Public Overrides Sub ModifyDocument(ByVal Entry As Entries.EntryInfo)
            ' Both calls are empty in this provider, so a modify changes nothing here.
            RemoveDocument(Entry)
            AddDocument(Entry)
		End Sub

		Public Overrides Sub RemoveDocument(ByVal Entry As Entries.EntryInfo)

            'Not needed

        End Sub

		Public Overrides Function Maintenance() As String

            'Not needed
            Return ""

        End Function

		''' <summary>
		''' False agrees with GetSQL, which returns a constant Hits of 1 and does not use the Rank
		''' column.
		''' </summary>
		Public Overrides Function SupportsRanking() As Boolean
			Return False
		End Function

		Public Overrides Function ClearPortalIndex(ByVal PortalId As Integer) As Boolean
			' Reports success without removing anything.
			Return True
		End Function

		Public Overrides Function Search(ByVal PortalId As Integer, ByVal SearchId As String, ByVal SearchTerm As SearchTerm) As IDataReader
            ' When GetSQL fails, its empty result is still passed to ExecuteSQL. The returned
            ' reader stays open, and the caller has to close it.
            Dim strSQL As String = GetSQL(PortalId, SearchTerm, SearchId)
            Return DotNetNuke.Data.DataProvider.Instance.ExecuteSQL(strSQL)

        End Function

	End Class
End Namespace
#End Region

#Region "Settings"
Namespace Services.Search.IndexingServiceSearchProvider
	<Serializable()>
	Public Class ProviderSettings
		Inherits Welnovel.DNN.Modules.DMX.Common.Settings.DMXSettingsTable

		''' <summary>
		''' Serialization constructor that hands the stored data to the base settings table.
		''' </summary>
		Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		Public Sub New(PortalId As Integer)
			MyBase.New(PortalId)
			' Reads the keys IndexingService_IndexCatalog and IndexingService_LocalFilePath into
			' the fields. The field initializers have already run at this point, since they
			' execute right after MyBase.New.
			Me.ReadValue(SettingPrefix & "IndexCatalog", _IndexCatalog)
			Me.ReadValue(SettingPrefix & "LocalFilePath", _localFilePath)

		End Sub

		Public Shared Function GetProviderSettings(PortalId As Integer) As ProviderSettings
			' Returns the portal's cached instance when present. On a miss it builds one from
			' storage and caches it, so later calls share that object.
			Dim settings As ProviderSettings = DataCache.GetCache(CacheKey(PortalId))
			If settings Is Nothing Then
				settings = New ProviderSettings(PortalId)
				DataCache.SetCache(CacheKey(PortalId), settings)
			End If
			Return settings
		End Function

		Public Shared Function CacheKey(PortalId As Integer) As String
			' Example: portal 3 gives the key IndexingService_Settings_3.
			Return "IndexingService_Settings_" & PortalId.ToString
		End Function

		Public Overrides ReadOnly Property SettingPrefix() As String
			Get
				Return "IndexingService_"
			End Get
		End Property

		Public Overrides ReadOnly Property ManagedKeys() As String()
			Get
				' The names here are listed without the IndexingService_ prefix.
				Return {"IndexCatalog", "LocalFilePath"}
			End Get
		End Property

		Public Overrides Sub UpdateSettings()
			SetSetting("IndexCatalog", IndexCatalog)
			SetSetting("LocalFilePath", LocalFilePath)
			SaveSettings()
			' The cache entry is replaced with this instance, so GetProviderSettings returns the
			' updated values without reading storage again.
			DataCache.SetCache(CacheKey(PortalId), Me)
		End Sub

		Private _IndexCatalog As String = ""
		Public Property IndexCatalog As String
			Get
				Return _IndexCatalog
			End Get
			Set(value As String)
				_IndexCatalog = value

			End Set
		End Property

		Private _localFilePath As String = ""
		Public Property LocalFilePath As String
			Get
				Return _localFilePath
			End Get
			Set(value As String)
				_localFilePath = value

			End Set
		End Property

	End Class
End Namespace
#End Region
