Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Modules
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Services
Imports Welnovel.DNN.Modules.DMX.Data
Imports DotNetNuke.Services.Tokens


Namespace Common.Settings

    ''' <summary>
    ''' Holds one portal's module settings in two forms: the stored text entries kept by the base
    ''' table, and typed properties that mirror them. The portal constructor applies defaults,
    ''' overlays the stored entries, derives the home and upload paths and builds two XML snapshots.
    ''' GetPortalSettings shares instances through the data cache. UpdateSettings copies the
    ''' properties back into the table, saves it and recaches. GetProperty exposes the values as
    ''' page tokens. ReadXml imports values into the properties, and WriteXml exports the table
    ''' entries.
    ''' </summary>
    <Serializable()> _
    Public Class PortalSettings
        Inherits DMXSettingsTable
        Implements IPropertyAccess

#Region " Constructors "
        ''' <summary>
        ''' Used when the base table is deserialized. The properties here take only these defaults
        ''' and are not read back from the restored entries. The path fields and the XML strings
        ''' keep their empty initial values.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Only the base Hashtable's entries and comparer come back from the serialized data.
            ' The base's portal id field keeps its initial -1, so PortalId reads -1 on an instance
            ' made this way, and so does every lookup that uses it.
            MyBase.New(info, context)
            LockDuration = New TimeSpan(12, 0, 0)
            PermissionsOnlyByAdmin = False
            HidePermissionsWhenNoPermissions = True
            EnableWebDAV = True
            WebDavHardDelete = True
            SearchProvider = "LuceneSearchProvider"
            StorageProvider = "FileStorageProvider"
            UploadProvider = "RadUploadProvider"

            RemarksAsHtml = False
            ShowEarlyFinish = True

            EmailInterval = 30
            Notifications = True
            AuditEmail = ""
            QuickSearchTitleOnly = False
            IsInitialized = False
            MaxSearchResults = 100
            AllowAdminSyncFolder = False
            AllowEmailMe = True
            UseGraveYard = True

            NotificationsFromAddress = ""

            UsePageGuide = False
            MoveKeepOldPermissions = True
            WebDAVCookieTimeout = 1

            IncludeAllUsersByDefault = True

            ThumbnailWidth = 80
            ThumbnailHeight = 80
            ThumbnailType = Thumbnails.ThumbnailType.Shrink
            EnableCustomThumbnails = True
            SecureThumbnails = False

            EnableThumbnails = True
            ThumbnailFormat = "File.Jpg"

            EnableMailing = False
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
        End Sub

        ''' <summary>
        ''' The default list must match the one in the serialization constructor, so that both paths
        ''' start from the same values.
        ''' </summary>
        Public Sub New(ByVal PortalId As Integer)
            ' The base constructor reads SettingPrefix and ManagedKeys before any line of this
            ' constructor runs. Both return constants, so they work before this class's fields are
            ' set. It loads only the stored rows whose names, compared in lower case, appear in
            ' ManagedKeys. It loads them into a table whose comparer ignores case.
            MyBase.New(PortalId)
            LockDuration = New TimeSpan(12, 0, 0)
            PermissionsOnlyByAdmin = False
            HidePermissionsWhenNoPermissions = True
            EnableWebDAV = True
            WebDavHardDelete = True
            SearchProvider = "LuceneSearchProvider"
            StorageProvider = "FileStorageProvider"
            UploadProvider = "RadUploadProvider"

            RemarksAsHtml = False
            ShowEarlyFinish = True

            EmailInterval = 30
            Notifications = True
            AuditEmail = ""
            QuickSearchTitleOnly = False
            IsInitialized = False
            MaxSearchResults = 100
            AllowAdminSyncFolder = False
            AllowEmailMe = True
            UseGraveYard = True

            NotificationsFromAddress = ""

            UsePageGuide = False
            MoveKeepOldPermissions = True
            WebDAVCookieTimeout = 1

            IncludeAllUsersByDefault = True

            ThumbnailWidth = 80
            ThumbnailHeight = 80
            ThumbnailType = Thumbnails.ThumbnailType.Shrink
            EnableCustomThumbnails = True
            SecureThumbnails = False

            EnableThumbnails = True
            ThumbnailFormat = "File.Jpg"

            EnableMailing = False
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

            ' The home-directory paths must be set before the upload folder is derived from them
            ' further down.
            Dim objPortalController As New PortalController
            ' The result is used on the next line without a Nothing check, so PortalId must name a
            ' portal that GetPortal can return.
            Dim objPortal As PortalInfo = objPortalController.GetPortal(PortalId)
            ' Replaces the "en-US" field default with the portal's default language. An instance
            ' made by the serialization constructor keeps "en-US".
            _DefaultLocale = objPortal.DefaultLanguage
            ' HomeDirectory is relative, for example "Portals/0/", and both the physical and the
            ' virtual form are built from it below.
            _HomeDirectoryPath = objPortal.HomeDirectory
            ' Starts from the application's root folder on disk. The next step appends the home
            ' directory.
            _HomeDirectoryMapPath = DotNetNuke.Common.Globals.ApplicationMapPath
            ' For HomeDirectory "Portals/0/", the slashes become backslashes and the result is
            ' combined with the application folder, giving "<app>\Portals\0\".
            _HomeDirectoryMapPath = Path.Combine(_HomeDirectoryMapPath, _HomeDirectoryPath.Replace("/", "\"))
            ' The virtual form gets a "~/" prefix, so "Portals/0/" becomes "~/Portals/0/".
            If Not _HomeDirectoryPath.StartsWith("~/") Then
                ' A HomeDirectory that already starts with "~/" is kept as it is.
                _HomeDirectoryPath = "~/" & _HomeDirectoryPath
            End If

            ' The defaults are assigned above before these reads, so a stored entry is applied on
            ' top of its default and a missing one leaves the default in place. These reads take
            ' from this table (Me), which the base constructor received.
            ReadValue(Me, "Versions", _Versions)
            ' _LockDuration is the backing field of the LockDuration auto-property. UpdateSettings
            ' stores it as TimeSpan text such as "12:00:00".
            ReadValue(Me, "LockDuration", _LockDuration)
            ReadValue(Me, "PermissionsOnlyByAdmin", _PermissionsOnlyByAdmin)
            ReadValue(Me, "HidePermissionsWhenNoPermissions", _HidePermissionsWhenNoPermissions)
            ' Read into the field rather than through the property, so the getter's module lookup
            ' and save do not run during this step.
            ReadValue(Me, "DefaultDMXModuleId", _DefaultDmxModuleId)
            ReadValue(Me, "WebDavHardDelete", _WebDavHardDelete)
            ReadValue(Me, "SearchProvider", _SearchProvider)
            ReadValue(Me, "StorageProvider", _StorageProvider)
            ReadValue(Me, "UploadProvider", _UploadProvider)
            ReadValue(Me, "RemarksAsHtml", _RemarksAsHtml)
            ReadValue(Me, "ShowEarlyFinish", _ShowEarlyFinish)
            ReadValue(Me, "EmailInterval", _EmailInterval)
            ReadValue(Me, "Notifications", _Notifications)
            ' Passes the auto-property itself. Visual Basic writes the ByRef result back through
            ' its setter, so this reaches the same storage as reading into its backing field.
            ReadValue(Me, "NotificationsFromAddress", NotificationsFromAddress)
            ReadValue(Me, "AuditEmail", _AuditEmail)
            ReadValue(Me, "QuickSearchTitleOnly", _QuickSearchTitleOnly)
            ReadValue(Me, "IsInitialized", _IsInitialized)
            ' With no stored alias the field stays "", and the first read of DefaultPortalAlias
            ' fills it. That first read happens below, when the XML snapshots are built.
            ReadValue(Me, "DefaultPortalAlias", _DefaultPortalAlias)
            ReadValue(Me, "MaxSearchResults", _MaxSearchResults)
            ReadValue(Me, "AllowAdminSyncFolder", _AllowAdminSyncFolder)
            ReadValue(Me, "AllowEmailMe", _AllowEmailMe)
            ReadValue(Me, "UseGraveYard", _UseGraveYard)
            ReadValue(Me, "UsePageGuide", _UsePageGuide)
            ReadValue(Me, "MoveKeepOldPermissions", _MoveKeepOldPermissions)
            ReadValue(Me, "ThumbnailWidth", _ThumbnailWidth)
            ReadValue(Me, "ThumbnailHeight", _ThumbnailHeight)
            ' The type is stored by enum name, which is what UpdateSettings writes with ToString.
            ' Enum.Parse also accepts a numeric string. It throws on an unknown name, and that
            ' exception is not caught in the constructor.
            If ContainsKey("ThumbnailType") Then
                ' Me.Item goes through the table's case-insensitive comparer, so a row stored as
                ' "thumbnailtype" is found as well.
                _ThumbnailType = CType([Enum].Parse(GetType(Thumbnails.ThumbnailType), Me.Item("ThumbnailType")), Thumbnails.ThumbnailType)
            End If
            ReadValue(Me, "EnableCustomThumbnails", _EnableCustomThumbnails)
            ReadValue(Me, "SecureThumbnails", _SecureThumbnails)
            ReadValue(Me, "EnableThumbnails", _EnableThumbnails)
            ReadValue(Me, "ThumbnailFormat", _ThumbnailFormat)

            ' DefaultDMXTabId is a ReadOnly field, so it can only be set here in the constructor.
            ' This line must follow the DefaultDMXModuleId read, because reading that property may
            ' look up and save a module id. If the lookup throws, the tab id stays -1.
            Try
                ' GetModuleTabId receives whatever DefaultDMXModuleId returns. When no module
                ' instance is found, that is the value below 1 the field still holds.
                _DefaultDMXTabId = DataProvider.Instance().GetModuleTabId(DefaultDMXModuleId)
            Catch ex As Exception

            End Try

            ' Properties rather than fields are passed from here on. A property passed to a ByRef
            ' parameter is written back through its setter after the call.
            ReadValue(Me, "EnableWebDAV", EnableWebDAV)
            ReadValue(Me, "EnableMailing", EnableMailing)
            ReadValue(Me, "EnableMailAttachment", EnableMailAttachment)
            ReadValue(Me, "EnableMailLink", EnableMailLink)
            ReadValue(Me, "MailUserCanChangeAvailability", MailUserCanChangeAvailability)
            ReadValue(Me, "MailLinkDefaultDuration", MailLinkDefaultDuration)
            ReadValue(Me, "MailLinkDefaultDurationMeasure", MailLinkDefaultDurationMeasure)
            ReadValue(Me, "MailLinkDefaultDownloads", MailLinkDefaultDownloads)
            ReadValue(Me, "MailLinkShowUsers", MailLinkShowUsers)
            ReadValue(Me, "MailLinkShowRoles", MailLinkShowRoles)
            ReadValue(Me, "MailLinkShowFree", MailLinkShowFree)
            ReadValue(Me, "MailUseAdminSender", MailUseAdminSender)
            ReadValue(Me, "WebDAVCookieTimeout", WebDAVCookieTimeout)
            ReadValue(Me, "IncludeAllUsersByDefault", IncludeAllUsersByDefault)

            ' The upload folder is created when missing, so callers can write to it straight after
            ' construction.
            _UploadMapPath = Path.Combine(HomeDirectoryMapPath, "DMX\Upload")
            ' Directory.CreateDirectory also creates missing parent folders, so the DMX folder
            ' need not exist yet. For home "<app>\Portals\0\" the folder is
            ' "<app>\Portals\0\DMX\Upload", with no trailing separator until UploadMapPath adds
            ' one.
            If Not Directory.Exists(_UploadMapPath) Then
                Directory.CreateDirectory(_UploadMapPath)
            End If
            ' The virtual upload path uses forward slashes and ends with "/", unlike the map path.
            _UploadPath = HomeDirectoryPath & "/DMX/Upload/"

            ' Both XML forms are built once, from the values at construction time. Later setters,
            ' UpdateSettings and ReadXml do not rebuild them, so Xml reflects the state when this
            ' instance was created.
            Dim sb As New StringBuilder
            ' Element names here are the lower-case property names, unlike the mixed-case stored
            ' keys that WriteXml uses as element names.
            sb.Append("<dmxportal>")
            ' Uses the constructor argument, which the base constructor also stored.
            Globals.AddElement(sb, "portalid", PortalId.ToString)
            Globals.AddElement(sb, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
            Globals.AddElement(sb, "hidepermissionswhennopermissions", HidePermissionsWhenNoPermissions.ToString)
            ' Runs the DefaultDMXModuleId getter again. If the earlier lookup found nothing, it is
            ' tried once more here and may save settings.
            Globals.AddElement(sb, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
            ' Is -1 when the tab lookup above threw.
            Globals.AddElement(sb, "defaultdmxtabid", DefaultDMXTabId.ToString)
            Globals.AddElement(sb, "enablewebdav", EnableWebDAV.ToString)
            Globals.AddElement(sb, "webdavharddelete", WebDavHardDelete.ToString)
            Globals.AddElement(sb, "searchprovider", SearchProvider)
            Globals.AddElement(sb, "storageprovider", StorageProvider)
            Globals.AddElement(sb, "uploadprovider", UploadProvider)
            Globals.AddElement(sb, "remarksashtml", RemarksAsHtml.ToString)
            Globals.AddElement(sb, "showearlyfinish", ShowEarlyFinish.ToString)
            Globals.AddElement(sb, "emailinterval", EmailInterval.ToString)
            ' "portalalias" and "defaultportalalias" both carry DefaultPortalAlias.
            Globals.AddElement(sb, "portalalias", DefaultPortalAlias)
            Globals.AddElement(sb, "notifications", Notifications.ToString)
            Globals.AddElement(sb, "notificationsfromaddress", NotificationsFromAddress)
            Globals.AddElement(sb, "auditemail", AuditEmail)
            Globals.AddElement(sb, "quicksearchtitleonly", QuickSearchTitleOnly.ToString)
            Globals.AddElement(sb, "defaultportalalias", DefaultPortalAlias)
            Globals.AddElement(sb, "maxsearchresults", MaxSearchResults.ToString)
            Globals.AddElement(sb, "allowadminsyncfolder", AllowAdminSyncFolder.ToString)
            Globals.AddElement(sb, "allowemailme", AllowEmailMe.ToString)
            Globals.AddElement(sb, "usegraveyard", UseGraveYard.ToString)
            Globals.AddElement(sb, "includeallusersbydefault", IncludeAllUsersByDefault.ToString)
            Globals.AddElement(sb, "movekeepoldpermissions", MoveKeepOldPermissions.ToString)
            Globals.AddElement(sb, "thumbnailwidth", ThumbnailWidth.ToString)
            Globals.AddElement(sb, "thumbnailheight", ThumbnailHeight.ToString)
            ' Writes the enum name, for example "Shrink", which is the same text UpdateSettings
            ' stores.
            Globals.AddElement(sb, "thumbnailtype", ThumbnailType.ToString)
            Globals.AddElement(sb, "enablecustomthumbnails", EnableCustomThumbnails.ToString)
            Globals.AddElement(sb, "securethumbnails", SecureThumbnails.ToString)
            Globals.AddElement(sb, "enablethumbnails", EnableThumbnails.ToString)
            Globals.AddElement(sb, "thumbnailformat", ThumbnailFormat)
            Globals.AddElement(sb, "enablemailing", EnableMailing.ToString)
            Globals.AddElement(sb, "enablemailattachment", EnableMailAttachment.ToString)
            Globals.AddElement(sb, "enablemaillink", EnableMailLink.ToString)
            Globals.AddElement(sb, "mailusercanchangeavailability", MailUserCanChangeAvailability.ToString)
            Globals.AddElement(sb, "maillinkdefaultduration", MailLinkDefaultDuration.ToString)
            Globals.AddElement(sb, "maillinkdefaultdurationmeasure", MailLinkDefaultDurationMeasure)
            Globals.AddElement(sb, "maillinkdefaultdownloads", MailLinkDefaultDownloads.ToString)
            Globals.AddElement(sb, "maillinkshowusers", MailLinkShowUsers.ToString)
            Globals.AddElement(sb, "maillinkshowroles", MailLinkShowRoles.ToString)
            Globals.AddElement(sb, "maillinkshowfree", MailLinkShowFree.ToString)
            Globals.AddElement(sb, "mailuseadminsender", MailUseAdminSender.ToString)
            sb.Append("</dmxportal>")
            ' This element form is what Xml(False) returns.
            _xml = sb.ToString

            ' The same fields as the element form, written as attributes of one self-closing
            ' dmxportal element.
            sb = New StringBuilder
            ' No ">" is written yet. The attributes follow inside the start tag, and " />" below
            ' closes it.
            sb.Append("<dmxportal")
            Globals.AddAttribute(sb, "portalid", PortalId.ToString)
            Globals.AddAttribute(sb, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
            Globals.AddAttribute(sb, "hidepermissionswhennopermissions", HidePermissionsWhenNoPermissions.ToString)
            Globals.AddAttribute(sb, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
            Globals.AddAttribute(sb, "defaultdmxtabid", DefaultDMXTabId.ToString)
            Globals.AddAttribute(sb, "enablewebdav", EnableWebDAV.ToString)
            Globals.AddAttribute(sb, "webdavharddelete", WebDavHardDelete.ToString)
            Globals.AddAttribute(sb, "searchprovider", SearchProvider)
            Globals.AddAttribute(sb, "storageprovider", StorageProvider)
            Globals.AddAttribute(sb, "uploadprovider", UploadProvider)
            Globals.AddAttribute(sb, "remarksashtml", RemarksAsHtml.ToString)
            Globals.AddAttribute(sb, "showearlyfinish", ShowEarlyFinish.ToString)
            Globals.AddAttribute(sb, "emailinterval", EmailInterval.ToString)
            Globals.AddAttribute(sb, "portalalias", DefaultPortalAlias)
            Globals.AddAttribute(sb, "notifications", Notifications.ToString)
            Globals.AddAttribute(sb, "notificationsfromaddress", NotificationsFromAddress)
            Globals.AddAttribute(sb, "auditemail", AuditEmail)
            Globals.AddAttribute(sb, "quicksearchtitleonly", QuickSearchTitleOnly.ToString)
            Globals.AddAttribute(sb, "defaultportalalias", DefaultPortalAlias)
            Globals.AddAttribute(sb, "maxsearchresults", MaxSearchResults.ToString)
            Globals.AddAttribute(sb, "allowadminsyncfolder", AllowAdminSyncFolder.ToString)
            Globals.AddAttribute(sb, "allowemailme", AllowEmailMe.ToString)
            Globals.AddAttribute(sb, "usegraveyard", UseGraveYard.ToString)
            Globals.AddAttribute(sb, "includeallusersbydefault", IncludeAllUsersByDefault.ToString)
            Globals.AddAttribute(sb, "movekeepoldpermissions", MoveKeepOldPermissions.ToString)
            Globals.AddAttribute(sb, "thumbnailwidth", ThumbnailWidth.ToString)
            Globals.AddAttribute(sb, "thumbnailheight", ThumbnailHeight.ToString)
            Globals.AddAttribute(sb, "thumbnailtype", ThumbnailType.ToString)
            Globals.AddAttribute(sb, "enablecustomthumbnails", EnableCustomThumbnails.ToString)
            Globals.AddAttribute(sb, "securethumbnails", SecureThumbnails.ToString)
            Globals.AddAttribute(sb, "enablethumbnails", EnableThumbnails.ToString)
            Globals.AddAttribute(sb, "thumbnailformat", ThumbnailFormat)
            Globals.AddAttribute(sb, "enablemailing", EnableMailing.ToString)
            Globals.AddAttribute(sb, "enablemailattachment", EnableMailAttachment.ToString)
            Globals.AddAttribute(sb, "enablemaillink", EnableMailLink.ToString)
            Globals.AddAttribute(sb, "mailusercanchangeavailability", MailUserCanChangeAvailability.ToString)
            Globals.AddAttribute(sb, "maillinkdefaultduration", MailLinkDefaultDuration.ToString)
            Globals.AddAttribute(sb, "maillinkdefaultdurationmeasure", MailLinkDefaultDurationMeasure)
            Globals.AddAttribute(sb, "maillinkdefaultdownloads", MailLinkDefaultDownloads.ToString)
            Globals.AddAttribute(sb, "maillinkshowusers", MailLinkShowUsers.ToString)
            Globals.AddAttribute(sb, "maillinkshowroles", MailLinkShowRoles.ToString)
            Globals.AddAttribute(sb, "maillinkshowfree", MailLinkShowFree.ToString)
            Globals.AddAttribute(sb, "mailuseadminsender", MailUseAdminSender.ToString)
            sb.Append(" />")
            ' This attribute form is what Xml(True) returns.
            _xmlAttributes = sb.ToString
        End Sub

        ''' <summary>
        ''' Returns the cached settings for the portal. On a miss, a new instance is built, which
        ''' reads the stored settings and may create the upload folder, and is then cached under
        ''' CacheKey.
        ''' </summary>
        Public Shared Function GetPortalSettings(ByVal PortalId As Integer) As PortalSettings
            ' A miss happens on first use and whenever the entry has left the cache. In that case
            ' the stored settings are read afresh from the database.
            Dim objPortalSettings As PortalSettings = CType(DataCache.GetCache(CacheKey(PortalId)), PortalSettings)
            If objPortalSettings Is Nothing Then
                ' If the constructor throws, nothing is cached, and the next call builds the
                ' instance again.
                objPortalSettings = New PortalSettings(PortalId)
                DataCache.SetCache(CacheKey(PortalId), objPortalSettings)
            End If
            Return objPortalSettings
        End Function

        ''' <summary>
        ''' For portal 3 the key is "DMXSettingsPortal3". UpdateSettings recaches under the same
        ''' key.
        ''' </summary>
        Public Shared Function CacheKey(ByVal PortalId As Integer) As String
            Return "DMXSettingsPortal" & PortalId.ToString
        End Function

        ''' <summary>
        ''' The empty prefix makes stored names equal the keys, so SetSetting("LockDuration", ...)
        ''' stores under "LockDuration".
        ''' </summary>
        Public Overrides ReadOnly Property SettingPrefix() As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' The base constructor loads only the stored rows named here. A new setting must be added
        ''' here as well as to UpdateSettings and to the constructor reads. Otherwise it is saved
        ''' but not loaded on the next construction.
        ''' </summary>
        Public Overrides ReadOnly Property ManagedKeys() As String()
            Get
                ' A bound of 46 gives 47 slots, 0 through 46. Adding a key means raising the bound
                ' and using the next index.
                Dim coll(46) As String

                ' The order of this array does not affect loading, which only tests whether a name
                ' is in the list.
                coll(0) = "Versions"
                coll(1) = "LockDuration"
                coll(2) = "PermissionsOnlyByAdmin"
                coll(3) = "HidePermissionsWhenNoPermissions"
                coll(4) = "DefaultDMXModuleId"
                coll(5) = "EnableWebDAV"
                coll(6) = "WebDavHardDelete"
                ' Listed as managed but not read or written by a property here. WriteXml converts
                ' its value to role names when exporting.
                coll(7) = "WebDAVPermissions"
                coll(8) = "SearchProvider"
                coll(9) = "StorageProvider"
                coll(10) = "UploadProvider"
                coll(11) = "RemarksAsHtml"
                coll(12) = "ShowEarlyFinish"
                coll(13) = "EmailInterval"
                coll(14) = "Notifications"
                coll(15) = "AuditEmail"
                coll(16) = "QuickSearchTitleOnly"
                coll(17) = "UploadControl"
                coll(18) = "IsInitialized"
                coll(19) = "DefaultPortalAlias"
                coll(20) = "MaxSearchResults"
                coll(21) = "AllowAdminSyncFolder"
                coll(22) = "AllowEmailMe"
                coll(23) = "UseGraveYard"
                coll(24) = "NotificationsFromAddress"

                coll(25) = "ThumbnailWidth"
                coll(26) = "ThumbnailHeight"
                coll(27) = "ThumbnailType"
                coll(28) = "EnableCustomThumbnails"
                coll(29) = "SecureThumbnails"
                coll(30) = "EnableThumbnails"
                coll(31) = "ThumbnailFormat"
                coll(32) = "EnableMailing"
                coll(33) = "EnableMailAttachment"
                coll(34) = "EnableMailLink"
                coll(35) = "MailUserCanChangeAvailability"
                coll(36) = "MailLinkDefaultDuration"
                coll(37) = "MailLinkDefaultDurationMeasure"
                coll(38) = "MailLinkDefaultDownloads"
                coll(39) = "MailLinkShowUsers"
                coll(40) = "MailLinkShowRoles"
                coll(41) = "MailLinkShowFree"
                coll(42) = "MailUseAdminSender"
                coll(43) = "UsePageGuide"
                coll(44) = "MoveKeepOldPermissions"
                coll(45) = "WebDAVCookieTimeout"
                coll(46) = "IncludeAllUsersByDefault"

                ' A new array is built on every read. The base constructor reads it once per
                ' instance.
                Return coll
            End Get
        End Property

        ''' <summary>
        ''' Writes every property except WebDAVPermissions and UploadControl into the table, saves
        ''' it, and then caches this instance. After that, GetPortalSettings returns this object for
        ''' the portal.
        ''' </summary>
        Public Overrides Sub UpdateSettings()
            ' Each property is written as text through SetSetting, with Booleans becoming "True"
            ' or "False". The values sit only in the table until SaveSettings runs below.
            SetSetting("Versions", Versions.ToString)
            ' TimeSpan.ToString writes the 12-hour default as "12:00:00".
            SetSetting("LockDuration", LockDuration.ToString)

            SetSetting("PermissionsOnlyByAdmin", PermissionsOnlyByAdmin.ToString)
            SetSetting("HidePermissionsWhenNoPermissions", HidePermissionsWhenNoPermissions.ToString)

            ' Reads through the getter, so when no module id is set, the lookup and its own
            ' SaveSettings may run in the middle of this update.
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
            ' Reading DefaultPortalAlias may first fill it from the current request or from the
            ' portal's aliases, so a looked-up alias gets stored. A Nothing alias is passed on as
            ' Nothing.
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
            ' Stored by enum name. The constructor parses the name back with Enum.Parse.
            SetSetting("ThumbnailType", ThumbnailType.ToString)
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

            SetSetting("IncludeAllUsersByDefault", IncludeAllUsersByDefault.ToString)

            ' Saving must come before recaching, so the cache never holds values that were not
            ' saved.
            SaveSettings()

            ' Replaces any instance cached for this portal. GetPortalSettings then returns this
            ' object, along with the XML snapshots taken when it was constructed.
            DataCache.SetCache(CacheKey(PortalId), Me)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Auto-property with the backing field _LockDuration, which the constructor and ReadXml
        ''' fill directly.
        ''' </summary>
        Public Property LockDuration As TimeSpan

        ''' <summary>
        ''' From here on, the constructor and ReadXml read the backing fields directly. The
        ''' properties only get and set them, with no checks or side effects.
        ''' </summary>
        Private _PermissionsOnlyByAdmin As Boolean
        Public Property PermissionsOnlyByAdmin() As Boolean
            Get
                Return _PermissionsOnlyByAdmin
            End Get
            Set(ByVal Value As Boolean)
                _PermissionsOnlyByAdmin = Value
            End Set
        End Property
        Private _HidePermissionsWhenNoPermissions As Boolean
        Public Property HidePermissionsWhenNoPermissions() As Boolean
            Get
                Return _HidePermissionsWhenNoPermissions
            End Get
            Set(ByVal Value As Boolean)
                _HidePermissionsWhenNoPermissions = Value
            End Set
        End Property
        Private _EnableWebDAV As Boolean
        ''' <summary>
        ''' ReadXml fills _EnableWebDAV directly, while the constructor goes through this property.
        ''' Both end in the same field.
        ''' </summary>
        Public Property EnableWebDAV As Boolean
            Get
                Return _EnableWebDAV
            End Get
            Set(ByVal value As Boolean)
                _EnableWebDAV = value
            End Set

        End Property
        Private _WebDavHardDelete As Boolean
        Public Property WebDavHardDelete As Boolean
            Get
                Return _WebDavHardDelete
            End Get
            Set(ByVal value As Boolean)
                _WebDavHardDelete = value
            End Set

        End Property

        Private _SearchProvider As String
        Public Property SearchProvider As String
            Get
                Return _SearchProvider
            End Get
            Set(ByVal value As String)
                _SearchProvider = value
            End Set

        End Property

        Private _StorageProvider As String
        Public Property StorageProvider As String
            Get
                Return _StorageProvider
            End Get
            Set(ByVal value As String)
                _StorageProvider = value
            End Set

        End Property

        Private _UploadProvider As String
        Public Property UploadProvider As String
            Get
                Return _UploadProvider
            End Get
            Set(ByVal value As String)
                _UploadProvider = value
            End Set

        End Property

        Private _RemarksAsHtml As Boolean
        Public Property RemarksAsHtml As Boolean
            Get
                Return _RemarksAsHtml
            End Get
            Set(ByVal value As Boolean)
                _RemarksAsHtml = value
            End Set

        End Property
        Private _ShowEarlyFinish As Boolean
        Public Property ShowEarlyFinish As Boolean
            Get
                Return _ShowEarlyFinish
            End Get
            Set(ByVal value As Boolean)
                _ShowEarlyFinish = value
            End Set

        End Property

        Private _EmailInterval As Integer
        Public Property EmailInterval As Integer
            Get
                Return _EmailInterval
            End Get
            Set(ByVal value As Integer)
                _EmailInterval = value
            End Set

        End Property

        Private _Notifications As Boolean
        Public Property Notifications As Boolean
            Get
                Return _Notifications
            End Get
            Set(ByVal value As Boolean)
                _Notifications = value
            End Set

        End Property
        Private _AuditEmail As String
        Public Property AuditEmail As String
            Get
                Return _AuditEmail
            End Get
            Set(ByVal value As String)
                _AuditEmail = value
            End Set

        End Property

        Private _QuickSearchTitleOnly As Boolean
        Public Property QuickSearchTitleOnly As Boolean
            Get
                Return _QuickSearchTitleOnly
            End Get
            Set(ByVal value As Boolean)
                _QuickSearchTitleOnly = value
            End Set

        End Property

        Private _IsInitialized As Boolean
        Public Property IsInitialized As Boolean
            Get
                Return _IsInitialized
            End Get
            Set(ByVal value As Boolean)
                _IsInitialized = value
            End Set

        End Property

        Private _MaxSearchResults As Integer
        Public Property MaxSearchResults As Integer
            Get
                Return _MaxSearchResults
            End Get
            Set(ByVal value As Integer)
                _MaxSearchResults = value
            End Set
        End Property

        Private _AllowAdminSyncFolder As Boolean
        Public Property AllowAdminSyncFolder As Boolean
            Get
                Return _AllowAdminSyncFolder
            End Get
            Set(ByVal value As Boolean)
                _AllowAdminSyncFolder = value
            End Set
        End Property

        Private _AllowEmailMe As Boolean
        Public Property AllowEmailMe As Boolean
            Get
                Return _AllowEmailMe
            End Get
            Set(ByVal value As Boolean)
                _AllowEmailMe = value
            End Set

        End Property

        Private _UseGraveYard As Boolean
        Public Property UseGraveYard As Boolean
            Get
                Return _UseGraveYard
            End Get
            Set(ByVal value As Boolean)
                _UseGraveYard = value
            End Set

        End Property
        ''' <summary>
        ''' Auto-property. ReadXml fills its backing field _NotificationsFromAddress, while the
        ''' constructor passes the property itself.
        ''' </summary>
        Public Property NotificationsFromAddress As String

        ''' <summary>
        ''' UsePageGuide and MoveKeepOldPermissions are filled through their backing fields
        ''' _UsePageGuide and _MoveKeepOldPermissions.
        ''' </summary>
        Public Property UsePageGuide As Boolean

        Public Property MoveKeepOldPermissions As Boolean


        Private _WebDAVCookieTimeout As Integer
        ''' <summary>
        ''' The constructor and ReadXml both pass this property ByRef, so read values arrive through
        ''' the setter.
        ''' </summary>
        Public Property WebDAVCookieTimeout As Integer
            Get
                Return _WebDAVCookieTimeout
            End Get
            Set(ByVal value As Integer)
                _WebDAVCookieTimeout = value
            End Set

        End Property

        Public Property IncludeAllUsersByDefault As Boolean
