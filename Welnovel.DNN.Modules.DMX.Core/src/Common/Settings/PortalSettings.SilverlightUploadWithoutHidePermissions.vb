' Loads, caches, exposes and saves one portal's settings for the document-management module on
' DotNetNuke. The constructor sets defaults, lets stored values from the inherited settings table
' replace them, and derives the home-directory and upload paths, creating the upload folder if
' needed. It then takes two XML snapshots of the values. GetPortalSettings hands out one cached
' instance per portal, and UpdateSettings writes every property back as text, saves, and puts that
' instance back in the cache. GetProperty answers token lookups; ReadXml and WriteXml import and
' export the values, and two getters resolve the default module id and the portal alias on first
' read.
Imports Welnovel.DNN.Modules.DMX.Data
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Tokens
Imports System.Text
Imports System.Xml
Imports DotNetNuke.Entities.Portals
Imports Welnovel.DNN.Modules.DMX.Services


Namespace Common.Settings
    ''' <summary>
    ''' Inherits the settings table, which supplies the members used here: ReadValue, ContainsKey
    ''' and the default indexer read stored strings, SetSetting and SaveSettings persist them, and
    ''' Keys, Item and PortalId come from it. Implementing DotNetNuke's IPropertyAccess lets an
    ''' instance be passed to the token replacer, which calls GetProperty.
    ''' </summary>
    Public Class PortalSettings
        Inherits DMXSettingsTable
        Implements DotNetNuke.Services.Tokens.IPropertyAccess


        ''' <summary>
        ''' Builds the object in a fixed order: defaults first, then the portal record, then stored
        ''' values over the defaults, then the derived paths and the two XML snapshots. The
        ''' snapshots come last because they read properties whose getters may run lookups the first
        ''' time. An exception from the portal lookup or from the ThumbnailType parse leaves the
        ''' constructor, so GetPortalSettings caches nothing in that case.
        ''' </summary>
        Public Sub New(ByVal PortalId As Integer)
            ' Inside this constructor PortalId means the parameter; in every other member it is
            ' the inherited PortalId.
            MyBase.New(PortalId)

            'DEFINE DEFAULTS
            LockDuration = New TimeSpan(12, 0, 0)
            ' Defaults are set before any stored value is read, so a setting that the stored
            ' values do not replace keeps the default given here; LockDuration, set just above,
            ' defaults to 12 hours.
            PermissionsOnlyByAdmin = False
            EnableWebDAV = True
            WebDavHardDelete = True
            SearchProvider = "LuceneSearchProvider"
            StorageProvider = "FileStorageProvider"
            UploadProvider = "SilverlightUploadProvider"
            RemarksAsHtml = False
            ShowEarlyFinish = True
            EmailInterval = 30
            Notifications = True
            AuditEmail = ""
            QuickSearchTitleOnly = False
            ' IsInitialized starts False and turns True only when a stored value of True is read
            ' below; UpdateSettings writes whatever the property holds at that moment.
            IsInitialized = False
            MaxSearchResults = 100
            AllowAdminSyncFolder = False
            AllowEmailMe = True
            UseGraveYard = True
            NotificationsFromAddress = ""
            UsePageGuide = False
            MoveKeepOldPermissions = True

            ' Defaults to 1; its stored value is read near the end of the constructor, after the
            ' mail settings.
            WebDAVCookieTimeout = 1

            ThumbnailWidth = 80
            ThumbnailHeight = 80
            ' The thumbnail type default is an enum member; a stored value for it is parsed
            ' separately below rather than through ReadValue.
            ThumbnailType = Services.Thumbnails.ThumbnailType.Shrink
            EnableCustomThumbnails = True
            SecureThumbnails = False
            EnableThumbnails = True
            ThumbnailFormat = "File.Jpg"


            'MAILING LIST
            EnableMailing = False
            ' Mailing starts disabled while attachments and links start enabled; a mail link
            ' defaults to a duration of 3 in the measure "w" and to 3 downloads.
            EnableMailAttachment = True
            EnableMailLink = True
            MailUserCanChangeAvailability = False
            MailLinkDefaultDuration = 3
            MailLinkDefaultDurationMeasure = "w"
            MailLinkDefaultDownloads = 3
            MailLinkShowUsers = False
            MailLinkShowRoles = False
            MailLinkShowFree = False
            MailUseAdminSender = False

            ' The portal record is fetched here only for its default language and home directory;
            ' the Portal property fetches its own copy later and does not reuse this one.
            Dim objPorts As New DotNetNuke.Entities.Portals.PortalController
            Dim objPort As DotNetNuke.Entities.Portals.PortalInfo = objPorts.GetPortal(PortalId)

            ' Visual Basic runs field initializers right after MyBase.New, so the "en-US"
            ' initializer has already run and this line replaces it with the portal's default
            ' language.
            _defaultLocale = objPort.DefaultLanguage
            _homeDirectoryPath = objPort.HomeDirectory
            _homeDirectoryMapPath = DotNetNuke.Common.Globals.ApplicationMapPath
            ' The physical path joins the application's root with the home directory, forward
            ' slashes turned into backslashes. It is built before the "~/" prefix is added below,
            ' so no "~" reaches the physical path. An application root of C:\Web and a home
            ' directory of Portals/0 give C:\Web\Portals\0.
            _homeDirectoryMapPath = System.IO.Path.Combine(_homeDirectoryMapPath, (_homeDirectoryPath.Replace("/", "\")))

            ' Makes the virtual path application-relative: Portals/0 becomes ~/Portals/0, and a
            ' value that already starts with ~/ is kept. The empty Then branch is that
            ' already-prefixed case.
            If _homeDirectoryPath.StartsWith("~/") Then
            Else
                _homeDirectoryPath = "~/" + _homeDirectoryPath
            End If

            ' Versions gets no default above, so if no stored value replaces it, it keeps its
            ' field initializer of -1.
            Me.ReadValue("Versions", _versions)
            Me.ReadValue("LockDuration", _lockDuration)
            Me.ReadValue("PermissionsOnlyByAdmin", _permissionsOnlyByAdmin)
            ' Only the field is filled here. If the result is below 1, the first read of the
            ' DefaultDMXModuleId property searches for a module instance and saves what it finds.
            ' That first read happens at the tab-id lookup below.
            Me.ReadValue("DefaultDMXModuleId", _defaultDMXModuleId)
            Me.ReadValue("WebDavHardDelete", _webDavHardDelete)
            Me.ReadValue("SearchProvider", _searchProvider)
            Me.ReadValue("StorageProvider", _storageProvider)
            Me.ReadValue("UploadProvider", _uploadProvider)
            Me.ReadValue("RemarksAsHtml", _remarksAsHtml)
            Me.ReadValue("ShowEarlyFinish", _showEarlyFinish)
            Me.ReadValue("EmailInterval", _emailInterval)
            Me.ReadValue("Notifications", _notifications)
            Me.ReadValue("NotificationsFromAddress", NotificationsFromAddress)
            Me.ReadValue("AuditEmail", _auditEmail)
            Me.ReadValue("QuickSearchTitleOnly", _quickSearchTitleOnly)
            Me.ReadValue("IsInitialized", _isInitialized)
            ' A stored alias fills the field, so the getter's lookup is skipped later. When the
            ' field is empty, the lookup runs on the first read of DefaultPortalAlias, which is
            ' while the XML snapshots are built.
            Me.ReadValue("DefaultPortalAlias", _defaultPortalAlias)
            Me.ReadValue("MaxSearchResults", _maxSearchResults)
            Me.ReadValue("AllowAdminSyncFolder", _allowAdminSyncFolder)
            Me.ReadValue("AllowEmailMe", _allowEmailMe)
            Me.ReadValue("UseGraveYard", _useGraveyard)
            Me.ReadValue("UsePageGuide", _usePageGuide)
            Me.ReadValue("MoveKeepOldPermissions", _moveKeepOldPermissions)
            Me.ReadValue("ThumbnailWidth", _thumbnailWidth)
            Me.ReadValue("ThumbnailHeight", _thumbnailHeight)

            ' ThumbnailType is stored as the enum member's name, the form UpdateSettings writes,
            ' so it is parsed here rather than through ReadValue. Enum.Parse matches the name
            ' case-sensitively and also accepts a numeric string. Any other text throws, and the
            ' exception leaves the constructor.
            If ContainsKey("ThumbnailType") Then
                _thumbnailType = [Enum].Parse(GetType(Welnovel.DNN.Modules.DMX.Services.Thumbnails.ThumbnailType), Me("ThumbnailType"))
            End If

            Me.ReadValue("EnableCustomThumbnails", _enableCustomThumbnails)
            Me.ReadValue("SecureThumbnails", _secureThumbnails)
            Me.ReadValue("EnableThumbnails", _enableThumbnails)
            Me.ReadValue("ThumbnailFormat", _thumbnailFormat)

            ' Reading DefaultDMXModuleId here may start its lookup and a save. The tab id is
            ' resolved only once. Any failure, including a module id that could not be found, is
            ' swallowed, and DefaultDMXTabId stays -1 for the life of this instance because
            ' nothing else assigns it.
            Try
                _defaultDMXTabId = DataProvider.Instance().GetModuleTabId(Me.DefaultDMXModuleId)
            Catch ex As Exception
            End Try

            Me.ReadValue("EnableWebDAV", EnableWebDAV)

            Me.ReadValue("EnableMailing", EnableMailing)
            Me.ReadValue("EnableMailAttachment", EnableMailAttachment)
            Me.ReadValue("EnableMailLink", EnableMailLink)
            Me.ReadValue("MailUserCanChangeAvailability", MailUserCanChangeAvailability)
            Me.ReadValue("MailLinkDefaultDuration", MailLinkDefaultDuration)
            Me.ReadValue("MailLinkDefaultDurationMeasure", MailLinkDefaultDurationMeasure)
            Me.ReadValue("MailLinkDefaultDownloads", MailLinkDefaultDownloads)
            Me.ReadValue("MailLinkShowUsers", MailLinkShowUsers)
            Me.ReadValue("MailLinkShowRoles", MailLinkShowRoles)
            Me.ReadValue("MailLinkShowFree", MailLinkShowFree)
            Me.ReadValue("MailUseAdminSender", MailUseAdminSender)


            Me.ReadValue("WebDAVCookieTimeout", WebDAVCookieTimeout)

            ' The physical upload folder sits under the portal's home directory, so
            ' C:\Web\Portals\0 gives C:\Web\Portals\0\DMX\Upload. The folder is created here if
            ' missing, and the UploadMapPath getter checks again on every read.
            _uploadMapPath = System.IO.Path.Combine(HomeDirectoryMapPath, "DMX\Upload")

            If Not System.IO.Directory.Exists(_uploadMapPath) Then
                System.IO.Directory.CreateDirectory(_uploadMapPath)
            End If

            ' The virtual upload path is joined by plain concatenation and ends with a slash, for
            ' example ~/Portals/0/DMX/Upload/. The physical path only gets its trailing backslash
            ' when UploadMapPath is first read.
            _defaultUploadPath = HomeDirectoryPath & "/DMX/Upload/"
            ' Builds the element form of the settings: a dmxportal root with one child element per
            ' value, returned later by Xml(False). Both snapshots hold the values as they stand at
            ' this point and are never rebuilt, so setters, ReadXml and UpdateSettings leave them
            ' unchanged.
            Dim sb As New StringBuilder
            sb.Append("<dmxportal>")
            AddElement(sb, "portalid", PortalId.ToString)
            AddElement(sb, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
            ' If the earlier read at the tab lookup resolved the module id, this read just returns
            ' it; if that lookup failed, it is attempted once more here.
            AddElement(sb, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
            AddElement(sb, "defaultdmxtabid", DefaultDMXTabId.ToString)
            AddElement(sb, "enablewebdav", EnableWebDAV.ToString)
            AddElement(sb, "webdavharddelete", WebDavHardDelete.ToString)
            AddElement(sb, "searchprovider", SearchProvider)
            AddElement(sb, "storageprovider", StorageProvider)
            AddElement(sb, "uploadprovider", UploadProvider)
            AddElement(sb, "remarksashtml", RemarksAsHtml.ToString)
            AddElement(sb, "showearlyfinish", ShowEarlyFinish.ToString)
            AddElement(sb, "emailinterval", EmailInterval.ToString)
            ' The alias goes out under both portalalias and defaultportalalias with the same
            ' value. Reading it here is what starts the alias lookup when no alias was stored.
            AddElement(sb, "portalalias", DefaultPortalAlias)
            AddElement(sb, "notifications", Notifications.ToString)
            AddElement(sb, "notificationsfromaddress", NotificationsFromAddress)
            AddElement(sb, "auditemail", AuditEmail)
            AddElement(sb, "quicksearchtitleonly", QuickSearchTitleOnly.ToString)
            AddElement(sb, "defaultportalalias", DefaultPortalAlias)
            AddElement(sb, "maxsearchresults", MaxSearchResults.ToString)
            AddElement(sb, "allowadminsyncfolder", AllowAdminSyncFolder.ToString)
            AddElement(sb, "allowemailme", AllowEmailMe.ToString)
            AddElement(sb, "usegraveyard", UseGraveYard.ToString)
            AddElement(sb, "movekeepoldpermissions", MoveKeepOldPermissions.ToString)
            AddElement(sb, "thumbnailwidth", ThumbnailWidth.ToString)
            AddElement(sb, "thumbnailheight", ThumbnailHeight.ToString)
            ' Enum ToString writes the member name, for example Shrink, which is the form the
            ' constructor's parse reads back; GetProperty returns the numeric value instead.
            AddElement(sb, "thumbnailtype", ThumbnailType.ToString)
            AddElement(sb, "enablecustomthumbnails", EnableCustomThumbnails.ToString)
            AddElement(sb, "securethumbnails", SecureThumbnails.ToString)
            AddElement(sb, "enablethumbnails", EnableThumbnails.ToString)
            AddElement(sb, "thumbnailformat", ThumbnailFormat)

            AddElement(sb, "enablemailing", EnableMailing.ToString)
            AddElement(sb, "enablemailattachment", EnableMailAttachment.ToString)
            AddElement(sb, "enablemaillink", EnableMailLink.ToString)
            AddElement(sb, "mailusercanchangeavailability", MailUserCanChangeAvailability.ToString)
            AddElement(sb, "maillinkdefaultduration", MailLinkDefaultDuration.ToString)
            AddElement(sb, "maillinkdefaultdurationmeasure", MailLinkDefaultDurationMeasure)
            AddElement(sb, "maillinkdefaultdownloads", MailLinkDefaultDownloads.ToString)
            AddElement(sb, "maillinkshowusers", MailLinkShowUsers.ToString)
            AddElement(sb, "maillinkshowroles", MailLinkShowRoles.ToString)
            AddElement(sb, "maillinkshowfree", MailLinkShowFree.ToString)
            AddElement(sb, "mailuseadminsender", MailUseAdminSender.ToString)

            sb.Append("</dmxportal>")
            ' The element form is kept in _wwwRoot, which Xml(False) returns.
            _wwwRoot = sb.ToString

            ' Builds the attribute form from the same values in the same order. The root tag is
            ' left open, each value is added as an attribute, and " />" closes it, giving one
            ' self-closing dmxportal element that Xml(True) returns.
            sb = New StringBuilder
            sb.Append("<dmxportal")
            AddAttribute(sb, "portalid", PortalId.ToString)
            AddAttribute(sb, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
            AddAttribute(sb, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
            AddAttribute(sb, "defaultdmxtabid", DefaultDMXTabId.ToString)
            AddAttribute(sb, "enablewebdav", EnableWebDAV.ToString)
            AddAttribute(sb, "webdavharddelete", WebDavHardDelete.ToString)
            AddAttribute(sb, "searchprovider", SearchProvider)
            AddAttribute(sb, "storageprovider", StorageProvider)
            AddAttribute(sb, "uploadprovider", UploadProvider)
            AddAttribute(sb, "remarksashtml", RemarksAsHtml.ToString)
            AddAttribute(sb, "showearlyfinish", ShowEarlyFinish.ToString)
            AddAttribute(sb, "emailinterval", EmailInterval.ToString)
            AddAttribute(sb, "portalalias", DefaultPortalAlias)
            AddAttribute(sb, "notifications", Notifications.ToString)
            AddAttribute(sb, "notificationsfromaddress", NotificationsFromAddress)
            AddAttribute(sb, "auditemail", AuditEmail)
            AddAttribute(sb, "quicksearchtitleonly", QuickSearchTitleOnly.ToString)
            AddAttribute(sb, "defaultportalalias", DefaultPortalAlias)
            AddAttribute(sb, "maxsearchresults", MaxSearchResults.ToString)
            AddAttribute(sb, "allowadminsyncfolder", AllowAdminSyncFolder.ToString)
            AddAttribute(sb, "allowemailme", AllowEmailMe.ToString)
            AddAttribute(sb, "usegraveyard", UseGraveYard.ToString)
            AddAttribute(sb, "movekeepoldpermissions", MoveKeepOldPermissions.ToString)
            AddAttribute(sb, "thumbnailwidth", ThumbnailWidth.ToString)
            AddAttribute(sb, "thumbnailheight", ThumbnailHeight.ToString)
            AddAttribute(sb, "thumbnailtype", ThumbnailType.ToString)
            AddAttribute(sb, "enablecustomthumbnails", EnableCustomThumbnails.ToString)
            AddAttribute(sb, "securethumbnails", SecureThumbnails.ToString)
            AddAttribute(sb, "enablethumbnails", EnableThumbnails.ToString)
            AddAttribute(sb, "thumbnailformat", ThumbnailFormat)

            AddAttribute(sb, "enablemailing", EnableMailing.ToString)
            AddAttribute(sb, "enablemailattachment", EnableMailAttachment.ToString)
            AddAttribute(sb, "enablemaillink", EnableMailLink.ToString)
            AddAttribute(sb, "mailusercanchangeavailability", MailUserCanChangeAvailability.ToString)
            AddAttribute(sb, "maillinkdefaultduration", MailLinkDefaultDuration.ToString)
            AddAttribute(sb, "maillinkdefaultdurationmeasure", MailLinkDefaultDurationMeasure)
            AddAttribute(sb, "maillinkdefaultdownloads", MailLinkDefaultDownloads.ToString)
            AddAttribute(sb, "maillinkshowusers", MailLinkShowUsers.ToString)
            AddAttribute(sb, "maillinkshowroles", MailLinkShowRoles.ToString)
            AddAttribute(sb, "maillinkshowfree", MailLinkShowFree.ToString)
            AddAttribute(sb, "mailuseadminsender", MailUseAdminSender.ToString)

            sb.Append(" />")
            _xml = sb.ToString
        End Sub

        ''' <summary>
        ''' Returns the instance cached for the portal and builds and caches one on a miss, so
        ''' callers for a portal normally share one object and see each other's property changes
        ''' even before a save. Two callers that miss at the same time each build an instance, and
        ''' the later SetCache replaces the earlier. If the constructor throws, nothing is cached
        ''' and the next call tries again.
        ''' </summary>
        Public Shared Function GetPortalSettings(ByVal PortalId As Integer) As PortalSettings
            Dim objSettings As PortalSettings = CType(DataCache.GetCache(CacheKey(PortalId)), PortalSettings)
            If objSettings Is Nothing Then
                objSettings = New PortalSettings(PortalId)
                DataCache.SetCache(CacheKey(PortalId), objSettings)
            End If
            Return objSettings
        End Function


        ''' <summary>
        ''' Appends the id to a fixed prefix, so portal 3 uses DMXSettingsPortal3. GetPortalSettings
        ''' and UpdateSettings must use the same key so that an update replaces the cached instance.
        ''' </summary>
        Public Shared Function CacheKey(ByVal PortalId As Integer) As String
            Return "DMXSettingsPortal" & PortalId.ToString
        End Function

        Public Overrides ReadOnly Property SettingPrefix() As String
            Get
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Lists the stored setting names this class handles. WebDAVPermissions and UploadControl
        ''' are listed but have no property here, and UpdateSettings writes neither;
        ''' WebDAVPermissions is reached only through the table in WriteXml.
        ''' </summary>
        Public Overrides ReadOnly Property ManagedKeys() As String()
            Get

                Return New String() { _
                    "Versions", _
                    "LockDuration", _
                    "PermissionsOnlyByAdmin", _
                    "DefaultDMXModuleId", _
                    "EnableWebDAV", _
                    "WebDavHardDelete", _
                    "WebDAVPermissions", _
                    "SearchProvider", _
                    "StorageProvider", _
                    "UploadProvider", _
                    "RemarksAsHtml", _
                    "ShowEarlyFinish", _
                    "EmailInterval", _
                    "Notifications", _
                    "AuditEmail", _
                    "QuickSearchTitleOnly", _
                    "UploadControl", _
                    "IsInitialized", _
                    "DefaultPortalAlias", _
                    "MaxSearchResults", _
                    "AllowAdminSyncFolder", _
                    "AllowEmailMe", _
                    "UseGraveYard", _
                    "NotificationsFromAddress", _
                    "ThumbnailWidth", _
                    "ThumbnailHeight", _
                    "ThumbnailType", _
                    "EnableCustomThumbnails", _
                    "SecureThumbnails", _
                    "EnableThumbnails", _
                    "ThumbnailFormat", _
                    "EnableMailing", _
                    "EnableMailAttachment", _
                    "EnableMailLink", _
                    "MailUserCanChangeAvailability", _
                    "MailLinkDefaultDuration", _
                    "MailLinkDefaultDurationMeasure", _
                    "MailLinkDefaultDownloads", _
                    "MailLinkShowUsers", _
                    "MailLinkShowRoles", _
                    "MailLinkShowFree", _
                    "MailUseAdminSender", _
                    "UsePageGuide", _
                    "MoveKeepOldPermissions", _
                    "WebDAVCookieTimeout" _
                    }

            End Get
        End Property

        ''' <summary>
        ''' Writes every property back into the settings table as text, saves, and caches this
        ''' instance under the portal's key, replacing whatever was there. Booleans become True or
        ''' False and integers their decimal text. LockDuration uses TimeSpan's default text, so 12
        ''' hours is written as 12:00:00. SaveSettings runs after all the SetSetting calls, so one
        ''' save covers them.
        ''' </summary>
        Public Overrides Sub UpdateSettings()

            SetSetting("Versions", Versions.ToString)
            SetSetting("LockDuration", LockDuration.ToString)
            SetSetting("PermissionsOnlyByAdmin", PermissionsOnlyByAdmin.ToString)
            SetSetting("DefaultDMXModuleId", DefaultDMXModuleId.ToString)
            SetSetting("EnableWebDAV", EnableWebDAV.ToString)
            SetSetting("WebDavHardDelete", WebDavHardDelete.ToString)
            SetSetting("SearchProvider", SearchProvider)
            SetSetting("StorageProvider", StorageProvider)
            SetSetting("UploadProvider", UploadProvider)
            SetSetting("RemarksAsHtml", RemarksAsHtml.ToString)
            SetSetting("ShowEarlyFinish", ShowEarlyFinish.ToString)
            SetSetting("EmailInterval", EmailInterval.ToString)
            SetSetting("Notifications", Notifications.ToString)
            SetSetting("AuditEmail", AuditEmail)
            SetSetting("QuickSearchTitleOnly", QuickSearchTitleOnly.ToString)
            SetSetting("IsInitialized", IsInitialized.ToString)
            SetSetting("DefaultPortalAlias", DefaultPortalAlias)
            SetSetting("MaxSearchResults", MaxSearchResults.ToString)
            SetSetting("AllowAdminSyncFolder", AllowAdminSyncFolder.ToString)
            SetSetting("AllowEmailMe", AllowEmailMe.ToString)
            SetSetting("UseGraveYard", UseGraveYard.ToString)
            SetSetting("UsePageGuide", UsePageGuide.ToString)
            SetSetting("MoveKeepOldPermissions", MoveKeepOldPermissions.ToString)
            SetSetting("NotificationsFromAddress", NotificationsFromAddress)
            SetSetting("ThumbnailWidth", ThumbnailWidth.ToString)
            SetSetting("ThumbnailHeight", ThumbnailHeight.ToString)
            ' Written by member name, the form the constructor and ReadXml parse back with
            ' Enum.Parse.
            SetSetting("ThumbnailType", Me.ThumbnailType.ToString)

            SetSetting("EnableCustomThumbnails", EnableCustomThumbnails.ToString)
            SetSetting("SecureThumbnails", SecureThumbnails.ToString)
            SetSetting("EnableThumbnails", EnableThumbnails.ToString)
            SetSetting("ThumbnailFormat", ThumbnailFormat)

            SetSetting("EnableMailing", EnableMailing.ToString)
            SetSetting("EnableMailAttachment", EnableMailAttachment.ToString)
            SetSetting("EnableMailLink", EnableMailLink.ToString)
            SetSetting("MailUserCanChangeAvailability", MailUserCanChangeAvailability.ToString)
            SetSetting("MailLinkDefaultDuration", MailLinkDefaultDuration.ToString)
            SetSetting("MailLinkDefaultDurationMeasure", MailLinkDefaultDurationMeasure)
            SetSetting("MailLinkDefaultDownloads", MailLinkDefaultDownloads.ToString)
            SetSetting("MailLinkShowUsers", MailLinkShowUsers.ToString)
            SetSetting("MailLinkShowRoles", MailLinkShowRoles.ToString)
            SetSetting("MailLinkShowFree", MailLinkShowFree.ToString)
            SetSetting("MailUseAdminSender", MailUseAdminSender.ToString)

            SetSetting("WebDAVCookieTimeout", WebDAVCookieTimeout.ToString)

            ' After the save, this instance is cached, so later GetPortalSettings calls return it
            ' along with its in-memory fields. Its XML snapshots still hold the values from when
            ' it was constructed.
            SaveSettings()
            DataCache.SetCache(CacheKey(PortalId), Me)
        End Sub


