Imports System.Text
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Tokens
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Services.Thumbnails

Namespace Common.Settings

    ''' <summary>
    ''' Per-portal settings of the module. Instances are cached per portal and shared by all
    ''' requests for that portal.
    ''' </summary>
    <Serializable()> _
    Public Class PortalSettings
        Inherits DMXSettingsTable
        Implements IPropertyAccess


#Region " Constructors "
        ''' <summary>
        ''' Only the base table is restored on this path. The reads, path setup and XML snapshots of
        ''' the PortalId constructor do not run here.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            ' Field initializers still run on this path, so each field holds its declared default,
            ' for example LockDuration at twelve hours and DefaultLocale at "en-US". The snapshot
            ' strings, the paths and the tab id stay at "" or -1, because only the PortalId
            ' constructor sets them.
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Builds one portal's settings. The base constructor receives the id, and every read below
        ''' takes its value from the table that leaves behind. The portal paths and the upload
        ''' folder are then prepared, and both XML snapshots are rendered last, so they show the
        ''' values read here. Inside this constructor the name PortalId is the parameter, which
        ''' shadows the inherited member of the same name. Callers normally come through
        ''' GetPortalSettings, so this work runs once per cache entry rather than once per request.
        ''' </summary>
        Sub New(ByVal PortalId As Integer)
            MyBase.New(PortalId)
            ' The PortalInfo fetched here is used only for the language and the home directory and
            ' is not kept. The Portal property therefore fetches the portal again on its first
            ' read.
            Dim objPortalController As New PortalController
            ' PortalId must name an existing portal. objPortal is used without a Nothing check, so
            ' a missing portal throws on the next line.
            Dim objPortal As PortalInfo = objPortalController.GetPortal(PortalId)
            ' DefaultLocale is read-only and is set only here. It reflects the portal's default
            ' language as it was when this instance was built, and a cached instance keeps that
            ' value.
            _locale = objPortal.DefaultLanguage
            _homeDirectory = objPortal.HomeDirectory
            ' ApplicationMapPath is the physical root folder of the web application. The portal's
            ' home directory is appended to it on the next line.
            _homeDirectoryMapPath = DotNetNuke.Common.Globals.ApplicationMapPath
            ' The map path is combined from the raw HomeDirectory before the "~/" prefix is added
            ' below. Prefixing first would put "~\" into the physical path. For example,
            ' HomeDirectory "Portals/0/" gives ApplicationMapPath\Portals\0\ here and
            ' "~/Portals/0/" as the virtual path.
            _homeDirectoryMapPath = IO.Path.Combine(_homeDirectoryMapPath, _homeDirectory.Replace("/", "\"))
            ' The StartsWith test stops a home directory that already carries "~/" from getting a
            ' second prefix.
            If Not _homeDirectory.StartsWith("~/") Then
                _homeDirectory = "~/" & _homeDirectory
            End If

            ' Fields are filled from this table by key. Key names here must match ManagedKeys and
            ' UpdateSettings, or a value is saved but never read back.
            ReadValue(Me, "Versions", _versions)
            ' LockDuration is stored as TimeSpan text, the same form UpdateSettings writes.
            ReadValue(Me, "LockDuration", _lockDuration)
            ReadValue(Me, "PermissionsOnlyByAdmin", _permissionsOnlyByAdmin)
            ReadValue(Me, "HidePermissionsWhenNoPermissions", _hidePermissionsWhenNoPermissions)
            ' The module id is read into the field before the tab lookup below. A stored id of 1
            ' or more lets the DefaultDMXModuleId getter return it without running its own lookup.
            ReadValue(Me, "DefaultDMXModuleId", _defaultDMXModuleId)
            ReadValue(Me, "WebDavHardDelete", _webDavHardDelete)
            ReadValue(Me, "SearchProvider", _searchProvider)
            ReadValue(Me, "StorageProvider", _storageProvider)
            ReadValue(Me, "UploadProvider", _uploadProvider)
            ReadValue(Me, "RemarksAsHtml", _remarksAsHtml)
            ReadValue(Me, "ShowEarlyFinish", _showEarlyFinish)
            ReadValue(Me, "EmailInterval", _emailInterval)
            ReadValue(Me, "Notifications", _notifications)
            ReadValue(Me, "NotificationsFromAddress", _notificationsFromAddress)
            ReadValue(Me, "AuditEmail", _auditEmail)
            ReadValue(Me, "QuickSearchTitleOnly", _quickSearchTitleOnly)
            ' IsInitialized lives only in this table and UpdateSettings. It has no token and
            ' appears in neither XML snapshot.
            ReadValue(Me, "IsInitialized", _isInitialized)
            ' This read fills the backing field directly. The alias getter's fallback to the
            ' current request or the alias list runs later only while the field is still empty.
            ReadValue(Me, "DefaultPortalAlias", _DefaultPortalAlias)
            ReadValue(Me, "MaxSearchResults", _maxSearchResults)
            ReadValue(Me, "AllowAdminSyncFolder", _allowAdminSyncFolder)
            ReadValue(Me, "AllowEmailMe", _allowEmailMe)
            ReadValue(Me, "UseGraveYard", _useGraveYard)
            ' UsePageGuide, like Versions, LockDuration and WebDAVCookieTimeout, can be reached
            ' only through its property, this table and ReadXml. GetProperty has no token for it.
            ReadValue(Me, "UsePageGuide", _usePageGuide)
            ReadValue(Me, "MoveKeepOldPermissions", _moveKeepOldPermissions)
            ' Width and height default to 80 each and are held as separate integers. This class
            ' applies no range check to either.
            ReadValue(Me, "ThumbnailWidth", _thumbnailWidth)
            ReadValue(Me, "ThumbnailHeight", _thumbnailHeight)
            ' ThumbnailType is stored by enum name. Enum.Parse is case-sensitive and throws on an
            ' unknown name, which aborts the whole constructor.
            If ContainsKey("ThumbnailType") Then
                _thumbnailType = [Enum].Parse(GetType(ThumbnailType), Me.Item("ThumbnailType"))
            End If
            ReadValue(Me, "EnableCustomThumbnails", _enableCustomThumbnails)
            ReadValue(Me, "SecureThumbnails", _secureThumbnails)
            ReadValue(Me, "EnableThumbnails", _enableThumbnails)
            ' ThumbnailFormat is a free string, "File.Jpg" by default. It goes unchanged into both
            ' snapshots and the "thumbnailformat" token.
            ReadValue(Me, "ThumbnailFormat", _thumbnailFormat)

            ' The tab id is looked up only once, here, from the module id. The DefaultDMXModuleId
            ' getter may run its own lookup and save first. Any failure is swallowed, and the tab
            ' id stays -1.
            Try
                _defaultDMXTabId = Data.DataProvider.Instance.GetModuleTabId(DefaultDMXModuleId)
            Catch ex As Exception
            End Try

            ReadValue(Me, "EnableWebDAV", _enableWebDAV)
            ReadValue(Me, "EnableMailing", _enableMailing)
            ReadValue(Me, "EnableMailAttachment", _enableMailAttachment)
            ReadValue(Me, "EnableMailLink", _enableMailLink)
            ReadValue(Me, "MailUserCanChangeAvailability", _mailUserCanChangeAvailability)
            ' MailLinkDefaultDuration and MailLinkDefaultDurationMeasure are stored under separate
            ' keys. They are also exported as separate elements, attributes and tokens.
            ReadValue(Me, "MailLinkDefaultDuration", _mailLinkDefaultDuration)
            ReadValue(Me, "MailLinkDefaultDurationMeasure", _mailLinkDefaultDurationMeasure)
            ReadValue(Me, "MailLinkDefaultDownloads", _mailLinkDefaultDownloads)
            ReadValue(Me, "MailLinkShowUsers", _mailLinkShowUsers)
            ReadValue(Me, "MailLinkShowRoles", _mailLinkShowRoles)
            ReadValue(Me, "MailLinkShowFree", _mailLinkShowFree)
            ReadValue(Me, "MailUseAdminSender", _mailUseAdminSender)
            ' WebDAVCookieTimeout is an integer stored as text, "1" by default. It is read here,
            ' saved by UpdateSettings and imported by ReadXml.
            ReadValue(Me, "WebDAVCookieTimeout", _webDAVCookieTimeout)

            ' The upload folder is created during construction, so building settings needs write
            ' access to the portal home directory.
            _uploadMapPath = IO.Path.Combine(HomeDirectoryMapPath, "DMX\Upload")
            ' Directory.CreateDirectory also creates any missing parent folders. If the process
            ' cannot create the folder, the exception leaves the constructor and GetPortalSettings
            ' caches nothing.
            If Not IO.Directory.Exists(_uploadMapPath) Then
                IO.Directory.CreateDirectory(_uploadMapPath)
            End If
            ' This uses the "~/"-prefixed virtual home directory set above, not the physical path.
            _uploadPath = HomeDirectoryPath & "/DMX/Upload/"
            ' The element snapshot is built once, here, from the values read above. Setters,
            ' UpdateSettings and ReadXml do not rebuild it, so Xml(False) keeps returning
            ' construction-time values until a new instance is built.
            Dim objStringBuilder = New StringBuilder
            ' Both snapshots share the root name "dmxportal". In this element form each setting
            ' becomes one lower-case child element.
            objStringBuilder.Append("<dmxportal>")
            ' Integer.ToString formats the id with the current culture.
            Globals.AddElement(objStringBuilder, "portalid", PortalId.ToString)
            ' Booleans are written through ToString, so both snapshots read "True" or "False".
            ' GetProperty, by contrast, returns localized yes/no text.
            Globals.AddElement(objStringBuilder, "permissionsonlybyadmin", _permissionsOnlyByAdmin.ToString)
            Globals.AddElement(objStringBuilder, "hidepermissionswhennopermissions", _hidePermissionsWhenNoPermissions.ToString)
            ' The property rather than the field is used, so the module lookup and its save can
            ' happen during construction.
            Globals.AddElement(objStringBuilder, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
            ' The tab id was fixed by the lookup above. A failed lookup therefore appears as -1 in
            ' both snapshots.
            Globals.AddElement(objStringBuilder, "defaultdmxtabid", _defaultDMXTabId.ToString)
            Globals.AddElement(objStringBuilder, "enablewebdav", _enableWebDAV.ToString)
            Globals.AddElement(objStringBuilder, "webdavharddelete", _webDavHardDelete.ToString)
            ' The provider names are strings and are written without any conversion.
            Globals.AddElement(objStringBuilder, "searchprovider", _searchProvider)
            Globals.AddElement(objStringBuilder, "storageprovider", _storageProvider)
            Globals.AddElement(objStringBuilder, "uploadprovider", _uploadProvider)
            Globals.AddElement(objStringBuilder, "remarksashtml", _remarksAsHtml.ToString)
            Globals.AddElement(objStringBuilder, "showearlyfinish", _showEarlyFinish.ToString)
            Globals.AddElement(objStringBuilder, "emailinterval", _emailInterval.ToString)
            ' portalalias and defaultportalalias below carry the same alias. Consumers may read
            ' either name, so both are written.
            Globals.AddElement(objStringBuilder, "portalalias", DefaultPortalAlias)
            Globals.AddElement(objStringBuilder, "notifications", _notifications.ToString)
            Globals.AddElement(objStringBuilder, "notificationsfromaddress", _notificationsFromAddress)
            Globals.AddElement(objStringBuilder, "auditemail", _auditEmail)
            Globals.AddElement(objStringBuilder, "quicksearchtitleonly", _quickSearchTitleOnly.ToString)
            Globals.AddElement(objStringBuilder, "defaultportalalias", DefaultPortalAlias)
            Globals.AddElement(objStringBuilder, "maxsearchresults", _maxSearchResults.ToString)
            Globals.AddElement(objStringBuilder, "allowadminsyncfolder", _allowAdminSyncFolder.ToString)
            Globals.AddElement(objStringBuilder, "allowemailme", _allowEmailMe.ToString)
            Globals.AddElement(objStringBuilder, "usegraveyard", _useGraveYard.ToString)
            Globals.AddElement(objStringBuilder, "movekeepoldpermissions", _moveKeepOldPermissions.ToString)

            Globals.AddElement(objStringBuilder, "thumbnailwidth", _thumbnailWidth.ToString)
            Globals.AddElement(objStringBuilder, "thumbnailheight", _thumbnailHeight.ToString)
            ' The enum name is written, for example "Shrink" for the default. This is the same
            ' form that the constructor and ReadXml parse with Enum.Parse.
            Globals.AddElement(objStringBuilder, "thumbnailtype", _thumbnailType.ToString)
            Globals.AddElement(objStringBuilder, "enablecustomthumbnails", _enableCustomThumbnails.ToString)
            Globals.AddElement(objStringBuilder, "securethumbnails", _secureThumbnails.ToString)
            Globals.AddElement(objStringBuilder, "enablethumbnails", _enableThumbnails.ToString)
            Globals.AddElement(objStringBuilder, "thumbnailformat", _thumbnailFormat)

            Globals.AddElement(objStringBuilder, "enablemailing", _enableMailing.ToString)
            Globals.AddElement(objStringBuilder, "enablemailattachment", _enableMailAttachment.ToString)
            Globals.AddElement(objStringBuilder, "enablemaillink", _enableMailLink.ToString)
            Globals.AddElement(objStringBuilder, "mailusercanchangeavailability", _mailUserCanChangeAvailability.ToString)
            Globals.AddElement(objStringBuilder, "maillinkdefaultduration", _mailLinkDefaultDuration.ToString)
            Globals.AddElement(objStringBuilder, "maillinkdefaultdurationmeasure", _mailLinkDefaultDurationMeasure)
            Globals.AddElement(objStringBuilder, "maillinkdefaultdownloads", _mailLinkDefaultDownloads.ToString)
            Globals.AddElement(objStringBuilder, "maillinkshowusers", _mailLinkShowUsers.ToString)
            Globals.AddElement(objStringBuilder, "maillinkshowroles", _mailLinkShowRoles.ToString)
            Globals.AddElement(objStringBuilder, "maillinkshowfree", _mailLinkShowFree.ToString)
            Globals.AddElement(objStringBuilder, "mailuseadminsender", _mailUseAdminSender.ToString)

            ' Versions, LockDuration, IsInitialized, UsePageGuide and WebDAVCookieTimeout are not
            ' part of either snapshot.
            objStringBuilder.Append("</dmxportal>")
            ' _xml is the string that Xml(False) returns for the whole life of this instance.
            _xml = objStringBuilder.ToString

            ' The attribute form must list the same names in the same order as the element form
            ' above, so both exports carry the same data.
            objStringBuilder = New StringBuilder
            ' The opening tag is left open so the attributes can be appended inside it. The " />"
            ' at the end then closes it as an empty element.
            objStringBuilder.Append("<dmxportal")
            Globals.AddAttribute(objStringBuilder, "portalid", PortalId.ToString)
            Globals.AddAttribute(objStringBuilder, "permissionsonlybyadmin", _permissionsOnlyByAdmin.ToString)
            Globals.AddAttribute(objStringBuilder, "hidepermissionswhennopermissions", _hidePermissionsWhenNoPermissions.ToString)
            Globals.AddAttribute(objStringBuilder, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
            Globals.AddAttribute(objStringBuilder, "defaultdmxtabid", _defaultDMXTabId.ToString)
            Globals.AddAttribute(objStringBuilder, "enablewebdav", _enableWebDAV.ToString)
            Globals.AddAttribute(objStringBuilder, "webdavharddelete", _webDavHardDelete.ToString)
            Globals.AddAttribute(objStringBuilder, "searchprovider", _searchProvider)
            Globals.AddAttribute(objStringBuilder, "storageprovider", _storageProvider)
            Globals.AddAttribute(objStringBuilder, "uploadprovider", _uploadProvider)
            Globals.AddAttribute(objStringBuilder, "remarksashtml", _remarksAsHtml.ToString)
            Globals.AddAttribute(objStringBuilder, "showearlyfinish", _showEarlyFinish.ToString)
            Globals.AddAttribute(objStringBuilder, "emailinterval", _emailInterval.ToString)
            Globals.AddAttribute(objStringBuilder, "portalalias", DefaultPortalAlias)
            Globals.AddAttribute(objStringBuilder, "notifications", _notifications.ToString)
            Globals.AddAttribute(objStringBuilder, "notificationsfromaddress", _notificationsFromAddress)
            Globals.AddAttribute(objStringBuilder, "auditemail", _auditEmail)
            Globals.AddAttribute(objStringBuilder, "quicksearchtitleonly", _quickSearchTitleOnly.ToString)
            Globals.AddAttribute(objStringBuilder, "defaultportalalias", DefaultPortalAlias)
            Globals.AddAttribute(objStringBuilder, "maxsearchresults", _maxSearchResults.ToString)
            Globals.AddAttribute(objStringBuilder, "allowadminsyncfolder", _allowAdminSyncFolder.ToString)
            Globals.AddAttribute(objStringBuilder, "allowemailme", _allowEmailMe.ToString)
            Globals.AddAttribute(objStringBuilder, "usegraveyard", _useGraveYard.ToString)
            Globals.AddAttribute(objStringBuilder, "movekeepoldpermissions", _moveKeepOldPermissions.ToString)

            Globals.AddAttribute(objStringBuilder, "thumbnailwidth", _thumbnailWidth.ToString)
            Globals.AddAttribute(objStringBuilder, "thumbnailheight", _thumbnailHeight.ToString)
            Globals.AddAttribute(objStringBuilder, "thumbnailtype", _thumbnailType.ToString)
            Globals.AddAttribute(objStringBuilder, "enablecustomthumbnails", _enableCustomThumbnails.ToString)
            Globals.AddAttribute(objStringBuilder, "securethumbnails", _secureThumbnails.ToString)
            Globals.AddAttribute(objStringBuilder, "enablethumbnails", _enableThumbnails.ToString)
            Globals.AddAttribute(objStringBuilder, "thumbnailformat", _thumbnailFormat)

            Globals.AddAttribute(objStringBuilder, "enablemailing", _enableMailing.ToString)
            Globals.AddAttribute(objStringBuilder, "enablemailattachment", _enableMailAttachment.ToString)
            Globals.AddAttribute(objStringBuilder, "enablemaillink", _enableMailLink.ToString)
            Globals.AddAttribute(objStringBuilder, "mailusercanchangeavailability", _mailUserCanChangeAvailability.ToString)
            Globals.AddAttribute(objStringBuilder, "maillinkdefaultduration", _mailLinkDefaultDuration.ToString)
            Globals.AddAttribute(objStringBuilder, "maillinkdefaultdurationmeasure", _mailLinkDefaultDurationMeasure)
            Globals.AddAttribute(objStringBuilder, "maillinkdefaultdownloads", _mailLinkDefaultDownloads.ToString)
            Globals.AddAttribute(objStringBuilder, "maillinkshowusers", _mailLinkShowUsers.ToString)
            Globals.AddAttribute(objStringBuilder, "maillinkshowroles", _mailLinkShowRoles.ToString)
            Globals.AddAttribute(objStringBuilder, "maillinkshowfree", _mailLinkShowFree.ToString)
            Globals.AddAttribute(objStringBuilder, "mailuseadminsender", _mailUseAdminSender.ToString)

            ' This close must come after the last AddAttribute call, or the attributes would land
            ' outside the tag.
            objStringBuilder.Append(" />")
            ' _attributes is what Xml(True) returns. Like _xml, it is built once per instance.
            _attributes = objStringBuilder.ToString

        End Sub

        ''' <summary>
        ''' The cache is checked first and the settings are built and cached only on a miss. There
        ''' is no lock, so concurrent misses each build an instance and the last SetCache stands.
        ''' </summary>
        Public Shared Function GetPortalSettings(ByVal PortalId As Integer) As PortalSettings
            ' On a cache miss CType yields Nothing, which leads into the build branch. If an
            ' object of another type were cached under this key, CType would throw instead.
            Dim Settings As PortalSettings = CType(DataCache.GetCache(CacheKey(PortalId)), PortalSettings)
            If Settings Is Nothing Then
                ' The constructor can throw, for example on an unknown portal, an unknown
                ' ThumbnailType name or a folder that cannot be created. In that case nothing is
                ' cached, and the next call tries the build again.
                Settings = New PortalSettings(PortalId)
                ' Every later caller for this portal receives this same object. A setter called on
                ' it changes what all requests see, even before UpdateSettings saves anything.
                DataCache.SetCache(CacheKey(PortalId), Settings)
            End If
            Return Settings
        End Function
#End Region

#Region " Shared Methods "
        ''' <summary>
        ''' For example, PortalId 3 gives "DMXSettingsPortal3". GetPortalSettings and UpdateSettings
        ''' must use the same key.
        ''' </summary>
        Public Shared Function CacheKey(ByVal PortalId As Integer) As String
            ' A negative id stays in the key as it is. For example, -1 gives
            ' "DMXSettingsPortal-1".
            Return "DMXSettingsPortal" & PortalId.ToString
        End Function
#End Region

#Region " Overrides "
        ''' <summary>
        ''' An empty prefix means keys are stored exactly as named in ManagedKeys.
        ''' </summary>
        Public Overrides ReadOnly Property SettingPrefix() As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' WebDAVPermissions and UploadControl are listed but have no field in this class.
        ''' UpdateSettings never writes them, and only WriteXml touches WebDAVPermissions.
        ''' </summary>
        Public Overrides ReadOnly Property ManagedKeys() As String()
            Get
                ' A new array is built on every read, so a caller can change the returned array
                ' without affecting later reads. The names are mixed case. ReadXml's Hashtable
                ' lookups compare them exactly, while WriteXml lowercases keys only for its own
                ' test.
                Return New String() { _
                    "Versions", _
                    "LockDuration", _
                    "PermissionsOnlyByAdmin", _
                    "HidePermissionsWhenNoPermissions", _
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
        ''' Every field is written back as text before SaveSettings. Booleans become "True"/"False",
        ''' ThumbnailType its enum name, and LockDuration the TimeSpan text, for example "12:00:00"
        ''' for the default. DefaultDMXModuleId is read through its property, so the module lookup
        ''' can run here too. The Xml snapshots are not rebuilt.
        ''' </summary>
        Public Overrides Sub UpdateSettings()
            ' Versions defaults to -1 and is saved as "-1" until it is changed.
            SetSetting("Versions", _versions.ToString)
            SetSetting("LockDuration", _lockDuration.ToString)
            SetSetting("PermissionsOnlyByAdmin", _permissionsOnlyByAdmin.ToString)
            SetSetting("HidePermissionsWhenNoPermissions", _hidePermissionsWhenNoPermissions.ToString)
            SetSetting("DefaultDMXModuleId", DefaultDMXModuleId.ToString)
            SetSetting("EnableWebDAV", _enableWebDAV.ToString)
            SetSetting("WebDavHardDelete", _webDavHardDelete.ToString)
            ' String fields are passed as they are. An empty AuditEmail or
            ' NotificationsFromAddress is therefore saved as an empty value, not skipped.
            SetSetting("SearchProvider", _searchProvider)
            SetSetting("StorageProvider", _storageProvider)
            SetSetting("UploadProvider", _uploadProvider)
            SetSetting("RemarksAsHtml", _remarksAsHtml.ToString)
            SetSetting("ShowEarlyFinish", _showEarlyFinish.ToString)
            SetSetting("EmailInterval", _emailInterval.ToString)
            SetSetting("Notifications", _notifications.ToString)
            SetSetting("AuditEmail", _auditEmail)
            SetSetting("QuickSearchTitleOnly", _quickSearchTitleOnly.ToString)
            SetSetting("IsInitialized", _isInitialized.ToString)
            ' The alias is read through its property. If the field was empty, the alias resolved
            ' from the current request or the alias list is saved here, and later builds read that
            ' stored alias instead of resolving it again.
            SetSetting("DefaultPortalAlias", DefaultPortalAlias)
            SetSetting("MaxSearchResults", _maxSearchResults.ToString)
            SetSetting("AllowAdminSyncFolder", _allowAdminSyncFolder.ToString)
            SetSetting("AllowEmailMe", _allowEmailMe.ToString)
            SetSetting("UseGraveYard", _useGraveYard.ToString)
            SetSetting("UsePageGuide", _usePageGuide.ToString)
            SetSetting("MoveKeepOldPermissions", _moveKeepOldPermissions.ToString)
            SetSetting("NotificationsFromAddress", _notificationsFromAddress)
            SetSetting("ThumbnailWidth", _thumbnailWidth.ToString)
            SetSetting("ThumbnailHeight", _thumbnailHeight.ToString)
            ' The enum is saved by name, for example "Shrink". That matches the Enum.Parse calls
            ' in the constructor and ReadXml, while the token gives the number instead.
            SetSetting("ThumbnailType", _thumbnailType.ToString)
            SetSetting("EnableCustomThumbnails", _enableCustomThumbnails.ToString)
            SetSetting("SecureThumbnails", _secureThumbnails.ToString)
            SetSetting("EnableThumbnails", _enableThumbnails.ToString)
            SetSetting("ThumbnailFormat", _thumbnailFormat)
            SetSetting("EnableMailing", _enableMailing.ToString)
            SetSetting("EnableMailAttachment", _enableMailAttachment.ToString)
            SetSetting("EnableMailLink", _enableMailLink.ToString)
            SetSetting("MailUserCanChangeAvailability", _mailUserCanChangeAvailability.ToString)
            SetSetting("MailLinkDefaultDuration", _mailLinkDefaultDuration.ToString)
            SetSetting("MailLinkDefaultDurationMeasure", _mailLinkDefaultDurationMeasure)
            SetSetting("MailLinkDefaultDownloads", _mailLinkDefaultDownloads.ToString)
            SetSetting("MailLinkShowUsers", _mailLinkShowUsers.ToString)
            SetSetting("MailLinkShowRoles", _mailLinkShowRoles.ToString)
            SetSetting("MailLinkShowFree", _mailLinkShowFree.ToString)
            SetSetting("MailUseAdminSender", _mailUseAdminSender.ToString)
            SetSetting("WebDAVCookieTimeout", _webDAVCookieTimeout.ToString)

            ' All SetSetting calls come before this point, so one SaveSettings call covers every
            ' key written above.
            SaveSettings()
            ' The cache entry is replaced with this instance so GetPortalSettings returns the
            ' updated values without a rebuild.
            DataCache.SetCache(CacheKey(PortalId), Me)

        End Sub

#End Region

#Region " Properties "
        ''' <summary>
        ''' The default is 12 hours and is persisted as "12:00:00".
        ''' </summary>
        Private _lockDuration As TimeSpan = New TimeSpan(12, 0, 0)
        ''' <summary>
        ''' LockDuration has no token and no place in either snapshot. Only the property, the table
        ''' and ReadXml carry it.
        ''' </summary>
        Public Property LockDuration() As TimeSpan
            Get
                Return _lockDuration
            End Get
            Set(ByVal Value As TimeSpan)
                _lockDuration = Value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to False. Exported as "permissionsonlybyadmin" in both snapshots and as a
        ''' localized yes/no token.
        ''' </summary>
        Private _permissionsOnlyByAdmin As Boolean = False
        Public Property PermissionsOnlyByAdmin() As Boolean
            Get
                Return _permissionsOnlyByAdmin
            End Get
            Set(ByVal Value As Boolean)
                _permissionsOnlyByAdmin = Value
            End Set
        End Property
        Private _hidePermissionsWhenNoPermissions As Boolean = True
        Public Property HidePermissionsWhenNoPermissions() As Boolean
            Get
                Return _hidePermissionsWhenNoPermissions
            End Get
            Set(ByVal Value As Boolean)
                _hidePermissionsWhenNoPermissions = Value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to True. The constructor reads it after the tab lookup, which still comes
        ''' before the snapshots, so both snapshots show the stored value.
        ''' </summary>
        Private _enableWebDAV As Boolean = True
        Public Property EnableWebDAV() As Boolean
            Get
                Return _enableWebDAV
            End Get
            Set(ByVal Value As Boolean)
                _enableWebDAV = Value
            End Set
        End Property
        Private _webDavHardDelete As Boolean = True
        Public Property WebDavHardDelete() As Boolean
            Get
                Return _webDavHardDelete
            End Get
            Set(ByVal Value As Boolean)
                _webDavHardDelete = Value
            End Set
        End Property
        ''' <summary>
        ''' The default provider name is used until a stored SearchProvider key replaces it. The
        ''' token passes strFormat straight to FormatString for this string.
        ''' </summary>
        Private _searchProvider As String = "LuceneSearchProvider"
        Public Property SearchProvider() As String
            Get
                Return _searchProvider
            End Get
            Set(ByVal Value As String)
                _searchProvider = Value
            End Set
        End Property
        Private _storageProvider As String = "FileStorageProvider"
        Public Property StorageProvider() As String
            Get
                Return _storageProvider
            End Get
            Set(ByVal Value As String)
                _storageProvider = Value
            End Set
        End Property
        ''' <summary>
        ''' GetProperty reads this value through the UploadProvider property rather than the field.
        ''' Both give the same string, because the property only returns the field.
        ''' </summary>
        Private _uploadProvider As String = "SilverlightUploadProvider"
        Public Property UploadProvider() As String
            Get
                Return _uploadProvider
            End Get
            Set(ByVal Value As String)
                _uploadProvider = Value
            End Set
        End Property
        Private _remarksAsHtml As Boolean = False
        Public Property RemarksAsHtml() As Boolean
            Get
                Return _remarksAsHtml
            End Get
            Set(ByVal Value As Boolean)
                _remarksAsHtml = Value
            End Set
        End Property
        Private _showEarlyFinish As Boolean = True
        Public Property ShowEarlyFinish() As Boolean
            Get
                Return _showEarlyFinish
            End Get
            Set(ByVal Value As Boolean)
                _showEarlyFinish = Value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 30. With no format, the token gives "30", because numeric tokens use format
        ''' "D".
        ''' </summary>
        Private _emailInterval As Integer = 30
        Public Property EmailInterval() As Integer
            Get
                Return _emailInterval
            End Get
            Set(ByVal Value As Integer)
                _emailInterval = Value
            End Set
        End Property
        Private _notifications As Boolean = True
        Public Property Notifications() As Boolean
            Get
                Return _notifications
            End Get
            Set(ByVal Value As Boolean)
                _notifications = Value
            End Set
        End Property
        Private _auditEmail As String = ""
        Public Property AuditEmail() As String
            Get
                Return _auditEmail
            End Get
            Set(ByVal Value As String)
                _auditEmail = Value
            End Set
        End Property
        Private _quickSearchTitleOnly As Boolean = False
        Public Property QuickSearchTitleOnly() As Boolean
            Get
                Return _quickSearchTitleOnly
            End Get
            Set(ByVal Value As Boolean)
                _quickSearchTitleOnly = Value
            End Set
        End Property
        Private _isInitialized As Boolean = False
        Public Property IsInitialized() As Boolean
            Get
                Return _isInitialized
            End Get
            Set(ByVal Value As Boolean)
                _isInitialized = Value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 100. The token with no format gives "100", and with format "D5" gives
        ''' "00100".
        ''' </summary>
        Private _maxSearchResults As Integer = 100
        Public Property MaxSearchResults() As Integer
            Get
                Return _maxSearchResults
            End Get
            Set(ByVal Value As Integer)
                _maxSearchResults = Value
            End Set
        End Property
        Private _allowAdminSyncFolder As Boolean = False
        Public Property AllowAdminSyncFolder() As Boolean
            Get
                Return _allowAdminSyncFolder
            End Get
            Set(ByVal Value As Boolean)
                _allowAdminSyncFolder = Value
            End Set
        End Property
        Private _allowEmailMe As Boolean = True
        Public Property AllowEmailMe() As Boolean
            Get
                Return _allowEmailMe
            End Get
            Set(ByVal Value As Boolean)
                _allowEmailMe = Value
            End Set
        End Property
        Private _useGraveYard As Boolean = True
        Public Property UseGraveYard() As Boolean
            Get
                Return _useGraveYard
            End Get
            Set(ByVal Value As Boolean)
                _useGraveYard = Value
            End Set
        End Property
        Private _notificationsFromAddress As String = ""
        Public Property NotificationsFromAddress() As String
            Get
                Return _notificationsFromAddress
            End Get
            Set(ByVal Value As String)
                _notificationsFromAddress = Value
            End Set
        End Property
        Private _usePageGuide As Boolean = False
        Public Property UsePageGuide() As Boolean
            Get
                Return _usePageGuide
            End Get
            Set(ByVal Value As Boolean)
                _usePageGuide = Value
            End Set
        End Property
        Private _moveKeepOldPermissions As Boolean = True
        Public Property MoveKeepOldPermissions() As Boolean
            Get
                Return _moveKeepOldPermissions
            End Get
            Set(ByVal Value As Boolean)
                _moveKeepOldPermissions = Value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 1. Unlike most settings, it has no token and no element or attribute in the
        ''' snapshots.
        ''' </summary>
        Private _webDAVCookieTimeout As Integer = 1
        Public Property WebDAVCookieTimeout As Integer
            Get
                Return _webDAVCookieTimeout
            End Get
            Set(ByVal value As Integer)
                _webDAVCookieTimeout = value
            End Set
        End Property

        Private _thumbnailWidth As Integer = 80
        Public Property ThumbnailWidth() As Integer
            Get
                Return _thumbnailWidth
            End Get
            Set(ByVal Value As Integer)
                _thumbnailWidth = Value
            End Set
        End Property
        Private _thumbnailHeight As Integer = 80
        Public Property ThumbnailHeight() As Integer
            Get
                Return _thumbnailHeight
            End Get
            Set(ByVal Value As Integer)
                _thumbnailHeight = Value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to Shrink. The "thumbnailtype" token returns the numeric enum value, while the
        ''' stored key and both snapshots use the name.
        ''' </summary>
        Private _thumbnailType As ThumbnailType = ThumbnailType.Shrink
        Public Property ThumbnailType() As ThumbnailType
            Get
                Return _thumbnailType
            End Get
            Set(ByVal Value As ThumbnailType)
                _thumbnailType = Value
            End Set
        End Property

        Private _enableCustomThumbnails As Boolean = True
        Public Property EnableCustomThumbnails() As Boolean
            Get
                Return _enableCustomThumbnails
            End Get
            Set(ByVal Value As Boolean)
                _enableCustomThumbnails = Value
            End Set
        End Property
        Private _secureThumbnails As Boolean = False
        Public Property SecureThumbnails() As Boolean
            Get
                Return _secureThumbnails
            End Get
            Set(ByVal Value As Boolean)
                _secureThumbnails = Value
            End Set
        End Property
        Private _enableThumbnails As Boolean = True
        Public Property EnableThumbnails() As Boolean
            Get
                Return _enableThumbnails
            End Get
            Set(ByVal Value As Boolean)
                _enableThumbnails = Value
            End Set
        End Property
        Private _thumbnailFormat As String = "File.Jpg"
        Public Property ThumbnailFormat() As String
            Get
                Return _thumbnailFormat
            End Get
            Set(ByVal Value As String)
                _thumbnailFormat = Value
            End Set
        End Property
        Private _enableMailing As Boolean = False
        Public Property EnableMailing() As Boolean
            Get
                Return _enableMailing
            End Get
            Set(ByVal Value As Boolean)
                _enableMailing = Value
            End Set
        End Property
        Private _enableMailAttachment As Boolean = True
        Public Property EnableMailAttachment() As Boolean
            Get
                Return _enableMailAttachment
            End Get
            Set(ByVal Value As Boolean)
                _enableMailAttachment = Value
            End Set
        End Property
        Private _enableMailLink As Boolean = True
        Public Property EnableMailLink() As Boolean
            Get
                Return _enableMailLink
            End Get
            Set(ByVal Value As Boolean)
                _enableMailLink = Value
            End Set
        End Property
        Private _mailUserCanChangeAvailability As Boolean = False
        Public Property MailUserCanChangeAvailability() As Boolean
            Get
                Return _mailUserCanChangeAvailability
            End Get
            Set(ByVal Value As Boolean)
                _mailUserCanChangeAvailability = Value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 3, paired with the measure "w" declared below. The token formats it as a
        ''' number, so with no format it gives "3".
        ''' </summary>
        Private _mailLinkDefaultDuration As Integer = 3
        Public Property MailLinkDefaultDuration() As Integer
            Get
                Return _mailLinkDefaultDuration
            End Get
            Set(ByVal Value As Integer)
                _mailLinkDefaultDuration = Value
            End Set
        End Property
        ''' <summary>
        ''' Read together with MailLinkDefaultDuration. The defaults are 3 with measure "w".
        ''' </summary>
        Private _mailLinkDefaultDurationMeasure As String = "w"
        Public Property MailLinkDefaultDurationMeasure() As String
            Get
                Return _mailLinkDefaultDurationMeasure
            End Get
            Set(ByVal Value As String)
                _mailLinkDefaultDurationMeasure = Value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 3. It is saved, exported and imported under the key
        ''' "MailLinkDefaultDownloads".
        ''' </summary>
        Private _mailLinkDefaultDownloads As Integer = 3
        Public Property MailLinkDefaultDownloads() As Integer
            Get
                Return _mailLinkDefaultDownloads
            End Get
            Set(ByVal Value As Integer)
                _mailLinkDefaultDownloads = Value
            End Set
        End Property
        Private _mailLinkShowUsers As Boolean = False
        Public Property MailLinkShowUsers() As Boolean
            Get
                Return _mailLinkShowUsers
            End Get
            Set(ByVal Value As Boolean)
                _mailLinkShowUsers = Value
            End Set
        End Property
        Private _mailLinkShowRoles As Boolean = False
        Public Property MailLinkShowRoles() As Boolean
            Get
                Return _mailLinkShowRoles
            End Get
            Set(ByVal Value As Boolean)
                _mailLinkShowRoles = Value
            End Set
        End Property
        Private _mailLinkShowFree As Boolean = False
        Public Property MailLinkShowFree() As Boolean
            Get
                Return _mailLinkShowFree
            End Get
            Set(ByVal Value As Boolean)
                _mailLinkShowFree = Value
            End Set
        End Property
        Private _mailUseAdminSender As Boolean = False
        Public Property MailUseAdminSender() As Boolean
            Get
                Return _mailUseAdminSender
            End Get
            Set(ByVal Value As Boolean)
                _mailUseAdminSender = Value
            End Set
        End Property

        ''' <summary>
        ''' Fetched on first use and then held for the life of this instance, which can be the
        ''' cached one.
        ''' </summary>
        Private _portal As PortalInfo
        ''' <summary>
        ''' Unlike the settings fields, this is the portal record itself. The currency, description,
        ''' email, logo, name, home directory and home tab tokens in GetProperty read it.
        ''' </summary>
        Public ReadOnly Property Portal() As PortalInfo
            Get
                ' Once fetched, the record is never refreshed for this instance. If GetPortal
                ' returns Nothing, the field stays Nothing and the next read fetches again.
                If _portal Is Nothing Then
                    Dim objPortalControler As New PortalController
                    _portal = objPortalControler.GetPortal(PortalId)
                End If
                Return _portal
            End Get
        End Property

        ''' <summary>
        ''' Defaults to "en-US". It is replaced only in the PortalId constructor, so an instance
        ''' restored through serialization keeps "en-US".
        ''' </summary>
        Private _locale As String = "en-US"
        Public ReadOnly Property DefaultLocale() As String
            Get
                Return _locale
            End Get
        End Property

        ''' <summary>
        ''' Defaults to -1. It has no token and no snapshot entry, so only the property, the table
        ''' and ReadXml carry it.
        ''' </summary>
        Private _versions As Integer = -1
        Public Property Versions() As Integer
            Get
                Return _versions
            End Get
            Set(ByVal Value As Integer)
                _versions = Value
            End Set
        End Property

        ''' <summary>
        ''' UploadPath is the virtual form used for URLs, while UploadMapPath is the physical folder
        ''' on disk. Both are built in the constructor and point at DMX/Upload under the portal home
        ''' directory.
        ''' </summary>
        Private _uploadPath As String = ""
        Public ReadOnly Property UploadPath() As String
            Get
                Return _uploadPath
            End Get
        End Property

        Private _uploadMapPath As String = ""
        Public ReadOnly Property UploadMapPath() As String
            Get
                ' The folder is created again if it was removed after construction. A trailing
                ' backslash is added so callers can append a file name, for example ...\DMX\Upload
                ' becomes ...\DMX\Upload\.
                If Not IO.Directory.Exists(_uploadMapPath) Then
                    IO.Directory.CreateDirectory(_uploadMapPath)
                End If
                ' The first read stores the trailing backslash in the field itself, so later reads
                ' skip the append. On an instance restored through serialization the field is
                ' still "", and Directory.CreateDirectory rejects an empty path with an
                ' ArgumentException.
                If Not _uploadMapPath.EndsWith("\") Then
                    _uploadMapPath &= "\"
                End If
                Return _uploadMapPath
            End Get
        End Property

        Private _defaultDMXModuleId As Integer = -1
        Public Property DefaultDMXModuleId() As Integer
            Get
                ' A value below 1 triggers a lookup of the first module instance with definition
                ' "Welnovel\DMX" in this portal. The result is written back and saved at once, so
                ' a getter call can persist settings. If the portal has no such module, indexing
                ' (0) throws, the error is swallowed, the value stays -1, and the lookup repeats
                ' on every read.
                If _defaultDMXModuleId < 1 Then
                    Try
                        _defaultDMXModuleId = DNNModuleController.GetModuleInstancesByDefinition(PortalId, "Welnovel\DMX")(0).ModuleId
                        ' The found id is saved at once through the table. The setter below does
                        ' not save, so an id assigned there reaches storage only through
                        ' UpdateSettings.
                        SetSetting("DefaultDMXModuleId", _defaultDMXModuleId.ToString)
                        SaveSettings()
                    Catch ex As Exception
                    End Try
                End If
                Return _defaultDMXModuleId
            End Get
            Set(ByVal Value As Integer)
                ' Assigning 0 or a negative id makes the next read run the module lookup again.
                _defaultDMXModuleId = Value
            End Set
        End Property

        ''' <summary>
        ''' Set only in the constructor. Assigning DefaultDMXModuleId later does not change it, and
        ''' it stays -1 when the tab lookup failed.
        ''' </summary>
        Private _defaultDMXTabId As Integer = -1
        Public ReadOnly Property DefaultDMXTabId() As Integer
            Get
                Return _defaultDMXTabId
            End Get
        End Property


        ''' <summary>
        ''' Both snapshot strings start as "" and are filled only at the end of the PortalId
        ''' constructor.
        ''' </summary>
        Private _xml As String = ""
        Private _attributes As String = ""
        ''' <summary>
        ''' Default indexed property. True returns the self-closing attribute snapshot and False
        ''' returns the element snapshot. Both were fixed in the constructor and do not follow later
        ''' changes to the properties.
        ''' </summary>
        Default Public ReadOnly Property Xml(ByVal UseAttributes As Boolean) As String
            Get
                ' The flag only chooses between the two prebuilt strings. No XML is generated at
                ' read time.
                If UseAttributes Then
                    Return _attributes
                Else
                    Return _xml
                End If
            End Get
        End Property

        Private _homeDirectoryMapPath As String = ""
        Public ReadOnly Property HomeDirectoryMapPath() As String
            Get
                ' This is the physical home folder. Its trailing separator follows the portal's
                ' HomeDirectory text, and it is "" on an instance restored through serialization.
                Return _homeDirectoryMapPath
            End Get
        End Property

        Private _homeDirectory As String = ""
        Public ReadOnly Property HomeDirectoryPath() As String
            Get
                ' Returns the "~/"-prefixed virtual home directory, which UploadPath is built
                ' from.
                Return _homeDirectory
            End Get
        End Property

        Private _DefaultPortalAlias As String = ""
        Public Property DefaultPortalAlias() As String
            Get
                ' In Visual Basic, "=" treats Nothing as equal to "", so both an empty field and a
                ' Nothing field start the lookup.
                If _DefaultPortalAlias = "" Then
                    Try
                        ' The current request's portal settings are used only when they belong to
                        ' this PortalId. The deliberate throw sends every other case, along with
                        ' any failure reading those settings, into the alias-list path below.
                        If Globals.GetPortalSettings.PortalId <> PortalId Then Throw New InvalidOperationException()
                        ' Takes the alias of the current request's portal, which the check above
                        ' has confirmed is this portal.
                        _DefaultPortalAlias = Globals.GetPortalSettings.PortalAlias.HTTPAlias
                    Catch ex As Exception
                        ' The field is reset to Nothing before the loop. A portal with no aliases
                        ' therefore returns Nothing, and the next read searches again.
                        _DefaultPortalAlias = Nothing
                        Dim objPortalAliasController As New PortalAliasController
                        For Each objPortalInfo As PortalAliasInfo In objPortalAliasController.GetPortalAliasArrayByPortalID(PortalId)
                            ' Each alias is stored before it is tested, so when every alias is
                            ' local the last one in the list is returned. For example,
                            ' "localhost/a" then "localhost/b" gives "localhost/b", while
                            ' "localhost/a", "intranet", "other" stops at "intranet".
                            _DefaultPortalAlias = objPortalInfo.HTTPAlias
                            ' The localhost test lowercases the alias first, so "LocalHost/x" also
                            ' counts as local. The loop stops at the first alias that is not
                            ' local.
                            If Not (objPortalInfo.HTTPAlias.ToLower.StartsWith("localhost") Or objPortalInfo.HTTPAlias.StartsWith("127.0.0.1")) Then
                                Exit For
                            End If
                        Next
                    End Try
                End If
                Return _DefaultPortalAlias
            End Get
            Set(ByVal Value As String)
                ' Setting "" or Nothing makes the next read resolve the alias again.
                _DefaultPortalAlias = Value
            End Set
        End Property

#End Region

#Region " Interface Implementations "
        ''' <summary>
        ''' Token names are matched case-insensitively. Numbers default to format "D" when no format
        ''' is given, and booleans come back as localized yes/no. An unknown name sets
        ''' PropertyNotFound and returns Null.NullString.
        ''' </summary>
        Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As DotNetNuke.Entities.Users.UserInfo, ByVal AccessLevel As DotNetNuke.Services.Tokens.Scope, ByRef PropertyNotFound As Boolean) As String Implements DotNetNuke.Services.Tokens.IPropertyAccess.GetProperty
            ' OutputFormat is used only by numeric tokens. String tokens pass strFormat to
            ' FormatString unchanged, and boolean tokens ignore the format.
            Dim OutputFormat As String = String.Empty
            ' In Visual Basic a Nothing string compares equal to String.Empty, so a missing format
            ' also selects "D".
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If
            ' Lowercasing the name makes "PortalId", "portalid" and "PORTALID" all match. A
            ' Nothing name throws at this point.
            Select Case strPropertyName.ToLower
                ' For example, portal 7 with no format gives "7", and with format "D3" gives
                ' "007".
                Case "portalid" : Return PortalId.ToString(OutputFormat, formatProvider)
                Case "permissionsonlybyadmin" : Return PropertyAccess.Boolean2LocalizedYesNo(_permissionsOnlyByAdmin, formatProvider)
                Case "hidepermissionswhennopermissions" : Return PropertyAccess.Boolean2LocalizedYesNo(_hidePermissionsWhenNoPermissions, formatProvider)
                ' Reading the token goes through the property. Token replacement can therefore run
                ' the module lookup and save its result.
                Case "defaultdmxmoduleid" : Return DefaultDMXModuleId.ToString(OutputFormat, formatProvider)
                Case "defaultdmxtabid" : Return _defaultDMXTabId.ToString(OutputFormat, formatProvider)
                Case "enablewebdav" : Return PropertyAccess.Boolean2LocalizedYesNo(_enableWebDAV, formatProvider)
                Case "webdavharddelete" : Return PropertyAccess.Boolean2LocalizedYesNo(_webDavHardDelete, formatProvider)
                Case "searchprovider" : Return PropertyAccess.FormatString(_searchProvider, strFormat)
                Case "storageprovider" : Return PropertyAccess.FormatString(_storageProvider, strFormat)
                Case "uploadprovider" : Return PropertyAccess.FormatString(UploadProvider, strFormat)
                Case "remarksashtml" : Return PropertyAccess.Boolean2LocalizedYesNo(_remarksAsHtml, formatProvider)
                Case "showearlyfinish" : Return PropertyAccess.Boolean2LocalizedYesNo(_showEarlyFinish, formatProvider)
                Case "emailinterval" : Return _emailInterval.ToString(OutputFormat, formatProvider)
                ' "portalalias" and "defaultportalalias" return the same value, both resolved
                ' through the DefaultPortalAlias property.
                Case "portalalias" : Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                ' These tokens read the PortalInfo fetched through Portal, not values held in this
                ' settings table.
                Case "currency" : Return PropertyAccess.FormatString(Portal.Currency, strFormat)
                Case "description" : Return PropertyAccess.FormatString(Portal.Description, strFormat)
                Case "email" : Return PropertyAccess.FormatString(Portal.Email, strFormat)
                Case "notificationsfromaddress" : Return PropertyAccess.FormatString(_notificationsFromAddress, strFormat)
                Case "homedirectory" : Return PropertyAccess.FormatString(Portal.HomeDirectory, strFormat)
                Case "homedirectorymappath" : Return PropertyAccess.FormatString(Portal.HomeDirectoryMapPath, strFormat)
                Case "logofile" : Return PropertyAccess.FormatString(Portal.LogoFile, strFormat)
                Case "portalname" : Return PropertyAccess.FormatString(Portal.PortalName, strFormat)
                ' ApplicationPath comes from the application, not from this portal, so every
                ' portal returns the same value.
                Case "applicationpath" : Return PropertyAccess.FormatString(DotNetNuke.Common.Globals.ApplicationPath, strFormat)
                ' When the application runs below the site root, the alias is cut right after the
                ' application path. For example, alias "host/dnn/sub" with ApplicationPath "/dnn"
                ' gives IndexOf 4 + 4 = 8 and returns "host/dnn". At the root ApplicationPath is
                ' "/" and the whole alias is returned.
                Case "defaultpath"
                    If DotNetNuke.Common.Globals.ApplicationPath.Length > 1 Then
                        Return PropertyAccess.FormatString(Left(DefaultPortalAlias, DefaultPortalAlias.ToLower.IndexOf(DotNetNuke.Common.Globals.ApplicationPath.ToLower) + DotNetNuke.Common.Globals.ApplicationPath.Length), strFormat)
                    Else
                        Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                    End If
                ' HomeTabId comes from the fetched PortalInfo and is formatted like the other
                ' numeric tokens.
                Case "hometabid" : Return Portal.HomeTabId.ToString(OutputFormat, formatProvider)
                Case "auditemail" : Return PropertyAccess.FormatString(_auditEmail, strFormat)
                Case "quicksearchtitleonly" : Return PropertyAccess.Boolean2LocalizedYesNo(_quickSearchTitleOnly, formatProvider)
                Case "defaultportalalias" : Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                Case "maxsearchresults" : Return _maxSearchResults.ToString(OutputFormat, formatProvider)
                Case "allowadminsyncfolder" : Return PropertyAccess.Boolean2LocalizedYesNo(_allowAdminSyncFolder, formatProvider)
                Case "allowemailme" : Return PropertyAccess.Boolean2LocalizedYesNo(_allowEmailMe, formatProvider)
                Case "usegraveyard" : Return PropertyAccess.Boolean2LocalizedYesNo(_useGraveYard, formatProvider)
                Case "movekeepoldpermissions" : Return PropertyAccess.Boolean2LocalizedYesNo(_moveKeepOldPermissions, formatProvider)
                Case "enablecustomthumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(_enableCustomThumbnails, formatProvider)
                Case "securethumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(_secureThumbnails, formatProvider)
                Case "enablethumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(_enableThumbnails, formatProvider)
                Case "thumbnailwidth" : Return _thumbnailWidth.ToString(OutputFormat, formatProvider)
                Case "thumbnailheight" : Return _thumbnailHeight.ToString(OutputFormat, formatProvider)
                ' The token returns the numeric enum value, while the XML and stored settings use
                ' the enum name.
                Case "thumbnailtype" : Return CInt(_thumbnailType).ToString(OutputFormat, formatProvider)
                Case "thumbnailformat" : Return PropertyAccess.FormatString(_thumbnailFormat, strFormat)
                Case "enablemailing" : Return PropertyAccess.Boolean2LocalizedYesNo(_enableMailing, formatProvider)
                Case "enablemailattachment" : Return PropertyAccess.Boolean2LocalizedYesNo(_enableMailAttachment, formatProvider)
                Case "enablemaillink" : Return PropertyAccess.Boolean2LocalizedYesNo(_enableMailLink, formatProvider)
                Case "mailusercanchangeavailability" : Return PropertyAccess.Boolean2LocalizedYesNo(_mailUserCanChangeAvailability, formatProvider)
                ' The duration and its measure are separate tokens. A template must combine them
                ' itself.
                Case "maillinkdefaultduration" : Return _mailLinkDefaultDuration.ToString(OutputFormat, formatProvider)
                Case "maillinkdefaultdurationmeasure" : Return PropertyAccess.FormatString(_mailLinkDefaultDurationMeasure, strFormat)
                Case "maillinkdefaultdownloads" : Return _mailLinkDefaultDownloads.ToString(OutputFormat, formatProvider)
                Case "maillinkshowusers" : Return PropertyAccess.Boolean2LocalizedYesNo(_mailLinkShowUsers, formatProvider)
                Case "maillinkshowroles" : Return PropertyAccess.Boolean2LocalizedYesNo(_mailLinkShowRoles, formatProvider)
                Case "maillinkshowfree" : Return PropertyAccess.Boolean2LocalizedYesNo(_mailLinkShowFree, formatProvider)
                Case "mailuseadminsender" : Return PropertyAccess.Boolean2LocalizedYesNo(_mailUseAdminSender, formatProvider)
                ' Only this branch falls through the Select. PropertyNotFound is only ever set to
                ' True here, never reset to False, so the caller's initial value stands for known
                ' names.
                Case Else : PropertyNotFound = True
            End Select
            ' Every matched name returns inside the Select, so only an unknown name reaches this
            ' line.
            Return Null.NullString
        End Function

        ''' <summary>
        ''' Marked fully cacheable, so token output may be cached even though the values can change
        ''' through UpdateSettings.
        ''' </summary>
        Public ReadOnly Property Cacheability() As DotNetNuke.Services.Tokens.CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
            Get
                Return CacheLevel.fullyCacheable
            End Get
        End Property

        ''' <summary>
        ''' Child element names become Hashtable keys, so they must match the casing used below, for
        ''' example "Versions". A duplicate element name makes Hashtable.Add throw.
        ''' DefaultDMXModuleId, IsInitialized and WebDAVPermissions are not read and
        ''' keep their current values. Nothing is saved here; UpdateSettings must follow to persist,
        ''' and the Xml snapshots are not refreshed.
        ''' </summary>
        Public Sub ReadXml(ByVal settings As System.Xml.XmlNode)
            ' The table collects each child's text by element name before any field is touched. A
            ' failure while collecting therefore leaves every field unchanged.
            Dim objOptionSettings As New System.Collections.Hashtable
            ' ChildNodes includes every node type. A comment child enters the table under the name
            ' "#comment", so two comments also make Add throw.
            For Each optionNode As System.Xml.XmlNode In settings.ChildNodes
                ' InnerText joins all the text under the element, so any nested markup is
                ' flattened into a single string.
                objOptionSettings.Add(optionNode.Name, optionNode.InnerText)
            Next

            ReadValue(objOptionSettings, "Versions", _versions)
            ReadValue(objOptionSettings, "LockDuration", _lockDuration)
            ReadValue(objOptionSettings, "PermissionsOnlyByAdmin", _permissionsOnlyByAdmin)
            ReadValue(objOptionSettings, "HidePermissionsWhenNoPermissions", _hidePermissionsWhenNoPermissions)
            ReadValue(objOptionSettings, "EnableWebDAV", _enableWebDAV)
            ReadValue(objOptionSettings, "WebDavHardDelete", _webDavHardDelete)
            ReadValue(objOptionSettings, "SearchProvider", _searchProvider)
            ReadValue(objOptionSettings, "StorageProvider", _storageProvider)
            ReadValue(objOptionSettings, "UploadProvider", _uploadProvider)
            ReadValue(objOptionSettings, "RemarksAsHtml", _remarksAsHtml)
            ReadValue(objOptionSettings, "ShowEarlyFinish", _showEarlyFinish)
            ReadValue(objOptionSettings, "EmailInterval", _emailInterval)
            ReadValue(objOptionSettings, "Notifications", _notifications)
            ReadValue(objOptionSettings, "AuditEmail", _auditEmail)
            ReadValue(objOptionSettings, "QuickSearchTitleOnly", _quickSearchTitleOnly)
            ' The alias goes into the backing field directly. An imported non-empty alias stops
            ' the getter from resolving one of its own.
            ReadValue(objOptionSettings, "DefaultPortalAlias", _DefaultPortalAlias)
            ReadValue(objOptionSettings, "MaxSearchResults", _maxSearchResults)
            ReadValue(objOptionSettings, "AllowAdminSyncFolder", _allowAdminSyncFolder)
            ReadValue(objOptionSettings, "AllowEmailMe", _allowEmailMe)
            ReadValue(objOptionSettings, "UseGraveYard", _useGraveYard)
            ReadValue(objOptionSettings, "UsePageGuide", _usePageGuide)
            ReadValue(objOptionSettings, "MoveKeepOldPermissions", _moveKeepOldPermissions)
            ReadValue(objOptionSettings, "NotificationsFromAddress", _notificationsFromAddress)
            ReadValue(objOptionSettings, "ThumbnailWidth", _thumbnailWidth)
            ReadValue(objOptionSettings, "ThumbnailHeight", _thumbnailHeight)
            ' Same parse as in the constructor. An unknown or wrongly cased name throws and leaves
            ' the fields after this point unread.
            If objOptionSettings.ContainsKey("ThumbnailType") Then
                ' The element text must be an enum name such as "Shrink". WriteXml exports the
                ' stored key in exactly that form.
                _thumbnailType = [Enum].Parse(GetType(ThumbnailType), objOptionSettings("ThumbnailType"))
            End If
            ReadValue(objOptionSettings, "EnableCustomThumbnails", _enableCustomThumbnails)
            ReadValue(objOptionSettings, "SecureThumbnails", _secureThumbnails)
            ReadValue(objOptionSettings, "EnableThumbnails", _enableThumbnails)
            ReadValue(objOptionSettings, "ThumbnailFormat", _thumbnailFormat)
            ReadValue(objOptionSettings, "EnableMailing", _enableMailing)
            ReadValue(objOptionSettings, "EnableMailAttachment", _enableMailAttachment)
            ReadValue(objOptionSettings, "EnableMailLink", _enableMailLink)
            ReadValue(objOptionSettings, "MailUserCanChangeAvailability", _mailUserCanChangeAvailability)
            ReadValue(objOptionSettings, "MailLinkDefaultDuration", _mailLinkDefaultDuration)
            ReadValue(objOptionSettings, "MailLinkDefaultDurationMeasure", _mailLinkDefaultDurationMeasure)
            ReadValue(objOptionSettings, "MailLinkDefaultDownloads", _mailLinkDefaultDownloads)
            ReadValue(objOptionSettings, "MailLinkShowUsers", _mailLinkShowUsers)
            ReadValue(objOptionSettings, "MailLinkShowRoles", _mailLinkShowRoles)
            ReadValue(objOptionSettings, "MailLinkShowFree", _mailLinkShowFree)
            ReadValue(objOptionSettings, "MailUseAdminSender", _mailUseAdminSender)
            ' This is the last import. Everything read here stays in memory until UpdateSettings
            ' writes it out.
            ReadValue(objOptionSettings, "WebDAVCookieTimeout", _webDAVCookieTimeout)

        End Sub

        ''' <summary>
        ''' Writes every key stored in the table, not the fields. Values changed through setters but
        ''' not yet passed to UpdateSettings do not appear. Element names are the stored key names,
        ''' which ReadXml then matches.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
            ' The root is named "PortalSettings". ReadXml reads the children of whatever node it
            ' is given, so this element is the one to pass back.
            writer.WriteStartElement("PortalSettings")
            ' Keys enumerates what the base table holds, so a key that was never stored produces
            ' no element.
            For Each Key As String In Keys
                ' The key is lowercased only for this comparison, so any casing of
                ' "WebDAVPermissions" is converted. The element keeps the stored casing.
                Select Case Key.ToLower
                    ' WebDAVPermissions is stored as a role id string and is exported through
                    ' DMXSerializer.RoleIdStringToRoles with this PortalId instead of as the raw
                    ' value.
                    Case "webdavpermissions"
                        writer.WriteElementString(Key, Framework.DMXSerializer.RoleIdStringToRoles(PortalId, Me.Item(Key)))
                    Case Else
                        ' All other keys are written as their raw stored text, for example "True",
                        ' "12:00:00" or "Shrink". These are the same forms the constructor and
                        ' ReadXml parse.
                        writer.WriteElementString(Key, Me.Item(Key))
                End Select
            Next
            ' Closes the "PortalSettings" element opened at the start.
            writer.WriteEndElement()
        End Sub
#End Region

    End Class
End Namespace
