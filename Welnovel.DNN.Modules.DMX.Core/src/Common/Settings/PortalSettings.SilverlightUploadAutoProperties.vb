' Loads, caches, exposes and saves one portal's module configuration as a PortalSettings object
' built on the DMXSettingsTable key/value store. GetPortalSettings returns the cached instance for
' a portal or builds a new one. The constructor reads the stored keys into properties, derives the
' home-directory and upload paths, creates the upload folder, and freezes two XML snapshots of the
' values. Callers change properties and then call UpdateSettings, which writes the properties back
' as text, saves the table and puts this instance in the cache. GetProperty serves the same values
' to DNN token replacement, while ReadXml and WriteXml move settings in and out of XML.
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Services.Tokens
Imports Welnovel.DNN.Modules.DMX.Data
Imports System.Text
Imports System.IO
Imports System.Xml
Imports Welnovel.DNN.Modules.DMX.Services.Thumbnails
Imports DotNetNuke.Entities.Users
Imports Welnovel.DNN.Modules.DMX.Framework

Namespace Common.Settings

#Region " Settings "

    ''' <summary>
    ''' The cache holds one instance per portal id, so every caller of GetPortalSettings receives
    ''' that same object until the cache entry is replaced or dropped.
    ''' </summary>
    Public Class PortalSettings

        Inherits DMXSettingsTable

        Implements IPropertyAccess

