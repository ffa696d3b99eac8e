' Holds the DMX module's settings for one portal as typed properties, backed by a key/value table
' inherited from DMXSettingsTable, along with the portal's paths, its default module and tab, and
' a default alias. The constructor loads the portal record, derives the home and upload paths
' (creating the upload folder), copies stored values into fields, and takes two XML snapshots of
' the result. GetPortalSettings serves one instance per portal from DataCache. UpdateSettings
' writes every property back as text, saves, and re-caches that instance. GetProperty exposes the
' values to DotNetNuke token replacement, and ReadXml and WriteXml move settings in and out of
' XML.
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Framework
Imports System.Runtime.Serialization
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Tokens
Imports DotNetNuke.Common.Utilities.XmlUtils
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.ModuleCache
Imports Welnovel.DNN.Modules.DMX.Services.Thumbnails
Imports System.Globalization
Imports DotNetNuke
Imports DotNetNuke.Common

Namespace Common.Settings


	''' <summary>
	''' The PortalSettings object is used in the app layer for the DMX settings of a portal.
	''' </summary>
	<Serializable()>
	Public Class PortalSettings
		Inherits DMXSettingsTable
		Implements IPropertyAccess

#Region " Private Members "

		''' <summary>
		''' Filled lazily by the Portal property. The constructor loads its own PortalInfo and does
		''' not store it here.
		''' </summary>
		Private _Portal As PortalInfo
		''' <summary>
		''' Virtual upload path, set once in the constructor from HomeDirectoryPath.
		''' </summary>
		Private _uploadPath As String = ""
		''' <summary>
		''' Physical upload folder. UploadMapPath appends a trailing backslash to this field the
		''' first time it is read, and the field keeps it.
		''' </summary>
		Private _uploadMapPath As String = ""
		''' <summary>
		''' Stays -1 unless a stored Versions value is read or the property is set.
		''' </summary>
		Private _Versions As Integer = -1
		''' <summary>
		''' Physical home folder, built in the constructor before the "~/" prefix is added to
		''' _homeDirectoryPath.
		''' </summary>
		Private _homeDirectoryMapPath As String = ""
		''' <summary>
		''' Application-relative home path, which starts with "~/" once the constructor finishes.
		''' </summary>
		Private _homeDirectoryPath As String = ""
		''' <summary>
		''' Values below 1 make the DefaultDMXModuleId getter look up a module instance and persist
		''' its id.
		''' </summary>
		Private _defaultDMXModuleId As Integer = -1
		''' <summary>
		''' Remains -1 when the tab lookup in the constructor throws. Nothing outside the
		''' constructor sets it.
		''' </summary>
		Private _defaultDMXTabId As Integer = -1
		''' <summary>
		''' Attribute form (this field) and element form (next field) of the settings as XML. Both
		''' are built once in the constructor, and later property changes or ReadXml do not rebuild
		''' them.
		''' </summary>
		Private _xmlAttr As String = ""
		Private _xml As String = ""
		''' <summary>
		''' Overwritten in the constructor with the portal's default language.
		''' </summary>
		Private _defaultLocale As String = "en-US"
		''' <summary>
		''' An empty value makes the DefaultPortalAlias getter resolve an alias from the current
		''' request or from the portal's alias list.
		''' </summary>
		Private _defaultPortalAlias As String = ""

#End Region

