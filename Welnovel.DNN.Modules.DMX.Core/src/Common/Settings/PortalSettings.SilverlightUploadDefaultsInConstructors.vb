' Holds one portal's module-wide settings as typed properties over a key/value settings table
' inherited from DMXSettingsTable. Callers get an instance from GetPortalSettings, which returns
' the cached object or builds one. The public constructor sets defaults, reads the stored values
' over them, works out the home and upload paths, and renders two fixed XML snapshots. Changes go
' back to storage only through UpdateSettings, which also re-caches the object. ReadXml and
' WriteXml move the same keys to and from an XML node, and GetProperty exposes the values as
' replacement tokens. The cached instance is shared, so a property set on it is visible to every
' later caller even before it is saved.
Imports System.Runtime.Serialization
Imports Welnovel.DNN.Modules.DMX.Common.Utilities
Imports System.Web
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Common
Imports DotNetNuke.Services.Tokens
Imports System.Text
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Security.Permissions
Imports DotNetNuke.Entities.Portals
Imports System.IO
Imports Welnovel.DNN.Modules.DMX.Framework
Imports System.Xml
Imports Welnovel.DNN.Modules.DMX.Services
Imports Welnovel.DNN.Modules.DMX.Data
Imports System.ServiceModel.Web

Namespace Common.Settings

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The PortalSettings class provides a central area for managing the module
    ''' settings of a portal.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <Serializable()> _
    Public Class PortalSettings
        Inherits DMXSettingsTable
        Implements IPropertyAccess

#Region "Private Members"
        ''' <summary>
        ''' Virtual upload folder path, always ending in "/DMX/Upload/". Only the public constructor
        ''' fills it, so after deserialization it stays empty.
        ''' </summary>
        Private _UploadPath As String = ""
        ''' <summary>
        ''' Physical upload folder path. UploadMapPath adds a trailing backslash to it the first
        ''' time it is read.
        ''' </summary>
        Private _UploadMapPath As String = ""
        ''' <summary>
        ''' Stays -1 unless a stored "Versions" value replaces it. UpdateSettings writes it back as
        ''' the text "-1".
        ''' </summary>
        Private _Versions As Integer = -1
        ''' <summary>
        ''' The physical home directory path is built by the public constructor from the application
        ''' map path and the portal's home directory. The field below it holds the same directory as
        ''' a "~/"-rooted virtual path.
        ''' </summary>
        Private _HomeDirectoryMapPath As String = ""
        Private _HomeDirectoryPath As String = ""
        ''' <summary>
        ''' _Attribs and _Xml are rendered once, at the end of the public constructor. Later
        ''' property changes and UpdateSettings do not rebuild them, so Xml returns
        ''' construction-time values.
        ''' </summary>
        Private _Attribs As String = ""
        Private _Xml As String = ""
        ''' <summary>
        ''' Kept as "en-US" when the instance comes from the deserialization constructor, which
        ''' never looks up the portal. Otherwise it is replaced by the portal's default language.
        ''' </summary>
        Private _DefaultLocale As String = "en-US"

        ''' <summary>
        ''' These backing fields have no initializers. Each constructor assigns every one through
        ''' its property, so any new field here needs a default in both constructors.
        ''' </summary>
        Private _LockDuration As TimeSpan
        Private _PermissionsOnlyByAdmin As Boolean
        Private _HidePermissionsWhenNoPermissions As Boolean
        Private _EnableWebDAV As Boolean
        Private _WebDavHardDelete As Boolean
        Private _SearchProvider As String
        Private _StorageProvider As String
        Private _UploadProvider As String
        Private _RemarksAsHtml As Boolean
        Private _ShowEarlyFinish As Boolean
        Private _EmailInterval As Integer
        Private _Notifications As Boolean
        Private _AuditEmail As String
        Private _QuickSearchTitleOnly As Boolean
        Private _IsInitialized As Boolean
        Private _MaxSearchResults As Integer
        Private _AllowAdminSyncFolder As Boolean
        Private _AllowEmailMe As Boolean
        Private _UseGraveYard As Boolean
        Private _NotificationsFromAddress As String
        Private _UsePageGuide As Boolean
        Private _MoveKeepOldPermissions As Boolean
        Private _WebDAVCookieTimeout As Integer
        Private _ThumbnailWidth As Integer
        Private _ThumbnailHeight As Integer
        ''' <summary>
        ''' Stored in the table as the enum member name produced by ToString. The constructor and
        ''' ReadXml turn that name back into a value with Enum.Parse.
        ''' </summary>
        Private _ThumbnailType As Thumbnails.ThumbnailType
        Private _EnableCustomThumbnails As Boolean
        Private _SecureThumbnails As Boolean
        Private _EnableThumbnails As Boolean
        Private _ThumbnailFormat As String
        Private _EnableMailing As Boolean
        Private _EnableMailAttachment As Boolean
        Private _EnableMailLink As Boolean
        Private _MailUserCanChangeAvailability As Boolean
        Private _MailLinkDefaultDuration As Integer
        Private _MailLinkDefaultDurationMeasure As String
        Private _MailLinkDefaultDownloads As Integer
        Private _MailLinkShowUsers As Boolean
        Private _MailLinkShowRoles As Boolean
        Private _MailLinkShowFree As Boolean
        Private _MailUseAdminSender As Boolean
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Used when the object is deserialized. After the base type restores itself from info,
        ''' every property of this class is reset to its hard-coded default. Nothing is read back
        ''' from the table, and portal paths, locale, tab id and the XML snapshots are not computed,
        ''' so those members keep their field initializers.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            'Sets up the values for fields.
            LockDuration = New System.TimeSpan(12, 0, 0)
            PermissionsOnlyByAdmin = False
            HidePermissionsWhenNoPermissions = True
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
            IsInitialized = False
            MaxSearchResults = 100
            AllowAdminSyncFolder = False
            AllowEmailMe = True
            UseGraveYard = True
            NotificationsFromAddress = ""
            UsePageGuide = False
            MoveKeepOldPermissions = True
            ' Same default as the public constructor. The value is saved and read back like the
            ' others, but it is not part of either XML snapshot.
            WebDAVCookieTimeout = 1

            ThumbnailWidth = 80
            ThumbnailHeight = 80
            ' Shrink is the fallback when no "ThumbnailType" key is stored, because the
            ' constructor only parses that key when ContainsKey finds it.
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
        ''' Defaults are assigned first so each property has a value before the stored settings are
        ''' read over it. Then it looks up the portal, derives the paths, reads every stored key,
        ''' makes sure the upload folder exists and renders the two XML snapshots. Its file-system
        ''' and database calls make construction costly, which is why GetPortalSettings caches the
        ''' result.
        ''' </summary>
        Public Sub New(ByVal PortalId As Integer)
            MyBase.New(PortalId)

            'Set up the values.
            LockDuration = New System.TimeSpan(12, 0, 0)
            PermissionsOnlyByAdmin = False
            HidePermissionsWhenNoPermissions = True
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
            IsInitialized = False
            MaxSearchResults = 100
            AllowAdminSyncFolder = False
            AllowEmailMe = True
            UseGraveYard = True
            NotificationsFromAddress = ""
            UsePageGuide = False
            MoveKeepOldPermissions = True
            WebDAVCookieTimeout = 1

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

            ' The portal record supplies both the default language and the home directory that the
            ' paths below are built from.
            Dim pc As PortalController = New PortalController
            Dim p As PortalInfo = pc.GetPortal(PortalId)
            _DefaultLocale = p.DefaultLanguage

            _HomeDirectoryPath = p.HomeDirectory
            ' Worked case: an application map path of "C:\site" and a home directory of
            ' "Portals/0" give "C:\site\Portals\0", because the slashes are turned into
            ' backslashes before Path.Combine.
            _HomeDirectoryMapPath = DotNetNuke.Common.Globals.ApplicationMapPath
            _HomeDirectoryMapPath = Path.Combine(_HomeDirectoryMapPath, _HomeDirectoryPath.Replace("/", "\"))
            ' The physical path above is taken from the home directory before the "~/" prefix is
            ' added here, so the prefix never reaches the file-system path. "Portals/0" becomes
            ' "~/Portals/0", and a value that already starts with "~/" is left as it is.
            If _HomeDirectoryPath.StartsWith("~/") Then
            Else
                _HomeDirectoryPath = "~/" & _HomeDirectoryPath
            End If

            ' Each key name here matches the name UpdateSettings writes, so a value saved there
            ' comes back here. The properties already hold defaults, so they are what each
            ' ReadValue target starts with.
            ReadValue(Me, "Versions", Versions)
            ReadValue(Me, "LockDuration", LockDuration)
            ReadValue(Me, "PermissionsOnlyByAdmin", PermissionsOnlyByAdmin)
            ReadValue(Me, "HidePermissionsWhenNoPermissions", HidePermissionsWhenNoPermissions)
            ' Reads into the backing field rather than the property. This skips the getter's
            ' lookup-and-save step while the stored value is being loaded.
            ReadValue(Me, "DefaultDMXModuleId", _DefaultDMXModuleId)
            ReadValue(Me, "WebDavHardDelete", WebDavHardDelete)
            ReadValue(Me, "SearchProvider", SearchProvider)
            ReadValue(Me, "StorageProvider", StorageProvider)
            ReadValue(Me, "UploadProvider", UploadProvider)
            ReadValue(Me, "RemarksAsHtml", RemarksAsHtml)
            ReadValue(Me, "ShowEarlyFinish", ShowEarlyFinish)
            ReadValue(Me, "EmailInterval", EmailInterval)
            ReadValue(Me, "Notifications", Notifications)
            ReadValue(Me, "NotificationsFromAddress", NotificationsFromAddress)
            ReadValue(Me, "AuditEmail", AuditEmail)
            ReadValue(Me, "QuickSearchTitleOnly", QuickSearchTitleOnly)
            ReadValue(Me, "IsInitialized", IsInitialized)
            ' Also read straight into the field. If the stored alias is empty, the
            ' DefaultPortalAlias getter will work one out on first use.
            ReadValue(Me, "DefaultPortalAlias", _DefaultPortalAlias)
            ReadValue(Me, "MaxSearchResults", MaxSearchResults)
            ReadValue(Me, "AllowAdminSyncFolder", AllowAdminSyncFolder)
            ReadValue(Me, "AllowEmailMe", AllowEmailMe)
            ReadValue(Me, "UseGraveYard", UseGraveYard)
            ReadValue(Me, "UsePageGuide", UsePageGuide)
            ReadValue(Me, "MoveKeepOldPermissions", MoveKeepOldPermissions)

            ReadValue(Me, "ThumbnailWidth", ThumbnailWidth)
            ReadValue(Me, "ThumbnailHeight", ThumbnailHeight)
            ' Enum.Parse is case-sensitive here and throws on a name that is not a ThumbnailType
            ' member. Such an exception leaves the constructor, so GetPortalSettings caches
            ' nothing for that portal.
            If ContainsKey("ThumbnailType") Then
                ThumbnailType = CType(System.Enum.Parse(GetType(Thumbnails.ThumbnailType), Me.Item("ThumbnailType")), Thumbnails.ThumbnailType)
            End If
            ReadValue(Me, "EnableCustomThumbnails", EnableCustomThumbnails)
            ReadValue(Me, "SecureThumbnails", SecureThumbnails)
            ReadValue(Me, "EnableThumbnails", EnableThumbnails)
            ReadValue(Me, "ThumbnailFormat", ThumbnailFormat)

            ' Reading DefaultDMXModuleId here can run its lookup and save a module id. Any
            ' exception from the lookup or the data provider is swallowed, and the tab id then
            ' stays -1.
            Try
                _DefaultDMXTabId = DataProvider.Instance().GetModuleTabId(DefaultDMXModuleId)
            Catch ex As Exception

            End Try

            ' The local copy starts with the current default, so the property ends up with either
            ' that default or whatever ReadValue leaves in b. The same copy-in, copy-out pattern
            ' follows for the mail settings.
            Dim b As Boolean
            b = EnableWebDAV
            ReadValue(Me, "EnableWebDAV", b)
            EnableWebDAV = b

            b = EnableMailing
            ReadValue(Me, "EnableMailing", b)
            EnableMailing = b
            b = EnableMailAttachment
            ReadValue(Me, "EnableMailAttachment", b)
            EnableMailAttachment = b
            b = EnableMailLink
            ReadValue(Me, "EnableMailLink", b)
            EnableMailLink = b
            b = MailUserCanChangeAvailability
            ReadValue(Me, "MailUserCanChangeAvailability", b)
            MailUserCanChangeAvailability = b
            ' The integer and string mail settings use the locals i and s in the same way as the
            ' Booleans above.
            Dim i As Integer = MailLinkDefaultDuration

            ReadValue(Me, "MailLinkDefaultDuration", i)
            MailLinkDefaultDuration = i
            Dim s As String = MailLinkDefaultDurationMeasure
            ReadValue(Me, "MailLinkDefaultDurationMeasure", s)
            MailLinkDefaultDurationMeasure = s
            i = MailLinkDefaultDownloads
            ReadValue(Me, "MailLinkDefaultDownloads", i)
            MailLinkDefaultDownloads = i
            b = MailLinkShowUsers
            ReadValue(Me, "MailLinkShowUsers", b)
            MailLinkShowUsers = b
            b = MailLinkShowRoles
            ReadValue(Me, "MailLinkShowRoles", b)
            MailLinkShowRoles = b
            b = MailLinkShowFree
            ReadValue(Me, "MailLinkShowFree", b)
            MailLinkShowFree = b
            b = MailUseAdminSender
            ReadValue(Me, "MailUseAdminSender", b)
            MailUseAdminSender = b

            ' Read last among the stored values, after the upload paths no longer depend on
            ' anything still to be read.
            ReadValue(Me, "WebDAVCookieTimeout", WebDAVCookieTimeout)

            ' The upload folder always sits at DMX\Upload under the physical home directory. With
            ' the earlier example it becomes "C:\site\Portals\0\DMX\Upload".
            _UploadMapPath = Path.Combine(HomeDirectoryMapPath, "DMX\Upload")

            ' Creates the folder at construction, so code using UploadMapPath or UploadPath can
            ' count on it existing. UploadMapPath checks again on each read.
            If Not Directory.Exists(_UploadMapPath) Then
                Directory.CreateDirectory(_UploadMapPath)
            End If

            ' With a home path of "~/Portals/0" this gives "~/Portals/0/DMX/Upload/". The virtual
            ' path ends in a slash, while the physical path gets its trailing backslash lazily in
            ' UploadMapPath.
            _UploadPath = HomeDirectoryPath & "/DMX/Upload/"

            ' Renders a "dmxportal" element with one child element per setting. It uses the values
            ' in force once all stored settings have been read, and the result is returned by
            ' Xml(False).
            Dim sb As New StringBuilder
            sb.Append("<dmxportal>")
            ' The element names are lowercase versions of the setting names. They differ from the
            ' mixed-case keys that ReadXml and WriteXml use.
            Globals.AddElement(sb, "portalid", PortalId.ToString)
            Globals.AddElement(sb, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
            Globals.AddElement(sb, "hidepermissionswhennopermissions", HidePermissionsWhenNoPermissions.ToString)
            ' DefaultDMXModuleId and DefaultPortalAlias are read through their getters, so
            ' building this snapshot can run their lookups.
            Globals.AddElement(sb, "defaultdmxmoduleid", Me.DefaultDMXModuleId.ToString)
            Globals.AddElement(sb, "defaultdmxtabid", Me.DefaultDMXTabId.ToString)
            Globals.AddElement(sb, "enablewebdav", Me.EnableWebDAV.ToString)
            Globals.AddElement(sb, "webdavharddelete", Me.WebDavHardDelete.ToString)
            Globals.AddElement(sb, "searchprovider", Me.SearchProvider)
            Globals.AddElement(sb, "storageprovider", Me.StorageProvider)
            Globals.AddElement(sb, "uploadprovider", Me.UploadProvider)
            Globals.AddElement(sb, "remarksashtml", Me.RemarksAsHtml.ToString)
            Globals.AddElement(sb, "showearlyfinish", ShowEarlyFinish.ToString)
            Globals.AddElement(sb, "emailinterval", EmailInterval.ToString)
            ' "portalalias" and "defaultportalalias" both carry DefaultPortalAlias, so the two
            ' always hold the same text in both snapshots.
            Globals.AddElement(sb, "portalalias", DefaultPortalAlias)
            Globals.AddElement(sb, "notifications", Notifications.ToString)
            Globals.AddElement(sb, "notificationsfromaddress", NotificationsFromAddress)
            Globals.AddElement(sb, "auditemail", AuditEmail)
            Globals.AddElement(sb, "quicksearchtitleonly", Me.QuickSearchTitleOnly.ToString)
            Globals.AddElement(sb, "defaultportalalias", Me.DefaultPortalAlias)
            Globals.AddElement(sb, "maxsearchresults", Me.MaxSearchResults.ToString)
            Globals.AddElement(sb, "allowadminsyncfolder", Me.AllowAdminSyncFolder.ToString)
            Globals.AddElement(sb, "allowemailme", Me.AllowEmailMe.ToString)
            Globals.AddElement(sb, "usegraveyard", Me.UseGraveYard.ToString)
            Globals.AddElement(sb, "movekeepoldpermissions", Me.MoveKeepOldPermissions.ToString)

            ' The thumbnail type is written as its member name here. GetProperty returns its
            ' integer value instead.
            Globals.AddElement(sb, "thumbnailwidth", Me.ThumbnailWidth.ToString)
            Globals.AddElement(sb, "thumbnailheight", Me.ThumbnailHeight.ToString)
            Globals.AddElement(sb, "thumbnailtype", Me.ThumbnailType.ToString)
            Globals.AddElement(sb, "enablecustomthumbnails", Me.EnableCustomThumbnails.ToString)
            Globals.AddElement(sb, "securethumbnails", Me.SecureThumbnails.ToString)
            Globals.AddElement(sb, "enablethumbnails", Me.EnableThumbnails.ToString)
            Globals.AddElement(sb, "thumbnailformat", Me.ThumbnailFormat)

            Globals.AddElement(sb, "enablemailing", Me.EnableMailing.ToString)
            Globals.AddElement(sb, "enablemailattachment", Me.EnableMailAttachment.ToString)
            Globals.AddElement(sb, "enablemaillink", Me.EnableMailLink.ToString)
            Globals.AddElement(sb, "mailusercanchangeavailability", Me.MailUserCanChangeAvailability.ToString)
            Globals.AddElement(sb, "maillinkdefaultduration", Me.MailLinkDefaultDuration.ToString)
            Globals.AddElement(sb, "maillinkdefaultdurationmeasure", Me.MailLinkDefaultDurationMeasure)
            Globals.AddElement(sb, "maillinkdefaultdownloads", Me.MailLinkDefaultDownloads.ToString)
            Globals.AddElement(sb, "maillinkshowusers", Me.MailLinkShowUsers.ToString)
            Globals.AddElement(sb, "maillinkshowroles", Me.MailLinkShowRoles.ToString)
            Globals.AddElement(sb, "maillinkshowfree", Me.MailLinkShowFree.ToString)
            Globals.AddElement(sb, "mailuseadminsender", Me.MailUseAdminSender.ToString)
            sb.Append("</dmxportal>")
            ' Stored once. Nothing later in the class assigns _Xml again.
            _Xml = sb.ToString

            ' Renders the same values as attributes of a single self-closing "dmxportal" element,
            ' returned by Xml(True). The order of attributes follows the element form above.
            sb = New StringBuilder
            sb.Append("<dmxportal")
            Globals.AddAttribute(sb, "portalid", PortalId.ToString)
            Globals.AddAttribute(sb, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
            Globals.AddAttribute(sb, "hidepermissionswhennopermissions", HidePermissionsWhenNoPermissions.ToString)
            Globals.AddAttribute(sb, "defaultdmxmoduleid", Me.DefaultDMXModuleId.ToString)
            Globals.AddAttribute(sb, "defaultdmxtabid", Me.DefaultDMXTabId.ToString)
            Globals.AddAttribute(sb, "enablewebdav", Me.EnableWebDAV.ToString)
            Globals.AddAttribute(sb, "webdavharddelete", Me.WebDavHardDelete.ToString)
            Globals.AddAttribute(sb, "searchprovider", Me.SearchProvider)
            Globals.AddAttribute(sb, "storageprovider", Me.StorageProvider)
            Globals.AddAttribute(sb, "uploadprovider", Me.UploadProvider)
            Globals.AddAttribute(sb, "remarksashtml", Me.RemarksAsHtml.ToString)
            Globals.AddAttribute(sb, "showearlyfinish", ShowEarlyFinish.ToString)
            Globals.AddAttribute(sb, "emailinterval", EmailInterval.ToString)
            Globals.AddAttribute(sb, "portalalias", DefaultPortalAlias)
            Globals.AddAttribute(sb, "notifications", Notifications.ToString)
            Globals.AddAttribute(sb, "notificationsfromaddress", NotificationsFromAddress)
            Globals.AddAttribute(sb, "auditemail", AuditEmail)
            Globals.AddAttribute(sb, "quicksearchtitleonly", Me.QuickSearchTitleOnly.ToString)
            Globals.AddAttribute(sb, "defaultportalalias", Me.DefaultPortalAlias)
            Globals.AddAttribute(sb, "maxsearchresults", Me.MaxSearchResults.ToString)
            Globals.AddAttribute(sb, "allowadminsyncfolder", Me.AllowAdminSyncFolder.ToString)
            Globals.AddAttribute(sb, "allowemailme", Me.AllowEmailMe.ToString)
            Globals.AddAttribute(sb, "usegraveyard", Me.UseGraveYard.ToString)
            Globals.AddAttribute(sb, "movekeepoldpermissions", Me.MoveKeepOldPermissions.ToString)

            Globals.AddAttribute(sb, "thumbnailwidth", Me.ThumbnailWidth.ToString)
            Globals.AddAttribute(sb, "thumbnailheight", Me.ThumbnailHeight.ToString)
            Globals.AddAttribute(sb, "thumbnailtype", Me.ThumbnailType.ToString)
            Globals.AddAttribute(sb, "enablecustomthumbnails", Me.EnableCustomThumbnails.ToString)
            Globals.AddAttribute(sb, "securethumbnails", Me.SecureThumbnails.ToString)
            Globals.AddAttribute(sb, "enablethumbnails", Me.EnableThumbnails.ToString)
            Globals.AddAttribute(sb, "thumbnailformat", Me.ThumbnailFormat)
            Globals.AddAttribute(sb, "enablemailing", Me.EnableMailing.ToString)
            Globals.AddAttribute(sb, "enablemailattachment", Me.EnableMailAttachment.ToString)
            Globals.AddAttribute(sb, "enablemaillink", Me.EnableMailLink.ToString)
            Globals.AddAttribute(sb, "mailusercanchangeavailability", Me.MailUserCanChangeAvailability.ToString)
            Globals.AddAttribute(sb, "maillinkdefaultduration", Me.MailLinkDefaultDuration.ToString)
            Globals.AddAttribute(sb, "maillinkdefaultdurationmeasure", Me.MailLinkDefaultDurationMeasure)
            Globals.AddAttribute(sb, "maillinkdefaultdownloads", Me.MailLinkDefaultDownloads.ToString)
            Globals.AddAttribute(sb, "maillinkshowusers", Me.MailLinkShowUsers.ToString)
            Globals.AddAttribute(sb, "maillinkshowroles", Me.MailLinkShowRoles.ToString)
            Globals.AddAttribute(sb, "maillinkshowfree", Me.MailLinkShowFree.ToString)
            Globals.AddAttribute(sb, "mailuseadminsender", Me.MailUseAdminSender.ToString)
            ' Closes the start tag as an empty element. No child content is ever written in this
            ' form.
            sb.Append(" />")
            _Attribs = sb.ToString

        End Sub

        ''' <summary>
        ''' Returns one shared instance per portal. On a cache miss it builds a new instance and
        ''' stores it under CacheKey. Nothing locks between the check and SetCache, so two first
        ''' requests at once can each build an instance, and the later SetCache wins. Callers get
        ''' the cached object itself, so changes they make are seen by everyone who reads the cache.
        ''' </summary>
        Public Shared Function GetPortalSettings(ByVal PortalId As Integer) As PortalSettings
            Dim caller As PortalSettings
            ' CType on an empty cache entry yields Nothing, which sends control into the build
            ' branch below.
            caller = CType(DotNetNuke.Common.Utilities.DataCache.GetCache(PortalSettings.CacheKey(PortalId)), PortalSettings)
            If caller Is Nothing Then
                caller = New PortalSettings(PortalId)
                DotNetNuke.Common.Utilities.DataCache.SetCache(PortalSettings.CacheKey(PortalId), caller)
            End If
            Return caller
        End Function

#End Region
#Region "Settings"

        ''' <summary>
        ''' Portal 3 gives "DMXSettingsPortal3". GetPortalSettings and UpdateSettings must both use
        ''' this key so a saved instance replaces the cached one.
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
        ''' A new array is built on every read, so changing the returned array does not change later
        ''' results. It lists keys such as WebDAVPermissions and UploadControl that have no typed
        ''' property in this class. WriteXml gives WebDAVPermissions its own handling.
        ''' </summary>
        Public Overrides ReadOnly Property ManagedKeys() As String()

            Get
                Dim Keys As String() = New String() {"Versions", "LockDuration", "PermissionsOnlyByAdmin", "HidePermissionsWhenNoPermissions", "DefaultDMXModuleId", _
                    "EnableWebDAV", "WebDavHardDelete", "WebDAVPermissions", "SearchProvider", "StorageProvider", _
                    "UploadProvider", "RemarksAsHtml", "ShowEarlyFinish", "EmailInterval", "Notifications", _
                    "AuditEmail", "QuickSearchTitleOnly", "UploadControl", "IsInitialized", "DefaultPortalAlias", _
                    "MaxSearchResults", "AllowAdminSyncFolder", "AllowEmailMe", "UseGraveYard", "NotificationsFromAddress", _
                    "ThumbnailWidth", "ThumbnailHeight", "ThumbnailType", "EnableCustomThumbnails", "SecureThumbnails", _
                    "EnableThumbnails", "ThumbnailFormat", "EnableMailing", "EnableMailAttachment", "EnableMailLink", _
                    "MailUserCanChangeAvailability", "MailLinkDefaultDuration", "MailLinkDefaultDurationMeasure", "MailLinkDefaultDownloads", "MailLinkShowUsers", _
                    "MailLinkShowRoles", "MailLinkShowFree", "MailUseAdminSender", "UsePageGuide", "MoveKeepOldPermissions", _
                    "WebDAVCookieTimeout"}
                Return Keys
            End Get
        End Property
        ''' <summary>
        ''' Writes every typed property into the table as text, persists it with SaveSettings, and
        ''' then puts this instance in the cache under its portal key. The XML snapshots and
        ''' DefaultDMXTabId are not recomputed, so they keep their construction-time values until a
        ''' new instance is built.
        ''' </summary>
        Public Overrides Sub UpdateSettings()


            ' Integers and Booleans are stored through ToString, for example "-1" and "True".
            ' Those texts are what the constructor's ReadValue calls receive on the next load.
            SetSetting("Versions", Versions.ToString)
            ' A TimeSpan is stored in its standard text form. The 12-hour default is saved as
            ' "12:00:00".
            SetSetting("LockDuration", LockDuration.ToString)
            SetSetting("PermissionsOnlyByAdmin", PermissionsOnlyByAdmin.ToString)
            SetSetting("HidePermissionsWhenNoPermissions", HidePermissionsWhenNoPermissions.ToString)
            SetSetting("DefaultDMXModuleId", DefaultDMXModuleId.ToString)
            SetSetting("EnableWebDAV", Me.EnableWebDAV.ToString)
            SetSetting("WebDavHardDelete", Me.WebDavHardDelete.ToString)
            SetSetting("SearchProvider", SearchProvider)
            SetSetting("StorageProvider", StorageProvider)
            SetSetting("UploadProvider", UploadProvider)
            SetSetting("RemarksAsHtml", RemarksAsHtml.ToString)
            SetSetting("ShowEarlyFinish", ShowEarlyFinish.ToString)
            SetSetting("EmailInterval", EmailInterval.ToString)
            SetSetting("Notifications", Notifications.ToString)
            SetSetting("AuditEmail", AuditEmail)
            SetSetting("QuickSearchTitleOnly", Me.QuickSearchTitleOnly.ToString)
            ' IsInitialized is saved here, but ReadXml never reads it. An imported document
            ' therefore cannot change it.
            SetSetting("IsInitialized", IsInitialized.ToString)
            SetSetting("DefaultPortalAlias", Me.DefaultPortalAlias)
            SetSetting("MaxSearchResults", MaxSearchResults.ToString)
            SetSetting("AllowAdminSyncFolder", Me.AllowAdminSyncFolder.ToString)
            SetSetting("AllowEmailMe", Me.AllowEmailMe.ToString)
            SetSetting("UseGraveYard", UseGraveYard.ToString)
            SetSetting("UsePageGuide", UsePageGuide.ToString)
            SetSetting("MoveKeepOldPermissions", MoveKeepOldPermissions.ToString)
            SetSetting("NotificationsFromAddress", NotificationsFromAddress)

            SetSetting("ThumbnailWidth", Me.ThumbnailWidth.ToString)
            SetSetting("ThumbnailHeight", Me.ThumbnailHeight.ToString)
            ' Saves the enum member name, for example "Shrink". That is the form the constructor's
            ' Enum.Parse expects.
            SetSetting("ThumbnailType", ThumbnailType.ToString)
            SetSetting("EnableCustomThumbnails", Me.EnableCustomThumbnails.ToString)
            SetSetting("SecureThumbnails", Me.SecureThumbnails.ToString)
            SetSetting("EnableThumbnails", Me.EnableThumbnails.ToString)
            SetSetting("ThumbnailFormat", Me.ThumbnailFormat)

            SetSetting("EnableMailing", Me.EnableMailing.ToString)
            SetSetting("EnableMailAttachment", Me.EnableMailAttachment.ToString)
            SetSetting("EnableMailLink", Me.EnableMailLink.ToString)
            SetSetting("MailUserCanChangeAvailability", Me.MailUserCanChangeAvailability.ToString)
            SetSetting("MailLinkDefaultDuration", Me.MailLinkDefaultDuration.ToString)
            SetSetting("MailLinkDefaultDurationMeasure", Me.MailLinkDefaultDurationMeasure)
            SetSetting("MailLinkDefaultDownloads", Me.MailLinkDefaultDownloads.ToString)
            SetSetting("MailLinkShowUsers", Me.MailLinkShowUsers.ToString)
            SetSetting("MailLinkShowRoles", Me.MailLinkShowRoles.ToString)
            SetSetting("MailLinkShowFree", Me.MailLinkShowFree.ToString)
            SetSetting("MailUseAdminSender", Me.MailUseAdminSender.ToString)
            SetSetting("WebDAVCookieTimeout", Me.WebDAVCookieTimeout.ToString)
            ' The table is saved before the cache is updated. If SaveSettings throws, the cache
            ' entry is left as it was.
            SaveSettings()
            ' Re-caching matters when this instance was not taken from the cache. After this line
            ' GetPortalSettings returns this object for the portal.
            DotNetNuke.Common.Utilities.DataCache.SetCache(PortalSettings.CacheKey(PortalId), Me)
        End Sub
        ''' <summary>
        ''' The value has no range check. Any TimeSpan, including zero or negative spans, is stored
        ''' and saved as given.
        ''' </summary>
        Public Property LockDuration() As TimeSpan
            Set(ByVal value As TimeSpan)
                _LockDuration = value
            End Set
            Get
                Return _LockDuration

            End Get

        End Property

        Public Property PermissionsOnlyByAdmin() As Boolean
            Set(ByVal value As Boolean)
                _PermissionsOnlyByAdmin = value

            End Set
            Get
                Return _PermissionsOnlyByAdmin

            End Get
        End Property
        Public Property HidePermissionsWhenNoPermissions() As Boolean
            Set(ByVal value As Boolean)
                _HidePermissionsWhenNoPermissions = value

            End Set
            Get
                Return _HidePermissionsWhenNoPermissions

            End Get
        End Property
        Public Property EnableWebDAV() As Boolean
            Set(ByVal value As Boolean)
                _EnableWebDAV = value

            End Set
            Get
                Return _EnableWebDAV

            End Get
        End Property
        Public Property WebDavHardDelete() As Boolean
            Set(ByVal value As Boolean)
                _WebDavHardDelete = value
            End Set
            Get
                Return _WebDavHardDelete
            End Get
        End Property
        Public Property SearchProvider() As String
            Set(ByVal value As String)
                _SearchProvider = value

            End Set
            Get
                Return _SearchProvider
            End Get
        End Property
        Public Property StorageProvider() As String
            Set(ByVal value As String)
                _StorageProvider = value
            End Set
            Get
                Return _StorageProvider
            End Get
        End Property
        Public Property UploadProvider() As String
            Set(ByVal value As String)
                _UploadProvider = value
            End Set
            Get
                Return _UploadProvider

            End Get
        End Property

        Public Property RemarksAsHtml() As Boolean
            Set(ByVal value As Boolean)
                _RemarksAsHtml = value
            End Set
            Get
                Return _RemarksAsHtml
            End Get
        End Property
        Public Property ShowEarlyFinish() As Boolean
            Set(ByVal value As Boolean)
                _ShowEarlyFinish = value
            End Set
            Get
                Return _ShowEarlyFinish
            End Get
        End Property

        Public Property EmailInterval() As Integer
            Set(ByVal value As Integer)
                _EmailInterval = value
            End Set
            Get
                Return _EmailInterval
            End Get
        End Property

        Public Property Notifications() As Boolean
            Set(ByVal value As Boolean)
                _Notifications = value

            End Set
            Get
                Return _Notifications

            End Get
        End Property
        Public Property AuditEmail() As String
            Set(ByVal value As String)
                _AuditEmail = value
            End Set
            Get
                Return _AuditEmail
            End Get
        End Property
        Public Property QuickSearchTitleOnly() As Boolean
            Set(ByVal value As Boolean)
                _QuickSearchTitleOnly = value

            End Set
            Get
                Return _QuickSearchTitleOnly

            End Get
        End Property

        ''' <summary>
        ''' False after construction unless a stored "IsInitialized" value says otherwise. Only
        ''' UpdateSettings writes it back.
        ''' </summary>
        Public Property IsInitialized() As Boolean
            Set(ByVal value As Boolean)
                _IsInitialized = value
            End Set
            Get
                Return _IsInitialized

            End Get
        End Property

        ''' <summary>
        ''' Defaults to 100. The setter accepts any integer, including zero or negatives.
        ''' </summary>
        Public Property MaxSearchResults() As Integer
            Set(ByVal value As Integer)
                _MaxSearchResults = value

            End Set
            Get
                Return _MaxSearchResults
            End Get
        End Property


        Public Property AllowAdminSyncFolder() As Boolean
            Set(ByVal value As Boolean)
                _AllowAdminSyncFolder = value
            End Set
            Get
                Return _AllowAdminSyncFolder
            End Get
        End Property
        Public Property AllowEmailMe() As Boolean
            Set(ByVal value As Boolean)
                _AllowEmailMe = value
            End Set
            Get
                Return _AllowEmailMe
            End Get
        End Property
        Public Property UseGraveYard() As Boolean
            Set(ByVal value As Boolean)
                _UseGraveYard = value
            End Set
            Get
                Return _UseGraveYard
            End Get
        End Property

        Public Property NotificationsFromAddress() As String
            Set(ByVal value As String)
                _NotificationsFromAddress = value

            End Set
            Get
                Return _NotificationsFromAddress
            End Get
        End Property
        Public Property UsePageGuide() As Boolean
            Set(ByVal value As Boolean)
                _UsePageGuide = value
            End Set
            Get
                Return _UsePageGuide
            End Get
        End Property
        Public Property MoveKeepOldPermissions() As Boolean
            Set(ByVal value As Boolean)
                _MoveKeepOldPermissions = value

            End Set
            Get
                Return _MoveKeepOldPermissions
            End Get
        End Property
        ''' <summary>
        ''' Defaults to 1, and any integer is accepted. It is stored and read back like the other
        ''' settings, but GetProperty has no token for it.
        ''' </summary>
        Public Property WebDAVCookieTimeout() As Integer
            Set(ByVal value As Integer)
                _WebDAVCookieTimeout = value
            End Set
            Get
                Return _WebDAVCookieTimeout

            End Get
        End Property

        Public Property ThumbnailWidth() As Integer
            Set(ByVal value As Integer)
                _ThumbnailWidth = value
            End Set
            Get
                Return _ThumbnailWidth
            End Get
        End Property
        Public Property ThumbnailHeight() As Integer
            Set(ByVal value As Integer)
                _ThumbnailHeight = value
            End Set
            Get
                Return _ThumbnailHeight
            End Get
        End Property
        ''' <summary>
        ''' Set from a name by the constructor and by ReadXml. Rendered as a name in the XML
        ''' snapshots and as an integer by GetProperty.
        ''' </summary>
        Public Property ThumbnailType() As Thumbnails.ThumbnailType
            Set(ByVal value As Thumbnails.ThumbnailType)
                _ThumbnailType = value
            End Set
            Get
                Return _ThumbnailType
            End Get
        End Property
        Public Property EnableCustomThumbnails() As Boolean
            Set(ByVal value As Boolean)
                _EnableCustomThumbnails = value
            End Set
            Get
                Return _EnableCustomThumbnails
            End Get
        End Property
        Public Property SecureThumbnails() As Boolean
            Set(ByVal value As Boolean)
                _SecureThumbnails = value
            End Set
            Get
                Return _SecureThumbnails
            End Get
        End Property
        Public Property EnableThumbnails() As Boolean
            Set(ByVal value As Boolean)
                _EnableThumbnails = value
            End Set
            Get
                Return _EnableThumbnails
            End Get
        End Property
        Public Property ThumbnailFormat() As String
            Set(ByVal value As String)
                _ThumbnailFormat = value
            End Set
            Get
                Return _ThumbnailFormat
            End Get
        End Property
        Public Property EnableMailing() As Boolean
            Set(ByVal value As Boolean)
                _EnableMailing = value

            End Set
            Get
                Return _EnableMailing

            End Get
        End Property
        Public Property EnableMailAttachment() As Boolean

            Set(ByVal value As Boolean)
                _EnableMailAttachment = value
            End Set
            Get
                Return _EnableMailAttachment

            End Get

        End Property
        Public Property EnableMailLink() As Boolean

            Set(ByVal value As Boolean)
                _EnableMailLink = value
            End Set
            Get
                Return _EnableMailLink

            End Get
        End Property
        Public Property MailUserCanChangeAvailability() As Boolean

            Set(ByVal value As Boolean)
                _MailUserCanChangeAvailability = value
            End Set
            Get
                Return _MailUserCanChangeAvailability

            End Get

        End Property
        ''' <summary>
        ''' Goes with MailLinkDefaultDurationMeasure, whose default is "w". Both are saved, read and
        ''' exported separately, and neither setter checks the other.
        ''' </summary>
        Public Property MailLinkDefaultDuration() As Integer
            Set(ByVal value As Integer)
                _MailLinkDefaultDuration = value
            End Set
            Get
                Return _MailLinkDefaultDuration
            End Get
        End Property
        Public Property MailLinkDefaultDurationMeasure() As String
            Set(ByVal value As String)
                _MailLinkDefaultDurationMeasure = value
            End Set
            Get
                Return _MailLinkDefaultDurationMeasure
            End Get
        End Property
        Public Property MailLinkDefaultDownloads() As Integer
            Set(ByVal value As Integer)
                _MailLinkDefaultDownloads = value
            End Set
            Get
                Return _MailLinkDefaultDownloads
            End Get
        End Property
        Public Property MailLinkShowUsers() As Boolean
            Set(ByVal value As Boolean)
                _MailLinkShowUsers = value
            End Set
            Get
                Return _MailLinkShowUsers

            End Get
        End Property
        Public Property MailLinkShowRoles() As Boolean
            Set(ByVal value As Boolean)
                _MailLinkShowRoles = value
            End Set
            Get
                Return _MailLinkShowRoles

            End Get
        End Property
        Public Property MailLinkShowFree() As Boolean
            Set(ByVal value As Boolean)
                _MailLinkShowFree = value
            End Set
            Get
                Return _MailLinkShowFree
            End Get
        End Property
        Public Property MailUseAdminSender() As Boolean

            Set(ByVal value As Boolean)
                _MailUseAdminSender = value
            End Set
            Get
                Return _MailUseAdminSender
            End Get
        End Property


        ''' <summary>
        ''' Cached PortalInfo, fetched on first use of Portal. It is separate from the PortalInfo
        ''' the constructor uses and then drops.
        ''' </summary>
        Private _Portal As PortalInfo
        ''' <summary>
        ''' Loads the portal record once per instance, on first read. Because instances are cached,
        ''' the record can go stale until a new instance is built. Several GetProperty tokens read
        ''' through it.
        ''' </summary>
        Public ReadOnly Property Portal() As PortalInfo

            Get
                If _Portal Is Nothing Then
                    _Portal = (New PortalController).GetPortal(PortalId)
                End If
                Return _Portal

            End Get

        End Property

        ''' <summary>
        ''' Taken from the portal's default language by the public constructor. It stays "en-US"
        ''' after deserialization.
        ''' </summary>
        Public ReadOnly Property DefaultLocale() As String
            Get
                Return _DefaultLocale
            End Get
        End Property

        ''' <summary>
        ''' Holds -1 until a stored "Versions" value is read. ReadXml and UpdateSettings both handle
        ''' it.
        ''' </summary>
        Public Property Versions() As Integer
            Set(ByVal value As Integer)
                _Versions = value
            End Set
            Get
                Return _Versions

            End Get
        End Property
        ''' <summary>
        ''' Returns the "~/"-rooted upload path ending in "/", or an empty string on a deserialized
        ''' instance.
        ''' </summary>
        Public ReadOnly Property UploadPath() As String
            Get
                Return _UploadPath
            End Get
        End Property

        ''' <summary>
        ''' Each read checks that the folder exists and recreates it if it was removed after
        ''' construction. The first read also appends a backslash to the field, so later reads
        ''' return the same string.
        ''' </summary>
        Public ReadOnly Property UploadMapPath() As String
            Get
                If Not Directory.Exists(_UploadMapPath) Then
                    Directory.CreateDirectory(_UploadMapPath)
                End If
                ' "...\DMX\Upload" becomes "...\DMX\Upload\" once. After that the check finds the
                ' backslash and leaves the field unchanged.
                If Not _UploadMapPath.EndsWith("\") Then
                    _UploadMapPath = _UploadMapPath & "\"
                End If
                Return _UploadMapPath

            End Get

        End Property

        ''' <summary>
        ''' -1 means not yet known. The getter treats any value below 1 the same way.
        ''' </summary>
        Private _DefaultDMXModuleId As Integer = -1
        Public Property DefaultDMXModuleId() As Integer

            Get
                ' A value below 1 triggers a lookup of the first module instance with definition
                ' "Welnovel\DMX" in this portal. A found id is saved at once, so a plain read can
                ' write to storage. An empty instance list makes the index throw. The catch keeps
                ' the old value, and the lookup runs again on the next read.
                If _DefaultDMXModuleId < 1 Then

                    Try

                        _DefaultDMXModuleId = DNNModuleController.GetModuleInstancesByDefinition(PortalId, "Welnovel\DMX")(0).ModuleId
                        SetSetting("DefaultDMXModuleId", _DefaultDMXModuleId.ToString)
                        SaveSettings()
                    Catch ex As Exception

                    End Try
                End If
                Return _DefaultDMXModuleId

            End Get
            Set(ByVal value As Integer)

                ' The setter only changes memory. UpdateSettings is needed to persist a value set
                ' here.
                _DefaultDMXModuleId = value

            End Set
        End Property

        ''' <summary>
        ''' Set only in the public constructor from the module id. It stays -1 if that lookup failed
        ''' or the object was deserialized.
        ''' </summary>
        Private _DefaultDMXTabId As Integer = -1
        Public ReadOnly Property DefaultDMXTabId() As Integer

            Get
                Return _DefaultDMXTabId
            End Get
        End Property
        ''' <summary>
        ''' Being the default property, settings(True) returns the attribute snapshot and
        ''' settings(False) the element snapshot. Both are empty strings on a deserialized instance.
        ''' </summary>
        Default Public Overloads ReadOnly Property Xml(ByVal UseAttributes As Boolean) As String
            Get
                If UseAttributes Then
                    Return _Attribs


                Else
                    Return _Xml

                End If
            End Get
        End Property

        ''' <summary>
        ''' The physical home directory worked out in the public constructor, without a trailing
        ''' separator.
        ''' </summary>
        Public ReadOnly Property HomeDirectoryMapPath() As String
            Get
                Return _HomeDirectoryMapPath
            End Get
        End Property

        ''' <summary>
        ''' Always starts with "~/" on an instance built by the public constructor.
        ''' </summary>
        Public ReadOnly Property HomeDirectoryPath() As String
            Get
                Return _HomeDirectoryPath
            End Get
        End Property
        ''' <summary>
        ''' An empty value makes the getter work out an alias on first read. The constructor and
        ''' ReadXml can fill it from stored values first.
        ''' </summary>
        Private _DefaultPortalAlias As String = ""
        Public Property DefaultPortalAlias() As String
            Get
                ' The first attempt reads the alias from the current request's portal settings,
                ' when that request is for the portal named by PortalId. When it is not, or that
                ' fails, the portal's alias list is used instead.
                If _DefaultPortalAlias = "" Then


                    Try
                        ' The exception is a deliberate jump into the catch branch, so a request
                        ' for another portal falls back to that portal's own alias list.
                        If Globals.GetPortalSettings.PortalId <> PortalId Then Throw New InvalidOperationException()
                        _DefaultPortalAlias = Globals.GetPortalSettings.PortalAlias.HTTPAlias
                    Catch ex As Exception

                        ' VB compares Nothing equal to "", so if no alias is found below, the next
                        ' read runs this whole lookup again.
                        _DefaultPortalAlias = Nothing

                        Dim paCon As New PortalAliasController
                        For Each pa As PortalAliasInfo In paCon.GetPortalAliasArrayByPortalID(PortalId)
                            _DefaultPortalAlias = pa.HTTPAlias
                            ' Only the "localhost" test ignores case. The numeric address has no
                            ' letters, so it needs none.
                            If pa.HTTPAlias.ToLower.StartsWith("localhost") Or pa.HTTPAlias.StartsWith("127.0.0.1") Then
                            Else

                                Exit For
                            End If
                        Next

                    End Try

                End If
                Return _DefaultPortalAlias
            End Get
            Set(ByVal value As String)
                _DefaultPortalAlias = value
            End Set
        End Property

        ''' <summary>
        ''' Resolves a token name for DNN token replacement, ignoring case. Integers are formatted
        ''' with the given format or "D". Strings pass through PropertyAccess.FormatString, and
        ''' Booleans become localized yes/no text. Some tokens come from the Portal record or the
        ''' application path rather than from stored settings. An unknown name sets PropertyNotFound
        ''' and returns Null.NullString.
        ''' </summary>
        Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As DotNetNuke.Entities.Users.UserInfo, ByVal AccessLevel As DotNetNuke.Services.Tokens.Scope, ByRef PropertyNotFound As Boolean) As String Implements DotNetNuke.Services.Tokens.IPropertyAccess.GetProperty
            Dim formatString As String = String.Empty
            ' An empty format gives integers the "D" format, so 42 renders as "42". String tokens
            ' receive strFormat unchanged instead.
            If strFormat = String.Empty Then
                formatString = "D"
            Else
                formatString = strFormat
            End If
            ' Matching is on the lowercased name, so "PortalId" and "PORTALID" both reach the
            ' first case.
            Select Case strPropertyName.ToLower
                Case "portalid"
                    Return PortalId.ToString(formatString, formatProvider)
                Case "permissionsonlybyadmin"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.PermissionsOnlyByAdmin, formatProvider)
                Case "hidepermissionswhennopermissions"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.HidePermissionsWhenNoPermissions, formatProvider)
                Case "defaultdmxmoduleid"
                    Return DefaultDMXModuleId.ToString(formatString, formatProvider)
                Case "defaultdmxtabid"
                    Return DefaultDMXTabId.ToString(formatString, formatProvider)
                Case "enablewebdav"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableWebDAV, formatProvider)
                Case "webdavharddelete"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.WebDavHardDelete, formatProvider)
                Case "searchprovider"
                    Return PropertyAccess.FormatString(Me.SearchProvider, strFormat)
                Case "storageprovider"
                    Return PropertyAccess.FormatString(Me.StorageProvider, strFormat)
                Case "uploadprovider"
                    Return PropertyAccess.FormatString(Me.UploadProvider, strFormat)
                Case "remarksashtml"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.RemarksAsHtml, formatProvider)
                Case "showearlyfinish"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.ShowEarlyFinish, formatProvider)
                Case "emailinterval"
                    Return Me.EmailInterval.ToString(formatString, formatProvider)
                Case "portalalias"
                    Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                Case "currency"
                    ' These tokens read the PortalInfo through Portal, so the first of them used
                    ' on an instance fetches the portal record.
                    Return PropertyAccess.FormatString(Portal.Currency, strFormat)
                Case "description"
                    Return PropertyAccess.FormatString(Portal.Description, strFormat)
                Case "email"
                    Return PropertyAccess.FormatString(Portal.Email, strFormat)
                Case "notificationsfromaddress"
                    Return PropertyAccess.FormatString(Me.NotificationsFromAddress, strFormat)
                Case "homedirectory"
                    Return PropertyAccess.FormatString(Portal.HomeDirectory, strFormat)
                Case "homedirectorymappath"
                    Return PropertyAccess.FormatString(Portal.HomeDirectoryMapPath, strFormat)
                Case "logofile"
                    Return PropertyAccess.FormatString(Portal.LogoFile, strFormat)
                Case "portalname"
                    Return PropertyAccess.FormatString(Portal.PortalName, strFormat)
                Case "applicationpath"
                    Return PropertyAccess.FormatString(DotNetNuke.Common.Globals.ApplicationPath, strFormat)
                Case "defaultpath"
                    If DotNetNuke.Common.Globals.ApplicationPath.Length > 1 Then
                        ' Keeps the alias up to and including the application path. With alias
                        ' "host/dnn/en" and path "/dnn", IndexOf returns 4, 4+4=8, and the result
                        ' is "host/dnn". If the path is absent from the alias, IndexOf gives -1,
                        ' so only the first Length-1 characters are kept.
                        Return PropertyAccess.FormatString(Left(DefaultPortalAlias, DefaultPortalAlias.ToLower.IndexOf(DotNetNuke.Common.Globals.ApplicationPath.ToLower) + DotNetNuke.Common.Globals.ApplicationPath.Length), strFormat)
                    Else

                        ' An application path of length 1 or less, such as "/", returns the whole
                        ' alias.
                        Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                    End If
                Case "hometabid"
                    Return Portal.HomeTabId.ToString(formatString, formatProvider)
                Case "auditemail"
                    Return PropertyAccess.FormatString(Me.AuditEmail, strFormat)
                Case "quicksearchtitleonly"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.QuickSearchTitleOnly, formatProvider)
                Case "defaultportalalias"
                    Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                Case "maxsearchresults"
                    Return Me.MaxSearchResults.ToString(formatString, formatProvider)
                Case "allowadminsyncfolder"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.AllowAdminSyncFolder, formatProvider)
                Case "allowemailme"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.AllowEmailMe, formatProvider)
                Case "usegraveyard"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.UseGraveYard, formatProvider)
                Case "movekeepoldpermissions"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.MoveKeepOldPermissions, formatProvider)
                    'Thumbnails
                Case "enablecustomthumbnails"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableCustomThumbnails, formatProvider)
                Case "securethumbnails"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.SecureThumbnails, formatProvider)
                Case "enablethumbnails"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableThumbnails, formatProvider)
                Case "thumbnailwidth"
                    Return Me.ThumbnailWidth.ToString(formatString, formatProvider)
                Case "thumbnailheight"
                    Return Me.ThumbnailHeight.ToString(formatString, formatProvider)
                Case "thumbnailtype"
                    ' Returns the enum's underlying integer, formatted with formatString, not the
                    ' member name used in storage and in the XML snapshots.
                    Return CType(Me.ThumbnailType, Integer).ToString(formatString, formatProvider)
                Case "thumbnailformat"
                    Return PropertyAccess.FormatString(Me.ThumbnailFormat, strFormat)
                Case "enablemailing"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableMailing, formatProvider)
                Case "enablemailattachment"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableMailAttachment, formatProvider)
                Case "enablemaillink"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableMailLink, formatProvider)
                Case "mailusercanchangeavailability"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailUserCanChangeAvailability, formatProvider)
                Case "maillinkdefaultduration"
                    Return Me.MailLinkDefaultDuration.ToString(formatString, formatProvider)
                Case "maillinkdefaultdurationmeasure"
                    Return PropertyAccess.FormatString(Me.MailLinkDefaultDurationMeasure, strFormat)
                Case "maillinkdefaultdownloads"
                    Return Me.MailLinkDefaultDownloads.ToString(formatString, formatProvider)
                Case "maillinkshowusers"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailLinkShowUsers, formatProvider)
                Case "maillinkshowroles"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailLinkShowRoles, formatProvider)
                Case "maillinkshowfree"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailLinkShowFree, formatProvider)
                Case "mailuseadminsender"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailUseAdminSender, formatProvider)

            End Select
            ' Reached only when no case returned. PropertyNotFound is never reset to False here,
            ' so a caller must start it as False.
            PropertyNotFound = True
            Return Null.NullString

        End Function

        ''' <summary>
        ''' Reports the tokens as fully cacheable, so replaced output may be reused after the
        ''' settings change.
        ''' </summary>
        Public ReadOnly Property Cacheability() As CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
            Get
                Return CacheLevel.fullyCacheable
            End Get
        End Property

        ''' <summary>
        ''' Child elements are keyed into a Hashtable by their exact, case-sensitive names. Two
        ''' children with the same name make Hashtable.Add throw. Nothing is saved or cached here,
        ''' so UpdateSettings has to follow. DefaultDMXModuleId, IsInitialized and
        ''' WebDAVPermissions are not read and keep their current values.
        ''' </summary>
        Public Sub ReadXml(ByVal settings As System.Xml.XmlNode)

            ' The Hashtable keys are element names as written by WriteXml, which are the stored
            ' key names. ReadValue is then used on this table in the same way the constructor uses
            ' the settings table.
            Dim options As Hashtable
            options = New Hashtable
            For Each oNode As XmlNode In settings.ChildNodes
                options.Add(oNode.Name, oNode.InnerText)
            Next

            ' Only keys present in the node change their properties. Missing ones keep their
            ' current in-memory values, so importing a partial document leaves the rest as they
            ' were.
            ReadValue(options, "Versions", Versions)
            ReadValue(options, "LockDuration", LockDuration)
            ReadValue(options, "PermissionsOnlyByAdmin", PermissionsOnlyByAdmin)
            ReadValue(options, "HidePermissionsWhenNoPermissions", HidePermissionsWhenNoPermissions)
            ReadValue(options, "EnableWebDAV", EnableWebDAV)
            ReadValue(options, "WebDavHardDelete", WebDavHardDelete)
            ReadValue(options, "SearchProvider", SearchProvider)
            ReadValue(options, "StorageProvider", StorageProvider)
            ReadValue(options, "UploadProvider", UploadProvider)
            ReadValue(options, "RemarksAsHtml", RemarksAsHtml)
            ReadValue(options, "ShowEarlyFinish", ShowEarlyFinish)
            ReadValue(options, "EmailInterval", EmailInterval)
            ReadValue(options, "Notifications", Notifications)
            ReadValue(options, "AuditEmail", AuditEmail)
            ReadValue(options, "QuickSearchTitleOnly", QuickSearchTitleOnly)
            ' Written to the field, skipping the setter. An empty imported alias makes the getter
            ' look up an alias again.
            ReadValue(options, "DefaultPortalAlias", _DefaultPortalAlias)
            ReadValue(options, "MaxSearchResults", MaxSearchResults)
            ReadValue(options, "AllowAdminSyncFolder", AllowAdminSyncFolder)
            ReadValue(options, "AllowEmailMe", AllowEmailMe)
            ReadValue(options, "UseGraveYard", UseGraveYard)
            ReadValue(options, "UsePageGuide", UsePageGuide)
            ReadValue(options, "MoveKeepOldPermissions", MoveKeepOldPermissions)
            ReadValue(options, "NotificationsFromAddress", NotificationsFromAddress)
            ReadValue(options, "ThumbnailWidth", ThumbnailWidth)
            ReadValue(options, "ThumbnailHeight", ThumbnailHeight)

            ' Enum.Parse throws on a name that is not a ThumbnailType member. That ends ReadXml
            ' with the properties before this line already changed.
            If options.ContainsKey("ThumbnailType") Then
                Me.ThumbnailType = CType(System.Enum.Parse(GetType(Thumbnails.ThumbnailType), CStr(options("ThumbnailType"))), Thumbnails.ThumbnailType)
            End If
            ReadValue(options, "EnableCustomThumbnails", EnableCustomThumbnails)
            ReadValue(options, "SecureThumbnails", SecureThumbnails)
            ReadValue(options, "EnableThumbnails", EnableThumbnails)
            ReadValue(options, "ThumbnailFormat", ThumbnailFormat)

            ' Same copy-in, copy-out locals as in the constructor, so each mail setting keeps its
            ' current value unless the imported document changes b.
            Dim b As Boolean
            b = EnableMailing


            ReadValue(options, "EnableMailing", b)
            EnableMailing = b
            b = EnableMailAttachment


            ReadValue(options, "EnableMailAttachment", b)
            EnableMailAttachment = b
            b = EnableMailLink

            ReadValue(options, "EnableMailLink", b)
            EnableMailLink = b
            b = MailUserCanChangeAvailability

            ReadValue(options, "MailUserCanChangeAvailability", b)
            MailUserCanChangeAvailability = b
            Dim i As Integer = MailLinkDefaultDuration

            ReadValue(options, "MailLinkDefaultDuration", i)
            MailLinkDefaultDuration = i
            Dim s As String = MailLinkDefaultDurationMeasure
            ReadValue(options, "MailLinkDefaultDurationMeasure", s)
            MailLinkDefaultDurationMeasure = s
            i = MailLinkDefaultDownloads
            ReadValue(options, "MailLinkDefaultDownloads", i)
            MailLinkDefaultDownloads = i
            b = MailLinkShowUsers
            ReadValue(options, "MailLinkShowUsers", b)
            MailLinkShowUsers = b
            b = MailLinkShowRoles
            ReadValue(options, "MailLinkShowRoles", b)
            MailLinkShowRoles = b
            b = MailLinkShowFree
            ReadValue(options, "MailLinkShowFree", b)
            MailLinkShowFree = b
            b = MailUseAdminSender
            ReadValue(options, "MailUseAdminSender", b)
            MailUseAdminSender = b
            ' EnableWebDAV is handled directly above, unlike in the constructor. Nothing here
            ' updates the XML snapshots or the cache.
            ReadValue(options, "WebDAVCookieTimeout", WebDAVCookieTimeout)

        End Sub



        ''' <summary>
        ''' Writes a "PortalSettings" element with one child per key held in the table. Passing that
        ''' element back to ReadXml restores those keys by the same names. Values come from
        ''' Item(key), the table's entries, not from this class's properties, so unsaved property
        ''' changes are not exported.
        ''' </summary>
        Public Overloads Sub WriteXml(ByVal writer As XmlWriter)
            writer.WriteStartElement("PortalSettings")

            Dim key As String
            ' Keys is the base table's own key collection. Only keys actually present in storage
            ' are written, in the order the table gives.
            For Each key In Keys
                Select Case key.ToLower
                    Case "webdavpermissions"
                        ' The stored WebDAVPermissions text is passed through
                        ' DMXSerializer.RoleIdStringToRoles with this portal's id before being
                        ' written. ReadXml does not read this key back.
                        writer.WriteElementString(key, DMXSerializer.RoleIdStringToRoles(PortalId, Me.Item(key)))


                    Case Else
                        writer.WriteElementString(key, Me.Item(key))
                End Select

            Next
            ' Closes the "PortalSettings" element. The writer itself is left open for the caller.
            writer.WriteEndElement()

        End Sub

#End Region


    End Class

End Namespace