#Region " Shared Methods "

        ''' <summary>
        ''' Cache-aside lookup. A miss builds a new instance, which runs all of the constructor's
        ''' side effects (creating the upload folder, and possibly choosing and saving
        ''' DefaultDMXModuleId), and then stores the instance under CacheKey.
        ''' </summary>
        Public Shared Function GetPortalSettings(ByVal PortalId As Integer) As PortalSettings

            Dim mPortalSettings As PortalSettings

            ' If an object that is not a PortalSettings is cached under this key, CType throws an
            ' InvalidCastException; a missing entry gives Nothing and leads to construction.
            mPortalSettings = CType(DataCache.GetCache(CacheKey(PortalId)), PortalSettings)

            If mPortalSettings Is Nothing Then
                mPortalSettings = New PortalSettings(PortalId)
                DataCache.SetCache(CacheKey(PortalId), mPortalSettings)
            End If

            Return mPortalSettings

        End Function

        ''' <summary>
        ''' GetPortalSettings and UpdateSettings both use this key, so they read and replace the
        ''' same entry; for example, portal 3 maps to "DMXSettingsPortal3".
        ''' </summary>
        Public Shared Function CacheKey(ByVal PortalId As Integer) As String
            Return "DMXSettingsPortal" & PortalId.ToString
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' ReadValue copies stored values over the initial values that the property declarations
        ''' further down supply; the base constructor receives the same portal id.
        ''' </summary>
        Sub New(ByVal PortalId As Integer)
            MyBase.New(PortalId)

            Dim pc As New PortalController
            ' The portal record is read here only for the locale and the home directory; the
            ' Portal property later loads its own copy on demand.
            Dim p As PortalInfo = pc.GetPortal(PortalId)

            ' The portal's default language replaces the "en-US" initial value of _defaultLocale.
            _defaultLocale = p.DefaultLanguage

            _HomeDirectory = p.HomeDirectory
            ' The map path is built from the relative home directory before it gains a "~/"
            ' prefix, with forward slashes turned into backslashes: "Portals/0" under application
            ' root C:\site gives C:\site\Portals\0. This must come before the prefixing below, or
            ' Path.Combine would receive "~\Portals\0".
            _HomeDirectoryMapPath = DotNetNuke.Common.Globals.ApplicationMapPath
            _HomeDirectoryMapPath = Path.Combine(_HomeDirectoryMapPath, _HomeDirectory.Replace("/", "\"))
            ' HomeDirectoryPath is kept as an app-relative virtual path, so "Portals/0" becomes
            ' "~/Portals/0"; a value that already starts with "~/" is left unchanged.
            If Not (_HomeDirectory.StartsWith("~/")) Then
                _HomeDirectory = String.Concat("~/", _HomeDirectory)
            End If

            ' These calls pass backing fields, that is, VB's implicit _Name field behind each
            ' auto-implemented property plus the explicit fields such as _Versions and
            ' _DefaultDMXModuleId, so no property setter runs while loading.
            Me.ReadValue(Of Integer)("Versions", _Versions)
            Me.ReadValue(Of TimeSpan)("LockDuration", _LockDuration)
            Me.ReadValue(Of Boolean)("PermissionsOnlyByAdmin", _PermissionsOnlyByAdmin)
            Me.ReadValue(Of Integer)("DefaultDMXModuleId", _DefaultDMXModuleId)
            Me.ReadValue(Of Boolean)("WebDavHardDelete", _WebDavHardDelete)
            Me.ReadValue(Of String)("SearchProvider", _SearchProvider)
            Me.ReadValue(Of String)("StorageProvider", _StorageProvider)
            Me.ReadValue(Of String)("UploadProvider", _UploadProvider)
            Me.ReadValue(Of Boolean)("RemarksAsHtml", _RemarksAsHtml)
            Me.ReadValue(Of Boolean)("ShowEarlyFinish", _ShowEarlyFinish)
            Me.ReadValue(Of Integer)("EmailInterval", _EmailInterval)
            Me.ReadValue(Of Boolean)("Notifications", _Notifications)
            Me.ReadValue(Of String)("AuditEmail", _AuditEmail)
            Me.ReadValue(Of Boolean)("QuickSearchTitleOnly", _QuickSearchTitleOnly)
            Me.ReadValue(Of Boolean)("IsInitialized", _IsInitialized)
            Me.ReadValue(Of String)("DefaultPortalAlias", _DefaultPortalAlias)
            Me.ReadValue(Of Integer)("MaxSearchResults", _MaxSearchResults)
            Me.ReadValue(Of Boolean)("AllowAdminSyncFolder", _AllowAdminSyncFolder)
            Me.ReadValue(Of Boolean)("AllowEmailMe", _AllowEmailMe)
            Me.ReadValue(Of Boolean)("UseGraveYard", _UseGraveYard)
            Me.ReadValue(Of Boolean)("UsePageGuide", _UsePageGuide)
            Me.ReadValue(Of Boolean)("MoveKeepOldPermissions", _MoveKeepOldPermissions)
            Me.ReadValue(Of String)("NotificationsFromAddress", _NotificationsFromAddress)
            Me.ReadValue(Of Integer)("ThumbnailWidth", _ThumbnailWidth)
            Me.ReadValue(Of Integer)("ThumbnailHeight", _ThumbnailHeight)
            ' ThumbnailType is stored by member name, because UpdateSettings writes
            ' ThumbnailType.ToString, so it is parsed with Enum.Parse. Stored text that is neither
            ' a member name nor a number makes Enum.Parse throw, and the constructor fails.
            If ContainsKey("ThumbnailType") Then
                _ThumbnailType = CType([Enum].Parse(GetType(ThumbnailType), Me.Item("ThumbnailType")), ThumbnailType)
            End If
            Me.ReadValue(Of Boolean)("EnableCustomThumbnails", _EnableCustomThumbnails)
            Me.ReadValue(Of Boolean)("SecureThumbnails", _SecureThumbnails)
            Me.ReadValue(Of Boolean)("EnableThumbnails", _EnableThumbnails)
            Me.ReadValue(Of String)("ThumbnailFormat", _ThumbnailFormat)

            ' Reading DefaultDMXModuleId here runs its getter, which may pick a module and save
            ' the settings first. If the tab lookup throws, the exception is swallowed and
            ' DefaultDMXTabId stays at -1.
            Try
                _DefaultDMXTabId = DataProvider.Instance.GetModuleTabId(DefaultDMXModuleId)
            Catch ex As Exception
            End Try
            Me.ReadValue(Of Boolean)("EnableWebDAV", EnableWebDAV)
            Me.ReadValue(Of Boolean)("EnableMailing", EnableMailing)
            Me.ReadValue(Of Boolean)("EnableMailAttachment", EnableMailAttachment)
            Me.ReadValue(Of Boolean)("EnableMailLink", EnableMailLink)
            Me.ReadValue(Of Boolean)("MailUserCanChangeAvailability", MailUserCanChangeAvailability)
            Me.ReadValue(Of Integer)("MailLinkDefaultDuration", MailLinkDefaultDuration)
            Me.ReadValue(Of String)("MailLinkDefaultDurationMeasure", MailLinkDefaultDurationMeasure)
            Me.ReadValue(Of Integer)("MailLinkDefaultDownloads", MailLinkDefaultDownloads)
            Me.ReadValue(Of Boolean)("MailLinkShowUsers", MailLinkShowUsers)
            Me.ReadValue(Of Boolean)("MailLinkShowRoles", MailLinkShowRoles)
            Me.ReadValue(Of Boolean)("MailLinkShowFree", MailLinkShowFree)
            Me.ReadValue(Of Boolean)("MailUseAdminSender", MailUseAdminSender)
            Me.ReadValue(Of Integer)("WebDAVCookieTimeout", WebDAVCookieTimeout)

            ' The physical upload folder is created at construction under the portal home, e.g.
            ' C:\site\Portals\0\DMX\Upload; UploadMapPath repeats the existence check on each
            ' read.
            _UploadMapPath = Path.Combine(Me.HomeDirectoryMapPath, "DMX\Upload")
            If Not (Directory.Exists(_UploadMapPath)) Then
                Directory.CreateDirectory(_UploadMapPath)
            End If

            ' This is the virtual counterpart of the upload folder and always ends in a slash,
            ' e.g. "~/Portals/0/DMX/Upload/".
            _uploadPath = HomeDirectoryPath & "/DMX/Upload/"

            ' The element-form snapshot is built once, here. Later property changes and
            ' UpdateSettings calls do not rebuild it, so Xml returns values as they were at
            ' construction. The first read of DefaultPortalAlias below also triggers that
            ' property's alias lookup.
            Dim xml As New StringBuilder
            xml.Append("<dmxportal>")
            Globals.AddElement(xml, "portalid", PortalId.ToString)
            Globals.AddElement(xml, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
            Globals.AddElement(xml, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
            Globals.AddElement(xml, "defaultdmxtabid", DefaultDMXTabId.ToString)
            Globals.AddElement(xml, "enablewebdav", EnableWebDAV.ToString)
            Globals.AddElement(xml, "webdavharddelete", WebDavHardDelete.ToString)
            Globals.AddElement(xml, "searchprovider", Me.SearchProvider)
            Globals.AddElement(xml, "storageprovider", Me.StorageProvider)
            Globals.AddElement(xml, "uploadprovider", Me.UploadProvider)
            Globals.AddElement(xml, "remarksashtml", Me.RemarksAsHtml.ToString)
            Globals.AddElement(xml, "showearlyfinish", Me.ShowEarlyFinish.ToString)
            Globals.AddElement(xml, "emailinterval", Me.EmailInterval.ToString)
            ' "portalalias" and "defaultportalalias" both carry the DefaultPortalAlias value.
            ' Versions, LockDuration, IsInitialized, UsePageGuide, NotificationsFromAddress and
            ' WebDAVCookieTimeout appear in neither snapshot.
            Globals.AddElement(xml, "portalalias", Me.DefaultPortalAlias)
            Globals.AddElement(xml, "notifications", Me.Notifications.ToString)
            Globals.AddElement(xml, "auditemail", Me.AuditEmail)
            Globals.AddElement(xml, "quicksearchtitleonly", Me.QuickSearchTitleOnly.ToString)
            Globals.AddElement(xml, "defaultportalalias", Me.DefaultPortalAlias)
            Globals.AddElement(xml, "maxsearchresults", Me.MaxSearchResults.ToString)
            Globals.AddElement(xml, "allowadminsyncfolder", Me.AllowAdminSyncFolder.ToString)
            Globals.AddElement(xml, "allowemailme", Me.AllowEmailMe.ToString)
            Globals.AddElement(xml, "usegraveyard", Me.UseGraveYard.ToString)
            Globals.AddElement(xml, "movekeepoldpermissions", Me.MoveKeepOldPermissions.ToString)
            Globals.AddElement(xml, "thumbnailwidth", Me.ThumbnailWidth.ToString)
            Globals.AddElement(xml, "thumbnailheight", Me.ThumbnailHeight.ToString)
            Globals.AddElement(xml, "thumbnailtype", Me.ThumbnailType.ToString)
            Globals.AddElement(xml, "enablecustomthumbnails", Me.EnableCustomThumbnails.ToString)
            Globals.AddElement(xml, "securethumbnails", Me.SecureThumbnails.ToString)
            Globals.AddElement(xml, "enablethumbnails", Me.EnableThumbnails.ToString)
            Globals.AddElement(xml, "thumbnailformat", Me.ThumbnailFormat)
            Globals.AddElement(xml, "enablemailing", Me.EnableMailing.ToString)
            Globals.AddElement(xml, "enablemailattachment", Me.EnableMailAttachment.ToString)
            Globals.AddElement(xml, "enablemaillink", Me.EnableMailLink.ToString)
            Globals.AddElement(xml, "mailusercanchangeavailability", Me.MailUserCanChangeAvailability.ToString)
            Globals.AddElement(xml, "maillinkdefaultduration", Me.MailLinkDefaultDuration.ToString)
            Globals.AddElement(xml, "maillinkdefaultdurationmeasure", Me.MailLinkDefaultDurationMeasure)
            Globals.AddElement(xml, "maillinkdefaultdownloads", Me.MailLinkDefaultDownloads.ToString)
            Globals.AddElement(xml, "maillinkshowusers", Me.MailLinkShowUsers.ToString)
            Globals.AddElement(xml, "maillinkshowroles", Me.MailLinkShowRoles.ToString)
            Globals.AddElement(xml, "maillinkshowfree", Me.MailLinkShowFree.ToString)
            Globals.AddElement(xml, "mailuseadminsender", Me.MailUseAdminSender.ToString)
            xml.Append("</dmxportal>")
            _xmlCode = xml.ToString

            ' This holds the same fields in the same order as the element form, written as
            ' attributes on a single self-closed dmxportal element.
            xml = New StringBuilder()
            xml.Append("<dmxportal")
            Globals.AddAttribute(xml, "portalid", PortalId.ToString)
            Globals.AddAttribute(xml, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
            Globals.AddAttribute(xml, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
            Globals.AddAttribute(xml, "defaultdmxtabid", DefaultDMXTabId.ToString)
            Globals.AddAttribute(xml, "enablewebdav", EnableWebDAV.ToString)
            Globals.AddAttribute(xml, "webdavharddelete", WebDavHardDelete.ToString)
            Globals.AddAttribute(xml, "searchprovider", Me.SearchProvider)
            Globals.AddAttribute(xml, "storageprovider", Me.StorageProvider)
            Globals.AddAttribute(xml, "uploadprovider", Me.UploadProvider)
            Globals.AddAttribute(xml, "remarksashtml", Me.RemarksAsHtml.ToString)
            Globals.AddAttribute(xml, "showearlyfinish", Me.ShowEarlyFinish.ToString)
            Globals.AddAttribute(xml, "emailinterval", Me.EmailInterval.ToString)
            Globals.AddAttribute(xml, "portalalias", Me.DefaultPortalAlias)
            Globals.AddAttribute(xml, "notifications", Me.Notifications.ToString)
            Globals.AddAttribute(xml, "auditemail", Me.AuditEmail)
            Globals.AddAttribute(xml, "quicksearchtitleonly", Me.QuickSearchTitleOnly.ToString)
            Globals.AddAttribute(xml, "defaultportalalias", Me.DefaultPortalAlias)
            Globals.AddAttribute(xml, "maxsearchresults", Me.MaxSearchResults.ToString)
            Globals.AddAttribute(xml, "allowadminsyncfolder", Me.AllowAdminSyncFolder.ToString)
            Globals.AddAttribute(xml, "allowemailme", Me.AllowEmailMe.ToString)
            Globals.AddAttribute(xml, "usegraveyard", Me.UseGraveYard.ToString)
            Globals.AddAttribute(xml, "movekeepoldpermissions", Me.MoveKeepOldPermissions.ToString)
            Globals.AddAttribute(xml, "thumbnailwidth", Me.ThumbnailWidth.ToString)
            Globals.AddAttribute(xml, "thumbnailheight", Me.ThumbnailHeight.ToString)
            Globals.AddAttribute(xml, "thumbnailtype", Me.ThumbnailType.ToString)
            Globals.AddAttribute(xml, "enablecustomthumbnails", Me.EnableCustomThumbnails.ToString)
            Globals.AddAttribute(xml, "securethumbnails", Me.SecureThumbnails.ToString)
            Globals.AddAttribute(xml, "enablethumbnails", Me.EnableThumbnails.ToString)
            Globals.AddAttribute(xml, "thumbnailformat", Me.ThumbnailFormat)
            Globals.AddAttribute(xml, "enablemailing", Me.EnableMailing.ToString)
            Globals.AddAttribute(xml, "enablemailattachment", Me.EnableMailAttachment.ToString)
            Globals.AddAttribute(xml, "enablemaillink", Me.EnableMailLink.ToString)
            Globals.AddAttribute(xml, "mailusercanchangeavailability", Me.MailUserCanChangeAvailability.ToString)
            Globals.AddAttribute(xml, "maillinkdefaultduration", Me.MailLinkDefaultDuration.ToString)
            Globals.AddAttribute(xml, "maillinkdefaultdurationmeasure", Me.MailLinkDefaultDurationMeasure)
            Globals.AddAttribute(xml, "maillinkdefaultdownloads", Me.MailLinkDefaultDownloads.ToString)
            Globals.AddAttribute(xml, "maillinkshowusers", Me.MailLinkShowUsers.ToString)
            Globals.AddAttribute(xml, "maillinkshowroles", Me.MailLinkShowRoles.ToString)
            Globals.AddAttribute(xml, "maillinkshowfree", Me.MailLinkShowFree.ToString)
            Globals.AddAttribute(xml, "mailuseadminsender", Me.MailUseAdminSender.ToString)
            xml.Append(" />")
            _xmlCodeAttributes = xml.ToString

        End Sub

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property SettingPrefix As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Every key the constructor reads is listed here. The list also includes
        ''' WebDAVPermissions, which WriteXml translates to roles, and UploadControl.
        ''' </summary>
        Public Overrides ReadOnly Property ManagedKeys As String()
            Get
                Return {"Versions", "LockDuration",
            "PermissionsOnlyByAdmin", "DefaultDMXModuleId",
            "EnableWebDAV", "WebDavHardDelete", "WebDAVPermissions",
            "SearchProvider", "StorageProvider", "UploadProvider",
            "RemarksAsHtml", "ShowEarlyFinish",
            "EmailInterval", "Notifications", "AuditEmail",
            "QuickSearchTitleOnly",
            "UploadControl", "IsInitialized",
            "DefaultPortalAlias", "MaxSearchResults",
            "AllowAdminSyncFolder", "AllowEmailMe", "UseGraveYard",
            "NotificationsFromAddress",
            "ThumbnailWidth", "ThumbnailHeight", "ThumbnailType",
            "EnableCustomThumbnails", "SecureThumbnails",
            "EnableThumbnails", "ThumbnailFormat",
            "EnableMailing", "EnableMailAttachment", "EnableMailLink",
            "MailUserCanChangeAvailability", "MailLinkDefaultDuration",
            "MailLinkDefaultDurationMeasure", "MailLinkDefaultDownloads",
            "MailLinkShowUsers", "MailLinkShowRoles", "MailLinkShowFree",
            "MailUseAdminSender", "UsePageGuide", "MoveKeepOldPermissions", "WebDAVCookieTimeout"}
            End Get
        End Property

        ''' <summary>
        ''' Writes every persisted property into the table as text, then SaveSettings stores the
        ''' table and the cache entry is replaced with this instance, so GetPortalSettings hands it
        ''' out from then on. ThumbnailType is written as its member name, which the constructor's
        ''' Enum.Parse accepts back.
        ''' </summary>
        Public Overrides Sub UpdateSettings()

            Me.SetSetting("Versions", Me.Versions.ToString)

            Me.SetSetting("LockDuration", Me.LockDuration.ToString)
            Me.SetSetting("PermissionsOnlyByAdmin", Me.PermissionsOnlyByAdmin.ToString)
            ' Reading DefaultDMXModuleId runs its getter, which can itself call SaveSettings
            ' before this method's own SaveSettings at the end.
            Me.SetSetting("DefaultDMXModuleId", Me.DefaultDMXModuleId.ToString)
            Me.SetSetting("EnableWebDAV", Me.EnableWebDAV.ToString)
            Me.SetSetting("WebDavHardDelete", Me.WebDavHardDelete.ToString)
            Me.SetSetting("SearchProvider", Me.SearchProvider)
            Me.SetSetting("StorageProvider", Me.StorageProvider)
            Me.SetSetting("UploadProvider", Me.UploadProvider)
            Me.SetSetting("RemarksAsHtml", Me.RemarksAsHtml.ToString)
            Me.SetSetting("ShowEarlyFinish", Me.ShowEarlyFinish.ToString)
            Me.SetSetting("EmailInterval", Me.EmailInterval.ToString)
            Me.SetSetting("Notifications", Me.Notifications.ToString)
            Me.SetSetting("AuditEmail", Me.AuditEmail)
            Me.SetSetting("QuickSearchTitleOnly", Me.QuickSearchTitleOnly.ToString)
            Me.SetSetting("IsInitialized", Me.IsInitialized.ToString)
            Me.SetSetting("DefaultPortalAlias", Me.DefaultPortalAlias)
            Me.SetSetting("MaxSearchResults", Me.MaxSearchResults.ToString)
            Me.SetSetting("AllowAdminSyncFolder", Me.AllowAdminSyncFolder.ToString)
            Me.SetSetting("AllowEmailMe", Me.AllowEmailMe.ToString)
            Me.SetSetting("UseGraveYard", Me.UseGraveYard.ToString)
            Me.SetSetting("UsePageGuide", Me.UsePageGuide.ToString)
            Me.SetSetting("MoveKeepOldPermissions", Me.MoveKeepOldPermissions.ToString)
            Me.SetSetting("NotificationsFromAddress", Me.NotificationsFromAddress)
            Me.SetSetting("ThumbnailWidth", Me.ThumbnailWidth.ToString)
            Me.SetSetting("ThumbnailHeight", Me.ThumbnailHeight.ToString)
            Me.SetSetting("ThumbnailType", Me.ThumbnailType.ToString)
            Me.SetSetting("EnableCustomThumbnails", Me.EnableCustomThumbnails.ToString)
            Me.SetSetting("SecureThumbnails", Me.SecureThumbnails.ToString)
            Me.SetSetting("EnableThumbnails", Me.EnableThumbnails.ToString)
            Me.SetSetting("ThumbnailFormat", Me.ThumbnailFormat)
            Me.SetSetting("EnableMailing", Me.EnableMailing.ToString)
            Me.SetSetting("EnableMailAttachment", Me.EnableMailAttachment.ToString)
            Me.SetSetting("EnableMailLink", Me.EnableMailLink.ToString)
            Me.SetSetting("MailUserCanChangeAvailability", Me.MailUserCanChangeAvailability.ToString)
            Me.SetSetting("MailLinkDefaultDuration", Me.MailLinkDefaultDuration.ToString)
            Me.SetSetting("MailLinkDefaultDurationMeasure", Me.MailLinkDefaultDurationMeasure)
            Me.SetSetting("MailLinkDefaultDownloads", Me.MailLinkDefaultDownloads.ToString)
            Me.SetSetting("MailLinkShowUsers", Me.MailLinkShowUsers.ToString)
            Me.SetSetting("MailLinkShowRoles", Me.MailLinkShowRoles.ToString)
            Me.SetSetting("MailLinkShowFree", Me.MailLinkShowFree.ToString)
            Me.SetSetting("MailUseAdminSender", Me.MailUseAdminSender.ToString)
            Me.SetSetting("WebDAVCookieTimeout", Me.WebDAVCookieTimeout.ToString)
            Me.SaveSettings()
            ' The Xml snapshots held by this instance are not rebuilt, so after this call they can
            ' differ from the values just saved.
            DataCache.SetCache(CacheKey(PortalId), Me)
        End Sub

        ''' <summary>
        ''' VB runs these initializers right after MyBase.New and before the rest of the constructor
        ''' body. Values read from storage therefore replace them, and these remain in place for
        ''' keys that supply nothing, e.g. a lock duration of 12 hours.
        ''' </summary>
        Public Property LockDuration As TimeSpan = New TimeSpan(12, 0, 0)
        Public Property PermissionsOnlyByAdmin As Boolean = False
        Public Property EnableWebDAV As Boolean = True
        Public Property WebDavHardDelete As Boolean = True
        Public Property SearchProvider As String = "LuceneSearchProvider"
        Public Property StorageProvider As String = "FileStorageProvider"
        Public Property UploadProvider As String = "SilverlightUploadProvider"
        Public Property RemarksAsHtml As Boolean = False
        Public Property ShowEarlyFinish As Boolean = True
        Public Property EmailInterval As Integer = 30
        Public Property Notifications As Boolean = True
        Public Property AuditEmail As String = ""
        Public Property QuickSearchTitleOnly As Boolean = False
        Public Property IsInitialized As Boolean = False
        Public Property MaxSearchResults As Integer = 100
        Public Property AllowAdminSyncFolder As Boolean = False
        Public Property AllowEmailMe As Boolean = True
        Public Property UseGraveYard As Boolean = True
        Public Property NotificationsFromAddress As String = ""
        Public Property UsePageGuide As Boolean = False
        Public Property MoveKeepOldPermissions As Boolean = True
        Public Property WebDAVCookieTimeout As Integer = 1

        Public Property ThumbnailWidth As Integer = 80
        Public Property ThumbnailHeight As Integer = 80
        Public Property ThumbnailType As ThumbnailType = ThumbnailType.Shrink
        Public Property EnableCustomThumbnails As Boolean = True
        Public Property SecureThumbnails As Boolean = False
        Public Property EnableThumbnails As Boolean = True
        Public Property ThumbnailFormat As String = "File.Jpg"

        Public Property EnableMailing As Boolean = False
        Public Property EnableMailAttachment As Boolean = True
        Public Property EnableMailLink As Boolean = True
        Public Property MailUserCanChangeAvailability As Boolean = False
        Public Property MailLinkDefaultDuration As Integer = 3
        Public Property MailLinkDefaultDurationMeasure As String = "w"
        Public Property MailLinkDefaultDownloads As Integer = 3
        Public Property MailLinkShowUsers As Boolean = False
        Public Property MailLinkShowRoles As Boolean = False
        Public Property MailLinkShowFree As Boolean = False
        Public Property MailUseAdminSender As Boolean = False

        ''' <summary>
        ''' The portal record is loaded on the first read with its own PortalController call and
        ''' then kept for the life of this instance. Edits to the portal made after that read are
        ''' not seen through a cached settings object.
        ''' </summary>
        Private _portal As PortalInfo
        Public ReadOnly Property Portal As PortalInfo
            Get
                If _portal Is Nothing Then
                    _portal = New PortalController().GetPortal(Me.PortalId)
                End If
                Return _portal
            End Get
        End Property

        Private _defaultLocale As String = "en-US"
        Public ReadOnly Property DefaultLocale As String
            Get
                Return _defaultLocale
            End Get
        End Property

        Dim _Versions As Integer = -1
        Public Property Versions As Integer
            Get
                Return _Versions
            End Get
            Set(ByVal value As Integer)
                _Versions = value
            End Set
        End Property

        Private _uploadPath As String = ""
        Public ReadOnly Property UploadPath As String
            Get
                Return _uploadPath
            End Get
        End Property

        ''' <summary>
        ''' Holds the physical upload folder path. The getter below appends a trailing backslash the
        ''' first time it runs and stores the result back into this field.
        ''' </summary>
        Dim _UploadMapPath As String = ""
        ''' <summary>
        ''' Each read recreates the folder if it has been deleted since construction. The returned
        ''' path always ends in a backslash, e.g. C:\site\Portals\0\DMX\Upload\, so callers can
        ''' append a file name directly.
        ''' </summary>
        Public ReadOnly Property UploadMapPath As String
            Get
                If Not (Directory.Exists(_UploadMapPath)) Then
                    Directory.CreateDirectory(_UploadMapPath)
                End If
                If Not (_UploadMapPath.EndsWith("\")) Then
                    _UploadMapPath = _UploadMapPath & "\"
                End If
                Return _UploadMapPath
            End Get
        End Property

        ''' <summary>
        ''' Any value below 1, including this initial -1, makes the getter look up a module.
        ''' </summary>
        Dim _DefaultDMXModuleId As Integer = -1
        Public Property DefaultDMXModuleId As Integer
            Get
                ' A value below 1 makes this getter pick the first instance of the "Welnovel\DMX"
                ' definition and save it at once, so a read can write to storage.
                If _DefaultDMXModuleId < 1 Then
                    Try
                        ' Takes the first instance returned for the definition. When there is
                        ' none, indexing element 0 fails, the exception is swallowed and -1 is
                        ' returned, so the lookup runs again on every later read.
                        _DefaultDMXModuleId = DNNModuleController.GetModuleInstancesByDefinition(Me.PortalId, "Welnovel\DMX")(0).ModuleId
                        Me.SetSetting("DefaultDMXModuleId", _DefaultDMXModuleId.ToString)
                        Me.SaveSettings()
                    Catch ex As Exception
                    End Try
                End If
                Return _DefaultDMXModuleId
            End Get
            Set(ByVal value As Integer)
                ' The setter changes only memory; nothing is stored until UpdateSettings runs.
                _DefaultDMXModuleId = value
            End Set
        End Property

        ''' <summary>
        ''' Set once in the constructor from DefaultDMXModuleId. It is not recomputed when
        ''' DefaultDMXModuleId changes later, so the two can fall out of step within one instance.
        ''' </summary>
        Private _DefaultDMXTabId As Integer = -1
        Public ReadOnly Property DefaultDMXTabId As Integer
            Get
                Return _DefaultDMXTabId
            End Get
        End Property

        ''' <summary>
        ''' Default indexed property: settings(True) returns the attribute-form snapshot and
        ''' settings(False) the element form, both fixed when the object was constructed.
        ''' </summary>
        Default Public ReadOnly Property Xml(ByVal UseAttributes As Boolean) As String
            Get
                If UseAttributes Then
                    Return _xmlCodeAttributes
                Else
                    Return _xmlCode
                End If
            End Get
        End Property

        Private _xmlCode As String = ""
        Private _xmlCodeAttributes As String = ""

        Public ReadOnly Property HomeDirectoryMapPath As String
            Get
                Return _HomeDirectoryMapPath
            End Get
        End Property
        Private _HomeDirectoryMapPath As String = ""

        Public ReadOnly Property HomeDirectoryPath As String
            Get
                Return _HomeDirectory
            End Get
        End Property
        Private _HomeDirectory As String = ""

        ''' <summary>
        ''' An empty value means the alias has not been resolved yet; the getter fills it on first
        ''' read.
        ''' </summary>
        Private _DefaultPortalAlias As String = ""
        Public Property DefaultPortalAlias As String
            Get
                ' VB's = operator treats Nothing as equal to "". If the fallback below leaves
                ' Nothing, as it does for a portal with no aliases, the lookup runs again on the
                ' next read.
                If Me._DefaultPortalAlias = "" Then
                    Try
                        ' The first choice is the alias of the site resolved for the current
                        ' request, when that site is this one.
                        If Globals.GetPortalSettings().PortalId <> Me.PortalId Then Throw New InvalidOperationException()
                        ' Whichever alias the first reading request resolves is kept for the life
                        ' of the instance, and it is also the value that UpdateSettings later
                        ' saves.
                        _DefaultPortalAlias = Globals.GetPortalSettings().PortalAlias.HTTPAlias
                    Catch ex As Exception
                        ' Any failure of the first choice arrives here, including the
                        ' InvalidOperationException thrown when the resolved site is another
                        ' portal.
                        _DefaultPortalAlias = Nothing
                        Dim pac As New PortalAliasController
                        For Each a As PortalAliasInfo In pac.GetPortalAliasArrayByPortalID(Me.PortalId)
                            _DefaultPortalAlias = a.HTTPAlias
                            If Not (a.HTTPAlias.ToLower.StartsWith("localhost") Or a.HTTPAlias.StartsWith("127.0.0.1")) Then
                                Exit For
                            End If
                        Next
                    End Try
                End If
                Return _DefaultPortalAlias
            End Get
            Set(ByVal value As String)
                ' Setting a non-empty value turns off the automatic lookup; setting "" or Nothing
                ' turns it back on for the next read.
                _DefaultPortalAlias = value
            End Set
        End Property

#End Region

#Region " IPropertyAccess Members "

        ''' <summary>
        ''' Entry point for token replacement. It matches the property name case-insensitively and
        ''' formats by type. Integers use strFormat, or "D" when it is empty, so MaxSearchResults
        ''' 100 gives "100". Booleans become localized yes/no text and ignore strFormat. Strings go
        ''' through PropertyAccess.FormatString with the raw strFormat. AccessingUser and
        ''' AccessLevel are never consulted.
        ''' </summary>
        Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
            Dim OutputFormat As String = String.Empty
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If
            Select Case strPropertyName.ToLower
                Case "portalid" : Return (Me.PortalId.ToString(OutputFormat, formatProvider))
                Case "permissionsonlybyadmin" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.PermissionsOnlyByAdmin, formatProvider)
                Case "defaultdmxmoduleid" : Return (Me.DefaultDMXModuleId.ToString(OutputFormat, formatProvider))
                Case "defaultdmxtabid" : Return (Me.DefaultDMXTabId.ToString(OutputFormat, formatProvider))
                Case "enablewebdav" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableWebDAV, formatProvider)
                Case "webdavharddelete" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.WebDavHardDelete, formatProvider)
                Case "searchprovider" : Return PropertyAccess.FormatString(Me.SearchProvider, strFormat)
                Case "storageprovider" : Return PropertyAccess.FormatString(Me.StorageProvider, strFormat)
                Case "uploadprovider" : Return PropertyAccess.FormatString(Me.UploadProvider, strFormat)
                Case "remarksashtml" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.RemarksAsHtml, formatProvider)
                Case "showearlyfinish" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.ShowEarlyFinish, formatProvider)
                Case "emailinterval" : Return (Me.EmailInterval.ToString(OutputFormat, formatProvider))
                Case "portalalias" : Return PropertyAccess.FormatString(Me.DefaultPortalAlias, strFormat)
                ' Portal-record values such as currency, description, email and home tab come from
                ' the lazily loaded Portal property, not from this settings table.
                Case "currency" : Return PropertyAccess.FormatString(Me.Portal.Currency, strFormat)
                Case "description" : Return PropertyAccess.FormatString(Me.Portal.Description, strFormat)
                Case "email" : Return PropertyAccess.FormatString(Me.Portal.Email, strFormat)
                Case "notificationsfromaddress" : Return PropertyAccess.FormatString(Me.NotificationsFromAddress, strFormat)
                Case "homedirectory" : Return PropertyAccess.FormatString(Me.Portal.HomeDirectory, strFormat)
                ' This returns the portal record's own map path, not the HomeDirectoryMapPath
                ' property that the constructor builds.
                Case "homedirectorymappath" : Return PropertyAccess.FormatString(Me.Portal.HomeDirectoryMapPath, strFormat)
                Case "logofile" : Return PropertyAccess.FormatString(Me.Portal.LogoFile, strFormat)
                Case "portalname" : Return PropertyAccess.FormatString(Me.Portal.PortalName, strFormat)
                Case "applicationpath" : Return PropertyAccess.FormatString(DotNetNuke.Common.Globals.ApplicationPath, strFormat)
                ' When the application runs below the site root (ApplicationPath longer than "/"),
                ' the alias is cut right after the application path. Alias "host/dnn/child" with
                ' ApplicationPath "/dnn" finds "/dnn" at index 4 and keeps 4 + 4 = 8 characters,
                ' giving "host/dnn". At the root, the whole alias is returned.
                Case "defaultpath" : If DotNetNuke.Common.Globals.ApplicationPath.Length > 1 Then : Return PropertyAccess.FormatString(Left(Me.DefaultPortalAlias, Me.DefaultPortalAlias.ToLower.IndexOf(DotNetNuke.Common.Globals.ApplicationPath.ToLower) + DotNetNuke.Common.Globals.ApplicationPath.Length), strFormat) : Else : Return PropertyAccess.FormatString(Me.DefaultPortalAlias, strFormat) : End If
                Case "hometabid" : Return (Me.Portal.HomeTabId.ToString(OutputFormat, formatProvider))
                Case "auditemail" : Return PropertyAccess.FormatString(Me.AuditEmail, strFormat)
                Case "quicksearchtitleonly" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.QuickSearchTitleOnly, formatProvider)
                Case "defaultportalalias" : Return PropertyAccess.FormatString(Me.DefaultPortalAlias, strFormat)
                Case "maxsearchresults" : Return (Me.MaxSearchResults.ToString(OutputFormat, formatProvider))
                Case "allowadminsyncfolder" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.AllowAdminSyncFolder, formatProvider)
                Case "allowemailme" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.AllowEmailMe, formatProvider)
                Case "usegraveyard" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.UseGraveYard, formatProvider)
                Case "movekeepoldpermissions" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.MoveKeepOldPermissions, formatProvider)
                Case "enablecustomthumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableCustomThumbnails, formatProvider)
                Case "securethumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.SecureThumbnails, formatProvider)
                Case "enablethumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableThumbnails, formatProvider)
                Case "thumbnailwidth" : Return (Me.ThumbnailWidth.ToString(OutputFormat, formatProvider))
                Case "thumbnailheight" : Return (Me.ThumbnailHeight.ToString(OutputFormat, formatProvider))
                ' The token gives the enum's numeric value formatted with OutputFormat, unlike the
                ' saved setting and the Xml snapshots, which use the member name.
                Case "thumbnailtype" : Return (CType(Me.ThumbnailType, Integer).ToString(OutputFormat, formatProvider))
                Case "thumbnailformat" : Return PropertyAccess.FormatString(Me.ThumbnailFormat, strFormat)
                Case "enablemailing" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableMailing, formatProvider)
                Case "enablemailattachment" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableMailAttachment, formatProvider)
                Case "enablemaillink" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableMailLink, formatProvider)
                Case "mailusercanchangeavailability" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailUserCanChangeAvailability, formatProvider)
                Case "maillinkdefaultduration" : Return (Me.MailLinkDefaultDuration.ToString(OutputFormat, formatProvider))
                Case "maillinkdefaultdurationmeasure" : Return PropertyAccess.FormatString(Me.MailLinkDefaultDurationMeasure, strFormat)
                Case "maillinkdefaultdownloads" : Return (Me.MailLinkDefaultDownloads.ToString(OutputFormat, formatProvider))
                Case "maillinkshowusers" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailLinkShowUsers, formatProvider)
                Case "maillinkshowroles" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailLinkShowRoles, formatProvider)
                Case "maillinkshowfree" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailLinkShowFree, formatProvider)
                Case "mailuseadminsender" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailUseAdminSender, formatProvider)
            End Select

            ' Unknown names flag PropertyNotFound for the caller and return DNN's null string.
            PropertyNotFound = True
            Return Null.NullString

        End Function

        ''' <summary>
        ''' Reports to the DNN token engine that output produced from this object may be fully
        ''' cached.
        ''' </summary>
        Public ReadOnly Property Cacheability() As CacheLevel Implements IPropertyAccess.Cacheability
            Get
                Return CacheLevel.fullyCacheable
            End Get
        End Property
