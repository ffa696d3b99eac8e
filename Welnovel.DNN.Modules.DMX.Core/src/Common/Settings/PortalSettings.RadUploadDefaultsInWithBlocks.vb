#Region " Namespaces "
Imports System
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Web.Security
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Runtime.Serialization
Imports Microsoft.ApplicationBlocks.Data
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Security.Roles
Imports DotNetNuke.Services.Mail
Imports DotNetNuke.Services.Tokens
Imports Welnovel.DNN.Modules.DMX.Data
Imports System.Web

#End Region

Namespace Common.Settings

    ''' <summary>
    ''' Settings for one portal, kept in the DotNetNuke data cache under CacheKey(PortalId). The
    ''' typed fields mirror entries of the inherited settings table. A new setting needs matching
    ''' lines in both constructors, ManagedKeys, UpdateSettings, ReadXml, the two XML builders and,
    ''' if it should be a token, GetProperty.
    ''' </summary>
    <Serializable()> _
    Public Class PortalSettings
        Inherits DMXSettingsTable
        Implements IPropertyAccess

#Region " Protected Members "
        ''' <summary>
        ''' Both upload fields are filled only by the public constructor, after the stored settings
        ''' are read. On instances built by the serialization constructor they stay empty, and so do
        ''' UploadPath and the folder path that UploadMapPath works from.
        ''' </summary>
        Protected _versions As Integer = -1, _uploadpath As String = "", _uploadMapPath As String = ""
        ''' <summary>
        ''' A module id below 1 means "not known yet", and the DefaultDMXModuleId getter then tries
        ''' to look one up. The tab id is set once, from whatever module id is known while the
        ''' public constructor runs.
        ''' </summary>
        Protected _DMXTabId As Integer = -1, _DMXModuleId As Integer = -1
        ''' <summary>
        ''' An empty alias makes the DefaultPortalAlias getter resolve one on its next read. A
        ''' stored "DefaultPortalAlias" setting that is present and non-empty replaces this and
        ''' skips that resolution.
        ''' </summary>
        Protected _defaultPortalAlias As String = ""
        ''' <summary>
        ''' The two XML strings feed the Xml default property. Xml(True) returns the attribute form
        ''' and Xml(False) the element form. Both are empty on an instance built by deserialization,
        ''' because only the public constructor builds them.
        ''' </summary>
        Protected _XmlWAttributes As String = "", _XmlWOutAttributes As String = "", _homedirectoryMapPath As String = "", _homedirectory As String = ""
        ''' <summary>
        ''' Filled on first read of Portal and then reused. GetProperty reads it for the
        ''' description, logo, home directory, name, email, home tab and currency tokens.
        ''' </summary>
        Private _portal As PortalInfo
        ''' <summary>
        ''' Holds the language code the public constructor copies from the portal. DefaultLocale
        ''' exposes it read-only, and no other member of this class changes it.
        ''' </summary>
        Private _defaultLocale As String = "en-US"
#End Region

        ''' <summary>
        ''' Serialization constructor for deserialization
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Sets the same defaults as the public constructor after base deserialization. Stored
            ' values are not read into the typed fields here. The paths, DefaultLocale, Versions
            ' and the XML strings keep their field initializer values ("en-US", empty strings,
            ' -1).
            MyBase.New(info, context)
            ' Because IsInitialized is reset to False here and stored values are not read back, a
            ' deserialized instance reports IsInitialized as False. This holds whatever the table
            ' contains.
            With Me
                ' The lock default is 12 hours. Written through UpdateSettings, that is
                ' "12:00:00".
                ._LockDuration = New TimeSpan(12, 0, 0) : ._PermissionsOnlyByAdmin = False : ._HidePermissionsWhenNoPermissions = True : ._EnableWebDAV = True : ._WebDavHardDelete = True
                ' The provider names are plain strings. This class only stores and reports them,
                ' and nothing here checks that a provider of that name exists.
                ._SearchProvider = "LuceneSearchProvider" : ._StorageProvider = "FileStorageProvider" : ._UploadProvider = "RadUploadProvider"
                ._RemarksAsHtml = False : ._ShowEarlyFinish = True : ._EmailInterval = 30 : ._Notifications = True : ._AuditEmail = "" : ._QuickSearchTitleOnly = False
                ' MaxSearchResults defaults to 100, and nothing in this class clamps or validates
                ' a stored replacement value.
                ._IsInitialized = False : ._MaxSearchResults = 100 : ._AllowAdminSyncFolder = False : ._AllowEmailMe = True : ._UseGraveYard = True
                ._NotificationsFromAddress = "" : ._UsePageGuide = False : ._MoveKeepOldPermissions = True : ._WebDAVCookieTimeout = 1 : ._IncludeAllUsersByDefault = True
                ' Thumbnails default to 80 by 80 with the Shrink type. ThumbnailFormat defaults to
                ' the text "File.Jpg", which this class stores and reports without interpreting
                ' it.
                ._ThumbnailWidth = 80 : ._ThumbnailHeight = 80 : ._ThumbnailType = Services.Thumbnails.ThumbnailType.Shrink : ._EnableCustomThumbnails = True : ._SecureThumbnails = False : ._EnableThumbnails = True : ._ThumbnailFormat = "File.Jpg"
                ' The mail link default is split into a number and a separate measure string, here
                ' 3 and "w". Both are stored, exported and tokenized independently, and nothing
                ' here combines them.
                ._EnableMailing = False : ._EnableMailAttachment = True : ._EnableMailLink = True : ._MailUserCanChangeAvailability = False : ._MailLinkDefaultDuration = 3 : ._MailLinkDefaultDurationMeasure = "w" : ._MailLinkDefaultDownloads = 3 : ._MailLinkShowUsers = False : ._MailLinkShowRoles = False : ._MailLinkShowFree = False : ._MailUseAdminSender = False
            End With
        End Sub