#Region " Properties "


        ''' <summary>
        ''' Held as a TimeSpan; the constructor's default is 12 hours and UpdateSettings stores it
        ''' as TimeSpan text.
        ''' </summary>
        Dim _lockDuration As TimeSpan
        Public Property LockDuration() As TimeSpan
            Get
                Return _lockDuration
            End Get
            Set(ByVal Value As TimeSpan)
                _lockDuration = Value
            End Set
        End Property

        Dim _permissionsOnlyByAdmin As Boolean
        Public Property PermissionsOnlyByAdmin() As Boolean
            Get
                Return _permissionsOnlyByAdmin
            End Get
            Set(ByVal Value As Boolean)
                _permissionsOnlyByAdmin = Value
            End Set
        End Property

        Dim _enableWebDAV As Boolean
        Public Property EnableWebDAV() As Boolean
            Get
                Return _enableWebDAV
            End Get
            Set(ByVal Value As Boolean)
                _enableWebDAV = Value
            End Set
        End Property

        Dim _webDavHardDelete As Boolean
        Public Property WebDavHardDelete() As Boolean
            Get
                Return _webDavHardDelete
            End Get
            Set(ByVal Value As Boolean)
                _webDavHardDelete = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds a provider name as plain text, LuceneSearchProvider by default; this class only
        ''' stores it, snapshots it and reports it through GetProperty, as it does for the storage
        ''' and upload providers below.
        ''' </summary>
        Dim _searchProvider As String
        Public Property SearchProvider() As String
            Get
                Return _searchProvider
            End Get
            Set(ByVal Value As String)
                _searchProvider = Value
            End Set
        End Property

        Dim _storageProvider As String
        Public Property StorageProvider() As String
            Get
                Return _storageProvider
            End Get
            Set(ByVal Value As String)
                _storageProvider = Value
            End Set
        End Property

        Dim _uploadProvider As String
        Public Property UploadProvider() As String
            Get
                Return _uploadProvider
            End Get
            Set(ByVal Value As String)
                _uploadProvider = Value
            End Set
        End Property

        Dim _remarksAsHtml As Boolean
        Public Property RemarksAsHtml() As Boolean
            Get
                Return _remarksAsHtml
            End Get
            Set(ByVal Value As Boolean)
                _remarksAsHtml = Value
            End Set
        End Property

        Dim _showEarlyFinish As Boolean
        Public Property ShowEarlyFinish() As Boolean
            Get
                Return _showEarlyFinish
            End Get
            Set(ByVal Value As Boolean)
                _showEarlyFinish = Value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 30 in the constructor; this class stores and reports it as a plain integer
        ''' and applies no unit to it.
        ''' </summary>
        Dim _emailInterval As Integer
        Public Property EmailInterval() As Integer
            Get
                Return _emailInterval
            End Get
            Set(ByVal Value As Integer)
                _emailInterval = Value
            End Set
        End Property

        Dim _notifications As Boolean
        Public Property Notifications() As Boolean
            Get
                Return _notifications
            End Get
            Set(ByVal Value As Boolean)
                _notifications = Value
            End Set
        End Property

        Dim _auditEmail As String
        Public Property AuditEmail() As String
            Get
                Return _auditEmail
            End Get
            Set(ByVal Value As String)
                _auditEmail = Value
            End Set
        End Property

        Dim _quickSearchTitleOnly As Boolean
        Public Property QuickSearchTitleOnly() As Boolean
            Get
                Return _quickSearchTitleOnly
            End Get
            Set(ByVal Value As Boolean)
                _quickSearchTitleOnly = Value
            End Set
        End Property

        Dim _isInitialized As Boolean
        Public Property IsInitialized() As Boolean
            Get
                Return _isInitialized
            End Get
            Set(ByVal Value As Boolean)
                _isInitialized = Value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 100; GetProperty formats it like the other integers, so format D5 turns 100
        ''' into 00100.
        ''' </summary>
        Dim _maxSearchResults As Integer
        Public Property MaxSearchResults() As Integer
            Get
                Return _maxSearchResults
            End Get
            Set(ByVal Value As Integer)
                _maxSearchResults = Value
            End Set
        End Property

        Dim _allowAdminSyncFolder As Boolean
        Public Property AllowAdminSyncFolder() As Boolean
            Get
                Return _allowAdminSyncFolder
            End Get
            Set(ByVal Value As Boolean)
                _allowAdminSyncFolder = Value
            End Set
        End Property

        Dim _allowEmailMe As Boolean
        Public Property AllowEmailMe() As Boolean
            Get
                Return _allowEmailMe
            End Get
            Set(ByVal Value As Boolean)
                _allowEmailMe = Value
            End Set
        End Property


        Dim _useGraveyard As Boolean
        Public Property UseGraveYard() As Boolean
            Get
                Return _useGraveyard
            End Get
            Set(ByVal Value As Boolean)
                _useGraveyard = Value
            End Set
        End Property


        ''' <summary>
        ''' The constructor passes this property, not the field, to ReadValue, while ReadXml fills
        ''' the field directly.
        ''' </summary>
        Dim _notificationsFromAddress As String
        Public Property NotificationsFromAddress() As String
            Get
                Return _notificationsFromAddress
            End Get
            Set(ByVal Value As String)
                _notificationsFromAddress = Value
            End Set
        End Property

        Dim _usePageGuide As Boolean
        Public Property UsePageGuide() As Boolean
            Get
                Return _usePageGuide
            End Get
            Set(ByVal Value As Boolean)
                _usePageGuide = Value
            End Set
        End Property

        Dim _moveKeepOldPermissions As Boolean
        Public Property MoveKeepOldPermissions() As Boolean
            Get
                Return _moveKeepOldPermissions
            End Get
            Set(ByVal Value As Boolean)
                _moveKeepOldPermissions = Value
            End Set
        End Property


        ''' <summary>
        ''' Defaults to 1 and is stored and reported as an integer; it is the last value the
        ''' constructor reads and the last one UpdateSettings writes before saving.
        ''' </summary>
        Dim _webDAVCookieTimeout As Integer
        Public Property WebDAVCookieTimeout() As Integer
            Get
                Return _webDAVCookieTimeout
            End Get
            Set(ByVal Value As Integer)
                _webDAVCookieTimeout = Value
            End Set
        End Property


        Dim _thumbnailWidth As Integer
        Public Property ThumbnailWidth() As Integer
            Get
                Return _thumbnailWidth
            End Get
            Set(ByVal Value As Integer)
                _thumbnailWidth = Value
            End Set
        End Property

        Dim _thumbnailHeight As Integer
        Public Property ThumbnailHeight() As Integer
            Get
                Return _thumbnailHeight
            End Get
            Set(ByVal Value As Integer)
                _thumbnailHeight = Value
            End Set
        End Property

        ''' <summary>
        ''' Parsed by name from storage and from ReadXml, written by name to storage and to the
        ''' snapshots, and returned as its integer value by GetProperty.
        ''' </summary>
        Dim _thumbnailType As Services.Thumbnails.ThumbnailType
        Public Property ThumbnailType() As Services.Thumbnails.ThumbnailType
            Get
                Return _thumbnailType
            End Get
            Set(ByVal Value As Services.Thumbnails.ThumbnailType)
                _thumbnailType = Value
            End Set
        End Property

        Dim _enableCustomThumbnails As Boolean
        Public Property EnableCustomThumbnails() As Boolean
            Get
                Return _enableCustomThumbnails
            End Get
            Set(ByVal Value As Boolean)
                _enableCustomThumbnails = Value
            End Set
        End Property

        Dim _secureThumbnails As Boolean
        Public Property SecureThumbnails() As Boolean
            Get
                Return _secureThumbnails
            End Get
            Set(ByVal Value As Boolean)
                _secureThumbnails = Value
            End Set
        End Property

        Dim _enableThumbnails As Boolean
        Public Property EnableThumbnails() As Boolean
            Get
                Return _enableThumbnails
            End Get
            Set(ByVal Value As Boolean)
                _enableThumbnails = Value
            End Set
        End Property

        Dim _thumbnailFormat As String
        Public Property ThumbnailFormat() As String
            Get
                Return _thumbnailFormat
            End Get
            Set(ByVal Value As String)
                _thumbnailFormat = Value
            End Set
        End Property

        'mail
        Dim _enableMailing As Boolean
        Public Property EnableMailing() As Boolean
            Get
                Return _enableMailing
            End Get
            Set(ByVal Value As Boolean)
                _enableMailing = Value
            End Set
        End Property

        Dim _enableMailAttachment As Boolean
        Public Property EnableMailAttachment() As Boolean
            Get
                Return _enableMailAttachment
            End Get
            Set(ByVal Value As Boolean)
                _enableMailAttachment = Value
            End Set
        End Property

        Private _enableMailLink As Boolean
        Public Property EnableMailLink() As Boolean
            Get
                Return _enableMailLink
            End Get
            Set(ByVal Value As Boolean)
                _enableMailLink = Value
            End Set
        End Property

        Private _mailUserCanChangeAvailability As Boolean
        Public Property MailUserCanChangeAvailability() As Boolean
            Get
                Return _mailUserCanChangeAvailability
            End Get
            Set(ByVal Value As Boolean)
                _mailUserCanChangeAvailability = Value
            End Set
        End Property

        Private _mailLinkDefaultDuration As Integer
        Public Property MailLinkDefaultDuration() As Integer
            Get
                Return _mailLinkDefaultDuration
            End Get
            Set(ByVal Value As Integer)
                _mailLinkDefaultDuration = Value
            End Set
        End Property

        Private _mailLinkDefaultDurationMeasure As String
        Public Property MailLinkDefaultDurationMeasure() As String
            Get
                Return _mailLinkDefaultDurationMeasure
            End Get
            Set(ByVal Value As String)
                _mailLinkDefaultDurationMeasure = Value
            End Set
        End Property

        Private _mailLinkDefaultDownloads As Integer
        Public Property MailLinkDefaultDownloads() As Integer
            Get
                Return _mailLinkDefaultDownloads
            End Get
            Set(ByVal Value As Integer)
                _mailLinkDefaultDownloads = Value
            End Set
        End Property

        Private _mailLinkShowUsers As Boolean
        Public Property MailLinkShowUsers() As Boolean
            Get
                Return _mailLinkShowUsers
            End Get
            Set(ByVal Value As Boolean)
                _mailLinkShowUsers = Value
            End Set
        End Property

        Private _mailLinkShowRoles As Boolean
        Public Property MailLinkShowRoles() As Boolean
            Get
                Return _mailLinkShowRoles
            End Get
            Set(ByVal Value As Boolean)
                _mailLinkShowRoles = Value
            End Set
        End Property

        Private _mailLinkShowFree As Boolean
        Public Property MailLinkShowFree() As Boolean
            Get
                Return _mailLinkShowFree
            End Get
            Set(ByVal Value As Boolean)
                _mailLinkShowFree = Value
            End Set
        End Property

        Private _mailUseAdminSender As Boolean
        Public Property MailUseAdminSender() As Boolean
            Get
                Return _mailUseAdminSender
            End Get
            Set(ByVal Value As Boolean)
                _mailUseAdminSender = Value
            End Set
        End Property

        ''' <summary>
        ''' Fetched through DotNetNuke's PortalController on first read and then kept for the life
        ''' of this instance. Because the instance is cached, later changes to the portal record are
        ''' not seen here.
        ''' </summary>
        Private _portal As DotNetNuke.Entities.Portals.PortalInfo
        Public ReadOnly Property Portal() As DotNetNuke.Entities.Portals.PortalInfo
            Get
                If _portal Is Nothing Then
                    _portal = New DotNetNuke.Entities.Portals.PortalController().GetPortal(PortalId)
                End If
                Return _portal

            End Get
        End Property

        ''' <summary>
        ''' The initializer holds only until the constructor replaces it with the portal's default
        ''' language; there is no setter.
        ''' </summary>
        Dim _defaultLocale As String = "en-US"
        Public ReadOnly Property DefaultLocale() As String
            Get
                Return _defaultLocale
            End Get
        End Property


        ''' <summary>
        ''' -1 is kept when no stored Versions value replaces it, and UpdateSettings then writes -1
        ''' back as is.
        ''' </summary>
        Dim _versions As Integer = -1
        Public Property Versions() As Integer
            Get
                Return _versions
            End Get
            Set(ByVal value As Integer)
                _versions = value
            End Set
        End Property

        ''' <summary>
        ''' Set once by the constructor to the virtual upload path ending in a slash; the empty
        ''' initializer is seen only before that.
        ''' </summary>
        Private _defaultUploadPath As String = ""
        Public ReadOnly Property UploadPath() As String
            Get
                Return _defaultUploadPath
            End Get
        End Property

        ''' <summary>
        ''' Holds the physical upload folder. The getter appends a backslash to the field itself on
        ''' the first read, so C:\Web\Portals\0\DMX\Upload becomes C:\Web\Portals\0\DMX\Upload\ and
        ''' later reads find it already there.
        ''' </summary>
        Private _uploadMapPath As String = ""
        Public ReadOnly Property UploadMapPath() As String
            Get
                ' Checked on every read, so a folder removed after construction is created again
                ' before the path is handed out.
                If Not System.IO.Directory.Exists(_uploadMapPath) Then
                    System.IO.Directory.CreateDirectory(_uploadMapPath)
                End If

                If Not _uploadMapPath.EndsWith("\") Then
                    _uploadMapPath &= "\"
                End If
                Return _uploadMapPath
            End Get
        End Property

        Private _defaultDMXModuleId As Integer = -1
        Public Property DefaultDMXModuleId() As Integer
            Get
                ' Any value below 1 counts as unset, including the -1 initial value and 0. The
                ' lookup takes the first module instance of the "Welnovel\DMX" definition. If
                ' there is none, the index throws, the empty Catch leaves the value unchanged, and
                ' the lookup repeats on every read. On success the id is saved at once, so later
                ' loads read it from the stored settings.
                If _defaultDMXModuleId < 1 Then
                    Try
                        _defaultDMXModuleId = DNNModuleController.GetModuleInstancesByDefinition(PortalId, "Welnovel\DMX")(0).ModuleId
                        SetSetting("DefaultDMXModuleId", _defaultDMXModuleId.ToString)
                        SaveSettings()
                    Catch ex As Exception

                    End Try
                End If
                Return _defaultDMXModuleId
            End Get
            Set(ByVal value As Integer)
                ' Stores the value without saving or looking anything up; UpdateSettings persists
                ' it. A value below 1 set here is replaced by the lookup on the next read, and
                ' DefaultDMXTabId is not recalculated.
                _defaultDMXModuleId = value
            End Set
        End Property

        ''' <summary>
        ''' Assigned only in the constructor, from the tab of the default module; -1 means that
        ''' lookup did not succeed.
        ''' </summary>
        Private _defaultDMXTabId As Integer = -1
        Public ReadOnly Property DefaultDMXTabId() As Integer
            Get
                Return _defaultDMXTabId
            End Get
        End Property

        ''' <summary>
        ''' The two snapshots built by the constructor: _wwwRoot holds the element form and _xml the
        ''' attribute form.
        ''' </summary>
        Private _wwwRoot As String = ""
        Private _xml As String = ""

        ''' <summary>
        ''' True returns the single self-closing element with one attribute per setting; False
        ''' returns the root element with one child element per setting.
        ''' </summary>
        Public ReadOnly Property Xml(ByVal UseAttributes As Boolean) As String
            Get
                If UseAttributes Then
                    Return _xml
                Else
                    Return _wwwRoot
                End If
            End Get
        End Property


        ''' <summary>
        ''' Physical home directory computed by the constructor, without a trailing backslash, for
        ''' example C:\Web\Portals\0.
        ''' </summary>
        Private _homeDirectoryMapPath As String = ""
        Public ReadOnly Property HomeDirectoryMapPath() As String
            Get
                Return _homeDirectoryMapPath
            End Get
        End Property

        ''' <summary>
        ''' Virtual home directory; after construction it starts with ~/ and otherwise matches the
        ''' portal record's HomeDirectory.
        ''' </summary>
        Private _homeDirectoryPath As String = ""
        Public ReadOnly Property HomeDirectoryPath() As String
            Get
                Return _homeDirectoryPath
            End Get
        End Property

        Private _defaultPortalAlias As String = ""
        Public Property DefaultPortalAlias() As String
            Get
                ' An empty field means the alias is unknown. In Visual Basic, Nothing = "" is
                ' True, so if the fallback below finds no alias, the lookup runs again on the next
                ' read. The first attempt reads the alias from DotNetNuke's current portal
                ' settings, which fails when there is no request context or the request belongs to
                ' another portal; the Catch then walks this portal's aliases.
                If _defaultPortalAlias = "" Then
                    Try
                        If Globals.GetPortalSettings().PortalId <> PortalId Then
                            Throw New InvalidOperationException("Current portal differs.")
                        End If
                        _defaultPortalAlias = Globals.GetPortalSettings().PortalAlias.HTTPAlias
                    Catch ex As Exception
                        _defaultPortalAlias = Nothing
                        Dim objAliases As New DotNetNuke.Entities.Portals.PortalAliasController
                        Dim objAlias As PortalAliasInfo
                        ' Each alias is assigned in turn. The loop stops at the first that starts
                        ' neither with localhost, in any letter case, nor with the loopback prefix
                        ' checked. If every alias is local, the last one listed is kept; with no
                        ' aliases the field stays Nothing. A localhost alias followed by a public
                        ' host name yields the public one.
                        For Each objAlias In objAliases.GetPortalAliasArrayByPortalID(PortalId)
                            _defaultPortalAlias = objAlias.HTTPAlias
                            If objAlias.HTTPAlias.ToLower.StartsWith("localhost") Or objAlias.HTTPAlias.StartsWith("127.0.0.1") Then
                            Else
                                Exit For
                            End If
                        Next
                    End Try
                End If
                Return _defaultPortalAlias
            End Get
            Set(ByVal value As String)
                ' Setting an empty string makes the next read run the lookup again; any other
                ' value is returned as given.
                _defaultPortalAlias = value
            End Set
        End Property


        ''' <summary>
        ''' Answers DotNetNuke token lookups by lower-casing the name and matching it against a
        ''' fixed list. Numbers are formatted with formatProvider and OutputFormat, which becomes D
        ''' when no format is given. Strings go through PropertyAccess.FormatString with the format
        ''' as supplied, and booleans come back as localized yes or no text. An unmatched name sets
        ''' PropertyNotFound and returns Null.NullString.
        ''' </summary>
        Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As DotNetNuke.Entities.Users.UserInfo, ByVal AccessLevel As DotNetNuke.Services.Tokens.Scope, ByRef PropertyNotFound As Boolean) As String Implements DotNetNuke.Services.Tokens.IPropertyAccess.GetProperty
            Dim OutputFormat As String = String.Empty

            If strFormat = String.Empty Then OutputFormat = "D" Else OutputFormat = strFormat

            Select Case strPropertyName.ToLower
                Case "portalid" : Return PortalId.ToString(OutputFormat, formatProvider)
                ' Portal-wide values come from the Portal record rather than from this class's
                ' fields; homedirectorymappath returns the record's map path, not the
                ' HomeDirectoryMapPath computed in the constructor.
                Case "portalname" : Return PropertyAccess.FormatString(Portal.PortalName, strFormat)
                Case "logofile" : Return PropertyAccess.FormatString(Portal.LogoFile, strFormat)
                Case "description" : Return PropertyAccess.FormatString(Portal.Description, strFormat)
                Case "currency" : Return PropertyAccess.FormatString(Portal.Currency, strFormat)
                ' Both portalalias and defaultportalalias read DefaultPortalAlias, so either can
                ' start its lookup.
                Case "portalalias" : Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                Case "homedirectory" : Return PropertyAccess.FormatString(Portal.HomeDirectory, strFormat)
                Case "homedirectorymappath" : Return PropertyAccess.FormatString(Portal.HomeDirectoryMapPath, strFormat)
                Case "email" : Return PropertyAccess.FormatString(Portal.Email, strFormat)
                Case "hometabid" : Return Portal.HomeTabId.ToString(OutputFormat, formatProvider)

                Case "applicationpath" : Return PropertyAccess.FormatString(DotNetNuke.Common.Globals.ApplicationPath, strFormat)

                Case "defaultportalalias" : Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)

                    'Manual Section for DMX
                Case "permissionsonlybyadmin" : Return PropertyAccess.Boolean2LocalizedYesNo(PermissionsOnlyByAdmin, formatProvider)

                ' Cuts the alias just after the application path when the site runs in a virtual
                ' directory, comparing lower-case copies. With ApplicationPath /dnn and alias
                ' myhost/dnn/p2, IndexOf finds /dnn at 6, 6 plus 4 is 10, and Left returns
                ' myhost/dnn. When ApplicationPath is only a slash, of length 1, the whole alias
                ' is returned.
                Case "defaultpath"
                    If DotNetNuke.Common.Globals.ApplicationPath.Length > 1 Then
                        Return PropertyAccess.FormatString(Left(DefaultPortalAlias, _
                                                                DefaultPortalAlias.ToLower.IndexOf(DotNetNuke.Common.Globals.ApplicationPath.ToLower) + _
                                                                DotNetNuke.Common.Globals.ApplicationPath.Length), _
                                                           strFormat)
                    Else : Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                    End If

                ' Reading DefaultDMXModuleId here can start its lookup and a save; DefaultDMXTabId
                ' is returned as the constructor left it.
                Case "defaultdmxmoduleid" : Return DefaultDMXModuleId.ToString(OutputFormat, formatProvider)

                Case "defaultdmxtabid" : Return DefaultDMXTabId.ToString(OutputFormat, formatProvider)

                ' From here on most cases read the backing fields directly, which hold the same
                ' values the properties return.
                Case "enablewebdav" : Return PropertyAccess.Boolean2LocalizedYesNo(_enableWebDAV, formatProvider)

                Case "webdavharddelete" : Return PropertyAccess.Boolean2LocalizedYesNo(_webDavHardDelete, formatProvider)

                Case "searchprovider" : Return PropertyAccess.FormatString(_searchProvider, strFormat)

                Case "storageprovider" : Return PropertyAccess.FormatString(_storageProvider, strFormat)

                Case "uploadprovider" : Return PropertyAccess.FormatString(_uploadProvider, strFormat)

                Case "remarksashtml" : Return PropertyAccess.Boolean2LocalizedYesNo(_remarksAsHtml, formatProvider)

                Case "showearlyfinish" : Return PropertyAccess.Boolean2LocalizedYesNo(_showEarlyFinish, formatProvider)

                Case "emailinterval" : Return _emailInterval.ToString(OutputFormat, formatProvider)

                Case "auditemail" : Return PropertyAccess.FormatString(_auditEmail, strFormat)

                Case "quicksearchtitleonly" : Return PropertyAccess.Boolean2LocalizedYesNo(_quickSearchTitleOnly, formatProvider)

                Case "maxsearchresults" : Return MaxSearchResults.ToString(OutputFormat, formatProvider)
                Case "allowadminsyncfolder" : Return PropertyAccess.Boolean2LocalizedYesNo(_allowAdminSyncFolder, formatProvider)
                Case "allowemailme" : Return PropertyAccess.Boolean2LocalizedYesNo(_allowEmailMe, formatProvider)
                Case "usegraveyard" : Return PropertyAccess.Boolean2LocalizedYesNo(_useGraveyard, formatProvider)
                Case "movekeepoldpermissions" : Return PropertyAccess.Boolean2LocalizedYesNo(_moveKeepOldPermissions, formatProvider)
                Case "thumbnailwidth" : Return _thumbnailWidth.ToString(OutputFormat, formatProvider)
                Case "thumbnailheight" : Return _thumbnailHeight.ToString(OutputFormat, formatProvider)
                ' Returned as the enum's integer value and formatted like the other numbers, while
                ' storage and the XML snapshots use the member name.
                Case "thumbnailtype" : Return CType(_thumbnailType, Integer).ToString(OutputFormat, formatProvider)
                Case "enablecustomthumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(_enableCustomThumbnails, formatProvider)
                Case "securethumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(_secureThumbnails, formatProvider)
                Case "enablethumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(_enableThumbnails, formatProvider)
                Case "thumbnailformat" : Return PropertyAccess.FormatString(_thumbnailFormat, strFormat)

                Case "notificationsfromaddress" : Return PropertyAccess.FormatString(_notificationsFromAddress, strFormat)

                Case "enablemailing" : Return PropertyAccess.Boolean2LocalizedYesNo(_enableMailing, formatProvider)
                Case "enablemailattachment" : Return PropertyAccess.Boolean2LocalizedYesNo(_enableMailAttachment, formatProvider)
                Case "enablemaillink" : Return PropertyAccess.Boolean2LocalizedYesNo(_enableMailLink, formatProvider)
                Case "mailusercanchangeavailability" : Return PropertyAccess.Boolean2LocalizedYesNo(_mailUserCanChangeAvailability, formatProvider)
                Case "maillinkdefaultduration" : Return _mailLinkDefaultDuration.ToString(OutputFormat, formatProvider)
                Case "maillinkdefaultdurationmeasure" : Return PropertyAccess.FormatString(_mailLinkDefaultDurationMeasure, strFormat)
                Case "maillinkdefaultdownloads" : Return _mailLinkDefaultDownloads.ToString(OutputFormat, formatProvider)
                Case "maillinkshowusers" : Return PropertyAccess.Boolean2LocalizedYesNo(_mailLinkShowUsers, formatProvider)
                Case "maillinkshowroles" : Return PropertyAccess.Boolean2LocalizedYesNo(_mailLinkShowRoles, formatProvider)
                Case "maillinkshowfree" : Return PropertyAccess.Boolean2LocalizedYesNo(_mailLinkShowFree, formatProvider)
                Case "mailuseadminsender" : Return PropertyAccess.Boolean2LocalizedYesNo(_mailUseAdminSender, formatProvider)

            End Select

            PropertyNotFound = True
            Return Null.NullString
        End Function

        ''' <summary>
        ''' Reports fullyCacheable, so the token replacement may cache what GetProperty returns for
        ''' this object.
        ''' </summary>
        Public ReadOnly Property Cacheability() As DotNetNuke.Services.Tokens.CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
            Get
                Return DotNetNuke.Services.Tokens.CacheLevel.fullyCacheable
            End Get
        End Property


        ''' <summary>
        ''' This imports from child elements, using each element's name as the key and its inner
        ''' text as the value. The Hashtable is case-sensitive, so names must match exactly, such as
        ''' "LockDuration". A repeated element name makes Add throw. Only fields change: nothing is
        ''' saved, the cache is not touched, and the XML snapshots stay as built. IsInitialized,
        ''' DefaultDMXModuleId and WebDAVPermissions are not read.
        ''' </summary>
        Public Sub ReadXml(ByVal settings As System.Xml.XmlNode)
            Dim dctSettings As New Hashtable
            ' Each child's InnerText is taken as the raw value, so any markup nested inside an
            ' element is reduced to its text.
            For Each objSetting As XmlNode In settings.ChildNodes
                dctSettings.Add(objSetting.Name, objSetting.InnerText)
            Next

            ' Values go straight into the same backing fields the constructor fills, so calling
            ' UpdateSettings on this instance afterwards saves the imported values.
            dctSettings.ReadValue("Versions", _versions)
            dctSettings.ReadValue("LockDuration", _lockDuration)
            dctSettings.ReadValue("PermissionsOnlyByAdmin", _permissionsOnlyByAdmin)
            dctSettings.ReadValue("EnableWebDAV", _enableWebDAV)
            dctSettings.ReadValue("WebDavHardDelete", _webDavHardDelete)
            dctSettings.ReadValue("SearchProvider", _searchProvider)
            dctSettings.ReadValue("StorageProvider", _storageProvider)
            dctSettings.ReadValue("UploadProvider", _uploadProvider)
            dctSettings.ReadValue("RemarksAsHtml", _remarksAsHtml)
            dctSettings.ReadValue("ShowEarlyFinish", _showEarlyFinish)
            dctSettings.ReadValue("EmailInterval", _emailInterval)
            dctSettings.ReadValue("Notifications", _notifications)
            dctSettings.ReadValue("AuditEmail", _auditEmail)
            dctSettings.ReadValue("QuickSearchTitleOnly", _quickSearchTitleOnly)
            dctSettings.ReadValue("DefaultPortalAlias", _defaultPortalAlias)
            dctSettings.ReadValue("MaxSearchResults", _maxSearchResults)
            dctSettings.ReadValue("AllowAdminSyncFolder", _allowAdminSyncFolder)
            dctSettings.ReadValue("AllowEmailMe", _allowEmailMe)
            dctSettings.ReadValue("UseGraveYard", _useGraveyard)
            dctSettings.ReadValue("UsePageGuide", _usePageGuide)
            dctSettings.ReadValue("MoveKeepOldPermissions", _moveKeepOldPermissions)
            dctSettings.ReadValue("NotificationsFromAddress", _notificationsFromAddress)
            dctSettings.ReadValue("ThumbnailWidth", _thumbnailWidth)
            dctSettings.ReadValue("ThumbnailHeight", _thumbnailHeight)

            ' Parsed by name as in the constructor. Text that is not a member name throws and
            ' stops the import partway, and the fields already read keep their new values.
            If dctSettings.ContainsKey("ThumbnailType") Then
                _thumbnailType = [Enum].Parse(GetType(Welnovel.DNN.Modules.DMX.Services.Thumbnails.ThumbnailType), dctSettings("ThumbnailType"))
            End If

            dctSettings.ReadValue("EnableCustomThumbnails", _enableCustomThumbnails)
            dctSettings.ReadValue("SecureThumbnails", _secureThumbnails)
            dctSettings.ReadValue("EnableThumbnails", _enableThumbnails)
            dctSettings.ReadValue("ThumbnailFormat", _thumbnailFormat)

            dctSettings.ReadValue("EnableMailing", _enableMailing)
            dctSettings.ReadValue("EnableMailAttachment", _enableMailAttachment)
            dctSettings.ReadValue("EnableMailLink", _enableMailLink)
            dctSettings.ReadValue("MailUserCanChangeAvailability", _mailUserCanChangeAvailability)
            dctSettings.ReadValue("MailLinkDefaultDuration", _mailLinkDefaultDuration)
            dctSettings.ReadValue("MailLinkDefaultDurationMeasure", _mailLinkDefaultDurationMeasure)
            dctSettings.ReadValue("MailLinkDefaultDownloads", _mailLinkDefaultDownloads)
            dctSettings.ReadValue("MailLinkShowUsers", _mailLinkShowUsers)
            dctSettings.ReadValue("MailLinkShowRoles", _mailLinkShowRoles)
            dctSettings.ReadValue("MailLinkShowFree", _mailLinkShowFree)
            dctSettings.ReadValue("MailUseAdminSender", _mailUseAdminSender)
            dctSettings.ReadValue("WebDAVCookieTimeout", _webDAVCookieTimeout)

        End Sub

        ''' <summary>
        ''' Writes a PortalSettings element with one child per key in the settings table, named by
        ''' the key and holding its stored text, so the names match those ReadXml looks up. The
        ''' values come from the table through Keys and Item rather than from the properties.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
            writer.WriteStartElement("PortalSettings")
            For Each strKey As String In Keys
                Select Case strKey.ToLower
                    ' WebDAVPermissions is matched in any letter case. Its stored value is passed,
                    ' with the portal id, through DMXSerializer.RoleIdStringToRoles before it is
                    ' written; every other key is written exactly as stored.
                    Case "webdavpermissions"
                        writer.WriteElementString(strKey, Welnovel.DNN.Modules.DMX.Framework.DMXSerializer.RoleIdStringToRoles(PortalId, Item(strKey)))
                    Case Else
                        writer.WriteElementString(strKey, Item(strKey))
                End Select
            Next
            ' Closes the PortalSettings element only; the writer is neither flushed nor closed
            ' here, so the caller finishes the document.
            writer.WriteEndElement()
        End Sub

#End Region

    End Class

End Namespace