#End Region

#Region " Xml Methods "

        ''' <summary>
        ''' Loads settings from an XML node whose child elements are named after the setting keys,
        ''' e.g. &lt;Versions&gt;5&lt;/Versions&gt;. It changes this instance only in memory, so
        ''' UpdateSettings must follow to store the result. IsInitialized, DefaultDMXModuleId and
        ''' WebDAVPermissions are not read here and keep their current values.
        ''' </summary>
        Public Overloads Sub ReadXml(ByVal settings As XmlNode)
            Dim values As New Hashtable

            ' The Hashtable matches element names case-sensitively. A repeated element name makes
            ' Hashtable.Add throw ArgumentException, which aborts the import before any property
            ' has changed.
            For Each setting As XmlNode In settings.ChildNodes
                values.Add(setting.Name, setting.InnerText)
            Next

            values.ReadValue(Of Integer)("Versions", Me._Versions)
            values.ReadValue(Of TimeSpan)("LockDuration", Me._LockDuration)
            values.ReadValue(Of Boolean)("PermissionsOnlyByAdmin", Me._PermissionsOnlyByAdmin)
            values.ReadValue(Of Boolean)("EnableWebDAV", Me._EnableWebDAV)
            values.ReadValue(Of Boolean)("WebDavHardDelete", Me._WebDavHardDelete)
            values.ReadValue(Of String)("SearchProvider", Me._SearchProvider)
            values.ReadValue(Of String)("StorageProvider", Me._StorageProvider)
            values.ReadValue(Of String)("UploadProvider", Me._UploadProvider)
            values.ReadValue(Of Boolean)("RemarksAsHtml", Me._RemarksAsHtml)
            values.ReadValue(Of Boolean)("ShowEarlyFinish", Me._ShowEarlyFinish)
            values.ReadValue(Of Integer)("EmailInterval", Me._EmailInterval)
            values.ReadValue(Of Boolean)("Notifications", Me._Notifications)
            values.ReadValue(Of String)("AuditEmail", Me._AuditEmail)
            values.ReadValue(Of Boolean)("QuickSearchTitleOnly", Me._QuickSearchTitleOnly)
            values.ReadValue(Of String)("DefaultPortalAlias", Me._DefaultPortalAlias)
            values.ReadValue(Of Integer)("MaxSearchResults", Me._MaxSearchResults)
            values.ReadValue(Of Boolean)("AllowAdminSyncFolder", Me._AllowAdminSyncFolder)
            values.ReadValue(Of Boolean)("AllowEmailMe", Me._AllowEmailMe)
            values.ReadValue(Of Boolean)("UseGraveYard", Me._UseGraveYard)
            values.ReadValue(Of Boolean)("UsePageGuide", Me._UsePageGuide)
            values.ReadValue(Of Boolean)("MoveKeepOldPermissions", Me._MoveKeepOldPermissions)
            values.ReadValue(Of String)("NotificationsFromAddress", Me._NotificationsFromAddress)
            values.ReadValue(Of Integer)("ThumbnailWidth", Me._ThumbnailWidth)
            values.ReadValue(Of Integer)("ThumbnailHeight", Me._ThumbnailHeight)

            ' Follows the same Enum.Parse rule as the constructor. A bad name throws here after
            ' the fields above have already been overwritten, leaving the instance partly
            ' imported.
            If values.ContainsKey("ThumbnailType") Then
                Me._ThumbnailType = CType([Enum].Parse(GetType(ThumbnailType), CStr(values("ThumbnailType"))), ThumbnailType)
            End If

            values.ReadValue(Of Boolean)("EnableCustomThumbnails", Me._EnableCustomThumbnails)
            values.ReadValue(Of Boolean)("SecureThumbnails", Me._SecureThumbnails)
            values.ReadValue(Of Boolean)("EnableThumbnails", Me._EnableThumbnails)
            values.ReadValue(Of String)("ThumbnailFormat", Me._ThumbnailFormat)

            values.ReadValue(Of Boolean)("EnableMailing", Me.EnableMailing)
            values.ReadValue(Of Boolean)("EnableMailAttachment", Me.EnableMailAttachment)
            values.ReadValue(Of Boolean)("EnableMailLink", Me.EnableMailLink)
            values.ReadValue(Of Boolean)("MailUserCanChangeAvailability", Me.MailUserCanChangeAvailability)
            values.ReadValue(Of Integer)("MailLinkDefaultDuration", Me.MailLinkDefaultDuration)
            values.ReadValue(Of String)("MailLinkDefaultDurationMeasure", Me.MailLinkDefaultDurationMeasure)
            values.ReadValue(Of Integer)("MailLinkDefaultDownloads", Me.MailLinkDefaultDownloads)
            values.ReadValue(Of Boolean)("MailLinkShowUsers", Me.MailLinkShowUsers)
            values.ReadValue(Of Boolean)("MailLinkShowRoles", Me.MailLinkShowRoles)
            values.ReadValue(Of Boolean)("MailLinkShowFree", Me.MailLinkShowFree)
            values.ReadValue(Of Boolean)("MailUseAdminSender", Me.MailUseAdminSender)
            values.ReadValue(Of Integer)("WebDAVCookieTimeout", Me.WebDAVCookieTimeout)

        End Sub

        ''' <summary>
        ''' Writes the key/value pairs held by the table itself rather than reading properties, so a
        ''' property changed without UpdateSettings is exported with its earlier value. The element
        ''' names match the keys that ReadXml looks up, which gives a round trip for the keys
        ''' ReadXml handles.
        ''' </summary>
        Public Overloads Sub WriteXml(ByVal writer As XmlWriter)
            writer.WriteStartElement("PortalSettings")

            For Each key As String In Me.Keys
                Dim property_name As String = key.ToLower
                Select Case property_name
                    ' WebDAVPermissions is stored as role ids and is exported in the form returned
                    ' by DMXSerializer.RoleIdStringToRoles for this portal; ReadXml does not read
                    ' this key back.
                    Case "webdavpermissions"
                        writer.WriteElementString(key, DMXSerializer.RoleIdStringToRoles(Me.PortalId, Me.Item(key)))
                    Case Else
                        writer.WriteElementString(key, Me.Item(key))
                End Select
            Next

            writer.WriteEndElement()
        End Sub

#End Region

    End Class

#End Region

End Namespace