#Region " Constructors "
        ''' <summary>
        ''' Builds the settings object in a fixed order: read the portal record and derive the two
        ''' home paths, apply the defaults, overlay the stored values, resolve the tab id, ensure
        ''' the upload folder exists, then snapshot two XML strings. Each later step relies on
        ''' values set by the earlier ones. Any exception escaping it, from GetPortal, Enum.Parse or
        ''' the folder creation, leaves no instance behind for GetPortalSettings to cache.
        ''' </summary>
        Public Sub New(ByVal PortalId As Integer)
            ' Runs first, so the inherited table for this portal is in place before the ReadValue,
            ' ContainsKey and Item calls below consult it.
            MyBase.New(PortalId)
            ' For a HomeDirectory of "Portals/0", _homedirectoryMapPath holds "Portals/0" and
            ' _homedirectory becomes the application's physical root combined with "Portals\0".
            ' Despite the field names, _homedirectory is the physical path (HomeDirectoryMapPath)
            ' and _homedirectoryMapPath is the virtual one (HomeDirectoryPath). If GetPortal
            ' returns Nothing, reading DefaultLanguage throws and no instance is built.
            Dim _pc As New PortalController, pi As PortalInfo = _pc.GetPortal(PortalId) : _defaultLocale = pi.DefaultLanguage : _homedirectoryMapPath = pi.HomeDirectory : _homedirectory = DotNetNuke.Common.Globals.ApplicationMapPath : _homedirectory = IO.Path.Combine(_homedirectory, _homedirectoryMapPath.Replace("/", "\"))
            ' This must run after the physical path is combined, because prefixing first would put
            ' "~" into the physical path. "Portals/0" becomes "~/Portals/0".
            If _homedirectoryMapPath.StartsWith("~/") = False Then _homedirectoryMapPath = "~/" & _homedirectoryMapPath
            ' The list in this block sets the same fields to the same values as the serialization
            ' constructor. Versions is not in the list; its default comes only from the field
            ' initializer.
            With Me
                ' Defaults are set first, so any key absent from the stored settings keeps these
                ' values. This list must stay identical to the one in the serialization
                ' constructor.
                ._LockDuration = New TimeSpan(12, 0, 0) : ._PermissionsOnlyByAdmin = False : ._HidePermissionsWhenNoPermissions = True : ._EnableWebDAV = True : ._WebDavHardDelete = True
                ._SearchProvider = "LuceneSearchProvider" : ._StorageProvider = "FileStorageProvider" : ._UploadProvider = "RadUploadProvider"
                ._RemarksAsHtml = False : ._ShowEarlyFinish = True : ._EmailInterval = 30 : ._Notifications = True : ._AuditEmail = "" : ._QuickSearchTitleOnly = False
                ._IsInitialized = False : ._MaxSearchResults = 100 : ._AllowAdminSyncFolder = False : ._AllowEmailMe = True : ._UseGraveYard = True
                ._NotificationsFromAddress = "" : ._UsePageGuide = False : ._MoveKeepOldPermissions = True : ._WebDAVCookieTimeout = 1 : ._IncludeAllUsersByDefault = True
                ._ThumbnailWidth = 80 : ._ThumbnailHeight = 80 : ._ThumbnailType = Services.Thumbnails.ThumbnailType.Shrink : ._EnableCustomThumbnails = True : ._SecureThumbnails = False : ._EnableThumbnails = True : ._ThumbnailFormat = "File.Jpg"
                ._EnableMailing = False : ._EnableMailAttachment = True : ._EnableMailLink = True : ._MailUserCanChangeAvailability = False : ._MailLinkDefaultDuration = 3 : ._MailLinkDefaultDurationMeasure = "w" : ._MailLinkDefaultDownloads = 3 : ._MailLinkShowUsers = False : ._MailLinkShowRoles = False : ._MailLinkShowFree = False : ._MailUseAdminSender = False
            End With
            ' Versions keeps -1 when no stored value exists, and UpdateSettings will then persist
            ' "-1".
            Me.ReadValue("Versions", _versions)
            ' DefaultDMXModuleId must be read before the tab lookup below, which goes through the
            ' DefaultDMXModuleId getter.
            Me.ReadValue("LockDuration", _LockDuration) : Me.ReadValue("PermissionsOnlyByAdmin", _PermissionsOnlyByAdmin) : Me.ReadValue("HidePermissionsWhenNoPermissions", _HidePermissionsWhenNoPermissions) : Me.ReadValue("DefaultDMXModuleId", _DMXModuleId) : Me.ReadValue("WebDavHardDelete", _WebDavHardDelete)
            ' Stored provider names replace the defaults as-is, with no check against the provider
            ' names used as defaults.
            Me.ReadValue("SearchProvider", _SearchProvider) : Me.ReadValue("StorageProvider", _StorageProvider) : Me.ReadValue("UploadProvider", _UploadProvider)
            ' IsInitialized and DefaultPortalAlias are read here along with the display and search
            ' settings. A stored alias that is empty leaves the field empty, so the getter still
            ' resolves an alias later.
            Me.ReadValue("RemarksAsHtml", _RemarksAsHtml) : Me.ReadValue("ShowEarlyFinish", _ShowEarlyFinish) : Me.ReadValue("EmailInterval", _EmailInterval) : Me.ReadValue("Notifications", _Notifications) : Me.ReadValue("NotificationsFromAddress", _NotificationsFromAddress) : Me.ReadValue("AuditEmail", _AuditEmail) : Me.ReadValue("QuickSearchTitleOnly", _QuickSearchTitleOnly) : Me.ReadValue("IsInitialized", _IsInitialized) : Me.ReadValue("DefaultPortalAlias", _defaultPortalAlias) : Me.ReadValue("MaxSearchResults", _MaxSearchResults) : Me.ReadValue("AllowAdminSyncFolder", _AllowAdminSyncFolder) : Me.ReadValue("AllowEmailMe", _AllowEmailMe) : Me.ReadValue("UseGraveYard", _UseGraveYard) : Me.ReadValue("UsePageGuide", _UsePageGuide) : Me.ReadValue("MoveKeepOldPermissions", _MoveKeepOldPermissions) : Me.ReadValue("ThumbnailWidth", _ThumbnailWidth) : Me.ReadValue("ThumbnailHeight", _ThumbnailHeight)
            ' The type is stored by enum name (see UpdateSettings). Enum.Parse here is
            ' case-sensitive, also accepts a numeric string, and throws on an unknown name, which
            ' aborts the constructor.
            If ContainsKey("ThumbnailType") Then
                ' Item returns the stored text, and Enum.Parse gives back an Object that is
                ' converted to the enum on assignment. A stored "Shrink" parses back to the
                ' default value.
                _ThumbnailType = System.Enum.Parse(GetType(Services.Thumbnails.ThumbnailType), Me.Item("ThumbnailType"))
            End If
            ' The remaining thumbnail settings are overlaid after ThumbnailType. None of them
            ' depend on each other's order.
            Me.ReadValue("EnableCustomThumbnails", _EnableCustomThumbnails) : Me.ReadValue("SecureThumbnails", _SecureThumbnails) : Me.ReadValue("EnableThumbnails", _EnableThumbnails) : Me.ReadValue("ThumbnailFormat", _ThumbnailFormat)
            ' The getter may look up and save a module id first. A failed tab lookup is swallowed
            ' and DefaultDMXTabId stays -1.
            Try
                ' Reading DefaultDMXModuleId here can query the module instances and save the
                ' found id to storage. If no module exists, the getter returns the value below 1,
                ' and that value is passed to GetModuleTabId.
                _DMXTabId = DataProvider.Instance().GetModuleTabId(Me.DefaultDMXModuleId)
            Catch ex As Exception
            End Try
            ' EnableWebDAV is read after the tab lookup. Neither step uses the other's result, so
            ' this position carries no dependency.
            Me.ReadValue("EnableWebDAV", _EnableWebDAV)
            ' The mail settings are overlaid in one run. A stored value for any of them replaces
            ' its default independently of the others.
            Me.ReadValue("EnableMailing", _EnableMailing) : Me.ReadValue("EnableMailAttachment", _EnableMailAttachment) : Me.ReadValue("EnableMailLink", _EnableMailLink) : Me.ReadValue("MailUserCanChangeAvailability", _MailUserCanChangeAvailability) : Me.ReadValue("MailLinkDefaultDuration", _MailLinkDefaultDuration) : Me.ReadValue("MailLinkDefaultDurationMeasure", _MailLinkDefaultDurationMeasure) : Me.ReadValue("MailLinkDefaultDownloads", _MailLinkDefaultDownloads) : Me.ReadValue("MailLinkShowUsers", _MailLinkShowUsers) : Me.ReadValue("MailLinkShowRoles", _MailLinkShowRoles) : Me.ReadValue("MailLinkShowFree", _MailLinkShowFree) : Me.ReadValue("MailUseAdminSender", _MailUseAdminSender)
            ' The WebDAV cookie timeout keeps its default of 1 unless a stored value exists.
            ' Nothing here checks its range.
            Me.ReadValue("WebDAVCookieTimeout", _WebDAVCookieTimeout)
            ' Read last among the typed settings, with no dependency on any of the earlier ones.
            Me.ReadValue("IncludeAllUsersByDefault", _IncludeAllUsersByDefault)
            ' Creates the portal's upload folder on first load, under the physical home directory
            ' plus "DMX\Upload". The virtual form below is "~/Portals/0/DMX/Upload/", with a
            ' trailing slash.
            _uploadMapPath = IO.Path.Combine(HomeDirectoryMapPath, "DMX\Upload")
            ' CreateDirectory also creates any missing parent folders, such as "DMX". An IO or
            ' permission error here propagates out of the constructor.
            If IO.Directory.Exists(_uploadMapPath) = False Then IO.Directory.CreateDirectory(_uploadMapPath)
            ' Built by string concatenation, not Path.Combine, so the virtual path keeps forward
            ' slashes. "~/Portals/0" gives "~/Portals/0/DMX/Upload/".
            _uploadpath = HomeDirectoryPath & "/DMX/Upload/"
            ' The XML is built once, here, from the values just loaded. Later property changes,
            ' ReadXml and UpdateSettings do not rebuild it, so Xml keeps returning the state at
            ' construction until a new instance is made. Versions, LockDuration, UsePageGuide and
            ' WebDAVCookieTimeout are not included.
            Dim sb As New StringBuilder
            ' Each value is written with ToString, so booleans appear as "True" or "False" and
            ' integers in their plain form.
            With sb
                .Append("<dmxportal>")
                ' The portal id comes from the inherited PortalId, the same value GetProperty
                ' returns for the "portalid" token.
                AddElement(sb, "portalid", Me.PortalId.ToString)
                AddElement(sb, "permissionsonlybyadmin", Me.PermissionsOnlyByAdmin.ToString)
                AddElement(sb, "hidepermissionswhennopermissions", Me.HidePermissionsWhenNoPermissions.ToString)
                ' If the constructor's earlier lookup found no module, this read retries the
                ' lookup and a possible save again. The attribute builder below retries once more.
                AddElement(sb, "defaultdmxmoduleid", Me.DefaultDMXModuleId.ToString)
                ' Taken from the field set during the constructor's tab lookup, so it is -1 when
                ' that lookup threw.
                AddElement(sb, "defaultdmxtabid", Me.DefaultDMXTabId.ToString)
                AddElement(sb, "enablewebdav", Me.EnableWebDAV.ToString)
                AddElement(sb, "webdavharddelete", Me.WebDavHardDelete.ToString)
                AddElement(sb, "searchprovider", Me.SearchProvider)
                AddElement(sb, "storageprovider", Me.StorageProvider)
                AddElement(sb, "uploadprovider", Me.UploadProvider)
                AddElement(sb, "remarksashtml", Me.RemarksAsHtml.ToString)
                AddElement(sb, "showearlyfinish", Me.ShowEarlyFinish.ToString)
                ' EmailInterval is exported as its plain integer text; this class assigns it no
                ' unit.
                AddElement(sb, "emailinterval", Me.EmailInterval.ToString)
                ' Both portalalias and defaultportalalias carry DefaultPortalAlias. Reading it
                ' here may resolve the alias from the current request.
                AddElement(sb, "portalalias", Me.DefaultPortalAlias)
                ' Notifications is exported as "True" or "False", like the other boolean settings.
                AddElement(sb, "notifications", Me.Notifications.ToString)
                AddElement(sb, "notificationsfromaddress", Me.NotificationsFromAddress)
                AddElement(sb, "auditemail", Me.AuditEmail)
                AddElement(sb, "quicksearchtitleonly", Me.QuickSearchTitleOnly.ToString)
                ' This second read returns the alias already resolved for the "portalalias"
                ' element, unless that resolution produced Nothing. In that case the getter runs
                ' the lookup again.
                AddElement(sb, "defaultportalalias", Me.DefaultPortalAlias)
                AddElement(sb, "maxsearchresults", Me.MaxSearchResults.ToString)
                AddElement(sb, "allowadminsyncfolder", Me.AllowAdminSyncFolder.ToString)
                AddElement(sb, "allowemailme", Me.AllowEmailMe.ToString)
                AddElement(sb, "usegraveyard", Me.UseGraveYard.ToString)
                ' IncludeAllUsersByDefault sits at this position in both XML forms, not in the
                ' order the settings are read.
                AddElement(sb, "includeallusersbydefault", Me.IncludeAllUsersByDefault.ToString)
                AddElement(sb, "movekeepoldpermissions", Me.MoveKeepOldPermissions.ToString)
                AddElement(sb, "thumbnailwidth", Me.ThumbnailWidth.ToString)
                AddElement(sb, "thumbnailheight", Me.ThumbnailHeight.ToString)
                ' Enum ToString gives the member name, for example "Shrink", matching the stored
                ' form rather than the numeric value the "thumbnailtype" token returns.
                AddElement(sb, "thumbnailtype", Me.ThumbnailType.ToString)
                AddElement(sb, "enablecustomthumbnails", Me.EnableCustomThumbnails.ToString)
                AddElement(sb, "securethumbnails", Me.SecureThumbnails.ToString)
                AddElement(sb, "enablethumbnails", Me.EnableThumbnails.ToString)
                ' ThumbnailFormat is passed as the raw string, not through ToString, as are the
                ' other string settings.
                AddElement(sb, "thumbnailformat", Me.ThumbnailFormat)
                AddElement(sb, "enablemailing", Me.EnableMailing.ToString)
                AddElement(sb, "enablemailattachment", Me.EnableMailAttachment.ToString)
                AddElement(sb, "enablemaillink", Me.EnableMailLink.ToString)
                AddElement(sb, "mailusercanchangeavailability", Me.MailUserCanChangeAvailability.ToString)
                AddElement(sb, "maillinkdefaultduration", Me.MailLinkDefaultDuration.ToString)
                ' The measure is exported as the stored text, for example "w".
                AddElement(sb, "maillinkdefaultdurationmeasure", Me.MailLinkDefaultDurationMeasure)
                AddElement(sb, "maillinkdefaultdownloads", Me.MailLinkDefaultDownloads.ToString)
                AddElement(sb, "maillinkshowusers", Me.MailLinkShowUsers.ToString)
                AddElement(sb, "maillinkshowroles", Me.MailLinkShowRoles.ToString)
                AddElement(sb, "maillinkshowfree", Me.MailLinkShowFree.ToString)
                ' MailUseAdminSender is the last value in both forms, so a new setting appended
                ' here must also be appended in the attribute list below.
                AddElement(sb, "mailuseadminsender", Me.MailUseAdminSender.ToString)
                .Append("</dmxportal>")
                ' The snapshot is taken now, so it holds the values after the stored settings were
                ' overlaid, not the raw defaults.
                _XmlWOutAttributes = .ToString
            End With
            ' Same values as the element form, written as attributes of one empty element. Keep
            ' both lists with the same names in the same order.
            sb = New StringBuilder
            With sb
                ' The opening tag is left open so the attributes appended below land inside it.
                ' The closing " />" then makes the whole snapshot one empty element.
                .Append("<dmxportal")
                AddAttribute(sb, "portalid", Me.PortalId.ToString)
                AddAttribute(sb, "permissionsonlybyadmin", Me.PermissionsOnlyByAdmin.ToString)
                AddAttribute(sb, "hidepermissionswhennopermissions", Me.HidePermissionsWhenNoPermissions.ToString)
                ' Another read of DefaultDMXModuleId, which retries the module lookup if the id is
                ' still below 1.
                AddAttribute(sb, "defaultdmxmoduleid", Me.DefaultDMXModuleId.ToString)
                AddAttribute(sb, "defaultdmxtabid", Me.DefaultDMXTabId.ToString)
                AddAttribute(sb, "enablewebdav", Me.EnableWebDAV.ToString)
                AddAttribute(sb, "webdavharddelete", Me.WebDavHardDelete.ToString)
                AddAttribute(sb, "searchprovider", Me.SearchProvider)
                AddAttribute(sb, "storageprovider", Me.StorageProvider)
                AddAttribute(sb, "uploadprovider", Me.UploadProvider)
                AddAttribute(sb, "remarksashtml", Me.RemarksAsHtml.ToString)
                AddAttribute(sb, "showearlyfinish", Me.ShowEarlyFinish.ToString)
                AddAttribute(sb, "emailinterval", Me.EmailInterval.ToString)
                ' Reads DefaultPortalAlias again. After the element form resolved it, this
                ' normally returns the same cached field.
                AddAttribute(sb, "portalalias", Me.DefaultPortalAlias)
                AddAttribute(sb, "notifications", Me.Notifications.ToString)
                AddAttribute(sb, "notificationsfromaddress", Me.NotificationsFromAddress)
                AddAttribute(sb, "auditemail", Me.AuditEmail)
                AddAttribute(sb, "quicksearchtitleonly", Me.QuickSearchTitleOnly.ToString)
                AddAttribute(sb, "defaultportalalias", Me.DefaultPortalAlias)
                AddAttribute(sb, "maxsearchresults", Me.MaxSearchResults.ToString)
                AddAttribute(sb, "allowadminsyncfolder", Me.AllowAdminSyncFolder.ToString)
                AddAttribute(sb, "allowemailme", Me.AllowEmailMe.ToString)
                AddAttribute(sb, "usegraveyard", Me.UseGraveYard.ToString)
                AddAttribute(sb, "includeallusersbydefault", Me.IncludeAllUsersByDefault.ToString)
                AddAttribute(sb, "movekeepoldpermissions", Me.MoveKeepOldPermissions.ToString)
                AddAttribute(sb, "thumbnailwidth", Me.ThumbnailWidth.ToString)
                AddAttribute(sb, "thumbnailheight", Me.ThumbnailHeight.ToString)
                ' As in the element form, the enum is written by name.
                AddAttribute(sb, "thumbnailtype", Me.ThumbnailType.ToString)
                AddAttribute(sb, "enablecustomthumbnails", Me.EnableCustomThumbnails.ToString)
                AddAttribute(sb, "securethumbnails", Me.SecureThumbnails.ToString)
                AddAttribute(sb, "enablethumbnails", Me.EnableThumbnails.ToString)
                AddAttribute(sb, "thumbnailformat", Me.ThumbnailFormat)
                AddAttribute(sb, "enablemailing", Me.EnableMailing.ToString)
                AddAttribute(sb, "enablemailattachment", Me.EnableMailAttachment.ToString)
                AddAttribute(sb, "enablemaillink", Me.EnableMailLink.ToString)
                AddAttribute(sb, "mailusercanchangeavailability", Me.MailUserCanChangeAvailability.ToString)
                AddAttribute(sb, "maillinkdefaultduration", Me.MailLinkDefaultDuration.ToString)
                AddAttribute(sb, "maillinkdefaultdurationmeasure", Me.MailLinkDefaultDurationMeasure)
                AddAttribute(sb, "maillinkdefaultdownloads", Me.MailLinkDefaultDownloads.ToString)
                AddAttribute(sb, "maillinkshowusers", Me.MailLinkShowUsers.ToString)
                AddAttribute(sb, "maillinkshowroles", Me.MailLinkShowRoles.ToString)
                AddAttribute(sb, "maillinkshowfree", Me.MailLinkShowFree.ToString)
                AddAttribute(sb, "mailuseadminsender", Me.MailUseAdminSender.ToString)
                .Append(" />")
                ' After this assignment both XML snapshots are fixed for the life of the instance.
                _XmlWAttributes = .ToString
            End With
        End Sub

        ''' <summary>
        ''' Returns the shared cached instance for the portal, building and caching one on a miss.
        ''' All callers share that object, so property changes made without UpdateSettings are still
        ''' seen by later callers until the cache entry is dropped.
        ''' </summary>
        Public Shared Function GetPortalSettings(ByVal PortalId As Integer) As PortalSettings
            ' CType on an empty cache entry yields Nothing. An entry of another type under the
            ' same key makes the cast throw.
            Dim objPortalSettings As PortalSettings = CType(DataCache.GetCache(CacheKey(PortalId)), PortalSettings)
            If objPortalSettings Is Nothing Then
                ' A cache miss runs the full constructor. That can create the upload folder and
                ' save a looked-up module id before the object is returned.
                objPortalSettings = New PortalSettings(PortalId)
                ' The instance goes into the cache only after construction has completed, so a
                ' constructor that throws leaves the cache unchanged.
                DataCache.SetCache(CacheKey(PortalId), objPortalSettings)
            End If
            ' The same object is handed to every caller until the cache entry expires or is
            ' replaced, including by UpdateSettings.
            Return objPortalSettings
        End Function
        ''' <summary>
        ''' Portal 0 gives "DMXSettingsPortal0". UpdateSettings caches under the same key, so the
        ''' two must stay in step.
        ''' </summary>
        Public Shared Function CacheKey(ByVal PortalId As Integer) As String
            ' Plain concatenation, so portal -1 gives "DMXSettingsPortal-1". Each portal id maps
            ' to its own key.
            Return "DMXSettingsPortal" & PortalId.ToString
        End Function
