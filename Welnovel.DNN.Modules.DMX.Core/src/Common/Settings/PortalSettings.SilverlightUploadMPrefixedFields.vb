' Holds one portal's document-module settings as a string-keyed settings table plus typed
' properties, and serves them to DotNetNuke token replacement through IPropertyAccess.
' GetPortalSettings returns a cached instance or builds one. The constructor reads stored keys
' into the properties, resolves the home and upload folders and creates the upload folder if
' needed, looks up the default module's tab, and fixes the values into two XML strings. Callers
' change properties and then call UpdateSettings, which writes the writable properties back into
' the table, saves it and caches the same instance again. WriteXml exports the table's raw
' entries, and ReadXml reads such an export back into the fields.
Imports System.Web
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Common.Utilities
Imports System.IO
Imports System.Text
Imports DotNetNuke.Services.Tokens
Imports System.Globalization
Imports Welnovel.DNN.Modules.DMX.Data
Imports System.Runtime.Serialization
Imports DotNetNuke.Entities.Users
Imports Welnovel.DNN.Modules.DMX.Services
Imports DotNetNuke.Entities.Modules


Namespace Common.Settings
''' <summary>
''' Most settings follow one pattern: a private field whose initializer is the default, a public
''' property, a ReadValue call in the constructor, a SetSetting call in UpdateSettings and a
''' ReadValue call in ReadXml. A new setting needs all of these, an entry in ManagedKeys, and, if
''' templates should see it, a case in GetProperty and elements in both XML strings.
''' </summary>
<Serializable()> _
Public Class PortalSettings
    Inherits DMXSettingsTable
    Implements IPropertyAccess


    ''' <summary>
    ''' Only the base class handles the serialized data here. Field initializers still run, but the
    ''' home and upload paths, the locale and both XML strings are assigned only by the other
    ''' constructor.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub


    ''' <summary>
    ''' Builds the settings for PortalId by reading the stored values and then deriving paths and
    ''' XML from them. Everything derived in this constructor is fixed at construction time; a value
    ''' changed through a setter later is not reflected in the paths or in Xml.
    ''' </summary>
    Public Sub New(ByVal PortalId As Integer)
        MyBase.New(PortalId)

        Dim pc As New PortalController
        Dim p As PortalInfo = pc.GetPortal(PortalId)

        ' DefaultLocale has no setter, so this is the only place its "en-US" default is replaced.
        mDefaultLocale = p.DefaultLanguage

        'Setting path
        mHomeDirectoryPath = p.HomeDirectory
        Dim mapPath As String = DotNetNuke.Common.Globals.ApplicationMapPath
        ' The map path is built from the raw home directory before any "~/" is added. For an
        ' application map path of C:\site and a home directory of Portals/0, the slashes become
        ' backslashes and the result is C:\site\Portals\0.
        mHomeDirectoryMapPath = Path.Combine(mapPath, mHomeDirectoryPath.Replace("/", "\"))
        ' Doing this after the map path is built matters: if it ran first, the "~" would be
        ' carried into the physical path passed to Path.Combine. With Portals/0, HomeDirectoryPath
        ' becomes ~/Portals/0, while a value that already starts with "~/" is left alone.
        If Not mHomeDirectoryPath.StartsWith("~/") Then
            mHomeDirectoryPath = "~/" & mHomeDirectoryPath
        End If

        ' The field initializers further down are the values in place before these calls run, so
        ' they are what a setting holds when ReadValue does not assign it. Some calls pass the
        ' backing field and others pass the property.
        Me.ReadValue("Versions", mVersions)
        Me.ReadValue("LockDuration", mLockDuration)
        Me.ReadValue("PermissionsOnlyByAdmin", PermissionsOnlyByAdmin)
        Me.ReadValue("HidePermissionsWhenNoPermissions", HidePermissionsWhenNoPermissions)
        ' This reads into the backing field, so the lazy module lookup in the DefaultDMXModuleId
        ' getter is not triggered here.
        Me.ReadValue("DefaultDMXModuleId", mDefaultDMXModuleId)
        Me.ReadValue("WebDavHardDelete", WebDavHardDelete)
        Me.ReadValue("SearchProvider", SearchProvider)
        Me.ReadValue("StorageProvider", StorageProvider)
        Me.ReadValue("UploadProvider", UploadProvider)
        Me.ReadValue("RemarksAsHtml", RemarksAsHtml)
        Me.ReadValue("ShowEarlyFinish", ShowEarlyFinish)
        Me.ReadValue("EmailInterval", EmailInterval)
        Me.ReadValue("Notifications", Notifications)
        Me.ReadValue("NotificationsFromAddress", NotificationsFromAddress)
        Me.ReadValue("AuditEmail", AuditEmail)
        Me.ReadValue("QuickSearchTitleOnly", QuickSearchTitleOnly)
        Me.ReadValue("IsInitialized", IsInitialized)
        ' This also fills the backing field. The alias fallback lookup in the DefaultPortalAlias
        ' getter runs only when that property is read, which happens later in this constructor.
        Me.ReadValue("DefaultPortalAlias", mDefaultPortalAlias)
        Me.ReadValue("MaxSearchResults", MaxSearchResults)
        Me.ReadValue("AllowAdminSyncFolder", AllowAdminSyncFolder)
        Me.ReadValue("AllowEmailMe", AllowEmailMe)
        Me.ReadValue("UseGraveYard", UseGraveYard)
        Me.ReadValue("UsePageGuide", mUsePageGuide)
        Me.ReadValue("MoveKeepOldPermissions", mMoveKeepOldPermissions)
        Me.ReadValue("ThumbnailWidth", mThumbnailWidth)
        Me.ReadValue("ThumbnailHeight", mThumbnailHeight)

        ' Enum.Parse is case-sensitive and accepts either a member name or a numeric string. An
        ' unknown value throws out of the constructor, so GetPortalSettings caches nothing for
        ' this portal. UpdateSettings stores the member name, which parses back here.
        If Me.ContainsKey("ThumbnailType") Then
            mThumbnailType = CType([Enum].Parse(GetType(Thumbnails.ThumbnailType), Me.Item("ThumbnailType")), Thumbnails.ThumbnailType)
        End If
        Me.ReadValue("EnableCustomThumbnails", mEnableCustomThumbnails)
        Me.ReadValue("SecureThumbnails", mSecureThumbnails)
        Me.ReadValue("EnableThumbnails", mEnableThumbnails)
        Me.ReadValue("ThumbnailFormat", mThumbnailFormat)

        'Default DMX tab
        Try
            ' This reads the DefaultDMXModuleId property, not the field. If the stored id is below
            ' 1, the getter searches for a module instance and may save the settings table while
            ' this object is still being built. Any failure leaves the tab id at -1.
            mDefaultDMXTabId = DataProvider.Instance.GetModuleTabId(DefaultDMXModuleId)
        Catch e As Exception
        End Try

        Me.ReadValue("EnableWebDAV", EnableWebDAV)

        'Mail settings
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

        ' For a home map path of C:\site\Portals\0 this gives C:\site\Portals\0\DMX\Upload, with
        ' no trailing backslash. The UploadMapPath getter adds the backslash.
        mUploadMapPath = Path.Combine(HomeDirectoryMapPath, "DMX\Upload")
        'Create Upload Directory
        If Not Directory.Exists(mUploadMapPath) Then
            ' Directory.CreateDirectory also creates any missing parent folders. This check runs
            ' on each construction, which happens on every cache miss.
            Directory.CreateDirectory(mUploadMapPath)
        End If
        ' For HomeDirectoryPath ~/Portals/0 this yields ~/Portals/0/DMX/Upload/, a virtual path
        ' that sits beside the physical UploadMapPath.
        mUploadPath = HomeDirectoryPath & "/DMX/Upload/"

        'XML
        Dim strXML As New StringBuilder

        ' Element form of the snapshot, returned by Xml(False). Versions, LockDuration,
        ' IsInitialized, UsePageGuide and WebDAVCookieTimeout are not included. Reading
        ' DefaultDMXModuleId and DefaultPortalAlias here can run their lazy lookups.
        strXML.Append("<dmxportal>")
        Globals.AddElement(strXML, "portalid", PortalId.ToString)
        Globals.AddElement(strXML, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
        Globals.AddElement(strXML, "hidepermissionswhennopermissions", HidePermissionsWhenNoPermissions.ToString)
        Globals.AddElement(strXML, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
        Globals.AddElement(strXML, "defaultdmxtabid", DefaultDMXTabId.ToString)
        Globals.AddElement(strXML, "enablewebdav", EnableWebDAV.ToString)
        Globals.AddElement(strXML, "webdavharddelete", WebDavHardDelete.ToString)
        Globals.AddElement(strXML, "searchprovider", SearchProvider)
        Globals.AddElement(strXML, "storageprovider", StorageProvider)
        Globals.AddElement(strXML, "uploadprovider", UploadProvider)
        Globals.AddElement(strXML, "remarksashtml", RemarksAsHtml.ToString)
        Globals.AddElement(strXML, "showearlyfinish", ShowEarlyFinish.ToString)
        Globals.AddElement(strXML, "emailinterval", EmailInterval.ToString)
        ' The same alias value is written under both portalalias and defaultportalalias, so
        ' readers of either name get the same text.
        Globals.AddElement(strXML, "portalalias", DefaultPortalAlias)
        Globals.AddElement(strXML, "notifications", Notifications.ToString)
        Globals.AddElement(strXML, "notificationsfromaddress", NotificationsFromAddress)
        Globals.AddElement(strXML, "auditemail", AuditEmail)
        Globals.AddElement(strXML, "quicksearchtitleonly", QuickSearchTitleOnly.ToString)
        Globals.AddElement(strXML, "defaultportalalias", DefaultPortalAlias)
        Globals.AddElement(strXML, "maxsearchresults", MaxSearchResults.ToString)
        Globals.AddElement(strXML, "allowadminsyncfolder", AllowAdminSyncFolder.ToString)
        Globals.AddElement(strXML, "allowemailme", AllowEmailMe.ToString)
        Globals.AddElement(strXML, "usegraveyard", UseGraveYard.ToString)
        Globals.AddElement(strXML, "movekeepoldpermissions", MoveKeepOldPermissions.ToString)
        Globals.AddElement(strXML, "thumbnailwidth", ThumbnailWidth.ToString)
        Globals.AddElement(strXML, "thumbnailheight", ThumbnailHeight.ToString)
        ' The enum is written by member name here. GetProperty's thumbnailtype token returns the
        ' integer value instead.
        Globals.AddElement(strXML, "thumbnailtype", ThumbnailType.ToString)
        Globals.AddElement(strXML, "enablecustomthumbnails", EnableCustomThumbnails.ToString)
        Globals.AddElement(strXML, "securethumbnails", SecureThumbnails.ToString)
        Globals.AddElement(strXML, "enablethumbnails", EnableThumbnails.ToString)
        Globals.AddElement(strXML, "thumbnailformat", ThumbnailFormat)
        Globals.AddElement(strXML, "enablemailing", EnableMailing.ToString)
        Globals.AddElement(strXML, "enablemailattachment", EnableMailAttachment.ToString)
        Globals.AddElement(strXML, "enablemaillink", EnableMailLink.ToString)
        Globals.AddElement(strXML, "mailusercanchangeavailability", MailUserCanChangeAvailability.ToString)
        Globals.AddElement(strXML, "maillinkdefaultduration", MailLinkDefaultDuration.ToString)
        Globals.AddElement(strXML, "maillinkdefaultdurationmeasure", MailLinkDefaultDurationMeasure)
        Globals.AddElement(strXML, "maillinkdefaultdownloads", MailLinkDefaultDownloads.ToString)
        Globals.AddElement(strXML, "maillinkshowusers", MailLinkShowUsers.ToString)
        Globals.AddElement(strXML, "maillinkshowroles", MailLinkShowRoles.ToString)
        Globals.AddElement(strXML, "maillinkshowfree", MailLinkShowFree.ToString)
        Globals.AddElement(strXML, "mailuseadminsender", MailUseAdminSender.ToString)
        strXML.Append("</dmxportal>")
        mXml = strXML.ToString

        strXML = New StringBuilder

        ' Attribute form of the same values in the same order, returned by Xml(True). The closing
        ' " />" below makes it a single empty element.
        strXML.Append("<dmxportal")
        Globals.AddAttribute(strXML, "portalid", PortalId.ToString)
        Globals.AddAttribute(strXML, "permissionsonlybyadmin", PermissionsOnlyByAdmin.ToString)
        Globals.AddAttribute(strXML, "hidepermissionswhennopermissions", HidePermissionsWhenNoPermissions.ToString)
        Globals.AddAttribute(strXML, "defaultdmxmoduleid", DefaultDMXModuleId.ToString)
        Globals.AddAttribute(strXML, "defaultdmxtabid", DefaultDMXTabId.ToString)
        Globals.AddAttribute(strXML, "enablewebdav", EnableWebDAV.ToString)
        Globals.AddAttribute(strXML, "webdavharddelete", WebDavHardDelete.ToString)
        Globals.AddAttribute(strXML, "searchprovider", SearchProvider)
        Globals.AddAttribute(strXML, "storageprovider", StorageProvider)
        Globals.AddAttribute(strXML, "uploadprovider", UploadProvider)
        Globals.AddAttribute(strXML, "remarksashtml", RemarksAsHtml.ToString)
        Globals.AddAttribute(strXML, "showearlyfinish", ShowEarlyFinish.ToString)
        Globals.AddAttribute(strXML, "emailinterval", EmailInterval.ToString)
        Globals.AddAttribute(strXML, "portalalias", DefaultPortalAlias)
        Globals.AddAttribute(strXML, "notifications", Notifications.ToString)
        Globals.AddAttribute(strXML, "notificationsfromaddress", NotificationsFromAddress)
        Globals.AddAttribute(strXML, "auditemail", AuditEmail)
        Globals.AddAttribute(strXML, "quicksearchtitleonly", QuickSearchTitleOnly.ToString)
        Globals.AddAttribute(strXML, "defaultportalalias", DefaultPortalAlias)
        Globals.AddAttribute(strXML, "maxsearchresults", MaxSearchResults.ToString)
        Globals.AddAttribute(strXML, "allowadminsyncfolder", AllowAdminSyncFolder.ToString)
        Globals.AddAttribute(strXML, "allowemailme", AllowEmailMe.ToString)
        Globals.AddAttribute(strXML, "usegraveyard", UseGraveYard.ToString)
        Globals.AddAttribute(strXML, "movekeepoldpermissions", MoveKeepOldPermissions.ToString)
        Globals.AddAttribute(strXML, "thumbnailwidth", ThumbnailWidth.ToString)
        Globals.AddAttribute(strXML, "thumbnailheight", ThumbnailHeight.ToString)
        Globals.AddAttribute(strXML, "thumbnailtype", ThumbnailType.ToString)
        Globals.AddAttribute(strXML, "enablecustomthumbnails", EnableCustomThumbnails.ToString)
        Globals.AddAttribute(strXML, "securethumbnails", SecureThumbnails.ToString)
        Globals.AddAttribute(strXML, "enablethumbnails", EnableThumbnails.ToString)
        Globals.AddAttribute(strXML, "thumbnailformat", ThumbnailFormat)
        Globals.AddAttribute(strXML, "enablemailing", EnableMailing.ToString)
        Globals.AddAttribute(strXML, "enablemailattachment", EnableMailAttachment.ToString)
        Globals.AddAttribute(strXML, "enablemaillink", EnableMailLink.ToString)
        Globals.AddAttribute(strXML, "mailusercanchangeavailability", MailUserCanChangeAvailability.ToString)
        Globals.AddAttribute(strXML, "maillinkdefaultduration", MailLinkDefaultDuration.ToString)
        Globals.AddAttribute(strXML, "maillinkdefaultdurationmeasure", MailLinkDefaultDurationMeasure)
        Globals.AddAttribute(strXML, "maillinkdefaultdownloads", MailLinkDefaultDownloads.ToString)
        Globals.AddAttribute(strXML, "maillinkshowusers", MailLinkShowUsers.ToString)
        Globals.AddAttribute(strXML, "maillinkshowroles", MailLinkShowRoles.ToString)
        Globals.AddAttribute(strXML, "maillinkshowfree", MailLinkShowFree.ToString)
        Globals.AddAttribute(strXML, "mailuseadminsender", MailUseAdminSender.ToString)
        strXML.Append(" />")
        ' Neither mXml nor mXmlEx is rebuilt by UpdateSettings or ReadXml, so Xml keeps returning
        ' these construction-time strings.
        mXmlEx = strXML.ToString

    End Sub

    ''' <summary>
    ''' Cache-aside access: the cached instance for the portal is returned, or a new one is
    ''' constructed and cached. Callers share that instance, so a property set by one caller is
    ''' visible to others before anything is saved.
    ''' </summary>
    Public Shared Function GetPortalSettings(ByVal PortalId As Integer) As PortalSettings

        ' On a miss GetCache yields Nothing, and CType of Nothing is Nothing, which sends control
        ' to the constructor.
        Dim DMXS As PortalSettings = CType(DataCache.GetCache(CacheKey(PortalId)), PortalSettings)
        If DMXS Is Nothing Then
            DMXS = New PortalSettings(PortalId)
            ' If the constructor throws, for example on an unparsable ThumbnailType, this line is
            ' never reached, and the next call tries the construction again.
            DataCache.SetCache(CacheKey(PortalId), DMXS)
        End If

        Return DMXS
    End Function

    Public Shared Function CacheKey(ByVal PortalId As Integer) As String
        ' Portal 3 maps to DMXSettingsPortal3. UpdateSettings writes back under the same key.
        Return "DMXSettingsPortal" & PortalId.ToString
    End Function

    Public Overrides ReadOnly Property SettingPrefix() As String
        Get
            ' The key names used throughout this class are passed to ReadValue and SetSetting with
            ' no prefix added here.
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property ManagedKeys() As String()
        Get
            ' WebDAVPermissions and UploadControl are listed here but have no property in this
            ' class. WebDAVPermissions is still handled by WriteXml when it is present in the
            ' table.
            Return New String() {"Versions", "LockDuration", "PermissionsOnlyByAdmin", "HidePermissionsWhenNoPermissions", "DefaultDMXModuleId", _
                                 "EnableWebDAV", "WebDavHardDelete", "WebDAVPermissions", "SearchProvider", "StorageProvider", "UploadProvider", "RemarksAsHtml", _
                                 "ShowEarlyFinish", "EmailInterval", "Notifications", "AuditEmail", "QuickSearchTitleOnly", "UploadControl", _
                                 "IsInitialized", "DefaultPortalAlias", "MaxSearchResults", "AllowAdminSyncFolder", "AllowEmailMe", "UseGraveYard", _
                                 "NotificationsFromAddress", "ThumbnailWidth", "ThumbnailHeight", "ThumbnailType", "EnableCustomThumbnails", "SecureThumbnails", "EnableThumbnails", "ThumbnailFormat", _
                                 "EnableMailing", "EnableMailAttachment", "EnableMailLink", "MailUserCanChangeAvailability", "MailLinkDefaultDuration", "MailLinkDefaultDurationMeasure", _
                                 "MailLinkDefaultDownloads", "MailLinkShowUsers", "MailLinkShowRoles", "MailLinkShowFree", "MailUseAdminSender", "UsePageGuide", "MoveKeepOldPermissions", "WebDAVCookieTimeout"}
        End Get
    End Property

    ''' <summary>
    ''' Copies the writable properties into the table as strings, saves the table, then puts this
    ''' instance back in the cache. The XML strings are not refreshed.
    ''' </summary>
    Public Overrides Sub UpdateSettings()

        ' Versions keeps its -1 default unless it is set, so a never-configured portal saves "-1".
        SetSetting("Versions", Versions.ToString)
        ' TimeSpan.ToString gives the constant format, for example 12:00:00 for the default twelve
        ' hours.
        SetSetting("LockDuration", LockDuration.ToString)
        SetSetting("PermissionsOnlyByAdmin", PermissionsOnlyByAdmin.ToString)
        SetSetting("HidePermissionsWhenNoPermissions", HidePermissionsWhenNoPermissions.ToString)
        ' Reading the property can run the module lookup, which itself calls SaveSettings before
        ' this method reaches its own save.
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
        ' Reading the property can resolve an alias from the current request or the alias list,
        ' and that resolved alias is what gets persisted here.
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
        ' Stored by member name, the form the constructor's Enum.Parse reads back.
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

        ' The save comes after every SetSetting call so that all the changed values are persisted
        ' together.
        SaveSettings()

        ' Re-caching this instance keeps GetPortalSettings returning the object that holds the
        ' values just saved.
        DataCache.SetCache(CacheKey(PortalId), Me)

    End Sub


    ''' <summary>
    ''' The default lock duration is 12 hours: TimeSpan(hours, minutes, seconds).
    ''' </summary>
    Private mLockDuration As TimeSpan = New TimeSpan(12, 0, 0)
    Public Property LockDuration() As TimeSpan
        Get
            Return mLockDuration
        End Get
        Set(ByVal Value As TimeSpan)
            mLockDuration = Value
        End Set
    End Property

    Private mPermissionsOnlyByAdmin As Boolean = False
    Public Property PermissionsOnlyByAdmin() As Boolean
        Get
            Return mPermissionsOnlyByAdmin
        End Get
        Set(ByVal Value As Boolean)
            mPermissionsOnlyByAdmin = Value
        End Set
    End Property

    Private mHidePermissionsWhenNoPermissions As Boolean = True
    Public Property HidePermissionsWhenNoPermissions() As Boolean
        Get
            Return mHidePermissionsWhenNoPermissions
        End Get
        Set(ByVal Value As Boolean)
            mHidePermissionsWhenNoPermissions = Value
        End Set
    End Property

    Private mEnableWebDav As Boolean = True
    Public Property EnableWebDAV() As Boolean
        Get
            Return mEnableWebDav
        End Get
        Set(ByVal Value As Boolean)
            mEnableWebDav = Value
        End Set
    End Property

    Private mWebDavHardDelete As Boolean = True
    Public Property WebDavHardDelete() As Boolean
        Get
            Return mWebDavHardDelete
        End Get
        Set(ByVal Value As Boolean)
            mWebDavHardDelete = Value
        End Set
    End Property

    ''' <summary>
    ''' Provider settings are plain names. GetProperty and both XML strings output them as stored.
    ''' </summary>
    Private mSearchProvider As String = "LuceneSearchProvider"
    Public Property SearchProvider() As String
        Get
            Return mSearchProvider
        End Get
        Set(ByVal Value As String)
            mSearchProvider = Value
        End Set
    End Property

    Private mStorageProvider As String = "FileStorageProvider"
    Public Property StorageProvider() As String
        Get
            Return mStorageProvider
        End Get
        Set(ByVal Value As String)
            mStorageProvider = Value
        End Set
    End Property

    Private mUploadProvider As String = "SilverlightUploadProvider"
    Public Property UploadProvider() As String
        Get
            Return mUploadProvider
        End Get
        Set(ByVal Value As String)
            mUploadProvider = Value
        End Set
    End Property

    Private mRemarksAsHTML As Boolean = False
    Public Property RemarksAsHtml() As Boolean
        Get
            Return mRemarksAsHTML
        End Get
        Set(ByVal Value As Boolean)
            mRemarksAsHTML = Value
        End Set
    End Property

    ''' <summary>
    ''' The backing field name differs from the property. ReadXml assigns this field for the key
    ''' ShowEarlyFinish.
    ''' </summary>
    Private mEarlyFinishTasks As Boolean = True
    Public Property ShowEarlyFinish() As Boolean
        Get
            Return mEarlyFinishTasks
        End Get
        Set(ByVal Value As Boolean)
            mEarlyFinishTasks = Value
        End Set
    End Property

    ''' <summary>
    ''' The default of 30 is written to the table as "30". GetProperty formats it with "D" unless a
    ''' template supplies a format.
    ''' </summary>
    Private mEmailInterval As Integer = 30
    Public Property EmailInterval() As Integer
        Get
            Return mEmailInterval
        End Get
        Set(ByVal Value As Integer)
            mEmailInterval = Value
        End Set
    End Property

    Private mNotifications As Boolean = True
    Public Property Notifications() As Boolean
        Get
            Return mNotifications
        End Get
        Set(ByVal Value As Boolean)
            mNotifications = Value
        End Set
    End Property

    Private mAuditEmail As String = ""
    Public Property AuditEmail() As String
        Get
            Return mAuditEmail
        End Get
        Set(ByVal Value As String)
            mAuditEmail = Value
        End Set
    End Property

    Private mQuickSearchTitleOnly As Boolean = False
    Public Property QuickSearchTitleOnly() As Boolean
        Get
            Return mQuickSearchTitleOnly
        End Get
        Set(ByVal Value As Boolean)
            mQuickSearchTitleOnly = Value
        End Set
    End Property

    ''' <summary>
    ''' This flag is read in the constructor and saved by UpdateSettings. ReadXml does not set it,
    ''' and neither XML string includes it.
    ''' </summary>
    Private mIsInitialized As Boolean = False
    Public Property IsInitialized() As Boolean
        Get
            Return mIsInitialized
        End Get
        Set(ByVal Value As Boolean)
            mIsInitialized = Value
        End Set
    End Property

    ''' <summary>
    ''' The default is 100. It is emitted to both XML strings and to the maxsearchresults token.
    ''' </summary>
    Private mMaxSearchResults As Integer = 100
    Public Property MaxSearchResults() As Integer
        Get
            Return mMaxSearchResults
        End Get
        Set(ByVal Value As Integer)
            mMaxSearchResults = Value
        End Set
    End Property

    Private mAllowAdminSyncFolder As Boolean = False
    Public Property AllowAdminSyncFolder() As Boolean
        Get
            Return mAllowAdminSyncFolder
        End Get
        Set(ByVal Value As Boolean)
            mAllowAdminSyncFolder = Value
        End Set
    End Property

    Private mAllowEmailMe As Boolean = True
    Public Property AllowEmailMe() As Boolean
        Get
            Return mAllowEmailMe
        End Get
        Set(ByVal Value As Boolean)
            mAllowEmailMe = Value
        End Set
    End Property

    Private mUseGraveYard As Boolean = True
    Public Property UseGraveYard() As Boolean
        Get
            Return mUseGraveYard
        End Get
        Set(ByVal Value As Boolean)
            mUseGraveYard = Value
        End Set
    End Property

    Private mNotificationsFromAddress As String = ""
    Public Property NotificationsFromAddress() As String
        Get
            Return mNotificationsFromAddress
        End Get
        Set(ByVal Value As String)
            mNotificationsFromAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the constructor, UpdateSettings and ReadXml use this value. It is not part of the XML
    ''' strings or the tokens.
    ''' </summary>
    Private mUsePageGuide As Boolean = False
    Public Property UsePageGuide() As Boolean
        Get
            Return mUsePageGuide
        End Get
        Set(ByVal Value As Boolean)
            mUsePageGuide = Value
        End Set
    End Property

    Private mMoveKeepOldPermissions As Boolean = True
    Public Property MoveKeepOldPermissions() As Boolean
        Get
            Return mMoveKeepOldPermissions
        End Get
        Set(ByVal Value As Boolean)
            mMoveKeepOldPermissions = Value
        End Set
    End Property


    ''' <summary>
    ''' The default is 1. This value is read, saved and imported, but it is not exposed through
    ''' GetProperty or the XML strings.
    ''' </summary>
    Private mWebDAVCookieTimeout As Integer = 1
    Public Property WebDAVCookieTimeout() As Integer
        Get
            Return mWebDAVCookieTimeout
        End Get
        Set(ByVal Value As Integer)
            mWebDAVCookieTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Width and height both default to 80 and are stored independently.
    ''' </summary>
    Private mThumbnailWidth As Integer = 80
    Public Property ThumbnailWidth() As Integer
        Get
            Return mThumbnailWidth
        End Get
        Set(ByVal Value As Integer)
            mThumbnailWidth = Value
        End Set
    End Property

    Private mThumbnailHeight As Integer = 80
    Public Property ThumbnailHeight() As Integer
        Get
            Return mThumbnailHeight
        End Get
        Set(ByVal Value As Integer)
            mThumbnailHeight = Value
        End Set
    End Property

    ''' <summary>
    ''' ThumbnailType defaults to Shrink. It is parsed by name in the constructor and in ReadXml.
    ''' </summary>
    Private mThumbnailType As Thumbnails.ThumbnailType = Services.Thumbnails.ThumbnailType.Shrink
    Public Property ThumbnailType() As Thumbnails.ThumbnailType
        Get
            Return mThumbnailType
        End Get
        Set(ByVal Value As Thumbnails.ThumbnailType)
            mThumbnailType = Value
        End Set
    End Property
    Private mEnableCustomThumbnails As Boolean = True
    Public Property EnableCustomThumbnails() As Boolean
        Get
            Return mEnableCustomThumbnails
        End Get
        Set(ByVal Value As Boolean)
            mEnableCustomThumbnails = Value
        End Set
    End Property

    Private mSecureThumbnails As Boolean = False
    Public Property SecureThumbnails() As Boolean
        Get
            Return mSecureThumbnails
        End Get
        Set(ByVal Value As Boolean)
            mSecureThumbnails = Value
        End Set
    End Property

    Private mEnableThumbnails As Boolean = True
    Public Property EnableThumbnails() As Boolean
        Get
            Return mEnableThumbnails
        End Get
        Set(ByVal Value As Boolean)
            mEnableThumbnails = Value
        End Set
    End Property

    ''' <summary>
    ''' The format setting is a free string. Neither the constructor nor ReadXml checks its value.
    ''' </summary>
    Private mThumbnailFormat As String = "File.Jpg"
    Public Property ThumbnailFormat() As String
        Get
            Return mThumbnailFormat
        End Get
        Set(ByVal Value As String)
            mThumbnailFormat = Value
        End Set
    End Property

    'E-Mail
    Private mEnableMailing As Boolean = False
    Public Property EnableMailing() As Boolean
        Get
            Return mEnableMailing
        End Get
        Set(ByVal Value As Boolean)
            mEnableMailing = Value
        End Set
    End Property

    Private mEnableMailAttachment As Boolean = True
    Public Property EnableMailAttachment() As Boolean
        Get
            Return mEnableMailAttachment
        End Get
        Set(ByVal Value As Boolean)
            mEnableMailAttachment = Value
        End Set
    End Property

    Private mEnableMailLink As Boolean = True
    Public Property EnableMailLink() As Boolean
        Get
            Return mEnableMailLink
        End Get
        Set(ByVal Value As Boolean)
            mEnableMailLink = Value
        End Set
    End Property

    Private mMailUserCanChangeAvailability As Boolean = False
    Public Property MailUserCanChangeAvailability() As Boolean
        Get
            Return mMailUserCanChangeAvailability
        End Get
        Set(ByVal Value As Boolean)
            mMailUserCanChangeAvailability = Value
        End Set
    End Property

    ''' <summary>
    ''' The default link duration is stored as a number, with its unit held separately in
    ''' MailLinkDefaultDurationMeasure. Both are emitted to the XML strings and the tokens.
    ''' </summary>
    Private mMailLinkDefaultDuration As Integer = 3
    Public Property MailLinkDefaultDuration() As Integer
        Get
            Return mMailLinkDefaultDuration
        End Get
        Set(ByVal Value As Integer)
            mMailLinkDefaultDuration = Value
        End Set
    End Property

    Private mMailLinkDefaultDurationMeasure As String = "w"
    Public Property MailLinkDefaultDurationMeasure() As String
        Get
            Return mMailLinkDefaultDurationMeasure
        End Get
        Set(ByVal Value As String)
            mMailLinkDefaultDurationMeasure = Value
        End Set
    End Property

    ''' <summary>
    ''' The default download count is 3. It is stored and output as a plain integer.
    ''' </summary>
    Private mMailLinkDefaultDownloads As Integer = 3
    Public Property MailLinkDefaultDownloads() As Integer
        Get
            Return mMailLinkDefaultDownloads
        End Get
        Set(ByVal Value As Integer)
            mMailLinkDefaultDownloads = Value
        End Set
    End Property

    Private mMailLinkShowUsers As Boolean = False
    Public Property MailLinkShowUsers() As Boolean
        Get
            Return mMailLinkShowUsers
        End Get
        Set(ByVal Value As Boolean)
            mMailLinkShowUsers = Value
        End Set
    End Property

    Private mMailLinkShowRoles As Boolean = False
    Public Property MailLinkShowRoles() As Boolean
        Get
            Return mMailLinkShowRoles
        End Get
        Set(ByVal Value As Boolean)
            mMailLinkShowRoles = Value
        End Set
    End Property

    Private mMailLinkShowFree As Boolean = False
    Public Property MailLinkShowFree() As Boolean
        Get
            Return mMailLinkShowFree
        End Get
        Set(ByVal Value As Boolean)
            mMailLinkShowFree = Value
        End Set
    End Property

    Private mMailUseAdminSender As Boolean = False
    Public Property MailUseAdminSender() As Boolean
        Get
            Return mMailUseAdminSender
        End Get
        Set(ByVal Value As Boolean)
            mMailUseAdminSender = Value
        End Set
    End Property

    ''' <summary>
    ''' The portal is loaded once, on first access, and kept. The PortalInfo fetched in the
    ''' constructor is not stored here, so the first read fetches it again.
    ''' </summary>
    Private mPortal As PortalInfo
    Public ReadOnly Property Portal() As PortalInfo
        Get
            If mPortal Is Nothing Then
                Dim pc As New PortalController
                mPortal = pc.GetPortal(PortalId)
            End If
            Return mPortal
        End Get
    End Property

    Private mDefaultLocale As String = "en-US"
    ''' <summary>
    ''' Read-only. Its value comes from the portal's DefaultLanguage during construction.
    ''' </summary>
    Public ReadOnly Property DefaultLocale() As String
        Get
            Return mDefaultLocale
        End Get
    End Property

    ''' <summary>
    ''' The default is -1. It is passed through as a number to storage and is not interpreted by
    ''' this class.
    ''' </summary>
    Private mVersions As Integer = -1
    Public Property Versions() As Integer
        Get
            Return mVersions
        End Get
        Set(ByVal Value As Integer)
            mVersions = Value
        End Set
    End Property

    Private mUploadPath As String = ""
    ''' <summary>
    ''' A virtual path ending in "/", set once by the constructor.
    ''' </summary>
    Public ReadOnly Property UploadPath() As String
        Get
            Return mUploadPath
        End Get
    End Property

    Private mUploadMapPath As String = ""
    ''' <summary>
    ''' Recreates the folder if it was removed after construction, and it ensures a trailing
    ''' backslash. For example, C:\site\Portals\0\DMX\Upload becomes C:\site\Portals\0\DMX\Upload\.
    ''' </summary>
    Public ReadOnly Property UploadMapPath() As String
        Get
            'Create Upload Directory
            If Not Directory.Exists(mUploadMapPath) Then
                Directory.CreateDirectory(mUploadMapPath)
            End If
            If Not mUploadMapPath.EndsWith("\") Then
                ' The field itself is updated, so the suffix is added only once across reads.
                mUploadMapPath = mUploadMapPath & "\"
            End If
            Return mUploadMapPath
        End Get
    End Property

    ''' <summary>
    ''' Lazy lookup. While the id is below 1, the getter takes the first module instance of
    ''' definition "Welnovel\DMX" in this portal, stores it and calls SaveSettings, so reading this
    ''' property can write to the store. If no instance is found, the exception is swallowed, the id
    ''' stays -1, and every later read repeats the lookup.
    ''' </summary>
    Private mDefaultDMXModuleId As Integer = -1
    Public Property DefaultDMXModuleId() As Integer
        Get
            ' The test is < 1, so both the -1 default and a stored 0 count as unset.
            If mDefaultDMXModuleId < 1 Then
                Try
                    ' Only the first instance returned is used. An empty result throws at (0), and
                    ' that exception is swallowed by the catch.
                    mDefaultDMXModuleId = DNNModuleController.GetModuleInstancesByDefinition(PortalId, "Welnovel\DMX")(0).ModuleId
                    SetSetting("DefaultDMXModuleId", mDefaultDMXModuleId.ToString)
                    SaveSettings()
                Catch e As Exception
                End Try
            End If
            Return mDefaultDMXModuleId
        End Get
        Set(ByVal Value As Integer)
            ' The setter only assigns the value. A new id reaches storage through UpdateSettings,
            ' and setting a value below 1 makes the next read search again.
            mDefaultDMXModuleId = Value
        End Set
    End Property

    Private mDefaultDMXTabId As Integer = -1
    ''' <summary>
    ''' Set only by the constructor from the default module's tab, and -1 if that lookup failed.
    ''' </summary>
    Public ReadOnly Property DefaultDMXTabId() As Integer
        Get
            Return mDefaultDMXTabId
        End Get
    End Property

    Private mHomeDirectoryMapPath As String = ""
    ''' <summary>
    ''' A physical path derived from the raw home directory, with no "~/" prefix.
    ''' </summary>
    Public ReadOnly Property HomeDirectoryMapPath() As String
        Get
            Return mHomeDirectoryMapPath
        End Get
    End Property

    Private mHomeDirectoryPath As String = ""
    ''' <summary>
    ''' Always starts with "~/" once the main constructor has run.
    ''' </summary>
    Public ReadOnly Property HomeDirectoryPath() As String
        Get
            Return mHomeDirectoryPath
        End Get
    End Property

    Private mXml As String = ""
    Private mXmlEx As String = ""
    ''' <summary>
    ''' True returns the attribute form and False the element form. Both were built in the
    ''' constructor.
    ''' </summary>
    Public ReadOnly Property Xml(ByVal UseAttributes As Boolean) As String
        Get
            If UseAttributes Then
                Return mXmlEx
            Else
                Return mXml
            End If
        End Get
    End Property

    Private mDefaultPortalAlias As String = ""
    ''' <summary>
    ''' When empty, the alias is resolved on demand. The resolved value is kept in the field and is
    ''' only persisted if UpdateSettings is called later.
    ''' </summary>
    Public Property DefaultPortalAlias() As String
        Get
            ' In Visual Basic, comparing Nothing with "" gives True. So a fallback that found no
            ' aliases and left Nothing makes the next read try again.
            If mDefaultPortalAlias = "" Then
                Try
                    ' The current request's alias is used only when the request is for this same
                    ' portal. The throw is a deliberate jump to the alias-list fallback below.
                    If Globals.GetPortalSettings.PortalId <> PortalId Then Throw New InvalidOperationException()
                    mDefaultPortalAlias = Globals.GetPortalSettings.PortalAlias.HTTPAlias
                Catch e As Exception
                    'Use any alias
                    mDefaultPortalAlias = Nothing
                    ' Any exception from the lines above, including the deliberate one, lands
                    ' here. The field is reset and the portal's aliases are walked in the order
                    ' returned.
                    Dim pc As New PortalAliasController
                    For Each pa As PortalAliasInfo In pc.GetPortalAliasArrayByPortalID(PortalId)
                        mDefaultPortalAlias = pa.HTTPAlias
                        ' The loop stops at the first alias that does not start with localhost (in
                        ' any case) or 127.0.0.1. If every alias is local, the field keeps the
                        ' last one.
                        If Not (mDefaultPortalAlias.ToLower.StartsWith("localhost") Or mDefaultPortalAlias.StartsWith("127.0.0.1")) Then Exit For
                    Next
                End Try
            End If
            ' This can return Nothing when the portal has no aliases.
            Return mDefaultPortalAlias
        End Get
        Set(ByVal Value As String)
            mDefaultPortalAlias = Value
        End Set
    End Property

    ''' <summary>
    ''' The token provider for this object. The property name is matched case-insensitively. Strings
    ''' go through FormatString with the raw strFormat, numbers through ToString with outputFormat,
    ''' and booleans through localized yes or no text, which ignores strFormat.
    ''' </summary>
    Public Function [GetProperty](ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As DotNetNuke.Entities.Users.UserInfo, ByVal AccessLevel As DotNetNuke.Services.Tokens.Scope, ByRef PropertyNotFound As Boolean) As String Implements DotNetNuke.Services.Tokens.IPropertyAccess.GetProperty

        Dim outputFormat As String
        ' "D" is the numeric default. For example, EmailInterval 30 gives "30" with no format and
        ' "0030" with the format D4.
        If strFormat = String.Empty Then
            outputFormat = "D"
        Else
            outputFormat = strFormat
        End If
        Select Case strPropertyName.ToLower
            ' The email, currency, description, hometabid, portalname, logofile, homedirectory and
            ' homedirectorymappath tokens read the lazily loaded Portal, not values stored in this
            ' table.
            Case "email" : Return PropertyAccess.FormatString(Me.Portal.Email, strFormat)
            Case "currency" : Return PropertyAccess.FormatString(Me.Portal.Currency, strFormat)
            Case "description" : Return PropertyAccess.FormatString(Me.Portal.Description, strFormat)
            Case "enablewebdav" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableWebDAV, formatProvider)
            Case "hometabid" : Return Me.Portal.HomeTabId.ToString(outputFormat, formatProvider)
            Case "portalname" : Return PropertyAccess.FormatString(Me.Portal.PortalName, strFormat)
            Case "logofile" : Return PropertyAccess.FormatString(Me.Portal.LogoFile, strFormat)
            Case "applicationpath" : Return PropertyAccess.FormatString(DotNetNuke.Common.Globals.ApplicationPath, strFormat)
            Case "webdavharddelete" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.WebDavHardDelete, formatProvider)
            Case "searchprovider" : Return PropertyAccess.FormatString(Me.SearchProvider, strFormat)
            Case "storageprovider" : Return PropertyAccess.FormatString(Me.StorageProvider, strFormat)
            Case "uploadprovider" : Return PropertyAccess.FormatString(Me.UploadProvider, strFormat)
            Case "remarksashtml" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.RemarksAsHtml, formatProvider)
            Case "showearlyfinish" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.ShowEarlyFinish, formatProvider)
            Case "emailinterval" : Return Me.EmailInterval.ToString(outputFormat, formatProvider)
            Case "defaultpath"
                ' The check is Length > 1, so an application at the site root, whose path is "/"
                ' or empty, takes the Else branch and gets the whole alias.
                If DotNetNuke.Common.Globals.ApplicationPath.Length > 1 Then
                    ' Keeps the alias up to the end of the first case-insensitive match of the
                    ' application path. For the alias site/dmx/sub and the path /dmx, IndexOf
                    ' gives 4, plus a length of 4 gives 8, and Left returns site/dmx.
                    Return PropertyAccess.FormatString(Left(Me.DefaultPortalAlias, Me.DefaultPortalAlias.ToLower.IndexOf(DotNetNuke.Common.Globals.ApplicationPath.ToLower) + DotNetNuke.Common.Globals.ApplicationPath.Length), strFormat)
                Else
                    Return PropertyAccess.FormatString(Me.DefaultPortalAlias, strFormat)
                End If
            ' This uses the portal's raw HomeDirectory, without the "~/" prefix that
            ' HomeDirectoryPath carries.
            Case "homedirectory" : Return PropertyAccess.FormatString(Me.Portal.HomeDirectory, strFormat)
            Case "homedirectorymappath" : Return PropertyAccess.FormatString(Me.Portal.HomeDirectoryMapPath, strFormat)
            Case "thumbnailwidth" : Return Me.ThumbnailWidth.ToString(outputFormat, formatProvider)
            Case "thumbnailheight" : Return Me.ThumbnailHeight.ToString(outputFormat, formatProvider)
            ' Emits the enum's integer value, formatted like the other numbers, unlike the XML
            ' strings, which write the name.
            Case "thumbnailtype" : Return CInt(Me.ThumbnailType).ToString(outputFormat, formatProvider)
            Case "enablecustomthumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableCustomThumbnails, formatProvider)
            Case "securethumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.SecureThumbnails, formatProvider)
            Case "enablethumbnails" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableThumbnails, formatProvider)
            Case "thumbnailformat" : Return PropertyAccess.FormatString(Me.ThumbnailFormat, strFormat)
            Case "enablemailing" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableMailing, formatProvider)
            Case "enablemailattachment" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableMailAttachment, formatProvider)
            Case "enablemaillink" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.EnableMailLink, formatProvider)
            Case "mailusercanchangeavailability" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailUserCanChangeAvailability, formatProvider)
            Case "maillinkdefaultduration" : Return Me.MailLinkDefaultDuration.ToString(outputFormat, formatProvider)
            Case "maillinkdefaultdurationmeasure" : Return PropertyAccess.FormatString(Me.MailLinkDefaultDurationMeasure, strFormat)
            Case "maillinkdefaultdownloads" : Return Me.MailLinkDefaultDownloads.ToString(outputFormat, formatProvider)
            Case "maillinkshowusers" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailLinkShowUsers, formatProvider)
            Case "maillinkshowroles" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailLinkShowRoles, formatProvider)
            Case "maillinkshowfree" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailLinkShowFree, formatProvider)
            Case "mailuseadminsender" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.MailUseAdminSender, formatProvider)
            Case "notifications" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.Notifications, formatProvider)
            Case "notificationsfromaddress" : Return PropertyAccess.FormatString(Me.NotificationsFromAddress, strFormat)
            Case "auditemail" : Return PropertyAccess.FormatString(Me.AuditEmail, strFormat)
            Case "quicksearchtitleonly" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.QuickSearchTitleOnly, formatProvider)
            ' Reading this token can run the module lookup and save the settings table.
            Case "defaultdmxmoduleid" : Return Me.DefaultDMXModuleId.ToString(outputFormat, formatProvider)
            Case "defaultdmxtabid" : Return Me.DefaultDMXTabId.ToString(outputFormat, formatProvider)
            Case "permissionsonlybyadmin" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.PermissionsOnlyByAdmin, formatProvider)
            Case "hidepermissionswhennopermissions" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.HidePermissionsWhenNoPermissions, formatProvider)
            Case "movekeepoldpermissions" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.MoveKeepOldPermissions, formatProvider)

            Case "portalid" : Return Me.PortalId.ToString(outputFormat, formatProvider)
            ' Both token names resolve the same alias, and they may trigger its lazy lookup.
            Case "portalalias", "defaultportalalias" : Return PropertyAccess.FormatString(Me.DefaultPortalAlias, strFormat)
            Case "maxsearchresults" : Return Me.MaxSearchResults.ToString(outputFormat, formatProvider)
            Case "allowadminsyncfolder" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.AllowAdminSyncFolder, formatProvider)
            Case "allowemailme" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.AllowEmailMe, formatProvider)
            Case "usegraveyard" : Return PropertyAccess.Boolean2LocalizedYesNo(Me.UseGraveYard, formatProvider)
            Case Else
                ' PropertyNotFound is only ever set to True. On a match it is left as the caller
                ' passed it.
                PropertyNotFound = True
        End Select
        ' Reached only for unknown names, because every matched case returns directly.
        Return DotNetNuke.Common.Utilities.Null.NullString
    End Function

    Public ReadOnly Property Cacheability() As DotNetNuke.Services.Tokens.CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
        Get
            ' Tells the token engine that output from this object may be fully cached.
            Return CacheLevel.fullyCacheable
        End Get
    End Property

    ''' <summary>
    ''' Imports values from an XML node whose child element names are setting keys, such as the
    ''' output of WriteXml. Only the in-memory fields change: nothing is written to the table,
    ''' nothing is saved, and the XML strings are not rebuilt.
    ''' </summary>
    Public Sub ReadXml(settings As System.Xml.XmlNode)
        Dim htSettings As New Hashtable

        For Each node As System.Xml.XmlNode In settings.ChildNodes
            ' Hashtable keys are case-sensitive, so element names must match the key spelling
            ' exactly. Two children with the same name make Add throw ArgumentException, which
            ' stops the import partway through.
            htSettings.Add(node.Name, node.InnerText)
        Next

        'Individual Settings
        htSettings.ReadValue("Versions", mVersions)
        htSettings.ReadValue("LockDuration", mLockDuration)
        htSettings.ReadValue("PermissionsOnlyByAdmin", mPermissionsOnlyByAdmin)
        htSettings.ReadValue("HidePermissionsWhenNoPermissions", mHidePermissionsWhenNoPermissions)
        htSettings.ReadValue("EnableWebDAV", mEnableWebDav)
        htSettings.ReadValue("WebDavHardDelete", mWebDavHardDelete)
        htSettings.ReadValue("SearchProvider", mSearchProvider)
        htSettings.ReadValue("StorageProvider", mStorageProvider)
        htSettings.ReadValue("UploadProvider", mUploadProvider)
        htSettings.ReadValue("RemarksAsHtml", mRemarksAsHTML)
        htSettings.ReadValue("ShowEarlyFinish", mEarlyFinishTasks)
        htSettings.ReadValue("EmailInterval", mEmailInterval)
        htSettings.ReadValue("Notifications", mNotifications)
        htSettings.ReadValue("AuditEmail", mAuditEmail)
        htSettings.ReadValue("QuickSearchTitleOnly", mQuickSearchTitleOnly)
        htSettings.ReadValue("DefaultPortalAlias", mDefaultPortalAlias)
        htSettings.ReadValue("MaxSearchResults", mMaxSearchResults)
        htSettings.ReadValue("AllowAdminSyncFolder", mAllowAdminSyncFolder)
        htSettings.ReadValue("AllowEmailMe", mAllowEmailMe)
        htSettings.ReadValue("UseGraveYard", mUseGraveYard)
        htSettings.ReadValue("UsePageGuide", mUsePageGuide)
        htSettings.ReadValue("MoveKeepOldPermissions", mMoveKeepOldPermissions)
        htSettings.ReadValue("NotificationsFromAddress", mNotificationsFromAddress)
        htSettings.ReadValue("ThumbnailWidth", mThumbnailWidth)
        htSettings.ReadValue("ThumbnailHeight", mThumbnailHeight)

        If htSettings.ContainsKey("ThumbnailType") Then
            ' This parses by name or by number, as in the constructor. An unknown value throws,
            ' and the settings after this line are then not imported.
            mThumbnailType = CType([Enum].Parse(GetType(Thumbnails.ThumbnailType), CStr(htSettings("ThumbnailType"))), Thumbnails.ThumbnailType)
        End If
        htSettings.ReadValue("EnableCustomThumbnails", mEnableCustomThumbnails)
        htSettings.ReadValue("SecureThumbnails", mSecureThumbnails)
        htSettings.ReadValue("EnableThumbnails", mEnableThumbnails)
        htSettings.ReadValue("ThumbnailFormat", mThumbnailFormat)

        ' From here on the properties are passed instead of the backing fields.
        htSettings.ReadValue("EnableMailing", EnableMailing)
        htSettings.ReadValue("EnableMailAttachment", EnableMailAttachment)
        htSettings.ReadValue("EnableMailLink", EnableMailLink)
        htSettings.ReadValue("MailUserCanChangeAvailability", MailUserCanChangeAvailability)
        htSettings.ReadValue("MailLinkDefaultDuration", MailLinkDefaultDuration)
        htSettings.ReadValue("MailLinkDefaultDurationMeasure", MailLinkDefaultDurationMeasure)
        htSettings.ReadValue("MailLinkDefaultDownloads", MailLinkDefaultDownloads)
        htSettings.ReadValue("MailLinkShowUsers", MailLinkShowUsers)
        htSettings.ReadValue("MailLinkShowRoles", MailLinkShowRoles)
        htSettings.ReadValue("MailLinkShowFree", MailLinkShowFree)
        htSettings.ReadValue("MailUseAdminSender", MailUseAdminSender)
        htSettings.ReadValue("WebDAVCookieTimeout", WebDAVCookieTimeout)

    End Sub

    ' Specializations for XML Serialization
    Public Sub WriteXml(writer As System.Xml.XmlWriter)
        ' Writes one PortalSettings element with a child for each entry in the settings table. The
        ' values come from the table, so a property changed since the last UpdateSettings is
        ' written with its stored value.
        writer.WriteStartElement("PortalSettings")
        For Each key As String In Keys
            Select Case key.ToLower
                Case "webdavpermissions"
                    'Write Roles
                    writer.WriteElementString(key, Framework.DMXSerializer.RoleIdStringToRoles(PortalId, Me.Item(key)))
                Case Else
                    ' Other entries are written as their raw stored strings, under the key name as
                    ' the element name.
                    writer.WriteElementString(key, Me.Item(key))
            End Select

        Next

        ' Closes the PortalSettings element. The method writes no document declaration, so the
        ' caller owns the writer and the surrounding document.
        writer.WriteEndElement()

    End Sub

End Class
End Namespace