#Region " Constructors "

		''' <summary>
		''' Create a new PortalSettings object
		''' </summary>
		Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
			' Deserialization path: only base class state comes from info. Visual Basic runs this
			' class's field initializers after the base call, so the fields declared here hold
			' their initializer values.
			MyBase.New(info, context)
		End Sub

		''' <summary>
		''' Create a new PortalSettings object
		''' </summary>
		Public Sub New(ByVal PortalId As Integer)
			' The base is built for this portal id before any value is read from it below.
			MyBase.New(PortalId)

			' Loads the portal record only for its language and home directory. It is not kept in
			' _Portal.
			Dim c As New PortalController
			Dim objPortal As PortalInfo = c.GetPortal(PortalId)
			' Replaces the "en-US" initializer with the portal's configured language, which
			' DefaultLocale returns.
			_defaultLocale = objPortal.DefaultLanguage

			_homeDirectoryPath = objPortal.HomeDirectory
			_homeDirectoryMapPath = DotNetNuke.Common.Globals.ApplicationMapPath
			' The physical path uses the raw HomeDirectory with forward slashes turned into
			' backslashes, so it is taken before the "~/" prefix below is added. Example:
			' "Portals/0" becomes "Portals\0" and is combined under the application map path.
			_homeDirectoryMapPath = IO.Path.Combine(_homeDirectoryMapPath, _homeDirectoryPath.Replace("/", "\"))

			' Prefixes only when missing, so a value that already starts with "~/" is not doubled.
			If Not _homeDirectoryPath.StartsWith("~/") Then
				_homeDirectoryPath = "~/" & _homeDirectoryPath
			End If

			' The field initializers are the values in place before each ReadValue call. Each call
			' reads one stored key into the field or property passed to it.
			Me.ReadValue("Versions", _Versions)
			Me.ReadValue("LockDuration", _LockDuration)
			Me.ReadValue("PermissionsOnlyByAdmin", _PermissionsOnlyByAdmin)
			Me.ReadValue("HidePermissionsWhenNoPermissions", _HidePermissionsWhenNoPermissions)
			' Read before the tab lookup below. That lookup calls the DefaultDMXModuleId getter,
			' which may run its own module search when the stored id is below 1.
			Me.ReadValue("DefaultDMXModuleId", _defaultDMXModuleId)
			Me.ReadValue("WebDavHardDelete", _WebDavHardDelete)
			Me.ReadValue("SearchProvider", _SearchProvider)
			Me.ReadValue("StorageProvider", _StorageProvider)
			Me.ReadValue("UploadProvider", _UploadProvider)
			Me.ReadValue("RemarksAsHtml", _RemarksAsHtml)
			Me.ReadValue("ShowEarlyFinish", _ShowEarlyFinish)
			Me.ReadValue("EmailInterval", _EmailInterval)
			Me.ReadValue("Notifications", _Notifications)
			Me.ReadValue("NotificationsFromAddress", NotificationsFromAddress)
			Me.ReadValue("AuditEmail", _AuditEmail)
			Me.ReadValue("QuickSearchTitleOnly", _QuickSearchTitleOnly)
			Me.ReadValue("IsInitialized", _IsInitialized)
			Me.ReadValue("DefaultPortalAlias", _defaultPortalAlias)
			Me.ReadValue("MaxSearchResults", _MaxSearchResults)
			Me.ReadValue("AllowAdminSyncFolder", _AllowAdminSyncFolder)
			Me.ReadValue("AllowEmailMe", _AllowEmailMe)
			Me.ReadValue("UseGraveYard", _UseGraveYard)
			Me.ReadValue("UsePageGuide", _UsePageGuide)
			Me.ReadValue("MoveKeepOldPermissions", _MoveKeepOldPermissions)
			Me.ReadValue("ThumbnailWidth", _ThumbnailWidth)
			Me.ReadValue("ThumbnailHeight", _ThumbnailHeight)

			' The thumbnail type is stored as text and parsed with Enum.Parse. This overload is
			' case-sensitive and throws ArgumentException for text that is neither a member name
			' nor a number, so a bad stored value stops construction.
			If Me.ContainsKey("ThumbnailType") Then
				_ThumbnailType = CType([Enum].Parse(GetType(ThumbnailType), Me.Item("ThumbnailType")), ThumbnailType)
			End If

			Me.ReadValue("EnableCustomThumbnails", _EnableCustomThumbnails)
			Me.ReadValue("SecureThumbnails", _SecureThumbnails)
			Me.ReadValue("EnableThumbnails", _EnableThumbnails)
			Me.ReadValue("ThumbnailFormat", _ThumbnailFormat)

			' Gets the tab id from the data provider for the default module. Any exception is
			' swallowed, and _defaultDMXTabId stays -1.
			Try
				_defaultDMXTabId = DataProvider.Instance().GetModuleTabId(DefaultDMXModuleId)
			Catch ex As Exception
			End Try

			' These WebDAV and mail values are read after the tab lookup but before both XML
			' snapshots, so the snapshots include them.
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

			' The upload folder sits at DMX\Upload under the physical home folder and is created
			' here if missing, so building the settings touches the file system.
			_uploadMapPath = IO.Path.Combine(HomeDirectoryMapPath, "DMX\Upload")

			If Not IO.Directory.Exists(_uploadMapPath) Then
				IO.Directory.CreateDirectory(_uploadMapPath)
			End If

			' Appends "/DMX/Upload/" to the "~/"-prefixed home path.
			_uploadPath = HomeDirectoryPath & "/DMX/Upload/"

			' Element form: one child element per setting inside dmxportal, later returned by
			' Xml(False). Reading DefaultPortalAlias here may resolve and keep an alias as a side
			' effect.
			Dim b As New Text.StringBuilder

			b.Append("<dmxportal>")
			Globals.AddElement(b, "portalid", Me.PortalId.ToString)
			Globals.AddElement(b, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
			Globals.AddElement(b, "hidepermissionswhennopermissions", HidePermissionsWhenNoPermissions.ToString)
			Globals.AddElement(b, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
			Globals.AddElement(b, "defaultdmxtabid", DefaultDMXTabId.ToString)
			Globals.AddElement(b, "enablewebdav", EnableWebDAV.ToString)
			Globals.AddElement(b, "webdavharddelete", WebDavHardDelete.ToString)
			Globals.AddElement(b, "searchprovider", SearchProvider)
			Globals.AddElement(b, "storageprovider", StorageProvider)
			Globals.AddElement(b, "uploadprovider", UploadProvider)
			Globals.AddElement(b, "remarksashtml", RemarksAsHtml.ToString)
			Globals.AddElement(b, "showearlyfinish", ShowEarlyFinish.ToString)
			Globals.AddElement(b, "emailinterval", EmailInterval.ToString)
			' portalalias and defaultportalalias both carry the same DefaultPortalAlias value.
			Globals.AddElement(b, "portalalias", Me.DefaultPortalAlias)
			Globals.AddElement(b, "notifications", Notifications.ToString)
			Globals.AddElement(b, "notificationsfromaddress", NotificationsFromAddress)
			Globals.AddElement(b, "auditemail", AuditEmail)
			Globals.AddElement(b, "quicksearchtitleonly", QuickSearchTitleOnly.ToString)
			Globals.AddElement(b, "defaultportalalias", DefaultPortalAlias)
			Globals.AddElement(b, "maxsearchresults", MaxSearchResults.ToString)
			Globals.AddElement(b, "allowadminsyncfolder", AllowAdminSyncFolder.ToString)
			Globals.AddElement(b, "allowemailme", AllowEmailMe.ToString)
			Globals.AddElement(b, "usegraveyard", UseGraveYard.ToString)
			Globals.AddElement(b, "includeallusersbydefault", IncludeAllUsersByDefault.ToString)
			Globals.AddElement(b, "movekeepoldpermissions", MoveKeepOldPermissions.ToString)
			Globals.AddElement(b, "thumbnailwidth", ThumbnailWidth.ToString)
			Globals.AddElement(b, "thumbnailheight", ThumbnailHeight.ToString)
			Globals.AddElement(b, "thumbnailtype", ThumbnailType.ToString)
			Globals.AddElement(b, "enablecustomthumbnails", EnableCustomThumbnails.ToString)
			Globals.AddElement(b, "securethumbnails", SecureThumbnails.ToString)
			Globals.AddElement(b, "enablethumbnails", EnableThumbnails.ToString)
			Globals.AddElement(b, "thumbnailformat", ThumbnailFormat)
			Globals.AddElement(b, "enablemailing", EnableMailing.ToString)
			Globals.AddElement(b, "enablemailattachment", EnableMailAttachment.ToString)
			Globals.AddElement(b, "enablemaillink", EnableMailLink.ToString)
			Globals.AddElement(b, "mailusercanchangeavailability", MailUserCanChangeAvailability.ToString)
			Globals.AddElement(b, "maillinkdefaultduration", MailLinkDefaultDuration.ToString)
			Globals.AddElement(b, "maillinkdefaultdurationmeasure", MailLinkDefaultDurationMeasure)
			Globals.AddElement(b, "maillinkdefaultdownloads", MailLinkDefaultDownloads.ToString)
			Globals.AddElement(b, "maillinkshowusers", MailLinkShowUsers.ToString)
			Globals.AddElement(b, "maillinkshowroles", MailLinkShowRoles.ToString)
			Globals.AddElement(b, "maillinkshowfree", MailLinkShowFree.ToString)
			Globals.AddElement(b, "mailuseadminsender", MailUseAdminSender.ToString)
			b.Append("</dmxportal>")

			' Kept for Xml(False).
			_xml = b.ToString

			' Attribute form: the same names and values as attributes of a self-closing dmxportal
			' element, returned by Xml(True).
			b = New Text.StringBuilder

			b.Append("<dmxportal")
			Globals.AddAttribute(b, "portalid", Me.PortalId.ToString)
			Globals.AddAttribute(b, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
			Globals.AddAttribute(b, "hidepermissionswhennopermissions", HidePermissionsWhenNoPermissions.ToString)
			Globals.AddAttribute(b, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
			Globals.AddAttribute(b, "defaultdmxtabid", DefaultDMXTabId.ToString)
			Globals.AddAttribute(b, "enablewebdav", EnableWebDAV.ToString)
			Globals.AddAttribute(b, "webdavharddelete", WebDavHardDelete.ToString)
			Globals.AddAttribute(b, "searchprovider", SearchProvider)
			Globals.AddAttribute(b, "storageprovider", StorageProvider)
			Globals.AddAttribute(b, "uploadprovider", UploadProvider)
			Globals.AddAttribute(b, "remarksashtml", RemarksAsHtml.ToString)
			Globals.AddAttribute(b, "showearlyfinish", ShowEarlyFinish.ToString)
			Globals.AddAttribute(b, "emailinterval", EmailInterval.ToString)
			Globals.AddAttribute(b, "portalalias", Me.DefaultPortalAlias)
			Globals.AddAttribute(b, "notifications", Notifications.ToString)
			Globals.AddAttribute(b, "notificationsfromaddress", NotificationsFromAddress)
			Globals.AddAttribute(b, "auditemail", AuditEmail)
			Globals.AddAttribute(b, "quicksearchtitleonly", QuickSearchTitleOnly.ToString)
			Globals.AddAttribute(b, "defaultportalalias", DefaultPortalAlias)
			Globals.AddAttribute(b, "maxsearchresults", MaxSearchResults.ToString)
			Globals.AddAttribute(b, "allowadminsyncfolder", AllowAdminSyncFolder.ToString)
			Globals.AddAttribute(b, "allowemailme", AllowEmailMe.ToString)
			Globals.AddAttribute(b, "usegraveyard", UseGraveYard.ToString)
			Globals.AddAttribute(b, "includeallusersbydefault", IncludeAllUsersByDefault.ToString)
			Globals.AddAttribute(b, "movekeepoldpermissions", MoveKeepOldPermissions.ToString)
			Globals.AddAttribute(b, "thumbnailwidth", ThumbnailWidth.ToString)
			Globals.AddAttribute(b, "thumbnailheight", ThumbnailHeight.ToString)
			Globals.AddAttribute(b, "thumbnailtype", ThumbnailType.ToString)
			Globals.AddAttribute(b, "enablecustomthumbnails", EnableCustomThumbnails.ToString)
			Globals.AddAttribute(b, "securethumbnails", SecureThumbnails.ToString)
			Globals.AddAttribute(b, "enablethumbnails", EnableThumbnails.ToString)
			Globals.AddAttribute(b, "thumbnailformat", ThumbnailFormat)
			Globals.AddAttribute(b, "enablemailing", EnableMailing.ToString)
			Globals.AddAttribute(b, "enablemailattachment", EnableMailAttachment.ToString)
			Globals.AddAttribute(b, "enablemaillink", EnableMailLink.ToString)
			Globals.AddAttribute(b, "mailusercanchangeavailability", MailUserCanChangeAvailability.ToString)
			Globals.AddAttribute(b, "maillinkdefaultduration", MailLinkDefaultDuration.ToString)
			Globals.AddAttribute(b, "maillinkdefaultdurationmeasure", MailLinkDefaultDurationMeasure)
			Globals.AddAttribute(b, "maillinkdefaultdownloads", MailLinkDefaultDownloads.ToString)
			Globals.AddAttribute(b, "maillinkshowusers", MailLinkShowUsers.ToString)
			Globals.AddAttribute(b, "maillinkshowroles", MailLinkShowRoles.ToString)
			Globals.AddAttribute(b, "maillinkshowfree", MailLinkShowFree.ToString)
			Globals.AddAttribute(b, "mailuseadminsender", MailUseAdminSender.ToString)
			' Ends the tag as self-closing, with no child content.
			b.Append(" />")

			_xmlAttr = b.ToString

		End Sub

#End Region

#Region " Public Constants "

		''' <summary>
		''' Returns the cached instance for the portal, or builds one and caches it under CacheKey.
		''' A miss (the first call, or after the entry is removed) runs the full constructor,
		''' including folder creation and the module, tab and alias lookups.
		''' </summary>
		Public Shared Function GetPortalSettings(ByVal PortalId As Integer) As PortalSettings

			Dim objDmxSettings As PortalSettings = DirectCast(DataCache.GetCache(CacheKey(PortalId)), PortalSettings)

			If objDmxSettings Is Nothing Then
				objDmxSettings = New PortalSettings(PortalId)
				DataCache.SetCache(CacheKey(PortalId), objDmxSettings)
			End If

			Return objDmxSettings

		End Function

		''' <summary>
		''' Example: portal 3 gives "DMXSettingsPortal3". UpdateSettings uses the same key to
		''' re-cache.
		''' </summary>
		Public Shared Function CacheKey(ByVal PortalId As Integer) As String
			Return "DMXSettingsPortal" & PortalId.ToString
		End Function

#End Region

#Region " DMXSettingsTable Members "

		''' <summary>
		''' The Prefix for this collection
		''' </summary>
		''' <value>The prefix for this collection</value>
		Public Overrides ReadOnly Property SettingPrefix() As String
			Get
				Return ""
			End Get
		End Property

		''' <summary>Returns the list of keys that are managed by this settings table</summary>
		Public Overrides ReadOnly Property ManagedKeys() As String()
			Get
				' Includes WebDAVPermissions and UploadControl, which have no typed property in
				' this class, alongside every key that UpdateSettings writes.
				Return New String() {"Versions", "LockDuration", "PermissionsOnlyByAdmin", "HidePermissionsWhenNoPermissions", "DefaultDMXModuleId", "EnableWebDAV", "WebDavHardDelete", _
					"WebDAVPermissions", "SearchProvider", "StorageProvider", "UploadProvider", "RemarksAsHtml", "ShowEarlyFinish", "EmailInterval", "Notifications", "AuditEmail", _
					"QuickSearchTitleOnly", "UploadControl", "IsInitialized", "DefaultPortalAlias", "MaxSearchResults", "AllowAdminSyncFolder", "AllowEmailMe", "UseGraveYard", _
					"NotificationsFromAddress", "ThumbnailWidth", "ThumbnailHeight", "ThumbnailType", "EnableCustomThumbnails", "SecureThumbnails", "EnableThumbnails", "ThumbnailFormat", _
					"EnableMailing", "EnableMailAttachment", "EnableMailLink", "MailUserCanChangeAvailability", "MailLinkDefaultDuration", "MailLinkDefaultDurationMeasure", "MailLinkDefaultDownloads", _
					"MailLinkShowUsers", "MailLinkShowRoles", "MailLinkShowFree", "MailUseAdminSender", _
					"UsePageGuide", "MoveKeepOldPermissions", "WebDAVCookieTimeout", "IncludeAllUsersByDefault"}

			End Get

		End Property

#End Region

#Region " DMXPortalSettings Members "

		''' <summary>fores the settings to be persisted to the data layer</summary>
		Public Overrides Sub UpdateSettings()
			' Values become text through ToString. Booleans become "True" or "False", LockDuration
			' becomes a TimeSpan string such as "12:00:00" for the default 12 hours, and
			' ThumbnailType becomes its member name, which the constructor's Enum.Parse reads
			' back. The DefaultDMXModuleId getter may itself call SaveSettings before this line
			' finishes.
			SetSetting("Versions", Versions.ToString)
			SetSetting("LockDuration", LockDuration.ToString)
			SetSetting("PermissionsOnlyByAdmin", PermissionsOnlyByAdmin.ToString)
			SetSetting("HidePermissionsWhenNoPermissions", HidePermissionsWhenNoPermissions.ToString)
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
			' Reading DefaultPortalAlias may resolve an alias, so an empty stored alias can be
			' replaced by a looked-up one on save.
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

			' SaveSettings runs only after every SetSetting. The cache is then pointed at this
			' instance, so GetPortalSettings returns it.
			SaveSettings()

			DataCache.SetCache(CacheKey(PortalId), Me)

		End Sub

		''' <summary>
		''' Default lock length: 12 hours, 0 minutes, 0 seconds.
		''' </summary>
		Private _LockDuration As New TimeSpan(12, 0, 0)

		''' <summary>
		''' The Duration to keep a resource locked
		''' </summary>
		Public Property LockDuration() As TimeSpan
			Get
				Return _LockDuration
			End Get
			Set(ByVal Value As TimeSpan)
				_LockDuration = Value
			End Set
		End Property

		Private _PermissionsOnlyByAdmin As Boolean = False

		''' <summary>
		''' Determines whether permissions can only be set by Administrators
		''' </summary>
		Public Property PermissionsOnlyByAdmin() As Boolean
			Get
				Return _PermissionsOnlyByAdmin
			End Get
			Set(ByVal Value As Boolean)
				_PermissionsOnlyByAdmin = Value
			End Set
		End Property

		Private _HidePermissionsWhenNoPermissions As Boolean = True

		''' <summary>
		''' Whether Permissions should be hidden from users with no permissions on the resource
		''' </summary>
		Public Property HidePermissionsWhenNoPermissions() As Boolean
			Get
				Return _HidePermissionsWhenNoPermissions
			End Get
			Set(ByVal Value As Boolean)
				_HidePermissionsWhenNoPermissions = Value
			End Set
		End Property

		Private _EnableWebDAV As Boolean = True

		''' <summary>
		''' Whether WevDAV Editing is enabled
		''' </summary>
		Public Property EnableWebDAV() As Boolean
			Get
				Return _EnableWebDAV
			End Get
			Set(ByVal Value As Boolean)
				_EnableWebDAV = Value
			End Set
		End Property

		Private _WebDavHardDelete As Boolean = True

		''' <summary>
		''' Determines whether sub-folders and their contents are deleted along with parent folders
		''' </summary>
		Public Property WebDavHardDelete() As Boolean
			Get
				Return _WebDavHardDelete
			End Get
			Set(ByVal Value As Boolean)
				_WebDavHardDelete = Value
			End Set
		End Property

		''' <summary>
		''' Provider settings hold plain names as strings. These defaults stand until stored values
		''' are read.
		''' </summary>
		Private _SearchProvider As String = "LuceneSearchProvider"

		Public Property SearchProvider() As String
			Get
				Return _SearchProvider
			End Get
			Set(ByVal Value As String)
				_SearchProvider = Value
			End Set
		End Property

		Private _StorageProvider As String = "FileStorageProvider"

		Public Property StorageProvider() As String
			Get
				Return _StorageProvider
			End Get
			Set(ByVal Value As String)
				_StorageProvider = Value
			End Set
		End Property

		Private _UploadProvider As String = "RadUploadProvider"

		Public Property UploadProvider() As String
			Get
				Return _UploadProvider
			End Get
			Set(ByVal Value As String)
				_UploadProvider = Value
			End Set
		End Property

		Private _RemarksAsHtml As Boolean = False

		''' <summary>
		''' whether remarks should be displayed as HTML
		''' </summary>
		Public Property RemarksAsHtml() As Boolean
			Get
				Return _RemarksAsHtml
			End Get
			Set(ByVal Value As Boolean)
				_RemarksAsHtml = Value
			End Set
		End Property

		Private _ShowEarlyFinish As Boolean = True

		''' <summary>
		''' Whether Workflow Early Finish is enabled
		''' </summary>
		Public Property ShowEarlyFinish() As Boolean
			Get
				Return _ShowEarlyFinish
			End Get
			Set(ByVal Value As Boolean)
				_ShowEarlyFinish = Value
			End Set
		End Property

		Private _EmailInterval As Integer = 30

		Public Property EmailInterval() As Integer
			Get
				Return _EmailInterval
			End Get
			Set(ByVal Value As Integer)
				_EmailInterval = Value
			End Set
		End Property

		Private _Notifications As Boolean = True

		''' <summary>
		''' Whether notifications are sent
		''' </summary>
		Public Property Notifications() As Boolean
			Get
				Return _Notifications
			End Get
			Set(ByVal Value As Boolean)
				_Notifications = Value
			End Set
		End Property

		Private _AuditEmail As String = ""

		''' <summary>
		''' Email address to audit
		''' </summary>
		Public Property AuditEmail() As String
			Get
				Return _AuditEmail
			End Get

			Set(ByVal Value As String)
				_AuditEmail = Value
			End Set
		End Property

		Private _QuickSearchTitleOnly As Boolean = False

		Public Property QuickSearchTitleOnly() As Boolean
			Get
				Return _QuickSearchTitleOnly
			End Get

			Set(ByVal Value As Boolean)
				_QuickSearchTitleOnly = Value
			End Set
		End Property

		Private _IsInitialized As Boolean = False

		Public Property IsInitialized() As Boolean
			Get
				Return _IsInitialized
			End Get

			Set(ByVal Value As Boolean)
				_IsInitialized = Value
			End Set
		End Property

		Private _MaxSearchResults As Integer = 100

		Public Property MaxSearchResults() As Integer
			Get
				Return _MaxSearchResults
			End Get

			Set(ByVal Value As Integer)
				_MaxSearchResults = Value
			End Set
		End Property

		Private _AllowAdminSyncFolder As Boolean = False

		''' <summary>
		''' Allows permitted users to sync entire DMX structure with file system
		''' </summary>
		Public Property AllowAdminSyncFolder() As Boolean
			Get
				Return _AllowAdminSyncFolder
			End Get

			Set(ByVal Value As Boolean)
				_AllowAdminSyncFolder = Value
			End Set
		End Property

		Private _AllowEmailMe As Boolean = True

		''' <summary>
		''' Whether, by default users can email links to themselves
		''' </summary>
		Public Property AllowEmailMe() As Boolean
			Get
				Return _AllowEmailMe
			End Get
			Set(ByVal Value As Boolean)
				_AllowEmailMe = Value
			End Set
		End Property

		Private _UseGraveYard As Boolean = True

		''' <summary>
		''' Whether items then to be copied when deleted
		''' </summary>
		Public Property UseGraveYard() As Boolean
			Get
				Return _UseGraveYard
			End Get
			Set(ByVal value As Boolean)
				_UseGraveYard = value
			End Set
		End Property

		''' <summary>
		''' Empty by default. Nothing in this class substitutes another address when it is blank.
		''' </summary>
		Private _NotificationsFromAddress As String = ""

		''' <summary>
		''' Account that sends notifications for moderation. Eg. When a user submits a file. Default to the portal email if left blank.
		''' </summary>
		Public Property NotificationsFromAddress() As String
			Get
				Return _NotificationsFromAddress
			End Get
			Set(ByVal value As String)
				_NotificationsFromAddress = value
			End Set
		End Property

		Private _UsePageGuide As Boolean = False

		''' <summary>
		''' Whether users are prompted for handholding in DMX
		''' </summary>
		Public Property UsePageGuide() As Boolean
			Get
				Return _UsePageGuide
			End Get
			Set(ByVal value As Boolean)
				_UsePageGuide = value
			End Set
		End Property

		Private _MoveKeepOldPermissions As Boolean = True

		''' <summary>
		''' Whether users keep old permissions when they move/copy
		''' </summary>
		Public Property MoveKeepOldPermissions() As Boolean
			Get
				Return _MoveKeepOldPermissions
			End Get
			Set(ByVal value As Boolean)
				_MoveKeepOldPermissions = value
			End Set
		End Property

		Private _WebDAVCookieTimeout As Integer = 1

		''' <summary>
		''' The timeout of a WebDAV cookie
		''' </summary>
		Public Property WebDAVCookieTimeout() As Integer
			Get
				Return _WebDAVCookieTimeout
			End Get
			Set(ByVal value As Integer)
				_WebDAVCookieTimeout = value
			End Set
		End Property

		Private _IncludeAllUsersByDefault As Boolean = True

		''' <summary>
		''' Whether Dot Admin will include all users by default when defining roles.
		''' </summary>
		Public Property IncludeAllUsersByDefault() As Boolean
			Get
				Return _IncludeAllUsersByDefault
			End Get
			Set(ByVal value As Boolean)
				_IncludeAllUsersByDefault = value
			End Set
		End Property

#End Region

#Region " Links Members "

		''' <summary>
		''' Thumbnails default to 80 by 80.
		''' </summary>
		Private _ThumbnailWidth As Integer = 80

		''' <summary>
		''' Width of the various views of items in Files Manager.
		''' </summary>
		Public Property ThumbnailWidth() As Integer
			Get
				Return _ThumbnailWidth
			End Get
			Set(ByVal Value As Integer)
				_ThumbnailWidth = Value
			End Set
		End Property

		Private _ThumbnailHeight As Integer = 80

		''' <summary>
		''' Height of the various views of items in Files Manager.
		''' </summary>
		Public Property ThumbnailHeight() As Integer
			Get
				Return _ThumbnailHeight
			End Get
			Set(ByVal Value As Integer)
				_ThumbnailHeight = Value
			End Set
		End Property

		''' <summary>
		''' Defaults to Shrink. GetProperty reports this as the enum's integer value, while the XML
		''' snapshots and stored settings use the member name.
		''' </summary>
		Private _ThumbnailType As ThumbnailType = ThumbnailType.Shrink

		''' <summary>
		''' How thumbnails are fitted to their size.
		''' </summary>
		Public Property ThumbnailType() As ThumbnailType
			Get
				Return _ThumbnailType
			End Get
			Set(ByVal Value As ThumbnailType)
				_ThumbnailType = Value
			End Set
		End Property

		Private _EnableCustomThumbnails As Boolean = True

		''' <summary>
		''' Whether custom thumbnails are enabled.
		''' </summary>
		Public Property EnableCustomThumbnails() As Boolean
			Get
				Return _EnableCustomThumbnails
			End Get
			Set(ByVal Value As Boolean)
				_EnableCustomThumbnails = Value
			End Set
		End Property

		Private _SecureThumbnails As Boolean = False

		''' <summary>
		''' Whether thumbnails are secured.
		''' </summary>
		Public Property SecureThumbnails() As Boolean
			Get
				Return _SecureThumbnails
			End Get
			Set(ByVal Value As Boolean)
				_SecureThumbnails = Value
			End Set
		End Property

		Private _EnableThumbnails As Boolean = True

		''' <summary>
		''' Whether thumbnails are enabled.
		''' </summary>
		Public Property EnableThumbnails() As Boolean
			Get
				Return _EnableThumbnails
			End Get
			Set(ByVal Value As Boolean)
				_EnableThumbnails = Value
			End Set
		End Property

		Private _ThumbnailFormat As String = "File.Jpg"

		''' <summary>
		''' Format of the thumbnails.
		''' </summary>
		Public Property ThumbnailFormat() As String
			Get
				Return _ThumbnailFormat
			End Get
			Set(ByVal Value As String)
				_ThumbnailFormat = Value
			End Set
		End Property

		Private _EnableMailing As Boolean = False

		''' <summary>
		''' Whether this portal has mailing enabled
		''' </summary>
		Public Property EnableMailing() As Boolean
			Get
				Return _EnableMailing
			End Get
			Set(ByVal Value As Boolean)
				_EnableMailing = Value
			End Set
		End Property

		Private _EnableMailAttachment As Boolean = True

		''' <summary>
		''' Whether this portal allows mail attachments
		''' </summary>
		Public Property EnableMailAttachment() As Boolean
			Get
				Return _EnableMailAttachment
			End Get
			Set(ByVal Value As Boolean)
				_EnableMailAttachment = Value
			End Set
		End Property

		Private _EnableMailLink As Boolean = True

		''' <summary>
		''' Whether this portal allows shortcut links
		''' </summary>
		Public Property EnableMailLink() As Boolean
			Get
				Return _EnableMailLink
			End Get
			Set(ByVal Value As Boolean)
				_EnableMailLink = Value
			End Set
		End Property

		Private _MailUserCanChangeAvailability As Boolean = False

		''' <summary>
		''' Whether users can change the expiry date of mail links
		''' </summary>
		Public Property MailUserCanChangeAvailability() As Boolean
			Get
				Return _MailUserCanChangeAvailability
			End Get
			Set(ByVal Value As Boolean)
				_MailUserCanChangeAvailability = Value
			End Set
		End Property

		Private _MailLinkDefaultDuration As Integer = 3

		''' <summary>
		''' Default time for an exiring mail link
		''' </summary>
		Public Property MailLinkDefaultDuration() As Integer
			Get
				Return _MailLinkDefaultDuration
			End Get
			Set(ByVal Value As Integer)
				_MailLinkDefaultDuration = Value
			End Set
		End Property

		Private _MailLinkDefaultDurationMeasure As String = "w"

		''' <summary>
		''' Default time measure for an expiring mail link
		''' </summary>
		Public Property MailLinkDefaultDurationMeasure() As String
			Get
				Return _MailLinkDefaultDurationMeasure
			End Get
			Set(ByVal Value As String)
				_MailLinkDefaultDurationMeasure = Value
			End Set
		End Property

		Private _MailLinkDefaultDownloads As Integer = 3

		''' <summary>
		''' Default number of downloads for an expiring mail link
		''' </summary>
		Public Property MailLinkDefaultDownloads() As Integer
			Get
				Return _MailLinkDefaultDownloads
			End Get
			Set(ByVal Value As Integer)
				_MailLinkDefaultDownloads = Value
			End Set
		End Property

		Private _MailLinkShowUsers As Boolean = False

		''' <summary>
		''' Whether to show users in the mailing list.
		''' </summary>
		Public Property MailLinkShowUsers() As Boolean
			Get
				Return _MailLinkShowUsers
			End Get
			Set(ByVal value As Boolean)
				_MailLinkShowUsers = value
			End Set
		End Property

		Private _MailLinkShowRoles As Boolean = False

		''' <summary>
		''' Whether to show Roles in the mailing list.
		''' </summary>
		Public Property MailLinkShowRoles() As Boolean
			Get
				Return _MailLinkShowRoles
			End Get
			Set(ByVal value As Boolean)
				_MailLinkShowRoles = value
			End Set
		End Property

		Private _MailLinkShowFree As Boolean = False

		''' <summary>
		''' Whether to show free text.
		''' </summary>
		Public Property MailLinkShowFree() As Boolean
			Get
				Return _MailLinkShowFree
			End Get
			Set(ByVal value As Boolean)
				_MailLinkShowFree = value
			End Set
		End Property

		Private _MailUseAdminSender As Boolean = False

		''' <summary>
		''' Whether mail links will use administrator sender information instead of the original uploader.
		''' </summary>
		Public Property MailUseAdminSender() As Boolean
			Get
				Return _MailUseAdminSender
			End Get
			Set(ByVal value As Boolean)
				_MailUseAdminSender = value
			End Set
		End Property

#End Region

#Region " DotNetNuke Settings "

		''' <summary>
		''' Returns the DotNetNuke.PortalInfo of this portal
		''' </summary>
		''' <value>DotNetNuke.PortalInfo.</value>
		Public ReadOnly Property Portal() As PortalInfo
			Get
				' Loaded on first access and kept for later calls. GetProperty cases such as
				' currency, email and hometabid read through here.
				If _Portal Is Nothing Then
					_Portal = New PortalController().GetPortal(PortalId)
				End If

				Return _Portal
			End Get

		End Property

		''' <summary>returns the default locale for the active portal</summary>
		Public ReadOnly Property DefaultLocale() As String
			Get
				Return _defaultLocale
			End Get
		End Property

		''' <summary>
		''' Returns the version of the previous DMX release installed on this portal
		''' </summary>
		''' <returns>An integer which represents numerically the previous release version</returns>
		Public Property Versions() As Integer
			Get
				Return _Versions
			End Get
			Set(ByVal Value As Integer)
				_Versions = Value
			End Set
		End Property

#End Region

		''' <summary>
		''' Virtual path ending in "/DMX/Upload/", fixed at construction.
		''' </summary>
		ReadOnly Property UploadPath() As String
			Get
				Return _uploadPath
			End Get
		End Property

		ReadOnly Property UploadMapPath() As String
			Get
				' Recreates the folder if it was removed after construction, so callers can write
				' into it directly.
				If Not IO.Directory.Exists(_uploadMapPath) Then
					IO.Directory.CreateDirectory(_uploadMapPath)
				End If

				' Appends a separator once. The field keeps it, so later reads skip this step.
				' Example: "...\DMX\Upload" becomes "...\DMX\Upload\".
				If Not _uploadMapPath.EndsWith("\") Then
					_uploadMapPath &= "\"
				End If

				Return _uploadMapPath
			End Get
		End Property

#Region " Default Ids "

		''' <summary>Returns the Id of a DMX module instance for the current portal, used to redirect back to the base layer while updating settings or displaying user interface</summary>
		Public Property DefaultDMXModuleId() As Integer
			Get
				' Ids below 1 (the -1 default or a stored 0) trigger a search for the first module
				' instance with definition "Welnovel\DMX" in this portal, and the found id is
				' written to the table and saved at once. If the call or the (0) index throws, the
				' exception is swallowed and the old value is returned, so each later read repeats
				' the search.
				If _defaultDMXModuleId < 1 Then
					Try
						_defaultDMXModuleId = DNNModuleController.GetModuleInstancesByDefinition(PortalId, "Welnovel\DMX")(0).ModuleId
						SetSetting("DefaultDMXModuleId", _defaultDMXModuleId.ToString)
						SaveSettings()
					Catch ex As Exception
						' do nothing
					End Try
				End If

				Return _defaultDMXModuleId
			End Get
			Set(ByVal value As Integer)
				' Changes memory only; UpdateSettings persists it. DefaultDMXTabId is not
				' recomputed from the new id.
				_defaultDMXModuleId = value
			End Set
		End Property

		Public ReadOnly Property DefaultDMXTabId() As Integer
			Get
				' Set only by the constructor, from the default module's tab.
				Return _defaultDMXTabId
			End Get
		End Property

#End Region

		''' <summary>
		''' Default property, so settings(True) returns the attribute snapshot and settings(False)
		''' the element snapshot. Both reflect values at construction time.
		''' </summary>
		Default ReadOnly Property Xml(ByVal UseAttributes As Boolean) As String
			Get
				If UseAttributes Then
					Return _xmlAttr
				End If
				Return _xml
			End Get
		End Property


#Region " Paths and Directory Names "

		''' <summary>
		''' ApplicationMapPath combined with the portal home directory, built in the constructor.
		''' </summary>
		Public ReadOnly Property HomeDirectoryMapPath() As String
			Get
				Return _homeDirectoryMapPath
			End Get
		End Property

		Public ReadOnly Property HomeDirectoryPath() As String
			Get
				Return _homeDirectoryPath
			End Get
		End Property

#End Region

		Property DefaultPortalAlias() As String
			Get
				' Resolved lazily. The fallback first assigns Nothing, and in Visual Basic Nothing
				' compares equal to "", so if no alias is found the next read tries again.
				If _defaultPortalAlias = "" Then
					Try
						' This uses the portal settings of the current DotNetNuke request. Without
						' a request context, or for a request to another portal, it throws, and the
						' fallback below runs.
						If Globals.GetPortalSettings().PortalId <> PortalId Then Throw New InvalidOperationException()
						' Reaching here means the request belongs to this portal, so its HTTP
						' alias is kept.
						_defaultPortalAlias = Globals.GetPortalSettings().PortalAlias.HTTPAlias
					Catch ex As Exception
						_defaultPortalAlias = Nothing

						Dim objPortals As New PortalAliasController
						' if this portal settings are not set yet, this may crash
						' in that case use a neutral alias
						For Each objPortal As PortalAliasInfo In objPortals.GetPortalAliasArrayByPortalID(PortalId)
							_defaultPortalAlias = objPortal.HTTPAlias
							If objPortal.HTTPAlias.ToLower().StartsWith("localhost") Or _
							objPortal.HTTPAlias.StartsWith("127.0.0.1") Then
								' using a mirror bad alias (localhost or 127.0.0.1)
								Continue For
							Else
								' stop at first non-mirror alias
								Exit For
							End If
						Next
					End Try
				End If

				Return _defaultPortalAlias

			End Get
			Set(ByVal Value As String)
				' A non-empty value bypasses the lookup, and setting "" re-enables it on the next
				' read.
				_defaultPortalAlias = Value
			End Set
		End Property

		''' <summary>
		''' Token lookup for DotNetNuke property access. Names are matched case-insensitively
		''' through ToLower, and numbers use strFormat, or "D" when it is empty. Booleans become
		''' localized yes/no text, and strings go through PropertyAccess.FormatString with the raw
		''' strFormat. An unknown name sets PropertyNotFound and returns Null.NullString, while a
		''' known name leaves the flag untouched.
		''' </summary>
		Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, _
		ByVal AccessingUser As UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty

			Dim OutputFormat As String = String.Empty
			If strFormat = String.Empty Then
				' Example: with strFormat empty, EmailInterval 30 gives "30"; with "D4" it gives
				' "0030".
				OutputFormat = "D"
			Else
				OutputFormat = strFormat
			End If

			Select Case strPropertyName.ToLower

				Case "portalid"
					Return PortalId.ToString(OutputFormat, formatProvider)

				Case "permissionsonlybyadmin"
					' Boolean2LocalizedYesNo receives only formatProvider, so strFormat has no
					' effect on boolean tokens.
					Return PropertyAccess.Boolean2LocalizedYesNo(PermissionsOnlyByAdmin, formatProvider)

				Case "hidepermissionswhennopermissions"
					Return PropertyAccess.Boolean2LocalizedYesNo(HidePermissionsWhenNoPermissions, formatProvider)

				Case "defaultdmxmoduleid"
					Return DefaultDMXModuleId.ToString(OutputFormat, formatProvider)

				Case "defaultdmxtabid"
					Return DefaultDMXTabId.ToString(OutputFormat, formatProvider)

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
					Return EmailInterval.ToString(OutputFormat, formatProvider)

				Case "portalalias"
					' portalalias and defaultportalalias return the same value.
					Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)

				' currency, description, email, homedirectory, homedirectorymappath, logofile,
				' portalname and hometabid read the DotNetNuke portal record through Portal, not
				' these settings.
				Case "currency"
					Return PropertyAccess.FormatString(Portal.Currency, strFormat)

				Case "description"
					Return PropertyAccess.FormatString(Portal.Description, strFormat)

				Case "email"
					Return PropertyAccess.FormatString(Portal.Email, strFormat)

				Case "notificationsfromaddress"
					Return PropertyAccess.FormatString(NotificationsFromAddress, strFormat)

				Case "homedirectory"
					Return PropertyAccess.FormatString(Portal.HomeDirectory, strFormat)

				' Returns the portal record's own HomeDirectoryMapPath, not the path built in this
				' class's constructor.
				Case "homedirectorymappath"
					Return PropertyAccess.FormatString(Portal.HomeDirectoryMapPath, strFormat)

				Case "logofile"
					Return PropertyAccess.FormatString(Portal.LogoFile, strFormat)

				Case "portalname"
					Return PropertyAccess.FormatString(Portal.PortalName, strFormat)

				Case "applicationpath"
					Return PropertyAccess.FormatString(DotNetNuke.Common.Globals.ApplicationPath, strFormat)

				Case "defaultpath"
					' When the application runs below the site root (ApplicationPath longer than
					' "/"), returns the alias up to and including the application path, matched
					' case-insensitively. Example: with ApplicationPath "/dnn" and alias
					' "site/dnn/portal2", IndexOf gives 4, plus length 4 is 8, so Left returns
					' "site/dnn". At the root, the whole alias is returned.
					If DotNetNuke.Common.Globals.ApplicationPath.Length > 1 Then
						Return PropertyAccess.FormatString(Left(DefaultPortalAlias, DefaultPortalAlias.ToLower.IndexOf(DotNetNuke.Common.Globals.ApplicationPath.ToLower) + DotNetNuke.Common.Globals.ApplicationPath.Length), strFormat)
					Else
						Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)
					End If

				Case "hometabid"
					Return Portal.HomeTabId.ToString(OutputFormat, formatProvider)

				Case "auditemail"
					Return PropertyAccess.FormatString(AuditEmail, strFormat)

				Case "quicksearchtitleonly"
					Return PropertyAccess.Boolean2LocalizedYesNo(QuickSearchTitleOnly, formatProvider)

				Case "defaultportalalias"
					Return PropertyAccess.FormatString(DefaultPortalAlias, strFormat)

				Case "maxsearchresults"
					Return MaxSearchResults.ToString(OutputFormat, formatProvider)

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

				Case "enablecustomthumbnails"
					Return PropertyAccess.Boolean2LocalizedYesNo(EnableCustomThumbnails, formatProvider)

				Case "securethumbnails"
					Return PropertyAccess.Boolean2LocalizedYesNo(SecureThumbnails, formatProvider)

				Case "enablethumbnails"
					Return PropertyAccess.Boolean2LocalizedYesNo(EnableThumbnails, formatProvider)

				Case "thumbnailwidth"
					Return ThumbnailWidth.ToString(OutputFormat, formatProvider)

				Case "thumbnailheight"
					Return ThumbnailHeight.ToString(OutputFormat, formatProvider)

				Case "thumbnailtype"
					' Integer value of the enum, unlike the XML snapshots, which use the member
					' name.
					Return CInt(ThumbnailType).ToString(OutputFormat, formatProvider)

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
					Return MailLinkDefaultDuration.ToString(OutputFormat, formatProvider)

				Case "maillinkdefaultdurationmeasure"
					Return PropertyAccess.FormatString(MailLinkDefaultDurationMeasure, strFormat)

				Case "maillinkdefaultdownloads"
					Return MailLinkDefaultDownloads.ToString(OutputFormat, formatProvider)

				Case "maillinkshowusers"
					Return PropertyAccess.Boolean2LocalizedYesNo(MailLinkShowUsers, formatProvider)

				Case "maillinkshowroles"
					Return PropertyAccess.Boolean2LocalizedYesNo(MailLinkShowRoles, formatProvider)

				Case "maillinkshowfree"
					Return PropertyAccess.Boolean2LocalizedYesNo(MailLinkShowFree, formatProvider)

				Case "mailuseadminsender"
					Return PropertyAccess.Boolean2LocalizedYesNo(MailUseAdminSender, formatProvider)

				Case Else
					' Falls through to the Null.NullString return below.
					PropertyNotFound = True
			End Select

			Return Null.NullString

		End Function

		Public ReadOnly Property Cacheability() As CacheLevel Implements IPropertyAccess.Cacheability
			Get
				' Marks every token from this object as fully cacheable for DotNetNuke token
				' replacement.
				Return CacheLevel.fullyCacheable
			End Get
		End Property

#Region " Public Members "

		''' <summary>
		''' Only values in memory change here; they are persisted only by a later UpdateSettings.
		''' DefaultDMXModuleId and IsInitialized are not read from the Xml.
		''' </summary>
		Public Sub ReadXml(ByVal settings As System.Xml.XmlNode)

			' Builds a name-to-text table from the node's child elements. Hashtable.Add throws
			' ArgumentException on a repeated element name, and Hashtable lookups are
			' case-sensitive, so element names must match the keys below exactly.
			Dim xmlSettings As New System.Collections.Hashtable
			Dim nodSetting As System.Xml.XmlNode

			For Each nodSetting In settings.ChildNodes
				xmlSettings.Add(nodSetting.Name, nodSetting.InnerText)
			Next

			' The first group assigns backing fields directly. From EnableMailing on, the
			' properties are passed instead. The XML snapshots are not rebuilt here.
			xmlSettings.ReadValue("Versions", _Versions)
			xmlSettings.ReadValue("LockDuration", _LockDuration)
			xmlSettings.ReadValue("PermissionsOnlyByAdmin", _PermissionsOnlyByAdmin)
			xmlSettings.ReadValue("HidePermissionsWhenNoPermissions", _HidePermissionsWhenNoPermissions)
			xmlSettings.ReadValue("EnableWebDAV", _EnableWebDAV)
			xmlSettings.ReadValue("WebDavHardDelete", _WebDavHardDelete)
			xmlSettings.ReadValue("SearchProvider", _SearchProvider)
			xmlSettings.ReadValue("StorageProvider", _StorageProvider)
			xmlSettings.ReadValue("UploadProvider", _UploadProvider)
			xmlSettings.ReadValue("RemarksAsHtml", _RemarksAsHtml)
			xmlSettings.ReadValue("ShowEarlyFinish", _ShowEarlyFinish)
			xmlSettings.ReadValue("EmailInterval", _EmailInterval)
			xmlSettings.ReadValue("Notifications", _Notifications)
			xmlSettings.ReadValue("AuditEmail", _AuditEmail)
			xmlSettings.ReadValue("QuickSearchTitleOnly", _QuickSearchTitleOnly)
			xmlSettings.ReadValue("DefaultPortalAlias", _defaultPortalAlias)
			xmlSettings.ReadValue("MaxSearchResults", _MaxSearchResults)
			xmlSettings.ReadValue("AllowAdminSyncFolder", _AllowAdminSyncFolder)
			xmlSettings.ReadValue("AllowEmailMe", _AllowEmailMe)
			xmlSettings.ReadValue("UseGraveYard", _UseGraveYard)
			xmlSettings.ReadValue("UsePageGuide", _UsePageGuide)
			xmlSettings.ReadValue("MoveKeepOldPermissions", _MoveKeepOldPermissions)
			xmlSettings.ReadValue("NotificationsFromAddress", _NotificationsFromAddress)
			xmlSettings.ReadValue("ThumbnailWidth", _ThumbnailWidth)
			xmlSettings.ReadValue("ThumbnailHeight", _ThumbnailHeight)

			' Same Enum.Parse rules as in the constructor: a member name or number in exact case,
			' and ArgumentException otherwise.
			If xmlSettings.ContainsKey("ThumbnailType") Then
				_ThumbnailType = CType([Enum].Parse(GetType(ThumbnailType), CStr(xmlSettings("ThumbnailType"))), ThumbnailType)
			End If

			xmlSettings.ReadValue("EnableCustomThumbnails", _EnableCustomThumbnails)
			xmlSettings.ReadValue("SecureThumbnails", _SecureThumbnails)
			xmlSettings.ReadValue("EnableThumbnails", _EnableThumbnails)
			xmlSettings.ReadValue("ThumbnailFormat", _ThumbnailFormat)

			xmlSettings.ReadValue("EnableMailing", EnableMailing)
			xmlSettings.ReadValue("EnableMailAttachment", EnableMailAttachment)
			xmlSettings.ReadValue("EnableMailLink", EnableMailLink)
			xmlSettings.ReadValue("MailUserCanChangeAvailability", MailUserCanChangeAvailability)
			xmlSettings.ReadValue("MailLinkDefaultDuration", MailLinkDefaultDuration)
			xmlSettings.ReadValue("MailLinkDefaultDurationMeasure", MailLinkDefaultDurationMeasure)
			xmlSettings.ReadValue("MailLinkDefaultDownloads", MailLinkDefaultDownloads)
			xmlSettings.ReadValue("MailLinkShowUsers", MailLinkShowUsers)
			xmlSettings.ReadValue("MailLinkShowRoles", MailLinkShowRoles)
			xmlSettings.ReadValue("MailLinkShowFree", MailLinkShowFree)
			xmlSettings.ReadValue("MailUseAdminSender", MailUseAdminSender)
			xmlSettings.ReadValue("WebDAVCookieTimeout", WebDAVCookieTimeout)
			xmlSettings.ReadValue("IncludeAllUsersByDefault", IncludeAllUsersByDefault)

		End Sub

		''' <summary>
		''' Writes a PortalSettings element with one child per key in the table, in the table's
		''' enumeration order. Output comes from Me.Keys and Me.Item, not from the typed properties,
		''' whose setters change only fields.
		''' </summary>
		Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter)

			writer.WriteStartElement("PortalSettings")

			For Each strKey As String In Me.Keys
				' The WebDAVPermissions key (any case) goes through
				' DMXSerializer.RoleIdStringToRoles with this portal's id instead of being written
				' as stored.
				If strKey.ToLower <> "webdavpermissions" Then
					writer.WriteElementString(strKey, Me.Item(strKey))
				Else
					writer.WriteElementString(strKey, DMXSerializer.RoleIdStringToRoles(Me.PortalId, Me.Item(strKey)))
				End If
			Next

			' Closes PortalSettings. ReadXml reads the children of a node such as this one.
			writer.WriteEndElement()

		End Sub

#End Region

	End Class

End Namespace