#End Region


        ''' <summary>
        ''' An empty prefix; no other member of this class uses the value.
        ''' </summary>
        Public Overrides ReadOnly Property SettingPrefix() As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' WebDAVPermissions and UploadControl are listed without a typed property.
        ''' WebDAVPermissions is read only through Item, in WriteXml.
        ''' </summary>
        Public Overrides ReadOnly Property ManagedKeys() As String()
            Get
                ' A new array is returned on every call, so a caller changing it does not affect
                ' later calls. Keys named here but not copied by UpdateSettings, such as
                ' WebDAVPermissions, are still listed.
                Return New String() { _
                    "Versions", "LockDuration", "PermissionsOnlyByAdmin", "HidePermissionsWhenNoPermissions", "DefaultDMXModuleId", "EnableWebDAV", "WebDavHardDelete", "WebDAVPermissions", "SearchProvider", "StorageProvider", "UploadProvider", "RemarksAsHtml", "ShowEarlyFinish", "EmailInterval", "Notifications", "AuditEmail", "QuickSearchTitleOnly", "UploadControl", _
                    "IsInitialized", "DefaultPortalAlias", "MaxSearchResults", "AllowAdminSyncFolder", "AllowEmailMe", "UseGraveYard", "NotificationsFromAddress", "ThumbnailWidth", "ThumbnailHeight", "ThumbnailType", "EnableCustomThumbnails", "SecureThumbnails", "EnableThumbnails", "ThumbnailFormat", "EnableMailing", "EnableMailAttachment", "EnableMailLink", "MailUserCanChangeAvailability", "MailLinkDefaultDuration", "MailLinkDefaultDurationMeasure", "MailLinkDefaultDownloads", "MailLinkShowUsers", "MailLinkShowRoles", "MailLinkShowFree", "MailUseAdminSender", _
                    "UsePageGuide", "MoveKeepOldPermissions", "WebDAVCookieTimeout", "IncludeAllUsersByDefault" _
                }
            End Get
        End Property

        ''' <summary>
        ''' Copies every typed property back into the table, saves it and puts this instance back in
        ''' the cache. WebDAVPermissions and UploadControl are not written here and keep their table
        ''' values. LockDuration is written in TimeSpan form, for example "12:00:00", or
        ''' "1.12:00:00" for a day and a half. ThumbnailType is written by name, which is the form
        ''' the Enum.Parse calls read.
        ''' </summary>
        Public Overrides Sub UpdateSettings()
            ' Written even when still -1, so after one save the stored value replaces the field
            ' initializer on later loads.
            Me.SetSetting("Versions", Me.Versions.ToString)
            ' TimeSpan text round-trips through the ReadValue call in the constructor, which reads
            ' it back into the same field.
            Me.SetSetting("LockDuration", Me.LockDuration.ToString)
            Me.SetSetting("PermissionsOnlyByAdmin", Me.PermissionsOnlyByAdmin.ToString)
            Me.SetSetting("HidePermissionsWhenNoPermissions", Me.HidePermissionsWhenNoPermissions.ToString)
            ' Reading the getter here can trigger a module lookup with its own SaveSettings before
            ' the final save below.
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
            ' IsInitialized is only ever written from the typed property. Its value depends on
            ' callers setting it before calling this method.
            Me.SetSetting("IsInitialized", Me.IsInitialized.ToString)
            ' The getter may resolve the alias from the current request or the alias list. That
            ' resolved text then becomes the stored value, and later loads skip resolution.
            Me.SetSetting("DefaultPortalAlias", Me.DefaultPortalAlias)
            Me.SetSetting("MaxSearchResults", Me.MaxSearchResults.ToString)
            Me.SetSetting("AllowAdminSyncFolder", Me.AllowAdminSyncFolder.ToString)
            Me.SetSetting("AllowEmailMe", Me.AllowEmailMe.ToString)
            Me.SetSetting("UseGraveYard", Me.UseGraveYard.ToString)
            Me.SetSetting("UsePageGuide", Me.UsePageGuide.ToString)
            Me.SetSetting("MoveKeepOldPermissions", Me.MoveKeepOldPermissions.ToString)
            ' The from-address is written as plain text with no format check.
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
            ' The measure string is saved as given, with no check against "w" or any other value.
            Me.SetSetting("MailLinkDefaultDurationMeasure", Me.MailLinkDefaultDurationMeasure)
            Me.SetSetting("MailLinkDefaultDownloads", Me.MailLinkDefaultDownloads.ToString)
            Me.SetSetting("MailLinkShowUsers", Me.MailLinkShowUsers.ToString)
            Me.SetSetting("MailLinkShowRoles", Me.MailLinkShowRoles.ToString)
            Me.SetSetting("MailLinkShowFree", Me.MailLinkShowFree.ToString)
            Me.SetSetting("MailUseAdminSender", Me.MailUseAdminSender.ToString)
            ' WebDAVCookieTimeout is saved here, though it is not part of either XML snapshot.
            Me.SetSetting("WebDAVCookieTimeout", Me.WebDAVCookieTimeout.ToString)
            ' IncludeAllUsersByDefault is the last key written before the table is saved and
            ' re-cached.
            Me.SetSetting("IncludeAllUsersByDefault", Me.IncludeAllUsersByDefault.ToString)
            ' After re-caching, GetPortalSettings returns this instance. Its XML strings, upload
            ' paths and DefaultDMXTabId still reflect the time of construction.
            Me.SaveSettings() : DataCache.SetCache(CacheKey(PortalId), Me)
        End Sub

