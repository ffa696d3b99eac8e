' Defines the contract for the module's data layer, plus a process-wide hook that reaches one
' concrete implementation of it. A shared constructor builds that implementation once through
' DotNetNuke's reflection helper and stores it in a private shared field. Instance then hands that
' same object to every caller. Every other member is MustOverride, so each read, write and
' maintenance call made through Instance runs in whichever subclass the configuration selects.
' Most reads come back as IDataReader objects that the caller must close, while writes are Subs or
' Functions returning a scalar.
Imports System.Data
Imports System.Xml
Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.Security

Namespace Data

    ''' <summary>
    ''' The class is MustInherit and all its data members are MustOverride, so a subclass must
    ''' implement every one of them before it can be instantiated. Adding or changing a signature
    ''' here therefore forces a matching change in every concrete provider.
    ''' </summary>
    Public MustInherit Class DataProvider

#Region " Shared/Static Methods "

        ' singleton reference to the instantiated object 
        Private Shared objProvider As DataProvider = Nothing

        ' constructor
        Shared Sub New()
            ' The shared constructor runs once, before the first access to any shared member such
            ' as Instance, and is never repeated. If CreateProvider throws here, .NET wraps the
            ' error in a TypeInitializationException and the type stays unusable for the rest of
            ' the application domain. Later calls to Instance then fail the same way rather than
            ' retrying.
            CreateProvider()
        End Sub

        ' dynamically create provider
        Private Shared Sub CreateProvider()
            ' The first argument names the provider type to look up and the second is the
            ' namespace the concrete class is resolved in. The empty third argument leaves the
            ' assembly to the helper's defaults. CType throws InvalidCastException if the created
            ' object does not derive from DataProvider. If the helper returns Nothing, CType
            ' passes Nothing through and objProvider stays Nothing without any error.
            objProvider = CType(DotNetNuke.Framework.Reflection.CreateObject("data", "Welnovel.DNN.Modules.DMX.Data", ""), DataProvider)

        End Sub

        ' return the provider
        Public Shared Function Instance() As DataProvider
            ' Returns the shared field with no null check, so callers receive Nothing if creation
            ' produced nothing. The same instance serves every request and thread, so a concrete
            ' provider should not keep per-call state in its own fields.
            Return objProvider
        End Function

#End Region

#Region " Abstract Methods "

        ''' <summary>
        ''' The contract fixes only Object in and Object out, and the subclass decides which value
        ''' stands for null. Callers should compare against what GetNull returns rather than
        ''' hard-coding a sentinel of their own.
        ''' </summary>
        Public MustOverride Function GetNull(ByVal Field As Object) As Object

        ''' <summary>
        ''' Addons are addressed by the string AddonKey alone, with no numeric id. Like the other
        ''' Get methods, this returns an open reader that the caller owns and must close; an
        ''' undisposed reader can keep its connection busy.
        ''' </summary>
        Public MustOverride Function GetAddon(ByVal AddonKey As String) As IDataReader
        ''' <summary>
        ''' After AddonKey the parameters are alphabetical: Availability, Controller, Description,
        ''' Features, Installed, Name. Several Strings sit next to each other, so swapping two
        ''' positional arguments compiles silently. UpdateAddon on the next line uses the identical
        ''' list.
        ''' </summary>
        Public MustOverride Sub AddAddon(ByVal AddonKey As String, ByVal Availability As String, ByVal Controller As String, ByVal Description As String, ByVal Features As Integer, ByVal Installed As Date, ByVal Name As String)
        Public MustOverride Sub UpdateAddon(ByVal AddonKey As String, ByVal Availability As String, ByVal Controller As String, ByVal Description As String, ByVal Features As Integer, ByVal Installed As Date, ByVal Name As String)
        Public MustOverride Sub DeleteAddon(ByVal AddonKey As String)
        ''' <summary>
        ''' Attribute-to-entry-type links are identified only by the pair AttributeId and EntryType,
        ''' so removing a link needs the same two values that created it. DeleteAttributeEntrytypes
        ''' further down removes by AttributeId alone.
        ''' </summary>
        Public MustOverride Function GetAttributeEntrytype(ByVal AttributeId As Integer, ByVal EntryType As String) As IDataReader
        Public MustOverride Sub AddAttributeEntrytype(ByVal AttributeId As Integer, ByVal EntryType As String)
        Public MustOverride Sub DeleteAttributeEntrytype(ByVal AttributeId As Integer, ByVal EntryType As String)
        ''' <summary>
        ''' The read depends on a Locale as well as the id. Per-locale names are written through
        ''' SetAttributeLocalization and listed through GetAttributeLocalizations.
        ''' </summary>
        Public MustOverride Function GetAttribute(ByVal AttributeId As Integer, ByVal Locale As String) As IDataReader
        ''' <summary>
        ''' AddAttribute has no AttributeId and returns an Integer, whereas UpdateAttribute takes
        ''' AttributeId right after Addon. Otherwise both lists match, with PortalId first and the
        ''' rest alphabetical. Keep the two in step when adding a column.
        ''' </summary>
        Public MustOverride Function AddAttribute(ByVal PortalId As Integer, ByVal Addon As String, ByVal AttributeName As String, ByVal CollectionId As Integer, ByVal ControlToLoad As String, ByVal IsPrivate As Boolean, ByVal [Key] As String, ByVal Required As Boolean, ByVal ResourceFile As String, ByVal ShowInUI As Boolean, ByVal Values As String, ByVal ValueType As String, ByVal ViewOrder As Integer) As Integer
        Public MustOverride Sub UpdateAttribute(ByVal PortalId As Integer, ByVal Addon As String, ByVal AttributeId As Integer, ByVal AttributeName As String, ByVal CollectionId As Integer, ByVal ControlToLoad As String, ByVal IsPrivate As Boolean, ByVal [Key] As String, ByVal Required As Boolean, ByVal ResourceFile As String, ByVal ShowInUI As Boolean, ByVal Values As String, ByVal ValueType As String, ByVal ViewOrder As Integer)
        Public MustOverride Sub DeleteAttribute(ByVal AttributeId As Integer)
        Public MustOverride Function GetCategory(ByVal CategoryId As Integer, ByVal Locale As String) As IDataReader
        ''' <summary>
        ''' ParentId and ViewOrder place a category among its siblings. GetSubCategories and
        ''' ResortCategories work per parent, and GetCategoryTreeAsXml reads from a given parentId
        ''' downward.
        ''' </summary>
        Public MustOverride Function AddCategory(ByVal PortalId As Integer, ByVal CategoryName As String, ByVal ParentId As Integer, ByVal ViewOrder As Integer) As Integer
        Public MustOverride Sub UpdateCategory(ByVal PortalId As Integer, ByVal CategoryId As Integer, ByVal CategoryName As String, ByVal ParentId As Integer, ByVal ViewOrder As Integer)
        Public MustOverride Sub DeleteCategory(ByVal CategoryId As Integer)
        ''' <summary>
        ''' Keys are looked up and deleted by PortalId plus the string Key, while creation also
        ''' records Downloads, Email, EntryId, Expires and UserId. CleanUpDirectAccessKeys takes no
        ''' arguments at all, so nothing in its signature limits it to one portal.
        ''' </summary>
        Public MustOverride Function AddDirectAccessKey(ByVal PortalId As Integer, ByVal Downloads As Integer, ByVal Email As String, ByVal EntryId As Integer, ByVal Expires As Date, ByVal [Key] As String, ByVal UserId As Integer) As Integer
        Public MustOverride Function DirectAccess(ByVal PortalId As Integer, ByVal [Key] As String) As Integer
        Public MustOverride Sub DeleteDirectAccessKey(ByVal PortalId As Integer, ByVal [Key] As String)
        Public MustOverride Sub CleanUpDirectAccessKeys()
        ''' <summary>
        ''' Paging uses StartRowIndex before MaximumRows, and the sort is passed as a plain OrderBy
        ''' string that the implementation interprets.
        ''' </summary>
        Public MustOverride Function GetDirectAccessKeysByEntry(ByVal EntryId As Integer, ByVal StartRowIndex As Integer, ByVal MaximumRows As Integer, ByVal OrderBy As String) As IDataReader
        Public MustOverride Function GetEntry(ByVal EntryId As Integer, ByVal Locale As String) As IDataReader
        ''' <summary>
        ''' After PortalId the parameters are alphabetical through WorkflowId, then PublishFrom and
        ''' PublishTo follow out of order. Only those two are Nullable(Of Date), so Created and
        ''' LockedUntil always need a real date, even for an entry that was never locked. LockKey is
        ''' a Guid value type and cannot be Nothing either.
        ''' </summary>
        Public MustOverride Function AddEntry(ByVal PortalId As Integer, ByVal Author As String, ByVal CollectionId As Integer, ByVal Created As Date, ByVal Deleted As Boolean, ByVal Entry As String, ByVal EntryType As String, ByVal FileSize As Long, ByVal Hidden As Boolean, ByVal InheritAttributes As Boolean, ByVal IsApproved As Boolean, ByVal Keywords As String, ByVal LastVersionId As Integer, ByVal LockedBy As Integer, ByVal LockedUntil As Date, ByVal LockKey As Guid, ByVal MD5Hash As String, ByVal OriginalFileName As String, ByVal Owner As Integer, ByVal PermissionsOnlyByAdmin As Boolean, ByVal Remarks As String, ByVal State As String, ByVal StorageProviderID As Integer, ByVal Thumbnail As String, ByVal Title As String, ByVal Version As Integer, ByVal VersionsToKeep As Integer, ByVal WorkflowId As String, ByVal PublishFrom As Nullable(Of Date), ByVal PublishTo As Nullable(Of Date)) As Integer
        ''' <summary>
        ''' UpdateEntry inserts EntryId between Entry and EntryType to keep the alphabetical order.
        ''' From the seventh position onward, each argument therefore differs from AddEntry, and a
        ''' call copied from one method to the other shifts every later argument. Many neighbours
        ''' share the Boolean or Integer type, so the compiler will not catch the shift.
        ''' </summary>
        Public MustOverride Sub UpdateEntry(ByVal PortalId As Integer, ByVal Author As String, ByVal CollectionId As Integer, ByVal Created As Date, ByVal Deleted As Boolean, ByVal Entry As String, ByVal EntryId As Integer, ByVal EntryType As String, ByVal FileSize As Long, ByVal Hidden As Boolean, ByVal InheritAttributes As Boolean, ByVal IsApproved As Boolean, ByVal Keywords As String, ByVal LastVersionId As Integer, ByVal LockedBy As Integer, ByVal LockedUntil As Date, ByVal LockKey As Guid, ByVal MD5Hash As String, ByVal OriginalFileName As String, ByVal Owner As Integer, ByVal PermissionsOnlyByAdmin As Boolean, ByVal Remarks As String, ByVal State As String, ByVal StorageProviderID As Integer, ByVal Thumbnail As String, ByVal Title As String, ByVal Version As Integer, ByVal VersionsToKeep As Integer, ByVal WorkflowId As String, ByVal PublishFrom As Nullable(Of Date), ByVal PublishTo As Nullable(Of Date))
        Public MustOverride Sub DeleteEntry(ByVal EntryId As Integer)
        ''' <summary>
        ''' Values are keyed by the pair AttributeId and EntryId. The value itself is always a
        ''' String, whatever ValueType the attribute was created with, so any conversion happens
        ''' outside this contract.
        ''' </summary>
        Public MustOverride Function GetEntryAttribute(ByVal AttributeId As Integer, ByVal EntryId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Sub AddEntryAttribute(ByVal AttributeId As Integer, ByVal EntryId As Integer, ByVal Value As String)
        Public MustOverride Sub UpdateEntryAttribute(ByVal AttributeId As Integer, ByVal EntryId As Integer, ByVal Value As String)
        Public MustOverride Sub DeleteEntryAttribute(ByVal AttributeId As Integer, ByVal EntryId As Integer)
        ''' <summary>
        ''' A grant carries RoleId and UserId together with AllowAccess and Expires.
        ''' DeleteEntryPermission addresses a row by EntryId, PermissionId, RoleId and UserId, so
        ''' removing a grant requires the same role and user values it was added with.
        ''' </summary>
        Public MustOverride Sub AddEntryPermission(ByVal PortalId As Integer, ByVal AllowAccess As Boolean, ByVal EntryId As Integer, ByVal Expires As Date, ByVal PermissionId As Integer, ByVal RoleId As Integer, ByVal UserId As Integer)
        Public MustOverride Sub DeleteEntryPermission(ByVal EntryId As Integer, ByVal PermissionId As Integer, ByVal RoleId As Integer, ByVal UserId As Integer)
        ''' <summary>
        ''' Get and Delete take ExtensionKey first and PortalId second. Add and Update put PortalId
        ''' first and ExtensionKey ninth in an alphabetical list of mostly Strings, so positional
        ''' arguments are easy to misplace.
        ''' </summary>
        Public MustOverride Function GetExtension(ByVal ExtensionKey As String, ByVal PortalId As Integer) As IDataReader
        Public MustOverride Sub AddExtension(ByVal PortalId As Integer, ByVal AccessRights As String, ByVal Addon As String, ByVal ControlToLoad As String, ByVal Custom As String, ByVal DownloadUrl As String, ByVal EditControl As String, ByVal EntryTypes As String, ByVal ExtensionKey As String, ByVal Icon16 As String, ByVal Icon32 As String, ByVal IsPrivate As Boolean, ByVal MimeType As String, ByVal NodePattern As String, ByVal ResourceFile As String, ByVal SettingsControl As String, ByVal ViewByDefault As Boolean, ByVal ViewControl As String)
        Public MustOverride Sub UpdateExtension(ByVal PortalId As Integer, ByVal AccessRights As String, ByVal Addon As String, ByVal ControlToLoad As String, ByVal Custom As String, ByVal DownloadUrl As String, ByVal EditControl As String, ByVal EntryTypes As String, ByVal ExtensionKey As String, ByVal Icon16 As String, ByVal Icon32 As String, ByVal IsPrivate As Boolean, ByVal MimeType As String, ByVal NodePattern As String, ByVal ResourceFile As String, ByVal SettingsControl As String, ByVal ViewByDefault As Boolean, ByVal ViewControl As String)
        Public MustOverride Sub DeleteExtension(ByVal ExtensionKey As String, ByVal PortalId As Integer)
        Public MustOverride Function GetLog(ByVal LogId As Integer) As IDataReader
        ''' <summary>
        ''' AddLog returns an Integer while UpdateLog takes LogId, and both use the parameter name
        ''' Datime for the action time. Notifications further down refer to a log by LogId.
        ''' </summary>
        Public MustOverride Function AddLog(ByVal PortalId As Integer, ByVal Action As String, ByVal Datime As Date, ByVal EntryId As Integer, ByVal UserId As Integer) As Integer
        Public MustOverride Sub UpdateLog(ByVal PortalId As Integer, ByVal Action As String, ByVal Datime As Date, ByVal EntryId As Integer, ByVal LogId As Integer, ByVal UserId As Integer)
        Public MustOverride Sub DeleteLog(ByVal LogId As Integer)
        Public MustOverride Function GetLogType(ByVal LogTypeKey As String, ByVal PortalId As Integer) As IDataReader
        ''' <summary>
        ''' The Notify* values are Strings except NotifyAudit, which is Boolean like AttachFile and
        ''' CustomSend. A log type is identified by LogTypeKey plus PortalId.
        ''' </summary>
        Public MustOverride Sub AddLogType(ByVal PortalId As Integer, ByVal AttachFile As Boolean, ByVal CustomSend As Boolean, ByVal LogTypeKey As String, ByVal NotifyApprovers As String, ByVal NotifyAudit As Boolean, ByVal NotifyEditors As String, ByVal NotifyOwner As String, ByVal NotifySelf As String, ByVal NotifySubscribers As String, ByVal ResourceFile As String)
        Public MustOverride Sub UpdateLogType(ByVal PortalId As Integer, ByVal AttachFile As Boolean, ByVal CustomSend As Boolean, ByVal LogTypeKey As String, ByVal NotifyApprovers As String, ByVal NotifyAudit As Boolean, ByVal NotifyEditors As String, ByVal NotifyOwner As String, ByVal NotifySelf As String, ByVal NotifySubscribers As String, ByVal ResourceFile As String)
        Public MustOverride Sub DeleteLogType(ByVal LogTypeKey As String, ByVal PortalId As Integer)
        ''' <summary>
        ''' A notification is identified by LogId plus UserId, so one log record can hold a separate
        ''' notification row for each user.
        ''' </summary>
        Public MustOverride Function GetNotification(ByVal LogId As Integer, ByVal UserId As Integer) As IDataReader
        Public MustOverride Sub AddNotification(ByVal PortalId As Integer, ByVal LogId As Integer, ByVal Sent As DateTime, ByVal Template As String, ByVal UserId As Integer)
        Public MustOverride Sub UpdateNotification(ByVal PortalId As Integer, ByVal LogId As Integer, ByVal Sent As DateTime, ByVal Template As String, ByVal UserId As Integer)
        Public MustOverride Sub DeleteNotification(ByVal LogId As Integer, ByVal UserId As Integer)
        ''' <summary>
        ''' Both link tables are plain pairs: entry type with permission, and permission with role.
        ''' Each is read, added and deleted with the same two values.
        ''' </summary>
        Public MustOverride Function GetPermissionEntrytype(ByVal EntryType As String, ByVal PermissionId As Integer) As IDataReader
        Public MustOverride Sub AddPermissionEntrytype(ByVal EntryType As String, ByVal PermissionId As Integer)
        Public MustOverride Sub DeletePermissionEntrytype(ByVal EntryType As String, ByVal PermissionId As Integer)
        Public MustOverride Function GetPermissionPermission(ByVal PermissionId As Integer, ByVal RoleId As Integer) As IDataReader
        Public MustOverride Sub AddPermissionPermission(ByVal PermissionId As Integer, ByVal RoleId As Integer)
        Public MustOverride Sub DeletePermissionPermission(ByVal PermissionId As Integer, ByVal RoleId As Integer)
        Public MustOverride Function GetPermission(ByVal PermissionId As Integer) As IDataReader
        Public MustOverride Function AddPermission(ByVal PortalId As Integer, ByVal Addon As String, ByVal PermissionKey As String, ByVal ResourceFile As String) As Integer
        Public MustOverride Sub UpdatePermission(ByVal PortalId As Integer, ByVal Addon As String, ByVal PermissionId As Integer, ByVal PermissionKey As String, ByVal ResourceFile As String)
        Public MustOverride Sub DeletePermission(ByVal PermissionId As Integer)
        ''' <summary>
        ''' ProviderType is an Integer, and GetProvidersByType filters on that same value.
        ''' </summary>
        Public MustOverride Function GetProvider(ByVal ProviderID As Integer) As IDataReader
        Public MustOverride Function AddProvider(ByVal Provider As String, ByVal ProviderName As String, ByVal ProviderType As Integer) As Integer
        Public MustOverride Sub UpdateProvider(ByVal Provider As String, ByVal ProviderID As Integer, ByVal ProviderName As String, ByVal ProviderType As Integer)
        Public MustOverride Sub DeleteProvider(ByVal ProviderID As Integer)
        ''' <summary>
        ''' Portal settings are read and deleted here, but writes go through SetSetting further down
        ''' rather than an Add/Update pair.
        ''' </summary>
        Public MustOverride Function GetSetting(ByVal PortalId As Integer, ByVal SettingName As String) As IDataReader
        Public MustOverride Sub DeleteSetting(ByVal PortalId As Integer, ByVal SettingName As String)
        ''' <summary>
        ''' Subscriptions are identified by EntryId plus UserId, and LastAccess is the only other
        ''' stored value.
        ''' </summary>
        Public MustOverride Function GetSubscription(ByVal EntryId As Integer, ByVal UserId As Integer) As IDataReader
        Public MustOverride Sub AddSubscription(ByVal EntryId As Integer, ByVal LastAccess As Date, ByVal UserId As Integer)
        Public MustOverride Sub UpdateSubscription(ByVal EntryId As Integer, ByVal LastAccess As Date, ByVal UserId As Integer)
        Public MustOverride Sub DeleteSubscription(ByVal EntryId As Integer, ByVal UserId As Integer)
        ''' <summary>
        ''' Both methods take a complete SQL string and bypass the typed members. ExecuteScript
        ''' returns text, and ExecuteScalar returns an untyped Object that the caller must cast.
        ''' </summary>
        Public MustOverride Function ExecuteScript(ByVal SQL As String) As String
        Public MustOverride Function ExecuteScalar(ByVal SQL As String) As Object
        ''' <summary>
        ''' The HttpResponse is passed ByRef, so the implementation may replace the caller's
        ''' variable as well as write to it. The overload below has no output target.
        ''' </summary>
        Public MustOverride Sub Upgrade(version As String, ByRef output As System.Web.HttpResponse)
        Public MustOverride Sub Upgrade(version As String)
        ''' <summary>
        ''' Feature is an Integer, matching the Integer Features value that AddAddon and UpdateAddon
        ''' store.
        ''' </summary>
        Public MustOverride Function GetAddonsWithFeature(ByVal Feature As Integer) As IDataReader
        Public MustOverride Function GetApplicationPermissions(portalId As Integer) As IDataReader
        Public MustOverride Function GetApplicationPermissionsForUser(portalId As Integer, userId As Integer) As IDataReader
        ''' <summary>
        ''' SetApplicationPermission uses the same parameter shape as SetPermissionPermission
        ''' further down: portal, allowAccess, expires, permission, role and user.
        ''' </summary>
        Public MustOverride Sub SetApplicationPermission(portalId As Integer, allowAccess As Boolean, expires As Date, permissionId As Integer, roleId As Integer, userId As Integer)
        Public MustOverride Sub DeleteApplicationPermissions(portalId As Integer)
        Public MustOverride Sub DeleteAttributeEntrytypes(ByVal AttributeId As Integer)
        Public MustOverride Function GetAttributeEntrytypesByAttribute(ByVal AttributeId As Integer) As IDataReader
        ''' <summary>
        ''' Key is bracketed because it is a Visual Basic keyword; the lookup is scoped by portal
        ''' and locale.
        ''' </summary>
        Public MustOverride Function FindAttributeByKey(ByVal [Key] As String, ByVal portalId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetAttributesByAddon(ByVal AddonKey As String, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetAttributesByPortal(ByVal PortalID As Integer, ByVal Locale As String) As IDataReader
        ''' <summary>
        ''' Displacement is a signed Integer rather than a target position, so a caller passes a
        ''' relative amount instead of a final ViewOrder.
        ''' </summary>
        Public MustOverride Sub MoveAttribute(ByVal PortalId As Integer, ByVal AttributeId As Integer, ByVal Displacement As Integer)
        Public MustOverride Function GetAttributesByEntryType(ByVal PortalId As Integer, ByVal EntryType As String, ByVal Locale As String) As IDataReader
        ''' <summary>
        ''' IncludePrivate decides whether attributes created with IsPrivate set are part of the
        ''' result.
        ''' </summary>
        Public MustOverride Function GetAttributes(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal IncludePrivate As Boolean, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetAttributeLocalizations(ByVal AttributeId As Integer) As IDataReader
        Public MustOverride Sub SetAttributeLocalization(ByVal AttributeId As Integer, ByVal Locale As String, ByVal AttributeName As String)
        Public MustOverride Function GetCategoriesByPortal(ByVal PortalID As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetCategoryByName(ByVal PortalID As Integer, ByVal Name As String, ByVal Locale As String) As IDataReader
        ''' <summary>
        ''' This returns an XmlReader, not an IDataReader. The caller must still close it when
        ''' finished.
        ''' </summary>
        Public MustOverride Function GetCategoryTreeAsXml(portalId As Integer, parentId As Integer, locale As String) As XmlReader
        Public MustOverride Sub ResortCategories(PortalId As Integer, ParentCategoryId As Integer)
        Public MustOverride Function GetCategoryLocalizations(ByVal CategoryId As Integer) As IDataReader
        Public MustOverride Sub SetCategoryLocalization(ByVal CategoryId As Integer, ByVal Locale As String, ByVal CategoryName As String)
        ''' <summary>
        ''' The Boolean Delete lets one call both set and clear the deleted state by EntryId.
        ''' ToggleDelete further down does the same keyed by LastVersionId, while DeleteEntry takes
        ''' only an EntryId.
        ''' </summary>
        Public MustOverride Sub SoftDeleteEntry(ByVal PortalID As Integer, ByVal EntryId As Integer, ByVal Delete As Boolean)
        Public MustOverride Function GetDeletedEntriesByPortal(ByVal PortalID As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetEntriesByPortal(ByVal PortalID As Integer, ByVal IncludeDeleted As Boolean, ByVal Locale As String) As IDataReader
        ''' <summary>
        ''' The paged overload puts PageSize before StartRecord, the reverse of the
        ''' StartRowIndex-then-MaximumRows order used elsewhere. Positional arguments cannot be
        ''' copied between the two styles.
        ''' </summary>
        Public MustOverride Function GetEntriesByPortal(ByVal PortalID As Integer, ByVal IncludeDeleted As Boolean, ByVal Locale As String, ByVal PageSize As Integer, ByVal StartRecord As Integer) As IDataReader
        ''' <summary>
        ''' Five Include flags and AllVersions sit in a row of Booleans, and WhereClause and
        ''' OrderByClause are raw strings handed to the implementation.
        ''' GetEntriesByPortalAndCategory on the next line repeats this list with CategoryId
        ''' inserted second.
        ''' </summary>
        Public MustOverride Function GetEntriesByPortal(ByVal PortalID As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal LimitToCollectionId As Integer, ByVal IncludeSubscription As Boolean, ByVal IncludeExtension As Boolean, ByVal IncludeRemarks As Boolean, ByVal IncludeAttributes As Boolean, ByVal IncludeFoldername As Boolean, ByVal AllVersions As Boolean, ByVal Locale As String, ByVal WhereClause As String, ByVal OrderByClause As String) As IDataReader
        Public MustOverride Function GetEntriesByPortalAndCategory(ByVal PortalId As Integer, ByVal CategoryId As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal LimitToCollectionId As Integer, ByVal IncludeSubscription As Boolean, ByVal IncludeExtension As Boolean, ByVal IncludeRemarks As Boolean, ByVal IncludeAttributes As Boolean, ByVal IncludeFoldername As Boolean, ByVal AllVersions As Boolean, ByVal Locale As String, ByVal WhereClause As String, ByVal OrderByClause As String) As IDataReader
        Public MustOverride Function GetEntriesByUser(ByVal UserID As Integer, ByVal IncludeDeleted As Boolean, ByVal Locale As String) As IDataReader
        Public MustOverride Function IsEntryPermissionByAdmin(ByVal PortalId As Integer, ByVal EntryId As Integer) As IDataReader
        Public MustOverride Sub RenameEntry(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal Locale As String, ByVal Newname As String)
        Public MustOverride Sub MoveEntry(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal NewCollectionId As Integer)
        Public MustOverride Sub MoveAllEntries(ByVal PortalId As Integer, ByVal OldCollectionId As Integer, ByVal NewCollectionId As Integer)
        ''' <summary>
        ''' Returns a Boolean answer directly rather than a reader, so there is nothing for the
        ''' caller to close.
        ''' </summary>
        Public MustOverride Function EntryIsIn(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal CollectionId As Integer) As Boolean
        Public MustOverride Function FindEntry(ByVal PortalId As Integer, ByVal Searchtext As String, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetEntryTitle(PortalId As Integer, EntryId As Integer, Locale As String) As String
        ''' <summary>
        ''' LockEntry writes LockedUntil, LockedBy and LockKey, and UnLockEntry needs only portal
        ''' and entry. UpdateEntry also takes all three lock values, so a caller updating an entry
        ''' supplies lock fields alongside the rest.
        ''' </summary>
        Public MustOverride Sub LockEntry(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal LockedUntil As Date, ByVal LockedBy As Integer, ByVal LockKey As Guid)
        Public MustOverride Sub UnLockEntry(ByVal PortalId As Integer, ByVal EntryId As Integer)
        ''' <summary>
        ''' IncludeSelf decides whether the item named by CollectionId belongs to the branch itself
        ''' or only what lies below it. DeleteEntryBranch uses the same flag.
        ''' </summary>
        Public MustOverride Function GetEntryBranch(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal AllVersions As Boolean, ByVal IncludeSelf As Boolean, ByVal Locale As String) As IDataReader
        Public MustOverride Sub DeleteEntryBranch(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal IncludeSelf As Boolean)
        Public MustOverride Function GetEntriesByPortalAndProvider(ByVal PortalId As Integer, ByVal ProviderId As Integer) As IDataReader
        Public MustOverride Function GetEntryByEntry(ByVal PortalID As Integer, ByVal Entry As String) As IDataReader
        Public MustOverride Function GetEntryLocalizations(ByVal EntryId As Integer) As IDataReader
        ''' <summary>
        ''' Title and Remarks are stored per locale for an entry, mirroring the attribute and
        ''' category localization pairs.
        ''' </summary>
        Public MustOverride Sub SetEntryLocalization(ByVal EntryId As Integer, ByVal Locale As String, ByVal Title As String, ByVal Remarks As String)
        Public MustOverride Function GetEntryAttributeByEntryAndKey(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal AttributeKey As String, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetEntryAttributesByAttribute(ByVal AttributeId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetEntryAttributesByEntry(ByVal EntryId As Integer, ByVal Locale As String) As IDataReader
        ''' <summary>
        ''' Matching is on a string AttributeValue, consistent with attribute values always being
        ''' stored as Strings.
        ''' </summary>
        Public MustOverride Function GetEntryAttributesByKeyAndValue(ByVal PortalID As Integer, ByVal AttributeKey As String, ByVal AttributeValue As String, ByVal Locale As String) As IDataReader
        Public MustOverride Sub DeleteEntryAttributesByEntry(ByVal EntryId As Integer)
        Public MustOverride Function GetEntryAttributeListForEntry(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal EntryType As String, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetAttributeListForEntry(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal EntryId As Integer, ByVal EntryType As String, ByVal IncludePrivate As Boolean, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetPortalAttributeListWithEntryData(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal EntryType As String, ByVal IncludePrivate As Boolean, ByVal Locale As String) As IDataReader
        ''' <summary>
        ''' Moves values from OldAttributeId to NewAttributeId, with a Path string as the only scope
        ''' parameter.
        ''' </summary>
        Public MustOverride Sub MoveEntryAttributes(ByVal Path As String, ByVal OldAttributeId As Integer, ByVal NewAttributeId As Integer)
        Public MustOverride Function GetEntryCategoriesByCategory(ByVal Id As Integer) As IDataReader
        Public MustOverride Function GetEntryCategoriesByEntry(ByVal EntryId As Integer) As IDataReader
        ''' <summary>
        ''' This sets one category at a time. SetEntryCategories further down takes a whole list of
        ''' CategoryInfo instead.
        ''' </summary>
        Public MustOverride Sub SetEntryCategory(ByVal EntryId As Integer, ByVal CategoryId As Integer)
        Public MustOverride Function GetEntryPermissionsByEntry(ByVal EntryId As Integer) As IDataReader
        ''' <summary>
        ''' ResetPermissions and UnifyPermissions act on one entry, with UnifyPermissions also
        ''' taking a UserId. EntryPermissionMaintenance covers a whole portal.
        ''' </summary>
        Public MustOverride Sub ResetPermissions(ByVal PortalId As Integer, ByVal EntryId As Integer)
        Public MustOverride Sub UnifyPermissions(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal UserId As Integer)
        Public MustOverride Sub EntryPermissionMaintenance(ByVal PortalId As Integer)
        Public MustOverride Sub SetEntryPermissions(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal Permissions As Security.Permissions.EntryPermissionCollection)
        Public MustOverride Function GetExtensionsByAddon(ByVal AddonKey As String) As IDataReader
        Public MustOverride Function GetExtensionsByPortal(ByVal PortalID As Integer) As IDataReader
        ''' <summary>
        ''' MaxRecords caps how many log rows come back for the entry. GetLogByTime below takes a
        ''' start and an end time for a portal.
        ''' </summary>
        Public MustOverride Function GetLogsByEntry(ByVal EntryId As Integer, ByVal MaxRecords As Integer) As IDataReader
        Public MustOverride Function GetLogsByPortal(ByVal PortalID As Integer) As IDataReader
        Public MustOverride Function GetLogsByUser(ByVal UserID As Integer) As IDataReader
        Public MustOverride Function GetLogByTime(ByVal PortalId As Integer, ByVal startTime As DateTime, ByVal endTime As DateTime) As IDataReader
        ''' <summary>
        ''' Date is a value type, so a missing event cannot come back as Nothing. Callers must check
        ''' for whatever default value the implementation returns.
        ''' </summary>
        Public MustOverride Function GetLastActionEvent(ByVal EntryId As Integer, ByVal Action As String) As Date
        Public MustOverride Sub MoveLog(ByVal OldEntryId As Integer, ByVal NewEntryId As Integer)
        Public MustOverride Function GetLogTypes(ByVal PortalId As Integer) As IDataReader
        ''' <summary>
        ''' Unsent notifications are read per portal and user. RemoveOldUserNotifications takes no
        ''' arguments, so nothing in its signature scopes it.
        ''' </summary>
        Public MustOverride Function GetUnsentNotifications(ByVal PortalID As Integer, ByVal UserId As Integer) As IDataReader
        Public MustOverride Function GetUsersToNotify(ByVal PortalID As Integer) As IDataReader
        Public MustOverride Sub RemoveOldUserNotifications()
        Public MustOverride Function GetPermissionEntrytypesByPermission(ByVal PermissionId As Integer) As IDataReader
        Public MustOverride Function GetPermissionPermissions(ByVal portalId As Integer) As IDataReader
        Public MustOverride Sub SetPermissionPermission(portalId As Integer, allowAccess As Boolean, expires As Date, permissionId As Integer, roleId As Integer, userId As Integer)
        Public MustOverride Sub DeletePermissionPermissions(ByVal portalId As Integer)
        ''' <summary>
        ''' This overload looks a permission up by PermissionKey within a portal, while the other
        ''' takes a numeric PermissionId.
        ''' </summary>
        Public MustOverride Function GetPermission(ByVal PermissionKey As String, ByVal PortalId As Integer) As IDataReader
        Public MustOverride Function GetPermissionsByPortal(ByVal PortalID As Integer) As IDataReader
        Public MustOverride Function ListProviders() As IDataReader
        Public MustOverride Function GetProvidersByType(ByVal ProviderType As Integer) As IDataReader
        Public MustOverride Function GetSettings(ByVal PortalId As Integer) As IDataReader
        ''' <summary>
        ''' SetSetting is the only portal-setting write. DeleteSettings removes everything for a
        ''' portal, while DeleteSetting above removes one name.
        ''' </summary>
        Public MustOverride Sub SetSetting(ByVal PortalId As Integer, ByVal SettingName As String, ByVal SettingValue As String)
        Public MustOverride Sub DeleteSettings(ByVal PortalId As Integer)
        Public MustOverride Function GetSubscriptionsByEntry(ByVal EntryId As Integer) As IDataReader
        Public MustOverride Function GetSubscriptionsForEntry(ByVal EntryId As Integer) As IDataReader
        Public MustOverride Function GetSubscriptionsByUser(ByVal UserID As Integer) As IDataReader
        Public MustOverride Sub RemoveOldUserSubscriptions()
        ''' <summary>
        ''' The login is keyed by user and portal. SetWebDAVLogin takes a precomputed hA1 string
        ''' with its realm, so no password is passed in this call.
        ''' </summary>
        Public MustOverride Function GetWebDAVLogin(ByVal userId As Integer, ByVal portalId As Integer) As IDataReader
        Public MustOverride Sub SetWebDAVLogin(ByVal userId As Integer, ByVal portalId As Integer, ByVal hA1 As String, ByVal realm As String)
        ''' <summary>
        ''' The search members all share a SearchId string, the only value in these signatures that
        ''' ties stored results to later calls. SearchAddResults consumes a reader supplied by the
        ''' caller, and Search takes a list of SearchTerm with inclusiveJoin choosing how the terms
        ''' combine.
        ''' </summary>
        Public MustOverride Sub SearchAddResults(ByVal PortalId As Integer, ByVal SearchId As String, ByVal SearchResults As IDataReader)
        Public MustOverride Sub SearchResultsClean(ByVal SearchId As String)
        Public MustOverride Sub Search(ByVal portalId As Integer, ByVal locale As String, ByVal searchId As String, ByVal searchTerms As List(Of SearchTerm), ByVal inclusiveJoin As Boolean)
        ''' <summary>
        ''' LimitSearch narrows the stored results for a SearchId by collection, category, version,
        ''' deleted and approval flags. It also takes two Integer limits, NrHits and
        ''' MaxSearchResults.
        ''' </summary>
        Public MustOverride Sub LimitSearch(ByVal PortalId As Integer, ByVal SearchId As String, ByVal CollectionId As Integer, ByVal CategoryId As Integer, ByVal OnlyLastVersion As Boolean, ByVal HideDeleted As Boolean, ByVal OnlyApproved As Boolean, ByVal NrHits As Integer, ByVal MaxSearchResults As Integer)
        ''' <summary>
        ''' TotalRecs is ByRef, so the implementation reports the full count through it while
        ''' returning only the page chosen by StartRowIndex and MaximumRows. The overload on the
        ''' next line returns no total and no page bounds.
        ''' </summary>
        Public MustOverride Function GetSearchResults(ByVal PortalId As Integer, User As DMXUser, PermissionKey As String, ByVal SearchId As String, ByVal Locale As String, ByVal CategoryId As Integer, ByVal Sort As String, ByVal StartRowIndex As Integer, ByVal MaximumRows As Integer, ByRef TotalRecs As Integer) As IDataReader
        Public MustOverride Function GetSearchResults(ByVal PortalId As Integer, User As DMXUser, PermissionKey As String, ByVal SearchId As String, ByVal Locale As String, ByVal CategoryId As Integer, ByVal Sort As String) As IDataReader
        ''' <summary>
        ''' ClearOldSearchResults and SearchResultsClean both take only a SearchId.
        ''' </summary>
        Public MustOverride Sub ClearOldSearchResults(ByVal searchId As String)
        ''' <summary>
        ''' These counters and the portal list take no parameters and span the whole installation.
        ''' </summary>
        Public MustOverride Function NumberOfDMXPortals() As Integer
        Public MustOverride Function NumberOfDMXDocuments() As Integer
        Public MustOverride Function GetDMXPortals() As IDataReader
        Public MustOverride Sub ClearEntryPermissions(ByVal PortalId As Integer, ByVal EntryId As Integer)
        Public MustOverride Function NumberOfCopies(ByVal Entry As String) As Integer
        ''' <summary>
        ''' Versions are grouped under LastVersionId, and OnlyApproved and OnlyPublished filter them
        ''' for the given user and locale.
        ''' </summary>
        Public MustOverride Function GetVersionList(ByVal PortalId As Integer, ByVal LastVersionId As Integer, ByVal UserId As Integer, ByVal Locale As String, ByVal OnlyApproved As Boolean, ByVal OnlyPublished As Boolean) As IDataReader
        Public MustOverride Function GetSpecificEntryPermission(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal PermissionKey As String, ByVal UserId As Integer) As IDataReader
        Public MustOverride Function GetEntryPermissionsForUser(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal UserId As Integer) As IDataReader
        Public MustOverride Sub UserAccess(ByVal UserId As Integer, ByVal EntryId As Integer)
        ''' <summary>
        ''' The overloads of GetPermissionsByPortal and GetPermissionsForEntrytype differ only by an
        ''' extra UserId, so the version without it is not tied to a particular user.
        ''' </summary>
        Public MustOverride Function GetPermissionsByPortal(ByVal PortalID As Integer, ByVal UserId As Integer) As IDataReader
        Public MustOverride Function GetPermissionsForEntrytype(ByVal PortalID As Integer, ByVal Entrytype As String, ByVal UserId As Integer) As IDataReader
        Public MustOverride Function GetPermissionsForEntrytype(ByVal PortalID As Integer, ByVal Entrytype As String) As IDataReader
        Public MustOverride Function GetCategories(ByVal PortalID As Integer, ByVal EntryId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetCategoriesByEntry(ByVal PortalID As Integer, ByVal EntryId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetSubCategories(ByVal PortalID As Integer, ByVal CategoryId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function NumberOfCategories(ByVal PortalId As Integer) As Integer
        ''' <summary>
        ''' The whole category list for an entry is passed in one call.
        ''' </summary>
        Public MustOverride Sub SetEntryCategories(ByVal EntryId As Integer, ByVal Categories As Generic.List(Of CategoryInfo))
        Public MustOverride Function GetCategoryContents(ByVal PortalId As Integer, ByVal CategoryId As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal Locale As String, ByVal IncludeDeleted As Boolean, ByVal Sort As String) As IDataReader
        ''' <summary>
        ''' This overload repeats the one above and adds CollectionId at the end.
        ''' </summary>
        Public MustOverride Function GetCategoryContents(ByVal PortalId As Integer, ByVal CategoryId As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal Locale As String, ByVal IncludeDeleted As Boolean, ByVal Sort As String, ByVal CollectionId As Integer) As IDataReader
        Public MustOverride Function GetUserPermissions(ByVal EntryId As Integer, ByVal PortalId As Integer, ByVal UserId As Integer) As IDataReader
        ''' <summary>
        ''' EntryList is a single String and the result is XML returned as a String rather than a
        ''' reader. IncludeFullPath adds each entry's path to the output.
        ''' </summary>
        Public MustOverride Function GetEntryListAsXml(ByVal EntryList As String, ByVal PortalId As Integer, ByVal UserId As Integer, ByVal Locale As String, ByVal IncludeFullPath As Boolean) As String
        ''' <summary>
        ''' Both lookups go by LastVersionId. The second adds a published requirement on top of
        ''' approval.
        ''' </summary>
        Public MustOverride Function GetApprovedEntry(ByVal LastVersionId As Integer, ByVal PortalId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetPublishedAndApprovedEntry(ByVal LastVersionId As Integer, ByVal PortalId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetNonApprovedItems(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetNonApprovedOwnedItems(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetSubscribedItems(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetAllPortalCollections(ByVal PortalId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetAllPortalCollections(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetSubCollections(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetEntryByLockKey(ByVal PortalId As Integer, ByVal LockKey As Guid, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetEntryByTitle(ByVal PortalId As Integer, ByVal Title As String, ByVal Locale As String) As IDataReader
        ''' <summary>
        ''' Title lookups exist with and without a UserId, and the InCollection variant also narrows
        ''' by CollectionId. GetEntriesByFilenameInCollection takes no UserId or Locale and returns
        ''' a plural result.
        ''' </summary>
        Public MustOverride Function GetEntryByTitle(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal Title As String, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetEntryByTitleInCollection(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal CollectionId As Integer, ByVal Title As String, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetEntryByFilename(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal CollectionId As Integer, ByVal Filename As String, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetEntriesByFilenameInCollection(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal Filename As String) As IDataReader
        ''' <summary>
        ''' The path comes back as a String. GetEntryUrlEncodedFullPath on the next line returns the
        ''' same path URL-encoded.
        ''' </summary>
        Public MustOverride Function GetEntryFullPath(ByVal EntryId As Integer, ByVal PortalId As Integer, ByVal Locale As String) As String
        Public MustOverride Function GetEntryUrlEncodedFullPath(ByVal EntryId As Integer, ByVal PortalId As Integer, ByVal Locale As String) As String
        Public MustOverride Sub ToggleDelete(ByVal PortalId As Integer, ByVal LastVersionId As Integer, ByVal Delete As Boolean)
        Public MustOverride Function GetModuleInstances(ByVal DesktopModuleName As String) As IDataReader
        Public MustOverride Function GetModuleTabId(ByVal ModuleId As Integer) As Integer
        ''' <summary>
        ''' RemoveDeadPermissions and DBCleanup take no arguments, so nothing in their signatures
        ''' limits them to a portal.
        ''' </summary>
        Public MustOverride Sub RemoveDeadPermissions()
        ''' <summary>
        ''' Each of ResetFolderSizes, UpdatePaths and SetLastModified has a second overload. For
        ''' ResetFolderSizes and UpdatePaths the two differ by whether an EntryId narrows the work.
        ''' SetLastModified accepts an explicit DateTime in one form and not in the other.
        ''' </summary>
        Public MustOverride Sub ResetFolderSizes(ByVal PortalId As Integer, ByVal EntryId As Integer)
        Public MustOverride Sub ResetFolderSizes(ByVal PortalId As Integer)
        Public MustOverride Sub SetLastModified(ByVal PortalId As Integer, ByVal EntryId As Integer)
        Public MustOverride Sub SetLastModified(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal LastModified As DateTime)
        Public MustOverride Sub SetLastVersionID(ByVal PortalId As Integer)
        ''' <summary>
        ''' FileSize is a Long, matching the Long FileSize taken by AddEntry and UpdateEntry.
        ''' </summary>
        Public MustOverride Sub UpdateFileSize(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal FileSize As Long)
        Public MustOverride Sub UpdatePaths(ByVal PortalId As Integer)
        Public MustOverride Sub UpdatePaths(ByVal PortalId As Integer, ByVal EntryId As Integer)
        ''' <summary>
        ''' RootId and EntryId bound the crumb trail at both ends.
        ''' </summary>
        Public MustOverride Function GetBreadCrumbs(RootId As Integer, EntryId As Integer, Locale As String) As IDataReader
        Public MustOverride Sub ReparseDMXFileTypes(ByVal PortalId As Integer, ByVal ExtensionKey As String, ByVal Extension As String)
        Public MustOverride Sub SetEntryThumbnail(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal Thumbnail As String)
        Public MustOverride Sub DBCleanup()
        ''' <summary>
        ''' The four overloads add locale, user, admin and deleted flags, then hidden and sort, in
        ''' that order. Pick the one whose defaults match the caller.
        ''' </summary>
        Public MustOverride Function GetCollectionContents(ByVal PortalId As Integer, ByVal CollectionId As Integer) As IDataReader
        Public MustOverride Function GetCollectionContents(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetCollectionContents(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal Locale As String, ByVal IncludeDeleted As Boolean) As IDataReader
        Public MustOverride Function GetCollectionContents(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal Locale As String, ByVal IncludeDeleted As Boolean, ByVal IncludeHidden As Boolean, ByVal Sort As String) As IDataReader
        Public MustOverride Function GetModuleInstancesByDefinition(ByVal PortalId As Integer, ByVal ModuleName As String) As IDataReader
        ''' <summary>
        ''' Roles are passed as one RolesString rather than a list.
        ''' </summary>
        Public MustOverride Function GetUserRoles(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal RolesString As String) As IDataReader
        Public MustOverride Function GetUsersByRoleId(ByVal RoleId As Integer) As IDataReader
        Public MustOverride Function IsSuperUser(ByVal UserId As Integer) As Boolean
        ''' <summary>
        ''' Host settings have separate Add and Update methods, unlike portal settings, which use
        ''' the single SetSetting.
        ''' </summary>
        Public MustOverride Function GetHostSetting(ByVal SettingName As String) As IDataReader
        Public MustOverride Sub AddHostSetting(ByVal SettingName As String, ByVal SettingValue As String)
        Public MustOverride Sub UpdateHostSetting(ByVal SettingName As String, ByVal SettingValue As String)
        ''' <summary>
        ''' closeReader states whether this call closes the passed reader, so ownership must be
        ''' clear at the call site. The ParamArray mappings may also be empty.
        ''' </summary>
        Public MustOverride Sub BulkCopyReader(ByVal tableName As String, ByVal reader As IDataReader, ByVal closeReader As Boolean, ByVal ParamArray mappings() As String)
        ''' <summary>
        ''' The remaining reads take at most a portal and locale. Each returns a reader the caller
        ''' must close.
        ''' </summary>
        Public MustOverride Function GetPortal(ByVal PortalId As Integer, ByVal Locale As String) As IDataReader
        Public MustOverride Function GetDatabaseVersion() As IDataReader
        Public MustOverride Function GetPortalDetails() As IDataReader
        Public MustOverride Function GetModuleUsageList() As IDataReader
        Public MustOverride Function DatabaseUsage() As IDataReader
        Public MustOverride Function GetEventLog() As IDataReader
        Public MustOverride Function GetSchedule() As IDataReader
        Public MustOverride Function GetScheduleHistory() As IDataReader
        Public MustOverride Function DMXInfo() As IDataReader

#End Region

    End Class

End Namespace