#End Region

#Region "DNN Settings"
        ''' <summary>
        ''' The thumbnail properties are filled through their backing fields, with ThumbnailType set
        ''' by Enum.Parse. The mail properties below are filled through their setters.
        ''' </summary>
        Public Property ThumbnailWidth As Integer
        Public Property ThumbnailHeight As Integer
        Public Property ThumbnailType As Thumbnails.ThumbnailType
        Public Property EnableCustomThumbnails As Boolean
        Public Property SecureThumbnails As Boolean
        Public Property EnableThumbnails As Boolean
        Public Property ThumbnailFormat As String

        Public Property EnableMailing As Boolean
        Public Property EnableMailAttachment As Boolean
        Public Property EnableMailLink As Boolean
        Public Property MailUserCanChangeAvailability As Boolean
        Public Property MailLinkDefaultDuration As Integer
        Public Property MailLinkDefaultDurationMeasure As String
        Public Property MailLinkDefaultDownloads As Integer
        Public Property MailLinkShowUsers As Boolean
        Public Property MailLinkShowRoles As Boolean
        Public Property MailLinkShowFree As Boolean
        Public Property MailUseAdminSender As Boolean
#End Region

        Private _PortalInfo As PortalInfo
        ''' <summary>
        ''' Loaded on first use and then kept. The token values for the portal name, logo and
        ''' similar fields come from this object.
        ''' </summary>
        Public ReadOnly Property Portal As PortalInfo
            Get
                If _PortalInfo Is Nothing Then
                    ' This is a GetPortal call separate from the constructor's. The result is kept
                    ' as long as this instance lives, including while it is cached, so portal
                    ' changes made after the first read are not seen through it.
                    _PortalInfo = (New PortalController).GetPortal(PortalId)
                End If

                Return _PortalInfo
            End Get
        End Property

        Private _DefaultLocale As String = "en-US"
        Public ReadOnly Property DefaultLocale As String
            Get
                Return _DefaultLocale
            End Get
        End Property

        ''' <summary>
        ''' -1 is the default when no Versions setting is stored.
        ''' </summary>
        Public Property Versions As Integer = -1

        Private _UploadPath As String = ""
        ''' <summary>
        ''' The virtual form of the upload folder, built once in the portal constructor from
        ''' HomeDirectoryPath.
        ''' </summary>
        Public ReadOnly Property UploadPath As String
            Get
                Return _UploadPath
            End Get
        End Property

        Private _UploadMapPath As String = ""
        ''' <summary>
        ''' The folder is recreated if it was removed after construction. A trailing "\" is appended
        ''' once and kept, so callers can concatenate a file name directly.
        ''' </summary>
        Public ReadOnly Property UploadMapPath As String
            Get
                If Not Directory.Exists(_UploadMapPath) Then
                    Directory.CreateDirectory(_UploadMapPath)
                End If
                If Not _UploadMapPath.EndsWith("\") Then
                    _UploadMapPath = _UploadMapPath & "\"
                End If
                Return _UploadMapPath
            End Get
        End Property

        ''' <summary>
        ''' Holds -1 until a stored value or the lookup replaces it. Any value below 1 makes the
        ''' getter look up again.
        ''' </summary>
        Private _DefaultDmxModuleId As Integer = -1
        ''' <summary>
        ''' When no id of 1 or more is stored, the getter takes the first module instance of
        ''' definition "Welnovel\DMX" in this portal, then writes and saves it as a setting. Reading
        ''' this property can therefore save settings. With no instance, indexing (0) throws, the
        ''' error is swallowed, and the lookup is tried again on every read.
        ''' </summary>
        Public Property DefaultDMXModuleId As Integer
            Get
                If _DefaultDmxModuleId < 1 Then
                    Try
                        ' (0) takes whichever instance the data provider lists first.
                        _DefaultDmxModuleId = DNNModuleController.GetModuleInstancesByDefinition(PortalId, "Welnovel\DMX")(0).ModuleID
                        ' SaveSettings writes every entry the table holds, not only this one.
                        ' Entries set with SetSetting but not yet saved are written here too.
                        SetSetting("DefaultDMXModuleId", _DefaultDmxModuleId.ToString)
                        SaveSettings()
                    Catch ex As Exception

                    End Try
                End If

                ' Returns the field even when the lookup failed, so callers can receive a value
                ' below 1.
                Return _DefaultDmxModuleId
            End Get
            Set(ByVal Value As Integer)
                ' Only the field changes here. UpdateSettings stores and saves it.
                _DefaultDmxModuleId = Value
            End Set

        End Property

        ''' <summary>
        ''' Stays -1 unless the constructor's lookup succeeds.
        ''' </summary>
        Private ReadOnly _DefaultDMXTabId As Integer = -1
        Public ReadOnly Property DefaultDMXTabId As Integer
            Get
                Return _DefaultDMXTabId
            End Get
        End Property

        ''' <summary>
        ''' Both snapshots start empty and are filled once, at the end of the portal constructor.
        ''' </summary>
        Private _xml As String = ""
        Private _xmlAttributes As String = ""
        ''' <summary>
        ''' Default indexer. True returns the attribute form, False returns the element form.
        ''' </summary>
        Default Public ReadOnly Property Xml(ByVal UseAttributes As Boolean) As String
            Get
                If UseAttributes Then
                    Return _xmlAttributes
                Else
                    Return _xml
                End If
            End Get
        End Property

        Private _HomeDirectoryMapPath As String = ""
        Public ReadOnly Property HomeDirectoryMapPath As String
            Get
                Return _HomeDirectoryMapPath
            End Get
        End Property

        Private _HomeDirectoryPath As String = ""
        ''' <summary>
        ''' Starts with "~/" once the portal constructor has run.
        ''' </summary>
        Public ReadOnly Property HomeDirectoryPath As String
            Get
                Return _HomeDirectoryPath
            End Get
        End Property

        Private _DefaultPortalAlias As String = ""
        ''' <summary>
        ''' An empty alias is filled lazily from the current request's portal settings when that
        ''' request is for this portal.
        ''' </summary>
        Public Property DefaultPortalAlias As String
            Get
                ' In Visual Basic a Nothing string equals "", so an alias left Nothing by the
                ' catch path is looked up again on each read.
                If _DefaultPortalAlias = "" Then
                    Try
                        ' When the current request's settings are missing or belong to another
                        ' portal, the next lines throw. The alias then comes from the portal's
                        ' alias list instead.
                        Dim objCurrentSettings As DotNetNuke.Entities.Portals.PortalSettings = Globals.GetPortalSettings()
                        ' Thrown only to reach the catch block, which then searches the portal's
                        ' alias list.
                        If objCurrentSettings.PortalId <> PortalId Then Throw New InvalidOperationException()
                        _DefaultPortalAlias = objCurrentSettings.PortalAlias.HTTPAlias
                    Catch ex As Exception
                        ' Reset first so that a portal without aliases ends with Nothing.
                        _DefaultPortalAlias = Nothing
                        Dim objPortalAliasController As New PortalAliasController()
                        For Each objPortalAliasInfo As PortalAliasInfo In objPortalAliasController.GetPortalAliasArrayByPortalID(PortalId)
                            _DefaultPortalAlias = objPortalAliasInfo.HTTPAlias

                            ' Or evaluates both tests. Only the localhost test ignores case.
                            If Not (_DefaultPortalAlias.ToLower().StartsWith("localhost") Or _DefaultPortalAlias.StartsWith("127.0.0.1")) Then
                                'Found default 
                                Exit For
                            End If
                        Next
                    End Try
                End If

                Return _DefaultPortalAlias
            End Get
            Set(ByVal Value As String)
                ' Stored as given. Assigning "" or Nothing makes the next read look the alias up
                ' again.
                _DefaultPortalAlias = Value
            End Set

        End Property

#Region " IPropertyAccess Members "

        ''' <summary>
        ''' Resolves page-template tokens. Names are matched after lowercasing, so "PortalName" and
        ''' "portalname" are the same token. Numbers default to the "D" format when no format is
        ''' given. Strings and Yes/No values ignore outputFormat and use strFormat or the provider
        ''' as given. An unknown name sets PropertyNotFound and returns Null.NullString.
        ''' </summary>
        Public Overloads Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As DotNetNuke.Entities.Users.UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
            ' outputFormat is used only for numbers. Strings and Yes/No values take strFormat and
            ' formatProvider directly.
            Dim outputFormat As String = String.Empty
            ' For portal id 3, an empty strFormat gives "3", and "D4" gives "0003".
            If strFormat = String.Empty Then
                outputFormat = "D"
            Else
                outputFormat = strFormat
            End If
            Select Case strPropertyName.ToLower
                Case "portalname"
                    ' The first portal token loads the Portal object, and later tokens reuse it.
                    Return PropertyAccess.FormatString(Portal.PortalName, strFormat)
                Case "logofile"
                    Return PropertyAccess.FormatString(Portal.LogoFile, strFormat)
                Case "description"
                    Return PropertyAccess.FormatString(Portal.Description, strFormat)
                Case "currency"
                    Return PropertyAccess.FormatString(Portal.Currency, strFormat)
                Case "email"
                    Return PropertyAccess.FormatString(Portal.Email, strFormat)
                Case "applicationpath"
                    Return PropertyAccess.FormatString(DotNetNuke.Common.Globals.ApplicationPath, strFormat)
                Case "defaultpath"
                    ' A root application has ApplicationPath "/" with length 1, so the full alias
                    ' is returned.
                    If DotNetNuke.Common.Globals.ApplicationPath.Length > 1 Then
                        ' Cuts the alias off just after the application path. For alias
                        ' "example.com/dnn/child" and ApplicationPath "/dnn", IndexOf gives 11 and
                        ' adding 4 gives 15, so the result is "example.com/dnn".
                        Return PropertyAccess.FormatString(Left(DefaultPortalAlias, DefaultPortalAlias.ToLower().IndexOf(DotNetNuke.Common.Globals.ApplicationPath.ToLower()) + DotNetNuke.Common.Globals.ApplicationPath.Length), strFormat)
                    Else
                        Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                    End If
                Case "hometabid"
                    ' HomeTabId and the ids below are formatted as numbers with outputFormat and
                    ' formatProvider.
                    Return Portal.HomeTabId.ToString(outputFormat, formatProvider)
                Case "homedirectory"
                    Return PropertyAccess.FormatString(Portal.HomeDirectory, strFormat)
                Case "homedirectorymappath"
                    Return PropertyAccess.FormatString(Portal.HomeDirectoryMapPath, strFormat)
                Case "portalid"
                    Return PortalId.ToString(outputFormat, formatProvider)
                Case "permissionsonlybyadmin"
                    Return PropertyAccess.Boolean2LocalizedYesNo(PermissionsOnlyByAdmin, formatProvider)
                Case "hidepermissionswhennopermissions"
                    Return PropertyAccess.Boolean2LocalizedYesNo(HidePermissionsWhenNoPermissions, formatProvider)
                Case "defaultdmxmoduleid"
                    ' Reading this token can trigger the getter's module lookup and a save.
                    Return DefaultDMXModuleId.ToString(outputFormat, formatProvider)
                Case "defaultdmxtabid"
                    Return DefaultDMXTabId.ToString(outputFormat, formatProvider)
                Case "enablewebdav"
                    Return PropertyAccess.Boolean2LocalizedYesNo(EnableWebDAV, formatProvider)
                Case "webdavharddelete"
                    Return PropertyAccess.Boolean2LocalizedYesNo(WebDavHardDelete, formatProvider)
                Case "searchprovider"
                    Return PropertyAccess.FormatString(SearchProvider, strFormat)
                Case "storageprovider"
                    Return PropertyAccess.FormatString(StorageProvider, strFormat)
                Case "uploadprovider"
                    Return PropertyAccess.FormatString(UploadProvider, strFormat)
                Case "remarksashtml"
                    Return PropertyAccess.Boolean2LocalizedYesNo(RemarksAsHtml, formatProvider)
                Case "showearlyfinish"
                    Return PropertyAccess.Boolean2LocalizedYesNo(ShowEarlyFinish, formatProvider)
                Case "emailinterval"
                    Return EmailInterval.ToString(outputFormat, formatProvider)
                ' The "portalalias", "defaultportalalias" and "defaultpath" tokens all come from
                ' DefaultPortalAlias, so any of them can trigger its lookup.
                Case "portalalias"
                    Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                Case "notifications"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Notifications, formatProvider)
                Case "notificationsfromaddress"
                    Return PropertyAccess.FormatString(NotificationsFromAddress, strFormat)
                Case "auditemail"
                    Return PropertyAccess.FormatString(AuditEmail, strFormat)
                Case "quicksearchtitleonly"
                    Return PropertyAccess.Boolean2LocalizedYesNo(QuickSearchTitleOnly, formatProvider)
                Case "defaultportalalias"
                    Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                Case "maxsearchresults"
                    Return MaxSearchResults.ToString(outputFormat, formatProvider)
                Case "allowadminsyncfolder"
                    Return PropertyAccess.Boolean2LocalizedYesNo(AllowAdminSyncFolder, formatProvider)
                Case "allowemailme"
                    Return PropertyAccess.Boolean2LocalizedYesNo(AllowEmailMe, formatProvider)
                Case "usegraveyard"
                    Return PropertyAccess.Boolean2LocalizedYesNo(UseGraveYard, formatProvider)
                Case "includeallusersbydefault"
                    Return PropertyAccess.Boolean2LocalizedYesNo(IncludeAllUsersByDefault, formatProvider)
                Case "movekeepoldpermissions"
                    Return PropertyAccess.Boolean2LocalizedYesNo(MoveKeepOldPermissions, formatProvider)
                Case "thumbnailwidth"
                    Return ThumbnailWidth.ToString(outputFormat, formatProvider)
                Case "thumbnailheight"
                    Return ThumbnailHeight.ToString(outputFormat, formatProvider)
                Case "thumbnailtype"
                    ' Returns the enum's numeric value, while the stored settings and XML export
                    ' use its name.
                    Return CInt(ThumbnailType).ToString(outputFormat, formatProvider)
                Case "enablecustomthumbnails"
                    Return PropertyAccess.Boolean2LocalizedYesNo(EnableCustomThumbnails, formatProvider)
                Case "securethumbnails"
                    Return PropertyAccess.Boolean2LocalizedYesNo(SecureThumbnails, formatProvider)
                Case "enablethumbnails"
                    Return PropertyAccess.Boolean2LocalizedYesNo(EnableThumbnails, formatProvider)
                Case "thumbnailformat"
                    Return PropertyAccess.FormatString(ThumbnailFormat, strFormat)
                Case "enablemailing"
                    Return PropertyAccess.Boolean2LocalizedYesNo(EnableMailing, formatProvider)
                Case "enablemailattachment"
                    Return PropertyAccess.Boolean2LocalizedYesNo(EnableMailAttachment, formatProvider)
                Case "enablemaillink"
                    Return PropertyAccess.Boolean2LocalizedYesNo(EnableMailLink, formatProvider)
                Case "mailusercanchangeavailability"
                    Return PropertyAccess.Boolean2LocalizedYesNo(MailUserCanChangeAvailability, formatProvider)
                Case "maillinkdefaultduration"
                    Return MailLinkDefaultDuration.ToString(outputFormat, formatProvider)
                Case "maillinkdefaultdurationmeasure"
                    Return PropertyAccess.FormatString(MailLinkDefaultDurationMeasure, strFormat)
                Case "maillinkdefaultdownloads"
                    Return MailLinkDefaultDownloads.ToString(outputFormat, formatProvider)
                Case "maillinkshowusers"
                    Return PropertyAccess.Boolean2LocalizedYesNo(MailLinkShowUsers, formatProvider)
                Case "maillinkshowroles"
                    Return PropertyAccess.Boolean2LocalizedYesNo(MailLinkShowRoles, formatProvider)
                Case "maillinkshowfree"
                    Return PropertyAccess.Boolean2LocalizedYesNo(MailLinkShowFree, formatProvider)
                Case "mailuseadminsender"
                    Return PropertyAccess.Boolean2LocalizedYesNo(MailUseAdminSender, formatProvider)
                ' PropertyNotFound is only ever set to True. A found token leaves the caller's
                ' value as it was.
                Case Else
                    PropertyNotFound = True
            End Select

            ' Reached only for an unknown name, since every other case returns.
            Return Null.NullString
        End Function

        ''' <summary>
        ''' Token results from this object are marked fully cacheable.
        ''' </summary>
        Public ReadOnly Property Cacheability() As CacheLevel Implements IPropertyAccess.Cacheability
            Get
                Return CacheLevel.fullyCacheable
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Builds a name-to-text table from the child elements. Names are matched case-sensitively
        ''' against the keys below. A repeated element name makes Hashtable.Add throw.
        ''' DefaultDMXModuleId and IsInitialized are not read, so they keep their
        ''' current values. Nothing is persisted here; UpdateSettings must be called to save the
        ''' imported values.
        ''' </summary>
        Public Sub ReadXml(ByVal settings As System.Xml.XmlNode)
            ' A fresh table, separate from the stored entries. Nothing imported reaches those
            ' entries until UpdateSettings copies the properties in.
            Dim hSettings As New Hashtable

            ' Text and comment children are added as well, under names such as "#text", which
            ' match no key.
            For Each oSetting As XmlNode In settings.ChildNodes
                hSettings.Add(oSetting.Name, oSetting.InnerText)
            Next

            ReadValue(hSettings, "Versions", _Versions)
            ReadValue(hSettings, "LockDuration", _LockDuration)
            ReadValue(hSettings, "PermissionsOnlyByAdmin", _PermissionsOnlyByAdmin)
            ReadValue(hSettings, "HidePermissionsWhenNoPermissions", _HidePermissionsWhenNoPermissions)
            ' Fields are filled directly down to ThumbnailFormat. The setters only assign, so the
            ' effect is the same as going through the properties.
            ReadValue(hSettings, "EnableWebDAV", _EnableWebDAV)
            ReadValue(hSettings, "WebDavHardDelete", _WebDavHardDelete)
            ReadValue(hSettings, "SearchProvider", _SearchProvider)
            ReadValue(hSettings, "StorageProvider", _StorageProvider)
            ReadValue(hSettings, "UploadProvider", _UploadProvider)
            ReadValue(hSettings, "RemarksAsHtml", _RemarksAsHtml)
            ReadValue(hSettings, "ShowEarlyFinish", _ShowEarlyFinish)
            ReadValue(hSettings, "EmailInterval", _EmailInterval)
            ReadValue(hSettings, "Notifications", _Notifications)
            ReadValue(hSettings, "AuditEmail", _AuditEmail)
            ReadValue(hSettings, "QuickSearchTitleOnly", _QuickSearchTitleOnly)
            ' An alias present in the XML replaces the current one. The getter then returns it
            ' unchanged unless it is empty.
            ReadValue(hSettings, "DefaultPortalAlias", _DefaultPortalAlias)
            ReadValue(hSettings, "MaxSearchResults", _MaxSearchResults)
            ReadValue(hSettings, "AllowAdminSyncFolder", _AllowAdminSyncFolder)
            ReadValue(hSettings, "AllowEmailMe", _AllowEmailMe)
            ReadValue(hSettings, "UseGraveYard", _UseGraveYard)
            ReadValue(hSettings, "UsePageGuide", _UsePageGuide)
            ReadValue(hSettings, "MoveKeepOldPermissions", _MoveKeepOldPermissions)
            ' Uses the compiler-generated backing field of the auto-property
            ' NotificationsFromAddress.
            ReadValue(hSettings, "NotificationsFromAddress", _NotificationsFromAddress)
            ReadValue(hSettings, "ThumbnailWidth", _ThumbnailWidth)
            ReadValue(hSettings, "ThumbnailHeight", _ThumbnailHeight)

            If hSettings.ContainsKey("ThumbnailType") Then
                ' Enum.Parse is case-sensitive here and throws on an unknown name. By then the
                ' fields above already hold their imported values, while the ones below keep their
                ' old values.
                _ThumbnailType = CType([Enum].Parse(GetType(Thumbnails.ThumbnailType), CStr(hSettings("ThumbnailType"))), Thumbnails.ThumbnailType)
            End If

            ReadValue(hSettings, "EnableCustomThumbnails", _EnableCustomThumbnails)
            ReadValue(hSettings, "SecureThumbnails", _SecureThumbnails)
            ReadValue(hSettings, "EnableThumbnails", _EnableThumbnails)
            ReadValue(hSettings, "ThumbnailFormat", _ThumbnailFormat)

            ' The mail settings and the two after them are passed as properties, so their setters
            ' receive the imported values.
            ReadValue(hSettings, "EnableMailing", EnableMailing)
            ReadValue(hSettings, "EnableMailAttachment", EnableMailAttachment)
            ReadValue(hSettings, "EnableMailLink", EnableMailLink)
            ReadValue(hSettings, "MailUserCanChangeAvailability", MailUserCanChangeAvailability)
            ReadValue(hSettings, "MailLinkDefaultDuration", MailLinkDefaultDuration)
            ReadValue(hSettings, "MailLinkDefaultDurationMeasure", MailLinkDefaultDurationMeasure)
            ReadValue(hSettings, "MailLinkDefaultDownloads", MailLinkDefaultDownloads)
            ReadValue(hSettings, "MailLinkShowUsers", MailLinkShowUsers)
            ReadValue(hSettings, "MailLinkShowRoles", MailLinkShowRoles)
            ReadValue(hSettings, "MailLinkShowFree", MailLinkShowFree)
            ReadValue(hSettings, "MailUseAdminSender", MailUseAdminSender)

            ReadValue(hSettings, "WebDAVCookieTimeout", WebDAVCookieTimeout)
            ReadValue(hSettings, "IncludeAllUsersByDefault", IncludeAllUsersByDefault)
        End Sub
        ''' <summary>
        ''' Exports the stored table entries, not the property values, so property changes that have
        ''' not gone through UpdateSettings are not included. Element names are the stored key
        ''' names, which ReadXml matches exactly.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
            ' Has the same signature as the base WriteXml, so it hides it. A call through a
            ' DMXSettingsTable reference runs the base method, which converts no entry.
            writer.WriteStartElement("PortalSettings")
            ' Keys come in the Hashtable's order, not in ManagedKeys order. They keep the case in
            ' which they were loaded or set.
            For Each settingName As String In Keys
                ' The WebDAVPermissions entry is passed through DMXSerializer.RoleIdStringToRoles
                ' with this portal before it is written. Every other entry is written as stored.
                If settingName.ToLower = "webdavpermissions" Then
                    writer.WriteElementString(settingName, DMXSerializer.RoleIdStringToRoles(PortalId, Me.Item(settingName)))
                Else
                    ' A Nothing value is written as an empty element.
                    writer.WriteElementString(settingName, Me.Item(settingName))
                End If
            Next
            writer.WriteEndElement()
        End Sub

    End Class


End Namespace