#Region " Public Members "

        ''' <summary>
        ''' These backing fields have no initializers; both constructors assign them all before any
        ''' property can be read.
        ''' </summary>
        Private _LockDuration As TimeSpan, _PermissionsOnlyByAdmin As Boolean, _HidePermissionsWhenNoPermissions As Boolean, _EnableWebDAV As Boolean, _WebDavHardDelete As Boolean
        Private _SearchProvider As String, _StorageProvider As String, _UploadProvider As String
        ''' <summary>
        ''' Several unrelated settings share one declaration line. Their defaults are set in the two
        ''' constructor blocks, not here.
        ''' </summary>
        Private _RemarksAsHtml As Boolean, _ShowEarlyFinish As Boolean, _EmailInterval As Integer, _Notifications As Boolean, _AuditEmail As String, _QuickSearchTitleOnly As Boolean, _IsInitialized As Boolean, _MaxSearchResults As Integer, _AllowAdminSyncFolder As Boolean, _AllowEmailMe As Boolean, _UseGraveYard As Boolean, _NotificationsFromAddress As String, _UsePageGuide As Boolean, _MoveKeepOldPermissions As Boolean, _WebDAVCookieTimeout As Integer, _IncludeAllUsersByDefault As Boolean
        ''' <summary>
        ''' The thumbnail fields; ThumbnailType holds the parsed enum, while its stored and exported
        ''' form is the name.
        ''' </summary>
        Private _ThumbnailWidth As Integer, _ThumbnailHeight As Integer, _ThumbnailType As Services.Thumbnails.ThumbnailType, _EnableCustomThumbnails As Boolean, _SecureThumbnails As Boolean, _EnableThumbnails As Boolean, _ThumbnailFormat As String
        ''' <summary>
        ''' The mail fields; duration and measure are separate fields and are never combined in this
        ''' class.
        ''' </summary>
        Private _EnableMailing As Boolean, _EnableMailAttachment As Boolean, _EnableMailLink As Boolean, _MailUserCanChangeAvailability As Boolean, _MailLinkDefaultDuration As Integer, _MailLinkDefaultDurationMeasure As String, _MailLinkDefaultDownloads As Integer, _MailLinkShowUsers As Boolean, _MailLinkShowRoles As Boolean, _MailLinkShowFree As Boolean, _MailUseAdminSender As Boolean

        ''' <summary>
        ''' This and the following plain properties only read or write their field. A setter neither
        ''' saves nor rebuilds the XML. Because the instance is shared through the cache, a changed
        ''' value is seen by other callers at once but reaches storage only through UpdateSettings.
        ''' </summary>
        Public Property LockDuration() As TimeSpan
            Get
                Return _LockDuration
            End Get
            Set(ByVal Value As TimeSpan)
                _LockDuration = Value
            End Set
        End Property
        Public Property PermissionsOnlyByAdmin() As Boolean
            Get
                Return _PermissionsOnlyByAdmin
            End Get
            Set(ByVal Value As Boolean)
                _PermissionsOnlyByAdmin = Value
            End Set
        End Property
        Public Property HidePermissionsWhenNoPermissions() As Boolean
            Get
                Return _HidePermissionsWhenNoPermissions
            End Get
            Set(ByVal Value As Boolean)
                _HidePermissionsWhenNoPermissions = Value
            End Set
        End Property
        Public Property EnableWebDAV() As Boolean
            Get
                Return _EnableWebDAV
            End Get
            Set(ByVal Value As Boolean)
                _EnableWebDAV = Value
            End Set
        End Property
        Public Property WebDavHardDelete() As Boolean
            Get
                Return _WebDavHardDelete
            End Get
            Set(ByVal Value As Boolean)
                _WebDavHardDelete = Value
            End Set
        End Property
        Public Property SearchProvider() As String
            Get
                Return _SearchProvider
            End Get
            Set(ByVal Value As String)
                _SearchProvider = Value
            End Set
        End Property
        Public Property StorageProvider() As String
            Get
                Return _StorageProvider
            End Get
            Set(ByVal Value As String)
                _StorageProvider = Value
            End Set
        End Property
        Public Property UploadProvider() As String
            Get
                Return _UploadProvider
            End Get
            Set(ByVal Value As String)
                _UploadProvider = Value
            End Set
        End Property
        Public Property RemarksAsHtml() As Boolean
            Get
                Return _RemarksAsHtml
            End Get
            Set(ByVal Value As Boolean)
                _RemarksAsHtml = Value
            End Set
        End Property
        Public Property ShowEarlyFinish() As Boolean
            Get
                Return _ShowEarlyFinish
            End Get
            Set(ByVal Value As Boolean)
                _ShowEarlyFinish = Value
            End Set
        End Property
        ''' <summary>
        ''' No range check: zero or a negative interval is stored and exported as given.
        ''' </summary>
        Public Property EmailInterval() As Integer
            Get
                Return _EmailInterval
            End Get
            Set(ByVal Value As Integer)
                _EmailInterval = Value
            End Set
        End Property
        Public Property Notifications() As Boolean
            Get
                Return _Notifications
            End Get
            Set(ByVal Value As Boolean)
                _Notifications = Value
            End Set
        End Property
        Public Property AuditEmail() As String
            Get
                Return _AuditEmail
            End Get
            Set(ByVal Value As String)
                _AuditEmail = Value
            End Set
        End Property
        Public Property QuickSearchTitleOnly() As Boolean
            Get
                Return _QuickSearchTitleOnly
            End Get
            Set(ByVal Value As Boolean)
                _QuickSearchTitleOnly = Value
            End Set
        End Property
        Public Property IsInitialized() As Boolean
            Get
                Return _IsInitialized
            End Get
            Set(ByVal Value As Boolean)
                _IsInitialized = Value
            End Set
        End Property
        ''' <summary>
        ''' No range check; any integer, including zero or a negative one, is kept.
        ''' </summary>
        Public Property MaxSearchResults() As Integer
            Get
                Return _MaxSearchResults
            End Get
            Set(ByVal Value As Integer)
                _MaxSearchResults = Value
            End Set
        End Property
        Public Property AllowAdminSyncFolder() As Boolean
            Get
                Return _AllowAdminSyncFolder
            End Get
            Set(ByVal Value As Boolean)
                _AllowAdminSyncFolder = Value
            End Set
        End Property
        Public Property AllowEmailMe() As Boolean
            Get
                Return _AllowEmailMe
            End Get
            Set(ByVal Value As Boolean)
                _AllowEmailMe = Value
            End Set
        End Property
        Public Property UseGraveYard() As Boolean
            Get
                Return _UseGraveYard
            End Get
            Set(ByVal Value As Boolean)
                _UseGraveYard = Value
            End Set
        End Property
        Public Property NotificationsFromAddress() As String
            Get
                Return _NotificationsFromAddress
            End Get
            Set(ByVal Value As String)
                _NotificationsFromAddress = Value
            End Set
        End Property
        Public Property UsePageGuide() As Boolean
            Get
                Return _UsePageGuide
            End Get
            Set(ByVal Value As Boolean)
                _UsePageGuide = Value
            End Set
        End Property
        Public Property MoveKeepOldPermissions() As Boolean
            Get
                Return _MoveKeepOldPermissions
            End Get
            Set(ByVal Value As Boolean)
                _MoveKeepOldPermissions = Value
            End Set
        End Property
        Public Property WebDAVCookieTimeout() As Integer
            Get
                Return _WebDAVCookieTimeout
            End Get
            Set(ByVal Value As Integer)
                _WebDAVCookieTimeout = Value
            End Set
        End Property
        Public Property IncludeAllUsersByDefault() As Boolean
            Get
                Return _IncludeAllUsersByDefault
            End Get
            Set(ByVal Value As Boolean)
                _IncludeAllUsersByDefault = Value
            End Set
        End Property

        ''' <summary>
        ''' Width and height are independent integers with no lower bound applied here.
        ''' </summary>
        Public Property ThumbnailWidth() As Integer
            Get
                Return _ThumbnailWidth
            End Get
            Set(ByVal Value As Integer)
                _ThumbnailWidth = Value
            End Set
        End Property
        Public Property ThumbnailHeight() As Integer
            Get
                Return _ThumbnailHeight
            End Get
            Set(ByVal Value As Integer)
                _ThumbnailHeight = Value
            End Set
        End Property
        Public Property ThumbnailType() As Services.Thumbnails.ThumbnailType
            Get
                Return _ThumbnailType
            End Get
            Set(ByVal Value As Services.Thumbnails.ThumbnailType)
                _ThumbnailType = Value
            End Set
        End Property
        Public Property EnableCustomThumbnails() As Boolean
            Get
                Return _EnableCustomThumbnails
            End Get
            Set(ByVal Value As Boolean)
                _EnableCustomThumbnails = Value
            End Set
        End Property
        Public Property SecureThumbnails() As Boolean
            Get
                Return _SecureThumbnails
            End Get
            Set(ByVal Value As Boolean)
                _SecureThumbnails = Value
            End Set
        End Property
        Public Property EnableThumbnails() As Boolean
            Get
                Return _EnableThumbnails
            End Get
            Set(ByVal Value As Boolean)
                _EnableThumbnails = Value
            End Set
        End Property
        Public Property ThumbnailFormat() As String
            Get
                Return _ThumbnailFormat
            End Get
            Set(ByVal Value As String)
                _ThumbnailFormat = Value
            End Set
        End Property

        Public Property EnableMailing() As Boolean
            Get
                Return _EnableMailing
            End Get
            Set(ByVal Value As Boolean)
                _EnableMailing = Value
            End Set
        End Property
        Public Property EnableMailAttachment() As Boolean
            Get
                Return _EnableMailAttachment
            End Get
            Set(ByVal Value As Boolean)
                _EnableMailAttachment = Value
            End Set
        End Property
        Public Property EnableMailLink() As Boolean
            Get
                Return _EnableMailLink
            End Get
            Set(ByVal Value As Boolean)
                _EnableMailLink = Value
            End Set
        End Property
        Public Property MailUserCanChangeAvailability() As Boolean
            Get
                Return _MailUserCanChangeAvailability
            End Get
            Set(ByVal Value As Boolean)
                _MailUserCanChangeAvailability = Value
            End Set
        End Property
        Public Property MailLinkDefaultDuration() As Integer
            Get
                Return _MailLinkDefaultDuration
            End Get
            Set(ByVal Value As Integer)
                _MailLinkDefaultDuration = Value
            End Set
        End Property
        ''' <summary>
        ''' A free string; the setter accepts any text, including Nothing.
        ''' </summary>
        Public Property MailLinkDefaultDurationMeasure() As String
            Get
                Return _MailLinkDefaultDurationMeasure
            End Get
            Set(ByVal Value As String)
                _MailLinkDefaultDurationMeasure = Value
            End Set
        End Property
        Public Property MailLinkDefaultDownloads() As Integer
            Get
                Return _MailLinkDefaultDownloads
            End Get
            Set(ByVal Value As Integer)
                _MailLinkDefaultDownloads = Value
            End Set
        End Property
        Public Property MailLinkShowUsers() As Boolean
            Get
                Return _MailLinkShowUsers
            End Get
            Set(ByVal Value As Boolean)
                _MailLinkShowUsers = Value
            End Set
        End Property
        Public Property MailLinkShowRoles() As Boolean
            Get
                Return _MailLinkShowRoles
            End Get
            Set(ByVal Value As Boolean)
                _MailLinkShowRoles = Value
            End Set
        End Property
        Public Property MailLinkShowFree() As Boolean
            Get
                Return _MailLinkShowFree
            End Get
            Set(ByVal Value As Boolean)
                _MailLinkShowFree = Value
            End Set
        End Property
        Public Property MailUseAdminSender() As Boolean
            Get
                Return _MailUseAdminSender
            End Get
            Set(ByVal Value As Boolean)
                _MailUseAdminSender = Value
            End Set
        End Property

        ''' <summary>
        ''' Loaded on first use with its own GetPortal call, separate from the one the constructor
        ''' made.
        ''' </summary>
        Public ReadOnly Property Portal() As PortalInfo
            Get
                ' If GetPortal returns Nothing, the field stays Nothing and the next read calls
                ' GetPortal again.
                If _portal Is Nothing Then
                    _portal = New PortalController().GetPortal(Me.PortalId)
                End If
                Return _portal
            End Get
        End Property

        ''' <summary>
        ''' Taken from the portal's DefaultLanguage in the public constructor. It is "en-US" only on
        ''' instances built by deserialization.
        ''' </summary>
        Public ReadOnly Property DefaultLocale() As String
            Get
                ' Returns the copied language code with no fallback. A deserialized instance
                ' returns the initializer value.
                Return _defaultLocale
            End Get
        End Property

        ''' <summary>
        ''' -1 unless a stored "Versions" value replaces it.
        ''' </summary>
        Public Property Versions() As Integer
            Get
                ' Plain integer with no range check; UpdateSettings writes whatever is set here.
                Return _versions
            End Get
            Set(ByVal Value As Integer)
                _versions = Value
            End Set
        End Property

        ''' <summary>
        ''' The app-relative form with a trailing slash, for example "~/Portals/0/DMX/Upload/". It
        ''' is empty on a deserialized instance.
        ''' </summary>
        Public ReadOnly Property UploadPath() As String
            Get
                Return _uploadpath
            End Get
        End Property
        ''' <summary>
        ''' Recreates the folder if it was removed after construction. The first read appends "\" to
        ''' the stored field, so every later read returns the path with exactly one trailing
        ''' backslash.
        ''' </summary>
        Public ReadOnly Property UploadMapPath() As String
            Get
                ' The Exists check runs on every read, so a folder deleted after construction is
                ' recreated the next time this path is read.
                If IO.Directory.Exists(_uploadMapPath) = False Then IO.Directory.CreateDirectory(_uploadMapPath)
                ' For example, "C:\site\Portals\0\DMX\Upload" becomes
                ' "C:\site\Portals\0\DMX\Upload\" on the first read and is kept that way.
                If _uploadMapPath.EndsWith("\") = False Then _uploadMapPath &= "\"
                Return _uploadMapPath
            End Get
        End Property


        ''' <summary>
        ''' Reading this property can write to storage. When the id is below 1, it takes the first
        ''' instance of the "Welnovel\DMX" definition in the portal and saves that id to the
        ''' settings table. If there is no instance, indexing (0) throws, the error is swallowed and
        ''' the value below 1 is returned. The lookup is then tried again on every read.
        ''' </summary>
        Public Property DefaultDMXModuleId() As Integer
            Get
                ' Both 0 and negative ids trigger the lookup, and so does a stored value of 0.
                If _DMXModuleId < 1 Then
                    Try
                        ' Takes the first element in the order the module controller returns. With
                        ' several DMX instances in the portal, that first one wins.
                        _DMXModuleId = DNNModuleController.GetModuleInstancesByDefinition(Me.PortalId, "Welnovel\DMX")(0).ModuleId
                        ' Only this key is copied into the table before saving. Typed fields
                        ' changed since the last UpdateSettings are not put into the table by this
                        ' step.
                        Me.SetSetting("DefaultDMXModuleId", _DMXModuleId.ToString) : Me.SaveSettings()
                    Catch ex As Exception
                    End Try
                End If
                Return _DMXModuleId
            End Get
            Set(ByVal Value As Integer)
                ' The setter does not save. Setting a value below 1 makes the next read run the
                ' lookup again.
                _DMXModuleId = Value
            End Set
        End Property
        ''' <summary>
        ''' Fixed at construction from the module id known at that time. Setting DefaultDMXModuleId
        ''' later does not update it, and it stays -1 when the lookup failed.
        ''' </summary>
        Public ReadOnly Property DefaultDMXTabId() As Integer
            Get
                ' No lookup is made here; the value was fixed during construction.
                Return _DMXTabId
            End Get
        End Property

        ''' <summary>
        ''' Default property. settings(True) gives the attribute form "&lt;dmxportal portalid="0"
        ''' ... /&gt;", and settings(False) gives the element form
        ''' "&lt;dmxportal&gt;&lt;portalid&gt;0&lt;/portalid&gt;...&lt;/dmxportal&gt;". Both are the
        ''' strings built at construction.
        ''' </summary>
        Default Public ReadOnly Property Xml(ByVal UseAttributes As Boolean) As String
            Get
                ' True selects the attribute form and False the element form. Both are stored
                ' strings, so nothing is rebuilt per call.
                If UseAttributes Then
                    Return _XmlWAttributes
                Else
                    Return _XmlWOutAttributes
                End If
            End Get
        End Property

        ''' <summary>
        ''' The physical path for the portal
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property HomeDirectoryMapPath() As String
            Get
                ' Physical path of the portal's home directory, the application root combined with
                ' HomeDirectory.
                Return _homedirectory
            End Get
        End Property
        ''' <summary>
        ''' The url for the portal
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property HomeDirectoryPath() As String
            Get
                ' App-relative virtual path, for example "~/Portals/0". This is the form used to
                ' build UploadPath.
                Return _homedirectoryMapPath
            End Get
        End Property

        Public Property DefaultPortalAlias() As String
            Get
                ' In Visual Basic, Nothing compares equal to "", so a field left as Nothing by a
                ' failed lookup is also treated as the first time and resolved again.
                If _defaultPortalAlias = "" Then 'First time
                    Try
                        ' Globals.GetPortalSettings describes the portal of the current request. A
                        ' mismatch is thrown on purpose so it falls into the same alias-list
                        ' fallback as a missing request context.
                        If Globals.GetPortalSettings.PortalId <> Me.PortalId Then Throw New ArgumentException("PortalId")
                        ' Uses the alias the current request came in on, which matches this portal
                        ' only when the check above passes.
                        _defaultPortalAlias = Globals.GetPortalSettings.PortalAlias.HTTPAlias
                    Catch ex As Exception
                        ' Reset first, so a portal with no aliases ends with Nothing.
                        _defaultPortalAlias = Nothing
                        Dim pac As New PortalAliasController(), pa As PortalAliasInfo
                        ' Takes the aliases in the order the controller returns them. The loop
                        ' keeps the last one read when every alias is local; with "localhost/dnn"
                        ' then "portal.local", it stops on "portal.local".
                        For Each pa In pac.GetPortalAliasArrayByPortalID(Me.PortalId)
                            ' Assigned before the test, so a local alias is kept if no later alias
                            ' replaces it.
                            _defaultPortalAlias = pa.HTTPAlias
                            ' "localhost" is compared case-insensitively; the IP prefix is
                            ' compared exactly as written.
                            If Not (pa.HTTPAlias.ToLower.StartsWith("localhost") Or pa.HTTPAlias.StartsWith("127.0.0.1")) Then Exit For
                        Next
                    End Try
                End If
                ' May be Nothing when the portal has no aliases, and callers such as GetProperty
                ' then receive Nothing.
                Return _defaultPortalAlias
            End Get
            Set(ByVal Value As String)
                ' The setter does not save. Setting "" or Nothing makes the next read resolve
                ' again.
                _defaultPortalAlias = Value
            End Set
        End Property

#End Region

#Region " IPropertyAccess Implementation "

        ''' <summary>
        ''' Token lookup. Names are matched case-insensitively. An empty format becomes "D" for
        ''' integers, so portal 7 gives "7", and with format "D3" gives "007". Booleans come back as
        ''' localized yes/no text. An unknown name sets PropertyNotFound and returns
        ''' Null.NullString.
        ''' </summary>
        Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
            ' OutputFormat is used only for the integer tokens; string tokens pass strFormat
            ' through unchanged.
            Dim OutputFormat As String = String.Empty
            ' Nothing also counts as empty here, since Nothing equals String.Empty in Visual Basic
            ' comparisons.
            If strFormat = String.Empty Then OutputFormat = "D" Else OutputFormat = strFormat

            ' Lower-cases the name, so "PortalId", "PORTALID" and "portalid" all match the same
            ' case.
            Select Case strPropertyName.ToLower
                Case "portalid" : Return (PortalId.ToString(OutputFormat, formatProvider))
                ' Reading Portal here loads the portal record on first use, and each Portal-based
                ' case relies on that lazy load.
                Case "description" : Return (PropertyAccess.FormatString(Portal.Description, strFormat))
                Case "logofile" : Return (PropertyAccess.FormatString(Portal.LogoFile, strFormat))
                ' Comes from the portal record's own physical path, not from this class's
                ' HomeDirectoryMapPath property, which is derived in the constructor.
                Case "homedirectorymappath" : Return (PropertyAccess.FormatString(Portal.HomeDirectoryMapPath, strFormat))
                ' Returns the portal record's HomeDirectory as stored, for example "Portals/0",
                ' without the "~/" prefix that HomeDirectoryPath adds.
                Case "homedirectory" : Return (PropertyAccess.FormatString(Portal.HomeDirectory, strFormat))
                Case "portalname" : Return (PropertyAccess.FormatString(Portal.PortalName, strFormat))
                ' The application path comes from DotNetNuke globals, not from the portal record.
                Case "applicationpath" : Return (PropertyAccess.FormatString(DotNetNuke.Common.Globals.ApplicationPath, strFormat))
                Case "email" : Return (PropertyAccess.FormatString(Portal.Email, strFormat))
                ' HomeTabId is formatted like the other integers, so format "D3" turns tab 5 into
                ' "005".
                Case "hometabid" : Return (Portal.HomeTabId.ToString(OutputFormat, formatProvider))
                Case "currency" : Return (PropertyAccess.FormatString(Portal.Currency, strFormat))
                Case "defaultpath"
                    If DotNetNuke.Common.Globals.ApplicationPath.Length > 1 Then
                        ' Cuts the alias just after the application path. With alias
                        ' "portal.local/dnn/sub" and ApplicationPath "/dnn", IndexOf gives 12,
                        ' plus 4 is 16, giving "portal.local/dnn". When ApplicationPath has one
                        ' character or fewer, the alias is returned whole.
                        Return (PropertyAccess.FormatString(Left(DefaultPortalAlias, DefaultPortalAlias.ToLower.IndexOf(DotNetNuke.Common.Globals.ApplicationPath.ToLower) + DotNetNuke.Common.Globals.ApplicationPath.Length), strFormat))
                    Else
                        Return (PropertyAccess.FormatString(DefaultPortalAlias, strFormat))
                    End If
                ' Reading the getter can run the module lookup and save, so resolving this token
                ' can write to storage.
                Case "defaultdmxmoduleid" : Return (Me.DefaultDMXModuleId.ToString(OutputFormat, formatProvider))
                ' Returns the id fixed at construction, or -1.
                Case "defaultdmxtabid" : Return (Me.DefaultDMXTabId.ToString(OutputFormat, formatProvider))
                Case "uploadprovider" : Return (PropertyAccess.FormatString(UploadProvider, strFormat))
                Case "storageprovider" : Return (PropertyAccess.FormatString(StorageProvider, strFormat))
                Case "searchprovider" : Return (PropertyAccess.FormatString(SearchProvider, strFormat))
                Case "thumbnailformat" : Return (PropertyAccess.FormatString(ThumbnailFormat, strFormat))
                Case "auditemail" : Return (PropertyAccess.FormatString(AuditEmail, strFormat))
                ' Both "portalalias" and "defaultportalalias" resolve to the same
                ' DefaultPortalAlias value.
                Case "portalalias" : Return (PropertyAccess.FormatString(DefaultPortalAlias, strFormat))
                Case "defaultportalalias" : Return (PropertyAccess.FormatString(DefaultPortalAlias, strFormat))
                Case "notificationsfromaddress" : Return (PropertyAccess.FormatString(NotificationsFromAddress, strFormat))
                ' Boolean tokens ignore strFormat. Only formatProvider affects the localized yes
                ' or no text.
                Case "mailuseadminsender" : Return (PropertyAccess.Boolean2LocalizedYesNo(MailUseAdminSender, formatProvider))
                Case "mailusercanchangeavailability" : Return (PropertyAccess.Boolean2LocalizedYesNo(MailUserCanChangeAvailability, formatProvider))
                Case "enablemailing" : Return (PropertyAccess.Boolean2LocalizedYesNo(EnableMailing, formatProvider))
                Case "enablemailattachment" : Return (PropertyAccess.Boolean2LocalizedYesNo(EnableMailAttachment, formatProvider))
                Case "enablemaillink" : Return (PropertyAccess.Boolean2LocalizedYesNo(EnableMailLink, formatProvider))
                Case "maillinkshowroles" : Return (PropertyAccess.Boolean2LocalizedYesNo(MailLinkShowRoles, formatProvider))
                Case "maillinkshowusers" : Return (PropertyAccess.Boolean2LocalizedYesNo(MailLinkShowUsers, formatProvider))
                Case "maillinkshowfree" : Return (PropertyAccess.Boolean2LocalizedYesNo(MailLinkShowFree, formatProvider))
                Case "permissionsonlybyadmin" : Return (PropertyAccess.Boolean2LocalizedYesNo(PermissionsOnlyByAdmin, formatProvider))
                Case "hidepermissionswhennopermissions" : Return (PropertyAccess.Boolean2LocalizedYesNo(HidePermissionsWhenNoPermissions, formatProvider))
                Case "enablewebdav" : Return (PropertyAccess.Boolean2LocalizedYesNo(EnableWebDAV, formatProvider))
                Case "webdavharddelete" : Return (PropertyAccess.Boolean2LocalizedYesNo(WebDavHardDelete, formatProvider))
                Case "remarksashtml" : Return (PropertyAccess.Boolean2LocalizedYesNo(RemarksAsHtml, formatProvider))
                Case "showearlyfinish" : Return (PropertyAccess.Boolean2LocalizedYesNo(ShowEarlyFinish, formatProvider))
                ' The interval is formatted as an integer with the same default format "D" as the
                ' other numeric tokens.
                Case "emailinterval" : Return (EmailInterval.ToString(OutputFormat, formatProvider))
                Case "quicksearchtitleonly" : Return (PropertyAccess.Boolean2LocalizedYesNo(QuickSearchTitleOnly, formatProvider))
                Case "maxsearchresults" : Return (MaxSearchResults.ToString(OutputFormat, formatProvider))
                Case "allowadminsyncfolder" : Return (PropertyAccess.Boolean2LocalizedYesNo(AllowAdminSyncFolder, formatProvider))
                Case "allowemailme" : Return (PropertyAccess.Boolean2LocalizedYesNo(AllowEmailMe, formatProvider))
                Case "usegraveyard" : Return (PropertyAccess.Boolean2LocalizedYesNo(UseGraveYard, formatProvider))
                Case "includeallusersbydefault" : Return (PropertyAccess.Boolean2LocalizedYesNo(IncludeAllUsersByDefault, formatProvider))
                Case "movekeepoldpermissions" : Return (PropertyAccess.Boolean2LocalizedYesNo(MoveKeepOldPermissions, formatProvider))
                ' Width and height use the same integer formatting, so "D4" gives "0080" for the
                ' default width.
                Case "thumbnailwidth" : Return (ThumbnailWidth.ToString(OutputFormat, formatProvider))
                Case "thumbnailheight" : Return (ThumbnailHeight.ToString(OutputFormat, formatProvider))
                ' Returns the enum's numeric value, unlike the stored setting and the XML, which
                ' use its name.
                Case "thumbnailtype" : Return (CInt(ThumbnailType).ToString(OutputFormat, formatProvider))
                Case "enablecustomthumbnails" : Return (PropertyAccess.Boolean2LocalizedYesNo(EnableCustomThumbnails, formatProvider))
                Case "securethumbnails" : Return (PropertyAccess.Boolean2LocalizedYesNo(SecureThumbnails, formatProvider))
                Case "enablethumbnails" : Return (PropertyAccess.Boolean2LocalizedYesNo(EnableThumbnails, formatProvider))
                ' The duration number and its measure are separate tokens,
                ' "maillinkdefaultduration" and "maillinkdefaultdurationmeasure".
                Case "maillinkdefaultduration" : Return (MailLinkDefaultDuration.ToString(OutputFormat, formatProvider))
                Case "maillinkdefaultdurationmeasure" : Return (PropertyAccess.FormatString(MailLinkDefaultDurationMeasure, strFormat))
                Case "maillinkdefaultdownloads" : Return (MailLinkDefaultDownloads.ToString(OutputFormat, formatProvider))
                ' PropertyNotFound is only ever set to True. A caller passing True in keeps True
                ' even when a name matches.
                Case Else : PropertyNotFound = True
            End Select
            ' Reached only through Case Else, since every other case returns directly.
            Return Null.NullString
        End Function

        ''' <summary>
        ''' Declares the token values of this object fully cacheable.
        ''' </summary>
        Public ReadOnly Property Cacheability() As CacheLevel Implements IPropertyAccess.Cacheability
            Get
                ' The same value is returned for every property name and every accessing user.
                Return CacheLevel.fullyCacheable
            End Get
        End Property

