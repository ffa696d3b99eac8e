' Holds one portal's module configuration as typed properties, each backed by a field whose
' initializer is the default, loaded from the base settings table by the public constructor.
' GetPortalSettings keeps one shared instance per portal in the DNN data cache under CacheKey.
' UpdateSettings copies every property back into the table with SetSetting, saves it, and
' re-caches the same instance. The constructor also resolves the portal's virtual and physical
' home paths, creates the upload folder, and freezes two XML renderings that the default Xml
' property returns. GetProperty serves the settings, plus some PortalInfo values, to DNN token
' replacement, while ReadXml and WriteXml import and export settings as XML elements.
Option Explicit On
Option Strict On

Imports Welnovel.DNN.Modules.DMX.Common.Utility
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports System.IO
Imports System.Xml

Imports System.Xml.XPath
Imports System.Runtime.Serialization
Imports System.Text
Imports DotNetNuke.Services.Tokens
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Services
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Entities.Tabs
Imports DotNetNuke.Services.Scheduling
Imports Welnovel.DNN.Modules.DMX.Framework

Namespace Common.Settings

    ''' <summary>
    ''' The base settings table holds the raw string values through ContainsKey, Item, Keys,
    ''' SetSetting and SaveSettings, and the private fields here are typed copies of them. The two
    ''' sides are kept in step by hand: the public constructor copies table to fields, and
    ''' UpdateSettings copies fields to table. A new setting needs a ReadValue line, a SetSetting
    ''' line and a ManagedKeys entry, and XML, token and import lines if it should appear there too.
    ''' </summary>
    <Serializable>
    Public Class PortalSettings
        Inherits Welnovel.DNN.Modules.DMX.Common.Settings.DMXSettingsTable
        Implements IPropertyAccess

        ''' <summary>
        ''' Used when an instance is rebuilt from serialized data. It only passes the data to the
        ''' base table. None of the field loading, path resolution, folder creation or XML building
        ''' of the public constructor runs, so the typed fields here start from their initializer
        ''' values.
        ''' </summary>
        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' VB runs this class's field initializers right after MyBase.New, so every ReadValue call
        ''' below starts from the default written beside its field. The order inside the body
        ''' matters. Paths come before the upload folder, DefaultDMXModuleId comes before the tab
        ''' lookup that depends on it, and every setting is read before the XML snapshots are built.
        ''' </summary>
        Public Sub New(PortalId As Integer)
            MyBase.New(PortalId)
            ' The portal is fetched here only for locale and home directory. _portal is not
            ' filled, so the Portal property fetches it again on its own first read.
            Dim currentPortal As PortalInfo = New PortalController().GetPortal(PortalId)
            _defaultLocale = currentPortal.DefaultLanguage
            _HomeDirectoryPath = currentPortal.HomeDirectory
            _HomeDirectoryMapPath = DotNetNuke.Common.Globals.ApplicationMapPath
            ' The physical home folder is the application root joined with the portal's relative
            ' HomeDirectory, with forward slashes turned into the platform separator. For
            ' HomeDirectory "Portals/0" under root C:\site this gives C:\site\Portals\0. It must
            ' use the value before the "~/" prefix is added on the next line, or the tilde would
            ' end up in the physical path.
            _HomeDirectoryMapPath = Path.Combine(_HomeDirectoryMapPath, _HomeDirectoryPath.Replace("/"c, Path.DirectorySeparatorChar))
            ' The virtual path gets an app-relative prefix once: "Portals/0" becomes
            ' "~/Portals/0", and a value already starting with "~/" is left alone. UploadPath
            ' below is built from this prefixed form.
            If Not _HomeDirectoryPath.StartsWith("~/") Then _HomeDirectoryPath = "~/" & _HomeDirectoryPath

            ' Each call pairs one stored key with a typed target. The key spelling here has to
            ' match the one used in UpdateSettings; otherwise a saved value is never read back,
            ' and the field default stays in force.
            Me.ReadValue("Versions", _Versions)
            Me.ReadValue("LockDuration", _LockDuration)
            Me.ReadValue("PermissionsOnlyByAdmin", _PermissionsOnlyByAdmin)
            Me.ReadValue("HidePermissionsWhenNoPermissions", _HidePermissionsWhenNoPermissions)
            Me.ReadValue("DefaultDMXModuleId", _defaultDMXModuleId)
            Me.ReadValue("WebDavHardDelete", _WebDavHardDelete)
            Me.ReadValue("SearchProvider", _SearchProvider)
            Me.ReadValue("StorageProvider", _StorageProvider)
            Me.ReadValue("UploadProvider", _UploadProvider)
            Me.ReadValue("RemarksAsHtml", _RemarksAsHtml)
            Me.ReadValue("ShowEarlyFinish", _ShowEarlyFinish)
            Me.ReadValue("EmailInterval", _EmailInterval)
            Me.ReadValue("Notifications", _Notifications)
            ' This passes the property rather than its backing field. VB allows that, and when the
            ' parameter is ByRef it writes the result back through the setter. The same holds for
            ' the settings read further down after the tab lookup.
            Me.ReadValue("NotificationsFromAddress", NotificationsFromAddress)
            Me.ReadValue("AuditEmail", _AuditEmail)
            Me.ReadValue("QuickSearchTitleOnly", _QuickSearchTitleOnly)
            ' IsInitialized is loaded and saved like the others, but it appears in neither XML
            ' snapshot nor any token, and ReadXml leaves it untouched.
            Me.ReadValue("IsInitialized", _IsInitialized)
            ' A stored alias fills the field here. The resolution logic in the DefaultPortalAlias
            ' getter therefore runs only when the stored value is missing or empty.
            Me.ReadValue("DefaultPortalAlias", _defaultPortalAlias)
            Me.ReadValue("MaxSearchResults", _MaxSearchResults)
            Me.ReadValue("AllowAdminSyncFolder", _AllowAdminSyncFolder)
            Me.ReadValue("AllowEmailMe", _AllowEmailMe)
            Me.ReadValue("UseGraveYard", _UseGraveYard)
            Me.ReadValue("UsePageGuide", _UsePageGuide)
            Me.ReadValue("MoveKeepOldPermissions", _MoveKeepOldPermissions)
            Me.ReadValue("ThumbnailWidth", _ThumbnailWidth)
            Me.ReadValue("ThumbnailHeight", _ThumbnailHeight)
            ' ThumbnailType is stored as the member name UpdateSettings writes with ToString, such
            ' as "Shrink". Enum.Parse here is case-sensitive and also accepts a numeric string.
            ' Any other text throws and aborts this constructor, so GetPortalSettings fails for
            ' the portal as well.
            If ContainsKey("ThumbnailType") _
            Then _ThumbnailType = CType(System.Enum.Parse(GetType(Services.Thumbnails.ThumbnailType), MyBase.Item("ThumbnailType")), Services.Thumbnails.ThumbnailType)

            Me.ReadValue("EnableCustomThumbnails", _EnableCustomThumbnails)
            Me.ReadValue("SecureThumbnails", _SecureThumbnails)
            Me.ReadValue("EnableThumbnails", _EnableThumbnails)
            Me.ReadValue("ThumbnailFormat", _ThumbnailFormat)

            ' This runs after DefaultDMXModuleId is read, so the stored id is used. If that id is
            ' below 1, the property getter first looks the module up and saves it. Any exception,
            ' from the getter or from GetModuleTabId, is swallowed and DefaultDMXTabId keeps -1.
            ' Scheme treats -1 as "no tab" and answers "http".
            Try
                _defaultDMXTabId = DataProvider.Instance().GetModuleTabId(DefaultDMXModuleId)
            Catch ex As Exception

            End Try


            ' These reads do not affect the tab lookup above. Their only ordering constraint is
            ' that they come before the XML snapshots built below, which embed their values.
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
            Me.ReadValue("IncludeAllUsersByDefault", IncludeAllUsersByDefault)
            Me.ReadValue("AllowAllFileTypes", AllowAllFileTypes)
            Me.ReadValue("MaxZipSizeMb", MaxZipSizeMb)


            ' set upload path

            _UploadMapPath = Path.Combine(HomeDirectoryMapPath, "DMX", "Upload")
            ' The upload folder is the home map path joined with DMX and Upload. It is created if
            ' absent, and Directory.CreateDirectory also creates any missing parent folders. An IO
            ' or access exception from this call propagates, and no instance is built. UploadPath
            ' is the matching virtual path: for home "~/Portals/0" it is
            ' "~/Portals/0/DMX/Upload/", ending in a slash so file names can be appended directly.
            If Not Directory.Exists(_UploadMapPath) Then Directory.CreateDirectory(_UploadMapPath)
            _UploadPath = HomeDirectoryPath & "/DMX/Upload/"

            ' create xml
            Dim sb As New StringBuilder
            ' Two renderings of the settings are built here and only here: one with child elements
            ' and one with attributes on a single dmxportal node. Both are snapshots of
            ' construction-time values. Setters, ReadXml and UpdateSettings do not rebuild them,
            ' so the cached instance keeps returning them until a new instance is made. Versions,
            ' LockDuration, IsInitialized, UsePageGuide and WebDAVCookieTimeout have no tag in
            ' either form.
            sb.Append("<dmxportal>")
            Globals.AddElement(sb, "portalid", PortalId.ToString)
            Globals.AddElement(sb, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
            Globals.AddElement(sb, "hidepermissionswhennopermissions", HidePermissionsWhenNoPermissions.ToString)
            ' Reading DefaultDMXModuleId and DefaultDPortalAlias while building the XML can
            ' trigger their getters' lookups, and the module lookup also calls SaveSettings.
            Globals.AddElement(sb, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
            Globals.AddElement(sb, "defaultdmxtabid", DefaultDMXTabId.ToString)
            Globals.AddElement(sb, "enablewebdav", EnableWebDAV.ToString)
            Globals.AddElement(sb, "webdavharddelete", WebDavHardDelete.ToString)
            Globals.AddElement(sb, "searchprovider", SearchProvider)
            Globals.AddElement(sb, "storageprovider", StorageProvider)
            Globals.AddElement(sb, "uploadprovider", UploadProvider)
            Globals.AddElement(sb, "remarksashtml", RemarksAsHtml.ToString)
            Globals.AddElement(sb, "showearlyfinish", ShowEarlyFinish.ToString)
            Globals.AddElement(sb, "emailinterval", EmailInterval.ToString)
            ' The same DefaultPortalAlias value is emitted under two tags, portalalias here and
            ' defaultportalalias below.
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
            Globals.AddElement(sb, "allowallfiletypes", AllowAllFileTypes.ToString)
            Globals.AddElement(sb, "movekeepoldpermissions", MoveKeepOldPermissions.ToString)
            Globals.AddElement(sb, "thumbnailwidth", ThumbnailWidth.ToString)
            Globals.AddElement(sb, "thumbnailheight", ThumbnailHeight.ToString)
            ' The snapshot carries the enum member name, while the thumbnailtype token from
            ' GetProperty returns the integer value.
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
            Globals.AddElement(sb, "maxzipsizemb", MaxZipSizeMb.ToString)


            sb.Append("</dmxportal>")
            ' This element form is what Xml(False) returns.
            _XmlWithElements = sb.ToString

            ' The attribute form mirrors the element list tag for tag and in the same order, so
            ' both forms carry the same data. Keep the two lists aligned when adding a setting.
            sb = New StringBuilder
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
            Globals.AddAttribute(sb, "allowallfiletypes", AllowAllFileTypes.ToString)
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
            Globals.AddAttribute(sb, "maxzipsizemb", MaxZipSizeMb.ToString)
            ' The node is self-closing, so the attribute form never has child content. Xml(True)
            ' returns this string.
            sb.Append(" />")
            _XmlWithAttributes = sb.ToString
        End Sub

        ''' <summary>
        ''' Returns the cached instance for the portal, or builds and caches one when the cache has
        ''' none, for example on first use or after the entry is evicted. Every caller shares that
        ''' one object. Setting a property on it changes what later callers see even before
        ''' UpdateSettings saves, and a reload from the stored table happens only after the cache
        ''' entry is gone.
        ''' </summary>
        Public Shared Function GetPortalSettings(PortalId As Integer) As PortalSettings
            Dim settings As PortalSettings = CType(DotNetNuke.Common.Utilities.DataCache.GetCache(CacheKey(PortalId)), PortalSettings)
            If settings Is Nothing Then
                settings = New PortalSettings(PortalId)
                DotNetNuke.Common.Utilities.DataCache.SetCache(CacheKey(PortalId), settings)
            End If
            Return settings
        End Function

        ''' <summary>
        ''' Portal 3 gives "DMXSettingsPortal3". GetPortalSettings and UpdateSettings both go
        ''' through this function, so they read and write the same cache entry.
        ''' </summary>
        Public Shared Function CacheKey(PortalId As Integer) As String
            Return "DMXSettingsPortal" & PortalId.ToString
        End Function

        Public Overrides ReadOnly Property SettingPrefix As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Lists the keys this class treats as its own; each read builds a new array. The list
        ''' includes WebDAVPermissions and UploadControl, which no property here loads or saves.
        ''' WebDAVPermissions reaches the export only through the special case in WriteXml. A key
        ''' added to the constructor and UpdateSettings belongs in this list too.
        ''' </summary>
        Public Overrides ReadOnly Property ManagedKeys As String()
            Get
                Dim listManagedKeys As New List(Of String)({"Versions", "LockDuration",
                                                           "PermissionsOnlyByAdmin", "HidePermissionsWhenNoPermissions",
                                                           "DefaultDMXModuleId", "EnableWebDAV", "WebDavHardDelete",
                                                           "WebDAVPermissions",
                                                           "SearchProvider", "StorageProvider", "UploadProvider",
                                                           "RemarksAsHtml", "ShowEarlyFinish",
                                                           "EmailInterval", "Notifications",
                                                           "AuditEmail", "QuickSearchTitleOnly", "UploadControl",
                                                           "IsInitialized", "DefaultPortalAlias", "MaxSearchResults",
                                                           "AllowAdminSyncFolder", "AllowEmailMe",
                                                           "UseGraveYard", "NotificationsFromAddress",
                                                           "ThumbnailWidth", "ThumbnailHeight", "ThumbnailType", "EnableCustomThumbnails",
                                                           "SecureThumbnails", "EnableThumbnails", "ThumbnailFormat",
                                                           "EnableMailing", "EnableMailAttachment", "EnableMailLink",
                                                           "MailUserCanChangeAvailability", "MailLinkDefaultDuration",
                                                           "MailLinkDefaultDurationMeasure", "MailLinkDefaultDownloads",
                                                           "MailLinkShowUsers", "MailLinkShowRoles", "MailLinkShowFree",
                                                           "MailUseAdminSender", "UsePageGuide", "MoveKeepOldPermissions",
                                                           "WebDAVCookieTimeout", "IncludeAllUsersByDefault", "AllowAllFileTypes", "MaxZipSizeMb"})
                Return listManagedKeys.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Copies every typed property into the table as text, saves, and re-caches this instance.
        ''' The formats written here must be ones the constructor can read back: booleans as "True"
        ''' or "False", integers as digits, LockDuration as a TimeSpan string such as "12:00:00",
        ''' and ThumbnailType as its member name. WebDAVPermissions and UploadControl are not
        ''' written, so their table values stay as they were.
        ''' </summary>
        Public Overrides Sub UpdateSettings()
            SetSetting("Versions", Versions.ToString)
            SetSetting("LockDuration", LockDuration.ToString)
            SetSetting("PermissionsOnlyByAdmin", PermissionsOnlyByAdmin.ToString)
            SetSetting("HidePermissionsWhenNoPermissions", HidePermissionsWhenNoPermissions.ToString)
            ' Reading DefaultDMXModuleId can run its lookup first. That lookup makes its own
            ' SaveSettings call before the one at the end of this method.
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
            ' Reading DefaultPortalAlias can resolve an empty alias from the request or the alias
            ' list first. In that case the resolved alias is what gets saved, not the empty value.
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
            SetSetting("AllowAllFileTypes", AllowAllFileTypes.ToString)
            SetSetting("MaxZipSizeMb", MaxZipSizeMb.ToString)

            ' The cache is refreshed only after saving, so later GetPortalSettings calls get this
            ' instance. Its XML snapshots still hold the values from when it was constructed.
            SaveSettings()

            ' update cache
            DataCache.SetCache(CacheKey(PortalId), Me)
        End Sub

        ''' <summary>
        ''' The default is 12 hours. A stored TimeSpan string read in the constructor replaces it,
        ''' and UpdateSettings writes it back with TimeSpan.ToString.
        ''' </summary>
        Private _LockDuration As TimeSpan = New TimeSpan(12, 0, 0)
        Public Property LockDuration As TimeSpan
            Get
                Return _LockDuration
            End Get
            Set(value As TimeSpan)
                _LockDuration = value
            End Set
        End Property

        Private _PermissionsOnlyByAdmin As Boolean = False
        Public Property PermissionsOnlyByAdmin As Boolean
            Get
                Return _PermissionsOnlyByAdmin
            End Get
            Set(newValue As Boolean)
                _PermissionsOnlyByAdmin = newValue
            End Set
        End Property

        Private _HidePermissionsWhenNoPermissions As Boolean = True
        Public Property HidePermissionsWhenNoPermissions As Boolean
            Get
                Return _HidePermissionsWhenNoPermissions
            End Get
            Set(value As Boolean)
                _HidePermissionsWhenNoPermissions = value
            End Set
        End Property


        Private _EnableWebDAV As Boolean = False
        Public Property EnableWebDAV As Boolean
            Get
                Return _EnableWebDAV
            End Get
            Set(value As Boolean)
                _EnableWebDAV = value
            End Set
        End Property

        Private _WebDavHardDelete As Boolean = True
        Public Property WebDavHardDelete As Boolean
            Get
                Return _WebDavHardDelete
            End Get
            Set(value As Boolean)
                _WebDavHardDelete = value
            End Set
        End Property
        ''' <summary>
        ''' Provider names are plain strings. This class only stores and emits them and never checks
        ''' that a provider by that name exists; the same holds for StorageProvider and
        ''' UploadProvider.
        ''' </summary>
        Private _SearchProvider As String = "LuceneSearchProvider"
        Public Property SearchProvider As String
            Get
                Return _SearchProvider
            End Get
            Set(value As String)
                _SearchProvider = value
            End Set
        End Property

        Private _StorageProvider As String = "FileStorageProvider"
        Public Property StorageProvider As String
            Get
                Return _StorageProvider
            End Get
            Set(value As String)
                _StorageProvider = value
            End Set
        End Property

        Private _UploadProvider As String = "JsUploadProvider"
        Public Property UploadProvider As String
            Get
                Return _UploadProvider
            End Get
            Set(value As String)
                _UploadProvider = value
            End Set
        End Property

        Private _RemarksAsHtml As Boolean = False
        Public Property RemarksAsHtml As Boolean
            Get
                Return _RemarksAsHtml
            End Get
            Set(newValue As Boolean)
                _RemarksAsHtml = newValue
            End Set
        End Property

        Private _ShowEarlyFinish As Boolean = True
        Public Property ShowEarlyFinish As Boolean
            Get
                Return _ShowEarlyFinish
            End Get
            Set(newValue As Boolean)
                _ShowEarlyFinish = newValue
            End Set
        End Property

        Private _EmailInterval As Integer = 30
        Public Property EmailInterval As Integer
            Get
                Return _EmailInterval
            End Get
            Set(value As Integer)
                _EmailInterval = value
            End Set
        End Property

        Private _Notifications As Boolean = True
        Public Property Notifications As Boolean
            Get
                Return _Notifications
            End Get
            Set(newValue As Boolean)
                _Notifications = newValue
            End Set
        End Property

        ''' <summary>
        ''' The empty default is stored, emitted in both XML forms and served as a token exactly as
        ''' given; no address check is made here. NotificationsFromAddress is handled the same way.
        ''' </summary>
        Private _AuditEmail As String = ""
        Public Property AuditEmail As String
            Get
                Return _AuditEmail
            End Get
            Set(newValue As String)
                _AuditEmail = newValue
            End Set
        End Property

        Private _QuickSearchTitleOnly As Boolean = False
        Public Property QuickSearchTitleOnly As Boolean
            Get
                Return _QuickSearchTitleOnly
            End Get
            Set(newValue As Boolean)
                _QuickSearchTitleOnly = newValue
            End Set
        End Property

        Private _IsInitialized As Boolean = False
        Public Property IsInitialized As Boolean
            Get
                Return _IsInitialized
            End Get
            Set(newValue As Boolean)
                _IsInitialized = newValue
            End Set
        End Property

        ''' <summary>
        ''' Stored and emitted as given, with no range check here, so zero or negative values reach
        ''' callers unchanged.
        ''' </summary>
        Private _MaxSearchResults As Integer = 100
        Public Property MaxSearchResults As Integer
            Get
                Return _MaxSearchResults
            End Get
            Set(newValue As Integer)
                _MaxSearchResults = newValue
            End Set
        End Property

        Private _AllowAdminSyncFolder As Boolean = False
        Public Property AllowAdminSyncFolder As Boolean
            Get
                Return _AllowAdminSyncFolder
            End Get
            Set(newValue As Boolean)
                _AllowAdminSyncFolder = newValue
            End Set
        End Property

        Private _AllowEmailMe As Boolean = True
        Public Property AllowEmailMe As Boolean
            Get
                Return _AllowEmailMe
            End Get
            Set(newValue As Boolean)
                _AllowEmailMe = newValue
            End Set
        End Property


        Private _UseGraveYard As Boolean = True
        Public Property UseGraveYard As Boolean
            Get
                Return _UseGraveYard
            End Get
            Set(newValue As Boolean)
                _UseGraveYard = newValue
            End Set
        End Property
        Private _NotificationsFromAddress As String = ""
        Public Property NotificationsFromAddress As String
            Get
                Return _NotificationsFromAddress
            End Get
            Set(value As String)
                _NotificationsFromAddress = value
            End Set
        End Property

        ''' <summary>
        ''' UsePageGuide is loaded, saved and imported, but it appears in neither XML snapshot nor
        ''' any token.
        ''' </summary>
        Private _UsePageGuide As Boolean = False
        Public Property UsePageGuide As Boolean
            Get
                Return _UsePageGuide
            End Get
            Set(value As Boolean)
                _UsePageGuide = value
            End Set
        End Property
        Private _MoveKeepOldPermissions As Boolean = True
        Public Property MoveKeepOldPermissions As Boolean
            Get
                Return _MoveKeepOldPermissions
            End Get
            Set(value As Boolean)
                _MoveKeepOldPermissions = value
            End Set
        End Property

        ''' <summary>
        ''' WebDAVCookieTimeout is loaded, saved and imported without a range check, and it appears
        ''' in neither XML snapshot nor any token.
        ''' </summary>
        Private _WebDAVCookieTimeout As Integer = 1
        Public Property WebDAVCookieTimeout As Integer
            Get
                Return _WebDAVCookieTimeout
            End Get
            Set(newValue As Integer)
                _WebDAVCookieTimeout = newValue
            End Set
        End Property

        Private _IncludeAllUsersByDefault As Boolean = True
        Public Property IncludeAllUsersByDefault As Boolean
            Get
                Return _IncludeAllUsersByDefault
            End Get
            Set(newValue As Boolean)
                _IncludeAllUsersByDefault = newValue
            End Set
        End Property

        Private _AllowAllFileTypes As Boolean = False
        Public Property AllowAllFileTypes As Boolean
            Get
                Return _AllowAllFileTypes
            End Get
            Set(newValue As Boolean)
                _AllowAllFileTypes = newValue
            End Set
        End Property

        ''' <summary>
        ''' Width and height both default to 80. GetProperty formats them with the caller's numeric
        ''' format, so "D4" gives "0080".
        ''' </summary>
        Private _ThumbnailWidth As Integer = 80
        Public Property ThumbnailWidth As Integer
            Get
                Return _ThumbnailWidth
            End Get
            Set(newValue As Integer)
                _ThumbnailWidth = newValue
            End Set
        End Property

        Private _ThumbnailHeight As Integer = 80
        Public Property ThumbnailHeight As Integer
            Get
                Return _ThumbnailHeight
            End Get
            Set(value As Integer)
                _ThumbnailHeight = value
            End Set
        End Property

        Private _ThumbnailType As Services.Thumbnails.ThumbnailType = Services.Thumbnails.ThumbnailType.Shrink
        Public Property ThumbnailType As Services.Thumbnails.ThumbnailType
            Get
                Return _ThumbnailType
            End Get
            Set(value As Services.Thumbnails.ThumbnailType)
                _ThumbnailType = value
            End Set
        End Property

        Private _EnableCustomThumbnails As Boolean = True
        Public Property EnableCustomThumbnails As Boolean
            Get
                Return _EnableCustomThumbnails
            End Get
            Set(newValue As Boolean)
                _EnableCustomThumbnails = newValue
            End Set
        End Property

        Private _SecureThumbnails As Boolean = False
        Public Property SecureThumbnails As Boolean
            Get
                Return _SecureThumbnails
            End Get
            Set(newValue As Boolean)
                _SecureThumbnails = newValue
            End Set
        End Property

        Private _EnableThumbnails As Boolean = True
        Public Property EnableThumbnails As Boolean
            Get
                Return _EnableThumbnails
            End Get
            Set(newValue As Boolean)
                _EnableThumbnails = newValue
            End Set
        End Property

        ''' <summary>
        ''' The default "File.Jpg" is an opaque string. It is stored, exported and served as a token
        ''' exactly as written, and it is never parsed here.
        ''' </summary>
        Private _ThumbnailFormat As String = "File.Jpg"
        Public Property ThumbnailFormat As String
            Get
                Return _ThumbnailFormat
            End Get
            Set(value As String)
                _ThumbnailFormat = value
            End Set
        End Property

        Private _EnableMailing As Boolean = False
        Public Property EnableMailing As Boolean
            Get
                Return _EnableMailing
            End Get
            Set(value As Boolean)
                _EnableMailing = value
            End Set
        End Property

        Private _EnableMailAttachment As Boolean = True
        Public Property EnableMailAttachment As Boolean
            Get
                Return _EnableMailAttachment
            End Get
            Set(value As Boolean)
                _EnableMailAttachment = value
            End Set
        End Property

        Private _EnableMailLink As Boolean = True
        Public Property EnableMailLink As Boolean
            Get
                Return _EnableMailLink
            End Get
            Set(value As Boolean)
                _EnableMailLink = value
            End Set
        End Property

        Private _MailUserCanChangeAvailability As Boolean = False
        Public Property MailUserCanChangeAvailability As Boolean
            Get
                Return _MailUserCanChangeAvailability
            End Get
            Set(value As Boolean)
                _MailUserCanChangeAvailability = value
            End Set
        End Property

        ''' <summary>
        ''' This number and MailLinkDefaultDurationMeasure are stored, exported and served as
        ''' separate values, and this class never combines them.
        ''' </summary>
        Private _MailLinkDefaultDuration As Integer = 3
        Public Property MailLinkDefaultDuration As Integer
            Get
                Return _MailLinkDefaultDuration
            End Get
            Set(value As Integer)
                _MailLinkDefaultDuration = value
            End Set
        End Property

        Private _MailLinkDefaultDurationMeasure As String = "w"
        Public Property MailLinkDefaultDurationMeasure As String
            Get
                Return _MailLinkDefaultDurationMeasure
            End Get
            Set(value As String)
                _MailLinkDefaultDurationMeasure = value
            End Set
        End Property

        Private _MailLinkDefaultDownloads As Integer = 3
        Public Property MailLinkDefaultDownloads As Integer
            Get
                Return _MailLinkDefaultDownloads
            End Get
            Set(value As Integer)
                _MailLinkDefaultDownloads = value
            End Set
        End Property

        Private _MailLinkShowUsers As Boolean = False
        Public Property MailLinkShowUsers As Boolean
            Get
                Return _MailLinkShowUsers
            End Get
            Set(value As Boolean)
                _MailLinkShowUsers = value
            End Set
        End Property

        Private _MailLinkShowRoles As Boolean = False
        Public Property MailLinkShowRoles As Boolean
            Get
                Return _MailLinkShowRoles
            End Get
            Set(value As Boolean)
                _MailLinkShowRoles = value
            End Set
        End Property

        Private _MailLinkShowFree As Boolean = False
        Public Property MailLinkShowFree As Boolean
            Get
                Return _MailLinkShowFree
            End Get
            Set(value As Boolean)
                _MailLinkShowFree = value
            End Set
        End Property

        Private _MailUseAdminSender As Boolean = False
        Public Property MailUseAdminSender As Boolean
            Get
                Return _MailUseAdminSender
            End Get
            Set(value As Boolean)
                _MailUseAdminSender = value
            End Set
        End Property


        ''' <summary>
        ''' Stored and served as given with no range check here. It appears in both XML snapshots
        ''' and as the maxzipsizemb token.
        ''' </summary>
        Private _MaxZipSizeMb As Integer = 0
        Public Property MaxZipSizeMb As Integer
            Get
                Return _MaxZipSizeMb
            End Get
            Set(value As Integer)
                _MaxZipSizeMb = value
            End Set
        End Property


        Private _portal As PortalInfo
        ''' <summary>
        ''' Fetched on the first read and kept for the life of the instance. A cached instance
        ''' therefore keeps returning that first PortalInfo; changes made to the portal afterwards
        ''' show up only in a newly built instance.
        ''' </summary>
        Public ReadOnly Property Portal As PortalInfo
            Get
                If _portal Is Nothing Then
                    _portal = New PortalController().GetPortal(PortalId)
                End If
                Return _portal
            End Get
        End Property

        Private _defaultLocale As String = "en-US"
        ''' <summary>
        ''' The public constructor replaces the "en-US" initializer with the portal's
        ''' DefaultLanguage. No setter exists, so the value is fixed for the instance.
        ''' </summary>
        Public ReadOnly Property DefaultLocale As String
            Get
                Return _defaultLocale
            End Get
        End Property

        ''' <summary>
        ''' Starts at -1 and is loaded, saved and imported, but it appears in neither XML snapshot
        ''' nor any token.
        ''' </summary>
        Private _Versions As Integer = -1
        Public Property Versions As Integer
            Get
                Return _Versions
            End Get
            Set(value As Integer)
                _Versions = value
            End Set
        End Property

        Private _UploadPath As String = ""
        ''' <summary>
        ''' Set only in the public constructor, so it stays empty on an instance made by the
        ''' serialization constructor.
        ''' </summary>
        Public ReadOnly Property UploadPath As String
            Get
                Return _UploadPath
            End Get
        End Property

        Private _UploadMapPath As String = ""
        ''' <summary>
        ''' Each read recreates the folder if it was removed since construction. The separator is
        ''' appended to the field itself, so C:\site\Portals\0\DMX\Upload becomes
        ''' C:\site\Portals\0\DMX\Upload\ on the first read and is returned unchanged after that.
        ''' </summary>
        Public ReadOnly Property UploadMapPath As String
            Get
                If Not Directory.Exists(_UploadMapPath) Then Directory.CreateDirectory(_UploadMapPath)
                If Not _UploadMapPath.EndsWith(Path.DirectorySeparatorChar.ToString) Then _UploadMapPath &= Path.DirectorySeparatorChar
                Return _UploadMapPath
            End Get
        End Property

        Private _defaultDMXModuleId As Integer = -1
        Public Property DefaultDMXModuleId As Integer
            Get
                If _defaultDMXModuleId < 1 Then
                    Try
                        ' Values below 1 mean "not set". The first module instance with definition
                        ' "Welnovel\DMX" is taken and saved at once. If the lookup yields nothing
                        ' or throws, the error is swallowed, the field stays below 1, and the
                        ' lookup runs again on the next read. Setting this property to 0 or -1
                        ' therefore makes the next read look the id up again.
                        _defaultDMXModuleId = DNNModuleController.GetModuleInstancesByDefinition(PortalId, "Welnovel\DMX")(0).ModuleId
                        SetSetting("DefaultDMXModuleId", _defaultDMXModuleId.ToString)
                        SaveSettings()
                    Catch ex As Exception

                    End Try
                End If
                ' After a failed lookup this returns the value below 1 unchanged, for example -1,
                ' and callers such as the tab lookup in the constructor receive it as is.
                Return _defaultDMXModuleId
            End Get
            Set(value As Integer)
                ' The setter only changes the field. The value is persisted by UpdateSettings, and
                ' a value below 1 makes the next read look the id up again.
                _defaultDMXModuleId = value
            End Set
        End Property

        Private _defaultDMXTabId As Integer = -1
        ''' <summary>
        ''' Filled only by the tab lookup in the public constructor. No setter exists, so changing
        ''' DefaultDMXModuleId afterwards does not move the tab id until a new instance is built.
        ''' </summary>
        Public ReadOnly Property DefaultDMXTabId As Integer
            Get
                Return _defaultDMXTabId
            End Get
        End Property

        Public ReadOnly Property Scheme As String
            Get
                If DefaultDMXTabId > -1 Then
                    If New TabController().GetTab(DefaultDMXTabId, Portal.PortalID).IsSecure Then Return "https"
                End If
                Return "http"
            End Get
        End Property

        ''' <summary>
        ''' As the class's default property, it lets callers write settings(True) for the attribute
        ''' string and settings(False) for the element string. Both strings are fixed at
        ''' construction.
        ''' </summary>
        Default Public ReadOnly Property Xml(UseAttributes As Boolean) As String
            Get
                If UseAttributes Then Return _XmlWithAttributes Else Return _XmlWithElements
            End Get
        End Property
        ''' <summary>
        ''' Both strings stay empty on an instance made by the serialization constructor, because
        ''' only the public constructor fills them.
        ''' </summary>
        Private _XmlWithAttributes As String = ""
        Private _XmlWithElements As String = ""

        Private _HomeDirectoryMapPath As String = ""
        ''' <summary>
        ''' Computed once from the application root and the portal's relative home directory. The
        ''' homedirectorymappath token reads PortalInfo.HomeDirectoryMapPath instead.
        ''' </summary>
        Public ReadOnly Property HomeDirectoryMapPath As String
            Get
                Return _HomeDirectoryMapPath
            End Get
        End Property

        Private _HomeDirectoryPath As String = ""
        ''' <summary>
        ''' Always begins with "~/" after the public constructor, and UploadPath is derived from it.
        ''' </summary>
        Public ReadOnly Property HomeDirectoryPath As String
            Get
                Return _HomeDirectoryPath
            End Get
        End Property


        Private _defaultPortalAlias As String = ""
        Public Property DefaultPortalAlias As String
            Get
                ' An empty or Nothing field triggers resolution, because VB's = treats Nothing as
                ' "". The first try takes the alias of the portal in the current request context,
                ' when that portal is this one. If it throws or belongs to another portal, the
                ' loop walks this portal's own aliases.
                If _defaultPortalAlias = "" Then
                    Try
                        Dim requestSettings As DotNetNuke.Entities.Portals.PortalSettings = Globals.GetPortalSettings()
                        If requestSettings.PortalId <> PortalId Then Throw New InvalidOperationException("The current request belongs to another portal.")
                        _defaultPortalAlias = requestSettings.PortalAlias.HTTPAlias
                    Catch ex As Exception
                        ' Clearing to Nothing means that if the portal has no aliases, the getter
                        ' returns Nothing. Because VB compares Nothing equal to "", the next read
                        ' tries resolution again.
                        _defaultPortalAlias = Nothing
                        For Each pa As DotNetNuke.Abstractions.Portals.IPortalAliasInfo In PortalAliasController.Instance.GetPortalAliasesByPortalId(PortalId)
                            ' choose the first, with preference of publicly accessible http aliases.
                            _defaultPortalAlias = pa.HttpAlias
                            If Not (pa.HttpAlias.ToLower.StartsWith("localhost") Or pa.HttpAlias.StartsWith("127.0.0.1")) Then Exit For
                        Next
                    End Try
                End If
                Return _defaultPortalAlias
            End Get
            Set(value As String)
                _defaultPortalAlias = value
            End Set
        End Property

        ''' <summary>
        ''' Answers DNN token requests for this portal. Names are compared in lower case, so
        ''' PortalId and portalid are the same token. AccessingUser and AccessLevel are not
        ''' consulted, so every caller gets the same values. Known names leave PropertyNotFound as
        ''' the caller passed it.
        ''' </summary>
        Public Function GetProperty(strPropertyName As String, strFormat As String, formatProvider As System.Globalization.CultureInfo, AccessingUser As UserInfo, AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
            Dim OutputFormat As String = String.Empty
            ' An empty or Nothing format becomes "D" for the integer tokens, so 42 renders as
            ' "42", while "D5" gives "00042". String tokens receive strFormat unchanged through
            ' FormatString, and boolean tokens ignore it and use Boolean2LocalizedYesNo.
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If

            Select Case strPropertyName.ToLower
                Case "portalid" : Return PortalId.ToString(OutputFormat, formatProvider)

                Case "permissionsonlybyadmin" : Return PropertyAccess.Boolean2LocalizedYesNo(PermissionsOnlyByAdmin, formatProvider)
                Case "hidepermissionswhennopermissions" : Return PropertyAccess.Boolean2LocalizedYesNo(HidePermissionsWhenNoPermissions, formatProvider)

                Case "defaultdmxmoduleid" : Return DefaultDMXModuleId.ToString(OutputFormat, formatProvider)
                Case "defaultdmxtabid" : Return DefaultDMXTabId.ToString(OutputFormat, formatProvider)
                Case "enablewebdav" : Return PropertyAccess.Boolean2LocalizedYesNo(EnableWebDAV, formatProvider)
                Case "webdavharddelete" : Return PropertyAccess.Boolean2LocalizedYesNo(WebDavHardDelete, formatProvider)
                Case "searchprovider" : Return PropertyAccess.FormatString(SearchProvider, strFormat)
                Case "storageprovider" : Return PropertyAccess.FormatString(StorageProvider, strFormat)
                Case "uploadprovider" : Return PropertyAccess.FormatString(UploadProvider, strFormat)

                Case "remarksashtml" : Return PropertyAccess.Boolean2LocalizedYesNo(RemarksAsHtml, formatProvider)

                Case "showearlyfinish" : Return PropertyAccess.Boolean2LocalizedYesNo(ShowEarlyFinish, formatProvider)
                Case "emailinterval" : Return EmailInterval.ToString(OutputFormat, formatProvider)

                Case "portalalias" : Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)

                ' This token and the ones down to portalname come from the lazily loaded
                ' PortalInfo, not from the settings table.
                Case "currency" : Return PropertyAccess.FormatString(Portal.Currency, strFormat)
                Case "description" : Return PropertyAccess.FormatString(Portal.Description, strFormat)
                Case "email" : Return PropertyAccess.FormatString(Portal.Email, strFormat)
                Case "notificationsfromaddress" : Return PropertyAccess.FormatString(NotificationsFromAddress, strFormat)
                Case "homedirectory" : Return PropertyAccess.FormatString(Portal.HomeDirectory, strFormat)
                Case "homedirectorymappath" : Return PropertyAccess.FormatString(Portal.HomeDirectoryMapPath, strFormat)
                Case "logofile" : Return PropertyAccess.FormatString(Portal.LogoFile, strFormat)
                Case "portalname" : Return PropertyAccess.FormatString(Portal.PortalName, strFormat)

                Case "applicationpath" : Return PropertyAccess.FormatString(DotNetNuke.Common.Globals.ApplicationPath, strFormat)

                ' Trims the alias to end at the application path. With ApplicationPath "/dnn" and
                ' alias "localhost/dnn/child", IndexOf finds "/dnn" at 9, 9 plus 4 gives 13, and
                ' Left returns "localhost/dnn". When ApplicationPath is "/" or empty, its length
                ' is at most 1 and the whole alias is returned.
                Case "defaultpath"
                    If DotNetNuke.Common.Globals.ApplicationPath.Length > 1 Then
                        Return PropertyAccess.FormatString(Left(DefaultPortalAlias, DefaultPortalAlias.ToLower.IndexOf(DotNetNuke.Common.Globals.ApplicationPath.ToLower) + DotNetNuke.Common.Globals.ApplicationPath.Length), strFormat)
                    Else
                        Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                    End If

                ' The scheme is returned as is, without strFormat applied.
                Case "scheme" : Return Scheme

                Case "hometabid" : Return Portal.HomeTabId.ToString(OutputFormat, formatProvider)

                Case "auditemail" : Return PropertyAccess.FormatString(AuditEmail, strFormat)
                Case "quicksearchtitleonly" : Return PropertyAccess.Boolean2LocalizedYesNo(QuickSearchTitleOnly, formatProvider)

                Case "defaultportalalias" : Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
                Case "maxsearchresults" : Return MaxSearchResults.ToString(OutputFormat, formatProvider)
                Case "allowadminsyncfolder" : Return PropertyAccess.Boolean2LocalizedYesNo(AllowAdminSyncFolder, formatProvider)
                Case "allowemailme" : Return PropertyAccess.Boolean2LocalizedYesNo(AllowEmailMe, formatProvider)
                Case "usegraveyard" : Return PropertyAccess.Boolean2LocalizedYesNo(UseGraveYard, formatProvider)
                Case "includeallusersbydefault" : Return PropertyAccess.Boolean2LocalizedYesNo(IncludeAllUsersByDefault, formatProvider)
                Case "allowallfiletypes" : Return PropertyAccess.Boolean2LocalizedYesNo(AllowAllFileTypes, formatProvider)
                Case "movekeepoldpermissions" : Return PropertyAccess.Boolean2LocalizedYesNo(MoveKeepOldPermissions, formatProvider)

                Case "enablecustomthumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(EnableCustomThumbnails, formatProvider)
                Case "securethumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(SecureThumbnails, formatProvider)
                Case "enablethumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(EnableThumbnails, formatProvider)
                Case "thumbnailwidth" : Return ThumbnailWidth.ToString(OutputFormat, formatProvider)
                Case "thumbnailheight" : Return ThumbnailHeight.ToString(OutputFormat, formatProvider)
                ' Returns the enum's integer value, whereas the stored setting and both XML
                ' snapshots use the member name.
                Case "thumbnailtype" : Return CType(ThumbnailType, Integer).ToString(OutputFormat, formatProvider)
                Case "thumbnailformat" : Return PropertyAccess.FormatString(ThumbnailFormat, strFormat)

                Case "enablemailing" : Return PropertyAccess.Boolean2LocalizedYesNo(EnableMailing, formatProvider)
                Case "enablemailattachment" : Return PropertyAccess.Boolean2LocalizedYesNo(EnableMailAttachment, formatProvider)
                Case "enablemaillink" : Return PropertyAccess.Boolean2LocalizedYesNo(EnableMailLink, formatProvider)
                Case "mailusercanchangeavailability" : Return PropertyAccess.Boolean2LocalizedYesNo(MailUserCanChangeAvailability, formatProvider)
                Case "maillinkdefaultduration" : Return MailLinkDefaultDuration.ToString(OutputFormat, formatProvider)
                Case "maillinkdefaultdurationmeasure" : Return PropertyAccess.FormatString(MailLinkDefaultDurationMeasure, strFormat)
                Case "maillinkdefaultdownloads" : Return MailLinkDefaultDownloads.ToString(OutputFormat, formatProvider)
                Case "maillinkshowusers" : Return PropertyAccess.Boolean2LocalizedYesNo(MailLinkShowUsers, formatProvider)
                Case "maillinkshowroles" : Return PropertyAccess.Boolean2LocalizedYesNo(MailLinkShowRoles, formatProvider)
                Case "maillinkshowfree" : Return PropertyAccess.Boolean2LocalizedYesNo(MailLinkShowFree, formatProvider)
                Case "mailuseadminsender" : Return PropertyAccess.Boolean2LocalizedYesNo(MailUseAdminSender, formatProvider)

                Case "maxzipsizemb" : Return MaxZipSizeMb.ToString(OutputFormat, formatProvider)

                ' An unrecognised name sets the flag so the token engine can tell a missing token
                ' apart from an empty value.
                Case Else : PropertyNotFound = True : Return Null.NullString
            End Select
        End Function


        ''' <summary>
        ''' Reports fullyCacheable, which tells the DNN token engine that the values from
        ''' GetProperty may be cached without regard to the user.
        ''' </summary>
        Public ReadOnly Property Cacheability As CacheLevel Implements IPropertyAccess.Cacheability
            Get
                Return CacheLevel.fullyCacheable
            End Get
        End Property


        ''' <summary>
        ''' Imports settings from an element whose children are named after the setting keys,
        ''' matching the layout WriteXml produces. Only the typed fields change. The table, the
        ''' stored settings and the XML snapshots stay as they were until UpdateSettings copies the
        ''' fields back.
        ''' </summary>
        Public Sub ReadXml(settings As System.Xml.XmlNode)
            Dim settingDict As New Hashtable
            ' Each child element becomes one entry, keyed by its exact element name with its inner
            ' text as the value. Hashtable.Add throws ArgumentException on a repeated name, so a
            ' document that lists a setting twice is rejected before any field changes.
            For Each setting As XmlNode In settings.ChildNodes
                settingDict.Add(setting.Name, setting.InnerText)
            Next
            ' DefaultDMXModuleId, IsInitialized and WebDAVPermissions are not read from the
            ' import, so those keep this portal's values.
            settingDict.ReadValue("Versions", _Versions)
            settingDict.ReadValue("LockDuration", _LockDuration)
            settingDict.ReadValue("PermissionsOnlyByAdmin", _PermissionsOnlyByAdmin)
            settingDict.ReadValue("HidePermissionsWhenNoPermissions", _HidePermissionsWhenNoPermissions)
            settingDict.ReadValue("EnableWebDAV", _EnableWebDAV)
            settingDict.ReadValue("WebDavHardDelete", _WebDavHardDelete)
            settingDict.ReadValue("SearchProvider", _SearchProvider)
            settingDict.ReadValue("StorageProvider", _StorageProvider)
            settingDict.ReadValue("UploadProvider", _UploadProvider)
            settingDict.ReadValue("RemarksAsHtml", _RemarksAsHtml)
            settingDict.ReadValue("ShowEarlyFinish", _ShowEarlyFinish)
            settingDict.ReadValue("EmailInterval", _EmailInterval)
            settingDict.ReadValue("Notifications", _Notifications)
            settingDict.ReadValue("AuditEmail", _AuditEmail)
            settingDict.ReadValue("QuickSearchTitleOnly", _QuickSearchTitleOnly)
            settingDict.ReadValue("DefaultPortalAlias", _defaultPortalAlias)
            settingDict.ReadValue("MaxSearchResults", _MaxSearchResults)
            settingDict.ReadValue("AllowAdminSyncFolder", _AllowAdminSyncFolder)
            settingDict.ReadValue("AllowEmailMe", _AllowEmailMe)
            settingDict.ReadValue("UseGraveYard", _UseGraveYard)
            settingDict.ReadValue("UsePageGuide", _UsePageGuide)
            settingDict.ReadValue("MoveKeepOldPermissions", _MoveKeepOldPermissions)
            settingDict.ReadValue("NotificationsFromAddress", _NotificationsFromAddress)
            settingDict.ReadValue("ThumbnailWidth", _ThumbnailWidth)
            settingDict.ReadValue("ThumbnailHeight", _ThumbnailHeight)
            ' The text must be a member name or a number. Anything else makes Enum.Parse throw
            ' partway through, leaving the fields read above already changed.
            If settingDict.ContainsKey("ThumbnailType") _
            Then _ThumbnailType = CType(System.Enum.Parse(GetType(Services.Thumbnails.ThumbnailType), CStr(settingDict("ThumbnailType"))), Services.Thumbnails.ThumbnailType)

            settingDict.ReadValue("EnableCustomThumbnails", _EnableCustomThumbnails)
            settingDict.ReadValue("SecureThumbnails", _SecureThumbnails)
            settingDict.ReadValue("EnableThumbnails", _EnableThumbnails)
            settingDict.ReadValue("ThumbnailFormat", _ThumbnailFormat)

            ' From here on, properties are passed instead of fields. This has the same effect
            ' through their setters when the parameter is ByRef.
            settingDict.ReadValue("EnableMailing", EnableMailing)
            settingDict.ReadValue("EnableMailAttachment", EnableMailAttachment)
            settingDict.ReadValue("EnableMailLink", EnableMailLink)
            settingDict.ReadValue("MailUserCanChangeAvailability", MailUserCanChangeAvailability)
            settingDict.ReadValue("MailLinkDefaultDuration", MailLinkDefaultDuration)
            settingDict.ReadValue("MailLinkDefaultDurationMeasure", MailLinkDefaultDurationMeasure)
            settingDict.ReadValue("MailLinkDefaultDownloads", MailLinkDefaultDownloads)
            settingDict.ReadValue("MailLinkShowUsers", MailLinkShowUsers)
            settingDict.ReadValue("MailLinkShowRoles", MailLinkShowRoles)
            settingDict.ReadValue("MailLinkShowFree", MailLinkShowFree)
            settingDict.ReadValue("MailUseAdminSender", MailUseAdminSender)

            settingDict.ReadValue("WebDAVCookieTimeout", WebDAVCookieTimeout)
            settingDict.ReadValue("IncludeAllUsersByDefault", IncludeAllUsersByDefault)
            settingDict.ReadValue("AllowAllFileTypes", AllowAllFileTypes)
            settingDict.ReadValue("MaxZipSizeMb", MaxZipSizeMb)

        End Sub

        ''' <summary>
        ''' Exports the stored table, not the typed fields: every key in the base table becomes one
        ''' child element holding its raw string. A property changed since the last UpdateSettings
        ''' is therefore exported with its saved value. Element names are the keys as stored, the
        ''' same spellings ReadXml looks for.
        ''' </summary>
        Public Sub WriteXml(writer As System.Xml.XmlWriter)
            writer.WriteStartElement("PortalSettings")
            For Each key As String In Keys
                Select Case key.ToLower
                    ' WebDAVPermissions is stored as role ids. It is exported in the form
                    ' DMXSerializer.RoleIdStringToRoles produces for this portal rather than as
                    ' the raw ids, and ReadXml does not read it back.
                    Case "webdavpermissions"
                        writer.WriteElementString(key, DMXSerializer.RoleIdStringToRoles(PortalId, MyBase.Item(key)))
                    Case Else
                        writer.WriteElementString(key, MyBase.Item(key))
                End Select
            Next
            ' Closes the PortalSettings element opened at the start, so the writer is left at the
            ' same depth the caller handed in.
            writer.WriteEndElement()
        End Sub

    End Class

End Namespace