#End Region

#Region " DotNetNuke-Provided LoadXml() "
        ''' <summary>
        ''' Imports settings from child elements named exactly like the stored keys, for example
        ''' &lt;LockDuration&gt;. The Hashtable keys are case-sensitive, and Add throws on a
        ''' repeated element name. DefaultDMXModuleId, IsInitialized and
        ''' WebDAVPermissions are not read. Nothing is saved or re-cached here; UpdateSettings does
        ''' that.
        ''' </summary>
        Public Sub ReadXml(ByVal settings As System.Xml.XmlNode)
            ' The Hashtable collects names and text first, so every ReadValue below works on one
            ' lookup table rather than on the XML nodes.
            Dim newSettings As New Hashtable, sNode As XmlNode
            ' Every child node is added, including text and comment nodes named "#text" and
            ' "#comment". No key below matches them, but two comments in one parent make Add
            ' throw.
            For Each sNode In settings.ChildNodes
                ' InnerText joins the text of all descendants, so a nested element contributes its
                ' combined text as one value.
                newSettings.Add(sNode.Name, sNode.InnerText)
            Next
            ' Keys absent from the XML leave the current field values, so the import is a partial
            ' overlay onto the instance.
            ReadValue(newSettings, "Versions", _versions)
            ' LockDuration must be in TimeSpan text, as UpdateSettings writes it.
            ReadValue(newSettings, "LockDuration", _LockDuration) : ReadValue(newSettings, "PermissionsOnlyByAdmin", _PermissionsOnlyByAdmin) : ReadValue(newSettings, "HidePermissionsWhenNoPermissions", _HidePermissionsWhenNoPermissions) : ReadValue(newSettings, "EnableWebDAV", _EnableWebDAV) : ReadValue(newSettings, "WebDavHardDelete", _WebDavHardDelete)
            ReadValue(newSettings, "SearchProvider", _SearchProvider) : ReadValue(newSettings, "StorageProvider", _StorageProvider) : ReadValue(newSettings, "UploadProvider", _UploadProvider)
            ' An empty DefaultPortalAlias element clears the field, so the getter resolves the
            ' alias again on its next read.
            ReadValue(newSettings, "RemarksAsHtml", _RemarksAsHtml) : ReadValue(newSettings, "ShowEarlyFinish", _ShowEarlyFinish) : ReadValue(newSettings, "EmailInterval", _EmailInterval) : ReadValue(newSettings, "Notifications", _Notifications) : ReadValue(newSettings, "AuditEmail", _AuditEmail) : ReadValue(newSettings, "QuickSearchTitleOnly", _QuickSearchTitleOnly) : ReadValue(newSettings, "DefaultPortalAlias", _defaultPortalAlias) : ReadValue(newSettings, "MaxSearchResults", _MaxSearchResults) : ReadValue(newSettings, "AllowAdminSyncFolder", _AllowAdminSyncFolder) : ReadValue(newSettings, "AllowEmailMe", _AllowEmailMe) : ReadValue(newSettings, "UseGraveYard", _UseGraveYard) : ReadValue(newSettings, "UsePageGuide", _UsePageGuide) : ReadValue(newSettings, "MoveKeepOldPermissions", _MoveKeepOldPermissions) : ReadValue(newSettings, "NotificationsFromAddress", _NotificationsFromAddress) : ReadValue(newSettings, "ThumbnailWidth", _ThumbnailWidth) : ReadValue(newSettings, "ThumbnailHeight", _ThumbnailHeight)
            If newSettings.ContainsKey("ThumbnailType") Then
                ' Fields assigned before this line stay changed if Enum.Parse throws on an unknown
                ' name. The ones after it are not imported.
                _ThumbnailType = System.Enum.Parse(GetType(Services.Thumbnails.ThumbnailType), CStr(newSettings("ThumbnailType")))
            End If
            ' These thumbnail settings are imported only if the ThumbnailType parse above did not
            ' throw.
            ReadValue(newSettings, "EnableCustomThumbnails", _EnableCustomThumbnails) : ReadValue(newSettings, "SecureThumbnails", _SecureThumbnails) : ReadValue(newSettings, "EnableThumbnails", _EnableThumbnails) : ReadValue(newSettings, "ThumbnailFormat", _ThumbnailFormat)
            ' Mail settings are imported with the same keys the constructor reads from storage.
            ReadValue(newSettings, "EnableMailing", _EnableMailing) : ReadValue(newSettings, "EnableMailAttachment", _EnableMailAttachment) : ReadValue(newSettings, "EnableMailLink", _EnableMailLink) : ReadValue(newSettings, "MailUserCanChangeAvailability", _MailUserCanChangeAvailability) : ReadValue(newSettings, "MailLinkDefaultDuration", _MailLinkDefaultDuration) : ReadValue(newSettings, "MailLinkDefaultDurationMeasure", _MailLinkDefaultDurationMeasure) : ReadValue(newSettings, "MailLinkDefaultDownloads", _MailLinkDefaultDownloads) : ReadValue(newSettings, "MailLinkShowUsers", _MailLinkShowUsers) : ReadValue(newSettings, "MailLinkShowRoles", _MailLinkShowRoles) : ReadValue(newSettings, "MailLinkShowFree", _MailLinkShowFree) : ReadValue(newSettings, "MailUseAdminSender", _MailUseAdminSender)
            ' The cookie timeout is imported here but, like on load, has no range check.
            ReadValue(newSettings, "WebDAVCookieTimeout", _WebDAVCookieTimeout)
            ' Last import; nothing is saved until UpdateSettings runs.
            ReadValue(newSettings, "IncludeAllUsersByDefault", _IncludeAllUsersByDefault)
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Serializes the object to the XML Writer that's passed in.
        ''' </summary>
        ''' <param name="writer">The XmlWriter to serialize to.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
            ' Writes one element per key in the table, using the raw stored values. Only
            ' WebDAVPermissions is passed through RoleIdStringToRoles instead of being written as
            ' stored. Key names become element names, so they must be valid XML names. ReadXml
            ' does not read WebDAVPermissions back.
            writer.WriteStartElement("PortalSettings")
            ' Keys holds what the table contains, which can include keys such as UploadControl
            ' that have no typed property.
            For Each strKey As String In Keys
                Select Case strKey.ToLower
                    ' The role text is looked up for this portal's id. ReadXml would not restore
                    ' this converted form.
                    Case "webdavpermissions" : writer.WriteElementString(strKey, Welnovel.DNN.Modules.DMX.Framework.DMXSerializer.RoleIdStringToRoles(Me.PortalId, Me.Item(strKey)))
                    ' WriteElementString escapes the value text, so stored characters such as "<"
                    ' or "&" come out as valid XML content.
                    Case Else : writer.WriteElementString(strKey, Me.Item(strKey))
                End Select
            Next
            ' Closes the single PortalSettings element and leaves the writer open for the caller.
            writer.WriteEndElement()
        End Sub

#End Region
    End Class

End Namespace
