Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Security
Imports DotNetNuke.Security.Roles
Imports DotNetNuke.Services.Localization
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.ApplicationBlocks.Data
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Services.Logging.SimpleLogger
Imports Welnovel.DNN.Modules.DMX.Services.Search

Namespace Data
Public Class SqlDataProvider
    Inherits DataProvider

#Region " Private Members "

    ''' <summary>
    ''' Name of the provider section read from the DNN configuration. The field initializer below
    ''' loads that section before the constructor body runs.
    ''' </summary>
    Private Const ProviderType As String = "data"
    Private Const ModuleQualifier As String = "DMX_"

    ''' <summary>
    ''' Loaded when the instance is created, ahead of the constructor body, which relies on it to
    ''' find the default provider and that provider's attributes.
    ''' </summary>
    Private _providerConfiguration As DotNetNuke.Framework.Providers.ProviderConfiguration = _
     DotNetNuke.Framework.Providers.ProviderConfiguration.GetProviderConfiguration(ProviderType)
    ''' <summary>
    ''' Set once by the constructor. Every stored procedure and SQL call in this class opens its
    ''' connection from this string through SqlHelper.
    ''' </summary>
    Private _connectionString As String
    Private _providerPath As String
    ''' <summary>
    ''' Table and procedure name prefix. The constructor leaves it either empty or ending in an
    ''' underscore, so it can be concatenated directly in front of a name.
    ''' </summary>
    Private _objectQualifier As String
    ''' <summary>
    ''' Schema prefix. The constructor leaves it either empty or ending in a dot. ExecuteScript and
    ''' ExecuteScalar strip that last character for the {databaseOwnerNoDot} placeholder.
    ''' </summary>
    Private _databaseOwner As String

    Private _portalSecurity As PortalSecurity

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Reads the naming and connection settings once, so later calls only concatenate them. The
    ''' default provider named in the configuration section supplies the attributes. The connection
    ''' string from the site configuration takes precedence over the provider attribute.
    ''' </summary>
    Public Sub New()

        ' Read the configuration specific information for this provider
        Dim objProvider As DotNetNuke.Framework.Providers.Provider = _
        CType(_providerConfiguration.Providers(_providerConfiguration.DefaultProvider), _
        DotNetNuke.Framework.Providers.Provider)

        ' Read the attributes for this provider

        'Get Connection string from web.config
        _connectionString = Config.GetConnectionString()

        ' An empty site connection string falls back to the provider's own connectionString
        ' attribute.
        If _connectionString = "" Then
            ' Use connection string specified in provider
            _connectionString = objProvider.Attributes("connectionString")
        End If

        _providerPath = objProvider.Attributes("providerPath")

        _objectQualifier = objProvider.Attributes("objectQualifier")
        ' Normalises the qualifier so a name can be appended directly. A configured value of dnn
        ' becomes dnn_, while dnn_ is kept as it is.
        If _objectQualifier <> "" And _objectQualifier.EndsWith("_") = False Then
            _objectQualifier += "_"
        End If

        _databaseOwner = objProvider.Attributes("databaseOwner")
        ' Same normalisation for the owner: dbo becomes dbo., so DatabaseOwner & ObjectQualifier &
        ' a name gives dbo.dnn_ followed by that name.
        If _databaseOwner <> "" And _databaseOwner.EndsWith(".") = False Then
            _databaseOwner += "."
        End If

    End Sub

#End Region

#Region " Public Methods "

    ' return the connection string
    ReadOnly Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
    End Property

    ' return the provider path
    ReadOnly Property ProviderPath() As String
        Get
            Return _providerPath
        End Get
    End Property

    ' return the object qualifier
    ReadOnly Property ObjectQualifier() As String
        Get
            Return _objectQualifier
        End Get
    End Property

    ' return the database owner
    ReadOnly Property DatabaseOwner() As String
        Get
            Return _databaseOwner
        End Get
    End Property

#End Region

#Region " Static Methods "

    ''' <summary>
    ''' Maps DNN's null sentinel for the value's type to DBNull.Value and returns every other value
    ''' unchanged. Examples of sentinels are Null.NullInteger, which is -1, and Date.MinValue for
    ''' dates. Optional arguments therefore reach the stored procedures as SQL NULL. Arguments that
    ''' are not wrapped in GetNull are sent as given, so a -1 there stays -1.
    ''' </summary>
    Public Overrides Function GetNull(ByVal Field As Object) As Object
        Return DotNetNuke.Common.Utilities.Null.GetNull(Field, DBNull.Value)
    End Function

    ' Removes javascript from provided input
    Private Shared Function NoJs(ByVal Field As Object) As Object
        ' Nothing and DBNull are returned untouched, which is why callers apply GetNull first: a
        ' sentinel that has become DBNull skips filtering. Any other value goes through
        ' PortalSecurity.InputFilter with only the scripting flag. The result is then trimmed, so
        ' surrounding spaces are lost as well.
        If Field Is Nothing OrElse TypeOf Field Is DBNull Then Return Field
        Dim ps As New PortalSecurity
        Return ps.InputFilter(Field, PortalSecurity.FilterFlag.NoScripting).Trim
    End Function

    ' Removes all html from provided input
    Private Shared Function NoHtml(ByVal Field As Object) As Object
        ' Same guard as NoJs, but the flags combine NoScripting with NoMarkup, so markup is also
        ' stripped before trimming.
        If Field Is Nothing OrElse TypeOf Field Is DBNull Then Return Field
        Dim ps As New PortalSecurity
        Return ps.InputFilter(Field, PortalSecurity.FilterFlag.NoScripting Or PortalSecurity.FilterFlag.NoMarkup).Trim
    End Function

    ' Removes sql from provided input
    Private Shared Function NoSql(ByVal Field As Object) As Object
        ' Same guard as NoJs, using the NoSQL filter flag before trimming.
        If Field Is Nothing OrElse TypeOf Field Is DBNull Then Return Field
        Dim ps As New PortalSecurity
        Return ps.InputFilter(Field, PortalSecurity.FilterFlag.NoSQL).Trim
    End Function

#End Region

#Region " Addons "

    'Returns everything about the specified addon
    Public Overrides Function GetAddon(ByVal AddonKey As String) As IDataReader
        ' SqlHelper looks up the named procedure's parameters and fills them in array order, so a
        ' parameter added to or reordered in the procedure must be matched here. The caller
        ' receives an open data reader and must close it, which also releases the connection.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAddon", New Object() {AddonKey})
    End Function

    'Add an Addon
    Public Overrides Sub AddAddon(ByVal AddonKey As String, ByVal Availability As String, ByVal Controller As String, ByVal Description As String, ByVal Features As Integer, ByVal Installed As Date, ByVal Name As String)
        ' AddonKey is sent as given, while the other six values pass through GetNull. A Features
        ' value of -1 or an Installed date of Date.MinValue is therefore stored as NULL.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddAddon", New Object() {AddonKey, GetNull(Availability), GetNull(Controller), GetNull(Description), GetNull(Features), GetNull(Installed), GetNull(Name)})
    End Sub

    'Update an Addon
    Public Overrides Sub UpdateAddon(ByVal AddonKey As String, ByVal Availability As String, ByVal Controller As String, ByVal Description As String, ByVal Features As Integer, ByVal Installed As Date, ByVal Name As String)
        ' Same value order and null handling as AddAddon, with AddonKey identifying the row to
        ' change.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateAddon", New Object() {AddonKey, GetNull(Availability), GetNull(Controller), GetNull(Description), GetNull(Features), GetNull(Installed), GetNull(Name)})
    End Sub

    'Delete an Addon
    Public Overrides Sub DeleteAddon(ByVal AddonKey As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteAddon", New Object() {AddonKey})
    End Sub

#End Region

#Region " AttributeEntrytype "

    'Returns everything about the specified attributeentrytype
    Public Overrides Function GetAttributeEntrytype(ByVal AttributeId As Integer, ByVal EntryType As String) As IDataReader
        ' Both parts of the composite key are sent as given, attribute id first and entry type
        ' second.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAttributeEntrytype", New Object() {AttributeId, EntryType})
    End Function

    'Add an AttributeEntrytype
    Public Overrides Sub AddAttributeEntrytype(ByVal AttributeId As Integer, ByVal EntryType As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddAttributeEntrytype", New Object() {AttributeId, EntryType})
    End Sub

    'Delete an AttributeEntrytype
    Public Overrides Sub DeleteAttributeEntrytype(ByVal AttributeId As Integer, ByVal EntryType As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteAttributeEntrytype", New Object() {AttributeId, EntryType})
    End Sub

#End Region

#Region " Attributes "

    'Returns everything about the specified attribute
    Public Overrides Function GetAttribute(ByVal AttributeId As Integer, ByVal Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAttribute", New Object() {AttributeId, Locale})
    End Function

    'Add an Attribute
    Public Overrides Function AddAttribute(ByVal PortalId As Integer, ByVal Addon As String, ByVal AttributeName As String, ByVal CollectionId As Integer, ByVal ControlToLoad As String, ByVal IsPrivate As Boolean, ByVal Key As String, ByVal Required As Boolean, ByVal ResourceFile As String, ByVal ShowInUI As Boolean, ByVal Values As String, ByVal ValueType As String, ByVal ViewOrder As Integer) As Integer
        ' Returns the procedure's scalar result converted to Integer. PortalId, ViewOrder and the
        ' optional strings go through GetNull, so -1 there becomes NULL. CollectionId and the
        ' three Boolean flags are sent as given, so a CollectionId of -1 reaches the procedure as
        ' -1.
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddAttribute", New Object() {GetNull(PortalId), GetNull(Addon), GetNull(AttributeName), CollectionId, GetNull(ControlToLoad), IsPrivate, GetNull(Key), Required, GetNull(ResourceFile), ShowInUI, GetNull(Values), GetNull(ValueType), GetNull(ViewOrder)})
    End Function

    'Update an Attribute
    Public Overrides Sub UpdateAttribute(ByVal PortalId As Integer, ByVal Addon As String, ByVal AttributeId As Integer, ByVal AttributeName As String, ByVal CollectionId As Integer, ByVal ControlToLoad As String, ByVal IsPrivate As Boolean, ByVal Key As String, ByVal Required As Boolean, ByVal ResourceFile As String, ByVal ShowInUI As Boolean, ByVal Values As String, ByVal ValueType As String, ByVal ViewOrder As Integer)
        ' Same mapping as AddAttribute, with AttributeId inserted third to match its position in
        ' the procedure's parameter list. AttributeId itself is not passed through GetNull.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateAttribute", New Object() {GetNull(PortalId), GetNull(Addon), AttributeId, GetNull(AttributeName), CollectionId, GetNull(ControlToLoad), IsPrivate, GetNull(Key), Required, GetNull(ResourceFile), ShowInUI, GetNull(Values), GetNull(ValueType), GetNull(ViewOrder)})
    End Sub

    'Delete an Attribute
    Public Overrides Sub DeleteAttribute(ByVal AttributeId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteAttribute", New Object() {AttributeId})
    End Sub

#End Region

#Region " Categories "

    'Returns everything about the specified category
    Public Overrides Function GetCategory(ByVal CategoryId As Integer, ByVal Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetCategory", New Object() {CategoryId, Locale})
    End Function

    'Add a category
    Public Overrides Function AddCategory(ByVal PortalId As Integer, ByVal CategoryName As String, ByVal ParentId As Integer, ByVal ViewOrder As Integer) As Integer
        ' CategoryName is filtered by NoJs before storage, so script content and surrounding
        ' spaces are removed. ParentId is sent unchanged while ViewOrder goes through GetNull: a
        ' ParentId of -1 arrives as -1, but a ViewOrder of -1 arrives as NULL. The scalar result
        ' is returned as Integer.
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddCategory", New Object() {PortalId, NoJs(CategoryName), ParentId, GetNull(ViewOrder)})
    End Function

    'Update a category
    Public Overrides Sub UpdateCategory(ByVal PortalId As Integer, ByVal CategoryId As Integer, ByVal CategoryName As String, ByVal ParentId As Integer, ByVal ViewOrder As Integer)
        ' Same treatment as AddCategory: CategoryName through NoJs, ParentId raw, ViewOrder
        ' through GetNull.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateCategory", New Object() {PortalId, CategoryId, NoJs(CategoryName), ParentId, GetNull(ViewOrder)})
    End Sub

    'Delete a category
    Public Overrides Sub DeleteCategory(ByVal CategoryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteCategory", New Object() {CategoryId})
    End Sub

#End Region

#Region " DirectAccess "

    'Add a directaccess
    Public Overrides Function AddDirectAccessKey(ByVal PortalId As Integer, Downloads As Integer, Email As String, ByVal EntryId As Integer, ByVal Expires As Date, ByVal Key As String, UserID As Integer) As Integer
        ' All seven values are sent exactly as given, without GetNull, so sentinel values such as
        ' -1 or Date.MinValue reach the procedure unchanged. The scalar result is returned as
        ' Integer.
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddDirectAccessKey", New Object() {PortalId, Downloads, Email, EntryId, Expires, Key, UserID})
    End Function

    'Directaccess
    Public Overrides Function DirectAccess(ByVal PortalId As Integer, ByVal Key As String) As Integer
        ' Returns the procedure's scalar result for the portal and key, converted to Integer.
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DirectAccess", New Object() {PortalId, Key})
    End Function

    'Delete a directaccess
    Public Overrides Sub DeleteDirectAccessKey(ByVal PortalId As Integer, ByVal Key As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteDirectAccessKey", New Object() {PortalId, Key})
    End Sub

    'Clean up directaccess table
    Public Overrides Sub CleanUpDirectAccessKeys()
        ' Uses the SqlHelper overload without a value array, for a procedure that takes no
        ' parameters.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_CleanUpDirectAccessKeys")
    End Sub

    ' Returns the directaccessrows for the given Entry
    Public Overrides Function GetDirectAccessKeysByEntry(ByVal EntryId As Integer, ByVal StartRowIndex As Integer, ByVal MaximumRows As Integer, ByVal OrderBy As String) As IDataReader
        ' OrderBy is upper-cased before it is sent, so title asc becomes TITLE ASC. A Nothing
        ' OrderBy raises NullReferenceException here, before any database call.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetDirectAccessKeysByEntry", New Object() {EntryId, StartRowIndex, MaximumRows, OrderBy.ToUpper()})
    End Function

#End Region

#Region " Entries "

    'Returns everything about the specified entry
    Public Overrides Function GetEntry(ByVal EntryId As Integer, ByVal Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntry", New Object() {EntryId, Locale})
    End Function

    'Add an Entry
    Public Overrides Function AddEntry(ByVal PortalId As Integer, ByVal Author As String, ByVal CollectionId As Integer, ByVal Created As Date, ByVal Deleted As Boolean, ByVal Entry As String, ByVal EntryType As String, ByVal FileSize As Long, ByVal Hidden As Boolean, ByVal InheritAttributes As Boolean, ByVal IsApproved As Boolean, ByVal Keywords As String, ByVal LastVersionId As Integer, ByVal LockedBy As Integer, ByVal LockedUntil As Date, ByVal LockKey As System.Guid, ByVal MD5Hash As String, ByVal OriginalFileName As String, ByVal Owner As Integer, ByVal PermissionsOnlyByAdmin As Boolean, ByVal Remarks As String, ByVal State As String, ByVal StorageProviderID As Integer, ByVal Thumbnail As String, ByVal Title As String, ByVal Version As Integer, ByVal VersionsToKeep As Integer, ByVal WorkflowId As String, ByVal PublishFrom As Nullable(Of Date), ByVal PublishTo As Nullable(Of Date)) As Integer
        ' The thirty values must stay in the procedure's order. Author, Keywords and Remarks go
        ' through GetNull and then NoJs: a sentinel becomes NULL and skips filtering, while real
        ' text has script removed and is trimmed. Title goes through NoJs alone. PortalId,
        ' CollectionId, EntryType and the Boolean flags are sent as given, and the remaining
        ' optional values go through GetNull.
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddEntry", New Object() {PortalId, NoJs(GetNull(Author)), CollectionId, GetNull(Created), Deleted, GetNull(Entry), EntryType, GetNull(FileSize), Hidden, InheritAttributes, IsApproved, NoJs(GetNull(Keywords)), GetNull(LastVersionId), GetNull(LockedBy), GetNull(LockedUntil), GetNull(LockKey), GetNull(MD5Hash), GetNull(OriginalFileName), GetNull(Owner), PermissionsOnlyByAdmin, NoJs(GetNull(Remarks)), GetNull(State), GetNull(StorageProviderID), GetNull(Thumbnail), NoJs(Title), GetNull(Version), GetNull(VersionsToKeep), GetNull(WorkflowId), GetNull(PublishFrom), GetNull(PublishTo)})
    End Function

    'Update an Entry
    Public Overrides Sub UpdateEntry(ByVal PortalId As Integer, ByVal Author As String, ByVal CollectionId As Integer, ByVal Created As Date, ByVal Deleted As Boolean, ByVal Entry As String, ByVal EntryId As Integer, ByVal EntryType As String, ByVal FileSize As Long, ByVal Hidden As Boolean, ByVal InheritAttributes As Boolean, ByVal IsApproved As Boolean, ByVal Keywords As String, ByVal LastVersionId As Integer, ByVal LockedBy As Integer, ByVal LockedUntil As Date, ByVal LockKey As System.Guid, ByVal MD5Hash As String, ByVal OriginalFileName As String, ByVal Owner As Integer, ByVal PermissionsOnlyByAdmin As Boolean, ByVal Remarks As String, ByVal State As String, ByVal StorageProviderID As Integer, ByVal Thumbnail As String, ByVal Title As String, ByVal Version As Integer, ByVal VersionsToKeep As Integer, ByVal WorkflowId As String, ByVal PublishFrom As Nullable(Of Date), ByVal PublishTo As Nullable(Of Date))
        ' Mirrors AddEntry, with EntryId inserted seventh after Entry. Unlike AddEntry, PortalId
        ' and CollectionId go through GetNull here, so -1 for either arrives as NULL rather than
        ' -1.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateEntry", New Object() {GetNull(PortalId), NoJs(GetNull(Author)), GetNull(CollectionId), GetNull(Created), Deleted, GetNull(Entry), EntryId, EntryType, GetNull(FileSize), Hidden, InheritAttributes, IsApproved, NoJs(GetNull(Keywords)), GetNull(LastVersionId), GetNull(LockedBy), GetNull(LockedUntil), GetNull(LockKey), GetNull(MD5Hash), GetNull(OriginalFileName), GetNull(Owner), PermissionsOnlyByAdmin, NoJs(GetNull(Remarks)), GetNull(State), GetNull(StorageProviderID), GetNull(Thumbnail), NoJs(Title), GetNull(Version), GetNull(VersionsToKeep), GetNull(WorkflowId), GetNull(PublishFrom), GetNull(PublishTo)})
    End Sub

    'Delete an Entry
    Public Overrides Sub DeleteEntry(ByVal EntryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteEntry", New Object() {EntryId})
    End Sub

#End Region

#Region " EntryAttributes "

    'Returns everything about the specified entryattribute
    Public Overrides Function GetEntryAttribute(ByVal AttributeId As Integer, ByVal EntryId As Integer, ByVal Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryAttribute", New Object() {AttributeId, EntryId, Locale})
    End Function

    'Add an EntryAttribute
    Public Overrides Sub AddEntryAttribute(ByVal AttributeId As Integer, ByVal EntryId As Integer, ByVal Value As String)
        ' Value is sent as given, with neither GetNull nor NoJs filtering.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddEntryAttribute", New Object() {AttributeId, EntryId, Value})
    End Sub

    'Update an EntryAttribute
    Public Overrides Sub UpdateEntryAttribute(ByVal AttributeId As Integer, ByVal EntryId As Integer, ByVal Value As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateEntryAttribute", New Object() {AttributeId, EntryId, Value})
    End Sub

    'Delete an EntryAttribute
    Public Overrides Sub DeleteEntryAttribute(ByVal AttributeId As Integer, ByVal EntryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteEntryAttribute", New Object() {AttributeId, EntryId})
    End Sub

#End Region

#Region " EntryPermissions "

    'Add an EntryPermission
    Public Overrides Sub AddEntryPermission(ByVal PortalId As Integer, ByVal AllowAccess As Boolean, ByVal EntryId As Integer, ByVal Expires As DateTime, ByVal PermissionId As Integer, ByVal RoleId As Integer, ByVal UserId As Integer)
        ' Expires goes through GetNull, so Date.MinValue is stored as NULL. The role and user ids
        ' are sent as given.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddEntryPermission", New Object() {PortalId, AllowAccess, EntryId, GetNull(Expires), PermissionId, RoleId, UserId})
    End Sub

    'Delete an EntryPermission
    Public Overrides Sub DeleteEntryPermission(ByVal EntryId As Integer, ByVal PermissionId As Integer, ByVal RoleId As Integer, ByVal UserId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteEntryPermission", New Object() {EntryId, PermissionId, RoleId, UserId})
    End Sub

#End Region

#Region " Extensions "

    'Returns everything about the specified extension
    Public Overrides Function GetExtension(ByVal ExtensionKey As String, ByVal PortalId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetExtension", New Object() {ExtensionKey, PortalId})
    End Function

    'Add an Extension
    Public Overrides Sub AddExtension(ByVal PortalId As Integer, ByVal AccessRights As String, ByVal Addon As String, ByVal ControlToLoad As String, ByVal Custom As String, ByVal DownloadUrl As String, ByVal EditControl As String, ByVal EntryTypes As String, ByVal ExtensionKey As String, ByVal Icon16 As String, ByVal Icon32 As String, ByVal IsPrivate As Boolean, ByVal MimeType As String, ByVal NodePattern As String, ByVal ResourceFile As String, ByVal SettingsControl As String, ByVal ViewByDefault As Boolean, ByVal ViewControl As String)
        ' Addon, ExtensionKey, PortalId and the two Boolean flags are sent as given, and every
        ' other string goes through GetNull. The eighteen values keep the procedure's order.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddExtension", New Object() {PortalId, GetNull(AccessRights), Addon, GetNull(ControlToLoad), GetNull(Custom), GetNull(DownloadUrl), GetNull(EditControl), GetNull(EntryTypes), ExtensionKey, GetNull(Icon16), GetNull(Icon32), IsPrivate, GetNull(MimeType), GetNull(NodePattern), GetNull(ResourceFile), GetNull(SettingsControl), ViewByDefault, GetNull(ViewControl)})
    End Sub

    'Update an Extension
    Public Overrides Sub UpdateExtension(ByVal PortalId As Integer, ByVal AccessRights As String, ByVal Addon As String, ByVal ControlToLoad As String, ByVal Custom As String, ByVal DownloadUrl As String, ByVal EditControl As String, ByVal EntryTypes As String, ByVal ExtensionKey As String, ByVal Icon16 As String, ByVal Icon32 As String, ByVal IsPrivate As Boolean, ByVal MimeType As String, ByVal NodePattern As String, ByVal ResourceFile As String, ByVal SettingsControl As String, ByVal ViewByDefault As Boolean, ByVal ViewControl As String)
        ' Same value order and null handling as AddExtension. ExtensionKey together with PortalId
        ' identifies the row.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateExtension", New Object() {PortalId, GetNull(AccessRights), Addon, GetNull(ControlToLoad), GetNull(Custom), GetNull(DownloadUrl), GetNull(EditControl), GetNull(EntryTypes), ExtensionKey, GetNull(Icon16), GetNull(Icon32), IsPrivate, GetNull(MimeType), GetNull(NodePattern), GetNull(ResourceFile), GetNull(SettingsControl), ViewByDefault, GetNull(ViewControl)})
    End Sub

    'Delete an Extension
    Public Overrides Sub DeleteExtension(ByVal ExtensionKey As String, ByVal PortalId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteExtension", New Object() {ExtensionKey, PortalId})
    End Sub

#End Region

#Region " Logs "

    'Returns everything about the specified log
    Public Overrides Function GetLog(ByVal LogId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetLog", New Object() {LogId})
    End Function

    'Add a log
    Public Overrides Function AddLog(ByVal PortalId As Integer, ByVal Action As String, ByVal Datime As Date, ByVal EntryId As Integer, ByVal UserId As Integer) As Integer
        ' Only PortalId goes through GetNull; the action, time, entry and user are sent as given.
        ' The scalar result is returned as Integer.
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddLog", New Object() {GetNull(PortalId), Action, Datime, EntryId, UserId})
    End Function

    'Update a log
    Public Overrides Sub UpdateLog(ByVal PortalId As Integer, ByVal Action As String, ByVal Datime As Date, ByVal EntryId As Integer, ByVal LogId As Integer, ByVal UserId As Integer)
        ' Same handling as AddLog, with LogId inserted before UserId.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateLog", New Object() {GetNull(PortalId), Action, Datime, EntryId, LogId, UserId})
    End Sub

    'Delete a log
    Public Overrides Sub DeleteLog(ByVal LogId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteLog", New Object() {LogId})
    End Sub

#End Region

#Region " LogTypes "

    'Returns everything about the specified logtype
    Public Overrides Function GetLogType(ByVal LogTypeKey As String, ByVal PortalId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetLogType", New Object() {LogTypeKey, PortalId})
    End Function

    'Add a LogType
    Public Overrides Sub AddLogType(ByVal PortalId As Integer, ByVal AttachFile As Boolean, ByVal CustomSend As Boolean, ByVal LogTypeKey As String, ByVal NotifyApprovers As String, ByVal NotifyAudit As Boolean, ByVal NotifyEditors As String, ByVal NotifyOwner As String, ByVal NotifySelf As String, ByVal NotifySubscribers As String, ByVal ResourceFile As String)
        ' The Booleans and LogTypeKey are sent as given, while the notification strings and
        ' ResourceFile go through GetNull.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddLogType", New Object() {PortalId, AttachFile, CustomSend, LogTypeKey, GetNull(NotifyApprovers), NotifyAudit, GetNull(NotifyEditors), GetNull(NotifyOwner), GetNull(NotifySelf), GetNull(NotifySubscribers), GetNull(ResourceFile)})
    End Sub

    'Update a LogType
    Public Overrides Sub UpdateLogType(ByVal PortalId As Integer, ByVal AttachFile As Boolean, ByVal CustomSend As Boolean, ByVal LogTypeKey As String, ByVal NotifyApprovers As String, ByVal NotifyAudit As Boolean, ByVal NotifyEditors As String, ByVal NotifyOwner As String, ByVal NotifySelf As String, ByVal NotifySubscribers As String, ByVal ResourceFile As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateLogType", New Object() {PortalId, AttachFile, CustomSend, LogTypeKey, GetNull(NotifyApprovers), NotifyAudit, GetNull(NotifyEditors), GetNull(NotifyOwner), GetNull(NotifySelf), GetNull(NotifySubscribers), GetNull(ResourceFile)})
    End Sub

    'Delete a LogType
    Public Overrides Sub DeleteLogType(ByVal LogTypeKey As String, ByVal PortalId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteLogType", New Object() {LogTypeKey, PortalId})
    End Sub

#End Region

#Region " Notifications "

    'Returns everything about the specified notification
    Public Overrides Function GetNotification(ByVal LogId As Integer, ByVal UserId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetNotification", New Object() {LogId, UserId})
    End Function

    'Add a notification
    Public Overrides Sub AddNotification(ByVal PortalId As Integer, ByVal LogId As Integer, ByVal Sent As Date, ByVal Template As String, ByVal UserId As Integer)
        ' Sent goes through GetNull, so Date.MinValue is stored as NULL. Template is sent as
        ' given.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddNotification", New Object() {PortalId, LogId, GetNull(Sent), Template, UserId})
    End Sub

    'Update a notification
    Public Overrides Sub UpdateNotification(ByVal PortalId As Integer, ByVal LogId As Integer, ByVal Sent As Date, ByVal Template As String, ByVal UserId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateNotification", New Object() {PortalId, LogId, GetNull(Sent), Template, UserId})
    End Sub

    'Delete a notification
    Public Overrides Sub DeleteNotification(ByVal LogId As Integer, ByVal UserId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteNotification", New Object() {LogId, UserId})
    End Sub

#End Region

#Region " PermissionEntrytype "

    'Returns everything about the specified permissionentrytype
    Public Overrides Function GetPermissionEntrytype(ByVal EntryType As String, ByVal PermissionId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPermissionEntrytype", New Object() {EntryType, PermissionId})
    End Function

    'Add a PermissionEntrytype
    Public Overrides Sub AddPermissionEntrytype(ByVal EntryType As String, ByVal PermissionId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddPermissionEntrytype", New Object() {EntryType, PermissionId})
    End Sub

    'Delete a PermissionEntrytype
    Public Overrides Sub DeletePermissionEntrytype(ByVal EntryType As String, ByVal PermissionId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeletePermissionEntrytype", New Object() {EntryType, PermissionId})
    End Sub

#End Region

#Region " PermissionPermission "

    'Returns everything about the specified permissionpermission
    Public Overrides Function GetPermissionPermission(ByVal PermissionId As Integer, ByVal RoleId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPermissionPermission", New Object() {PermissionId, RoleId})
    End Function

    'Add a PermissionPermission
    Public Overrides Sub AddPermissionPermission(ByVal PermissionId As Integer, ByVal RoleId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddPermissionPermission", New Object() {PermissionId, RoleId})
    End Sub

    'Delete a PermissionPermission
    Public Overrides Sub DeletePermissionPermission(ByVal PermissionId As Integer, ByVal RoleId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeletePermissionPermission", New Object() {PermissionId, RoleId})
    End Sub

#End Region

#Region " Permissions "

    'Returns everything about the specified permission
    Public Overrides Function GetPermission(ByVal PermissionId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPermission", New Object() {PermissionId})
    End Function

    'Add a permission
    Public Overrides Function AddPermission(ByVal PortalId As Integer, ByVal Addon As String, ByVal PermissionKey As String, ByVal ResourceFile As String) As Integer
        ' PermissionKey is sent as given, while PortalId, Addon and ResourceFile go through
        ' GetNull, so a PortalId of -1 is stored as NULL. The scalar result is returned as
        ' Integer.
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddPermission", New Object() {GetNull(PortalId), GetNull(Addon), PermissionKey, GetNull(ResourceFile)})
    End Function

    'Update a permission
    Public Overrides Sub UpdatePermission(ByVal PortalId As Integer, ByVal Addon As String, ByVal PermissionId As Integer, ByVal PermissionKey As String, ByVal ResourceFile As String)
        ' Same handling as AddPermission, with PermissionId in third position.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdatePermission", New Object() {GetNull(PortalId), GetNull(Addon), PermissionId, PermissionKey, GetNull(ResourceFile)})
    End Sub

    'Delete a permission
    Public Overrides Sub DeletePermission(ByVal PermissionId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeletePermission", New Object() {PermissionId})
    End Sub

#End Region

#Region " Providers "

    'Returns everything about the specified provider
    Public Overrides Function GetProvider(ByVal ProviderID As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetProvider", New Object() {ProviderID})
    End Function

    'Add a provider
    Public Overrides Function AddProvider(ByVal Provider As String, ByVal ProviderName As String, ByVal ProviderType As Integer) As Integer
        ' All three values are sent as given, and the procedure's scalar result is returned as
        ' Integer.
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddProvider", New Object() {Provider, ProviderName, ProviderType})
    End Function

    'Update a provider
    Public Overrides Sub UpdateProvider(ByVal Provider As String, ByVal ProviderID As Integer, ByVal ProviderName As String, ByVal ProviderType As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateProvider", New Object() {Provider, ProviderID, ProviderName, ProviderType})
    End Sub

    'Delete a provider
    Public Overrides Sub DeleteProvider(ByVal ProviderID As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteProvider", New Object() {ProviderID})
    End Sub

#End Region

#Region " Settings "

    'Returns everything about the specified setting
    Public Overrides Function GetSetting(ByVal PortalId As Integer, ByVal SettingName As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetSetting", New Object() {PortalId, SettingName})
    End Function

    'Delete a setting
    Public Overrides Sub DeleteSetting(ByVal PortalId As Integer, ByVal SettingName As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteSetting", New Object() {PortalId, SettingName})
    End Sub

#End Region

#Region " Subscriptions "

    'Returns everything about the specified subscription
    Public Overrides Function GetSubscription(ByVal EntryId As Integer, ByVal UserId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetSubscription", New Object() {EntryId, UserId})
    End Function

    'Add a subscription
    Public Overrides Sub AddSubscription(ByVal EntryId As Integer, ByVal LastAccess As Date, ByVal UserId As Integer)
        ' LastAccess goes through GetNull, so Date.MinValue is stored as NULL.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddSubscription", New Object() {EntryId, GetNull(LastAccess), UserId})
    End Sub

    'Update a subscription
    Public Overrides Sub UpdateSubscription(ByVal EntryId As Integer, ByVal LastAccess As Date, ByVal UserId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateSubscription", New Object() {EntryId, GetNull(LastAccess), UserId})
    End Sub

    'Delete a subscription
    Public Overrides Sub DeleteSubscription(ByVal EntryId As Integer, ByVal UserId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteSubscription", New Object() {EntryId, UserId})
    End Sub

#End Region

#Region " Upgrade "

    ''' <summary>
    ''' Replaces only the two basic placeholders; unlike ExecuteScript and ExecuteScalar, it leaves
    ''' {databaseOwnerNoDot} in the text. Example: with owner dbo. and qualifier dnn_,
    ''' {databaseOwner}{objectQualifier}Table becomes dbo.dnn_Table.
    ''' </summary>
    Public Function ReplaceParameters(ByVal sql As String) As String
        Return sql.Replace("{databaseOwner}", DatabaseOwner).Replace("{objectQualifier}", ObjectQualifier)
    End Function

    ''' <summary>
    ''' Runs a multi-batch script and reports failures as text instead of throwing. Each batch is
    ''' executed separately, so one failing batch does not stop the ones after it. The result is
    ''' empty when every batch succeeds, which is what the callers in Upgrade test for.
    ''' </summary>
    Overrides Function ExecuteScript(ByVal Script As String) As String
        Dim strSQL As String = ""
        Dim strError As String = ""
        Dim strEndOfLine As String = "GO" & ControlChars.CrLf

        ' Batches are separated by GO followed by a carriage return and line feed, matched
        ' case-insensitively. StringBuilder.AppendLine ends lines with Environment.NewLine, which
        ' is CR LF on Windows, so the GO lines written in Upgrade split here.
        Dim Delimiters() As String = Split(Script, strEndOfLine, , CompareMethod.Text)
        For Each strSQL In Delimiters
            ' Whitespace-only pieces, such as the text after the final GO, are skipped.
            If Trim(strSQL) <> "" Then
                strSQL = strSQL.Replace("{databaseOwner}", DatabaseOwner)
                strSQL = strSQL.Replace("{objectQualifier}", ObjectQualifier)
                ' {databaseOwnerNoDot} takes _databaseOwner without its last character, which is
                ' the dot the constructor appended, so dbo. becomes dbo.
                strSQL = strSQL.Replace("{databaseOwnerNoDot}", Left(_databaseOwner, Len(_databaseOwner) - 1))
                'try to execute the sql statement
                Try
                    ' Only DbException is caught. Other exception types propagate to the caller
                    ' and end the loop.
                    ExecuteADOScript(strSQL)
                Catch e As System.Data.Common.DbException
                    'add the row to the error string
                    strError = strError & e.ToString & ControlChars.CrLf & ControlChars.CrLf & strSQL & ControlChars.CrLf & ControlChars.CrLf
                End Try
            End If
        Next

        ' For each failed batch, the returned text holds the exception text followed by that
        ' batch's SQL.
        Return strError
    End Function

    ''' <summary>
    ''' Runs one text statement without batch splitting and returns the first column of the first
    ''' row. The three placeholders are replaced as in ExecuteScript.
    ''' </summary>
    Overrides Function ExecuteScalar(ByVal SQL As String) As Object
        SQL = SQL.Replace("{databaseOwner}", DatabaseOwner)
        SQL = SQL.Replace("{objectQualifier}", ObjectQualifier)
        SQL = SQL.Replace("{databaseOwnerNoDot}", Left(_databaseOwner, Len(_databaseOwner) - 1))

        Return SqlHelper.ExecuteScalar(ConnectionString, CommandType.Text, SQL)
    End Function

    ''' <summary>
    ''' Executes one batch as text. ExecuteScript calls it once per batch, and its catch relies on
    ''' SQL errors surfacing here as DbException.
    ''' </summary>
    Friend Sub ExecuteADOScript(ByVal SQL As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.Text, SQL)
    End Sub

    ''' <summary>
    ''' Passes the text through Globals.FormatRemoveSQL, then removes every &lt;script sequence. The
    ''' (?i) … (?-i) pair makes only that token case-insensitive, so &lt;SCRIPT&gt;x becomes &gt;x.
    ''' </summary>
    Friend Function CleanSQL(strSQL As String) As String
        Return Regex.Replace(Globals.FormatRemoveSQL(strSQL), "(?i)<script(?-i)", "")
    End Function

#End Region

#Region " Version Updates "

    'Routine to convert a DMX version from 04.00.00 to 04.00.01 (Roles in separate table)
    Public Overrides Sub Upgrade(version As String, ByRef output As System.Web.HttpResponse)
        ' Only the version string 04.00.00 triggers work; any other value does nothing. The
        ' conversion first copies each entry's semicolon-separated role and category lists into
        ' the permission and category link tables, one entry at a time. It drops the three old
        ' columns only if no entry failed, so after a partial failure the source columns remain
        ' for another run. Progress is written to the response through UI.Utilities.
        Select Case version
            Case "04.00.00"
                'Convert existing permissions
                Dim success As Boolean = True
                Dim sql As String = ""
                sql = "SELECT * FROM {databaseOwner}{objectQualifier}DMX_Entries"
                ' The reader stays open for the whole loop, while each ExecuteScript call works on
                ' its own connection opened from ConnectionString.
                Dim dr As SqlDataReader = SqlHelper.ExecuteReader(ConnectionString, CommandType.Text, ReplaceParameters(sql))
                While dr.Read
                    Try
                        ' Null.SetNull substitutes the DNN null for a DBNull column value before
                        ' the conversion.
                        Dim EntryId As Integer = Convert.ToInt32(Null.SetNull(dr("EntryID"), EntryId))
                        Dim PortalID As Integer = Convert.ToInt32(Null.SetNull(dr("PortalId"), PortalID))
                        Dim EntryType As String = Null.NullString
                        Dim ViewRoles As String = Null.NullString
                        Dim EditRoles As String = Null.NullString
                        Dim Categories As String = Null.NullString
                        EntryType = Convert.ToString(Null.SetNull(dr("EntryType"), EntryType))
                        ' Reading a column that no longer exists throws. The empty catches turn
                        ' that into empty lists, so such an entry is skipped instead of failing.
                        Try
                            ViewRoles = Convert.ToString(Null.SetNull(dr("ViewRoles"), ViewRoles))
                        Catch
                        End Try
                        Try
                            EditRoles = Convert.ToString(Null.SetNull(dr("EditRoles"), EditRoles))
                        Catch
                        End Try
                        Try
                            Categories = Convert.ToString(Null.SetNull(dr("Categories"), Categories))
                        Catch
                        End Try

                        ' One feedback line is written per entry at indent level 1; the per-step
                        ' messages below use level 2.
                        UI.Utilities.WriteFeedbackLine(output, 1, "Entry " & EntryId.ToString)
                        ' Permissions are rewritten only when at least one of the two role lists
                        ' has content. An entry with neither list keeps its current permission
                        ' rows.
                        If ViewRoles <> "" Or EditRoles <> "" Then
                            Dim psql As New StringBuilder
                            ' The entry's existing permission rows are removed first, so rerunning
                            ' the conversion does not duplicate grants.
                            psql.AppendLine("DELETE FROM {databaseOwner}{objectQualifier}DMX_EntryPermissions WHERE EntryId=" & EntryId.ToString)
                            psql.AppendLine("GO")
                            psql.AppendLine("")
                            ' Each non-empty role id in the list becomes one VIEW grant row. For
                            ' example, 1;5; yields rows for roles 1 and 5 and skips the empty
                            ' piece after the last semicolon. The role id is written into the SQL
                            ' text as it stands, so a non-numeric piece makes that batch fail and
                            ' shows up in the error text.
                            For Each View As String In ViewRoles.Split(";"c)
                                If View <> "" Then
                                    psql.AppendLine("INSERT INTO {databaseOwner}{objectQualifier}DMX_EntryPermissions ([AllowAccess], [EntryId], [Expires], [PermissionId], [PortalId], [RoleId], [UserId])")
                                    ' UserId is set to -10, the value GetPermissionsClause accepts
                                    ' alongside the current user id, so this row is matched
                                    ' through its RoleId. The permission id and portal come from
                                    ' this portal's Permissions row whose key is VIEW.
                                    psql.AppendLine(" SELECT 1, " & EntryId.ToString & ", NULL, p.PermissionId, p.PortalId, " & View & ", -10")
                                    psql.AppendLine(" FROM {databaseOwner}{objectQualifier}DMX_Permissions p WHERE p.PermissionKey = 'VIEW' AND p.PortalId=" & PortalID.ToString)
                                    psql.AppendLine("GO")
                                    psql.AppendLine("")
                                End If
                            Next
                            ' Each edit role gets an EDIT row. When the entry's EntryType starts
                            ' with Collection, it also gets an ADD row for the same role.
                            For Each Edit As String In EditRoles.Split(";"c)
                                If Edit <> "" Then
                                    psql.AppendLine("INSERT INTO {databaseOwner}{objectQualifier}DMX_EntryPermissions ([AllowAccess], [EntryId], [Expires], [PermissionId], [PortalId], [RoleId], [UserId])")
                                    psql.AppendLine(" SELECT 1, " & EntryId.ToString & ", NULL, p.PermissionId, p.PortalId, " & Edit & ", -10")
                                    psql.AppendLine(" FROM {databaseOwner}{objectQualifier}DMX_Permissions p WHERE p.PermissionKey = 'EDIT' AND p.PortalId=" & PortalID.ToString)
                                    psql.AppendLine("GO")
                                    psql.AppendLine("")
                                    If EntryType.StartsWith("Collection") Then
                                        psql.AppendLine("INSERT INTO {databaseOwner}{objectQualifier}DMX_EntryPermissions ([AllowAccess], [EntryId], [Expires], [PermissionId], [PortalId], [RoleId], [UserId])")
                                        psql.AppendLine(" SELECT 1, " & EntryId.ToString & ", NULL, p.PermissionId, p.PortalId, " & Edit & ", -10")
                                        psql.AppendLine(" FROM {databaseOwner}{objectQualifier}DMX_Permissions p WHERE p.PermissionKey = 'ADD' AND p.PortalId=" & PortalID.ToString)
                                        psql.AppendLine("GO")
                                        psql.AppendLine("")
                                    End If
                                End If
                            Next
                            UI.Utilities.WriteFeedback(output, 2, "Setting permissions:")
                            ' All statements for the entry run as one script. An empty result
                            ' means every batch succeeded; otherwise the collected errors are
                            ' printed and the overall run is marked failed.
                            Dim pMsg As String = ExecuteScript(psql.ToString)
                            If pMsg = "" Then
                                UI.Utilities.WriteSuccessError(output, True)
                            Else
                                UI.Utilities.WriteSuccessError(output, False)
                                UI.Utilities.WriteFeedbackLine(output, 2, pMsg)
                                success = False
                            End If
                        End If
                        ' Category links are rebuilt the same way: delete the entry's links, then
                        ' insert one row per non-empty id in the semicolon list.
                        If Categories <> "" Then
                            Dim csql As New StringBuilder
                            csql.AppendLine("DELETE FROM {databaseOwner}{objectQualifier}DMX_EntryCategories WHERE EntryId=" & EntryId.ToString)
                            csql.AppendLine("GO")
                            csql.AppendLine("")
                            For Each Category As String In Categories.Split(";"c)
                                If Category <> "" Then
                                    csql.AppendLine("INSERT INTO {databaseOwner}{objectQualifier}DMX_EntryCategories ([CategoryId], [EntryId])")
                                    ' The category id is placed into the VALUES list as text; for
                                    ' example, Categories 4;9 inserts (4, EntryId) and (9,
                                    ' EntryId).
                                    csql.AppendLine("VALUES (" & Category & ", " & EntryId.ToString & ")")
                                    csql.AppendLine("GO")
                                    csql.AppendLine("")
                                End If
                            Next
                            UI.Utilities.WriteFeedback(output, 2, "Setting categories:")
                            Dim cMsg As String = ExecuteScript(csql.ToString)
                            If cMsg = "" Then
                                UI.Utilities.WriteSuccessError(output, True)
                            Else
                                UI.Utilities.WriteSuccessError(output, False)
                                UI.Utilities.WriteFeedbackLine(output, 2, cMsg)
                                success = False
                            End If
                        End If
                    Catch ex As Exception
                        ' Any other failure while converting an entry marks the run as failed and
                        ' moves on to the next entry. That failure prevents the columns from being
                        ' dropped below.
                        success = False
                    End Try
                End While
                ' The old ViewRoles, EditRoles and Categories columns are dropped only after every
                ' entry converted without error. Once they are gone, a later run reads empty lists
                ' through the guarded reads above.
                If success Then
                    Dim dsql As New StringBuilder
                    dsql.AppendLine("ALTER TABLE {databaseOwner}{objectQualifier}DMX_Entries DROP COLUMN [ViewRoles]")
                    dsql.AppendLine("GO")
                    dsql.AppendLine("")
                    dsql.AppendLine("ALTER TABLE {databaseOwner}{objectQualifier}DMX_Entries DROP COLUMN [EditRoles]")
                    dsql.AppendLine("GO")
                    dsql.AppendLine("")
                    dsql.AppendLine("ALTER TABLE {databaseOwner}{objectQualifier}DMX_Entries DROP COLUMN [Categories]")
                    dsql.AppendLine("GO")
                    dsql.AppendLine("")
                    UI.Utilities.WriteFeedback(output, 2, "Deleting old permissions structure:")
                    Dim dMsg As String = ExecuteScript(dsql.ToString)
                    If dMsg = "" Then
                        UI.Utilities.WriteSuccessError(output, True)
                    Else
                        UI.Utilities.WriteSuccessError(output, False)
                        UI.Utilities.WriteFeedbackLine(output, 2, dMsg)
                        success = False
                    End If
                End If
        End Select
    End Sub

    Public Overrides Sub Upgrade(version As String)
    End Sub

#End Region

#Region " Data Access "
    Public Overrides Function GetAddonsWithFeature(Feature As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAddonsWithFeature", New Object() {Feature})
    End Function

    Public Overrides Function GetApplicationPermissions(portalId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetApplicationPermissions", New Object() {portalId})
    End Function

    Public Overrides Function GetApplicationPermissionsForUser(portalId As Integer, userId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetApplicationPermissionsForUser", New Object() {portalId, userId})
    End Function

    ''' <summary>
    ''' Expires goes through GetNull, so Date.MinValue becomes NULL; the other values are sent as
    ''' given.
    ''' </summary>
    Public Overrides Sub SetApplicationPermission(portalId As Integer, allowAccess As Boolean, expires As Date, permissionId As Integer, roleId As Integer, userId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetApplicationPermission", New Object() {portalId, allowAccess, GetNull(expires), permissionId, roleId, userId})
    End Sub

    Public Overrides Sub DeleteApplicationPermissions(portalId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteApplicationPermissions", New Object() {portalId})
    End Sub

    Public Overrides Sub DeleteAttributeEntrytypes(AttributeId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteAttributeEntrytypes", New Object() {AttributeId})
    End Sub

    Public Overrides Function GetAttributeEntrytypesByAttribute(AttributeId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAttributeEntrytypesByAttribute", New Object() {AttributeId})
    End Function

    Public Overrides Function FindAttributeByKey(Key As String, portalId As Integer, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_FindAttributeByKey", New Object() {Key, portalId, Locale})
    End Function

    Public Overrides Function GetAttributesByAddon(AddonKey As String, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAttributesByAddon", New Object() {AddonKey, Locale})
    End Function

    Public Overrides Function GetAttributesByPortal(PortalID As Integer, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAttributesByPortal", New Object() {PortalID, Locale})
    End Function

    Public Overrides Function GetAttributes(PortalId As Integer, CollectionId As Integer, IncludePrivate As Boolean, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAttributes", New Object() {PortalId, CollectionId, IncludePrivate, Locale})
    End Function

    ''' <summary>
    ''' Displacement is passed through unchanged as the third value.
    ''' </summary>
    Public Overrides Sub MoveAttribute(PortalId As Integer, AttributeId As Integer, Displacement As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_MoveAttribute", New Object() {PortalId, AttributeId, Displacement})
    End Sub

    Public Overrides Function GetAttributesByEntryType(PortalId As Integer, EntryType As String, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAttributesByEntryType", New Object() {PortalId, EntryType, Locale})
    End Function

    Public Overrides Function GetAttributeLocalizations(AttributeId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAttributeLocalizations", New Object() {AttributeId})
    End Function

    Public Overrides Sub SetAttributeLocalization(AttributeId As Integer, Locale As String, AttributeName As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetAttributeLocalization", New Object() {AttributeId, Locale, AttributeName})
    End Sub

    Public Overrides Function GetCategoriesByPortal(PortalID As Integer, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetCategoriesByPortal", New Object() {PortalID, Locale})
    End Function

    Public Overrides Function GetCategoryByName(PortalID As Integer, Name As String, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetCategoryByName", New Object() {PortalID, Name, Locale})
    End Function

    Public Overrides Function GetCategoryTreeAsXml(portalId As Integer, parentId As Integer, locale As String) As System.Xml.XmlReader
        ' The tree is read whole before its connection is closed, so the caller's reader holds none.
        Using connection As New SqlConnection(ConnectionString)
            Dim tree As New System.Xml.XmlDocument
            tree.Load(SqlHelper.ExecuteXmlReader(connection, DatabaseOwner & ObjectQualifier & "DMX_GetCategoryTreeAsXml", New Object() {portalId, parentId, locale}))
            Return New System.Xml.XmlNodeReader(tree)
        End Using
    End Function

    Public Overrides Function GetCategoryLocalizations(CategoryId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetCategoryLocalizations", New Object() {CategoryId})
    End Function

    Public Overrides Sub SetCategoryLocalization(CategoryId As Integer, Locale As String, CategoryName As String)
        ' CategoryName passes through NoJs, as in AddCategory, so localized names get the same
        ' script filtering and trimming.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetCategoryLocalization", New Object() {CategoryId, Locale, NoJs(CategoryName)})
    End Sub

    Public Overrides Sub SetEntryCategory(EntryId As Integer, CategoryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetEntryCategory", New Object() {EntryId, CategoryId})
    End Sub

    Public Overrides Sub ResortCategories(PortalId As Integer, ParentCategoryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_ResortCategories", New Object() {PortalId, ParentCategoryId})
    End Sub

    Public Overrides Sub SoftDeleteEntry(PortalID As Integer, EntryId As Integer, [Delete] As Boolean)
        ' Delete is bracketed because it is a reserved word in Visual Basic; the flag is sent as
        ' the third value.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SoftDeleteEntry", New Object() {PortalID, EntryId, [Delete]})
    End Sub

    Public Overrides Function GetEntriesByPortal(PortalID As Integer, IncludeDeleted As Boolean, Locale As String) As IDataReader
        ' Calls the same procedure as the paged overload, passing 0 as PageSize and 1 as
        ' StartRecord.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntriesByPortal", New Object() {PortalID, IncludeDeleted, Locale, 0, 1})
    End Function

    Public Overrides Function GetEntriesByPortal(PortalID As Integer, IncludeDeleted As Boolean, Locale As String, PageSize As Integer, StartRecord As Integer) As IDataReader
        ' PageSize and StartRecord are sent after the locale, in that order.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntriesByPortal", New Object() {PortalID, IncludeDeleted, Locale, PageSize, StartRecord})
    End Function

    Public Overrides Function GetEntriesByUser(UserID As Integer, IncludeDeleted As Boolean, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntriesByUser", New Object() {UserID, IncludeDeleted, Locale})
    End Function

    Public Overrides Function IsEntryPermissionByAdmin(PortalId As Integer, EntryId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_IsEntryPermissionByAdmin", New Object() {PortalId, EntryId})
    End Function

    Public Overrides Sub RenameEntry(PortalId As Integer, EntryId As Integer, Locale As String, Newname As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_RenameEntry", New Object() {PortalId, EntryId, Locale, Newname})
    End Sub

    Public Overrides Sub MoveEntry(PortalId As Integer, EntryId As Integer, NewCollectionId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_MoveEntry", New Object() {PortalId, EntryId, NewCollectionId})
    End Sub

    Public Overrides Sub MoveAllEntries(PortalId As Integer, OldCollectionId As Integer, NewCollectionId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_MoveAllEntries", New Object() {PortalId, OldCollectionId, NewCollectionId})
    End Sub

    ''' <summary>
    ''' The procedure's scalar result is converted implicitly to Boolean for the return value.
    ''' </summary>
    Public Overrides Function EntryIsIn(PortalId As Integer, EntryId As Integer, CollectionId As Integer) As Boolean
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_EntryIsIn", New Object() {PortalId, EntryId, CollectionId})
    End Function

    Public Overrides Function FindEntry(PortalId As Integer, Searchtext As String, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_FindEntry", New Object() {PortalId, Searchtext, Locale})
    End Function

    ''' <summary>
    ''' LockedUntil, LockedBy and LockKey are sent as given, without GetNull.
    ''' </summary>
    Public Overrides Sub LockEntry(PortalId As Integer, EntryId As Integer, LockedUntil As Date, LockedBy As Integer, LockKey As Guid)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_LockEntry", New Object() {PortalId, EntryId, LockedUntil, LockedBy, LockKey})
    End Sub

    Public Overrides Sub UnLockEntry(PortalId As Integer, EntryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UnLockEntry", New Object() {PortalId, EntryId})
    End Sub

    Public Overrides Function GetEntryBranch(PortalId As Integer, CollectionId As Integer, AllVersions As Boolean, IncludeSelf As Boolean, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryBranch", New Object() {PortalId, CollectionId, AllVersions, IncludeSelf, Locale})
    End Function

    Public Overrides Sub DeleteEntryBranch(PortalId As Integer, CollectionId As Integer, IncludeSelf As Boolean)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteEntryBranch", New Object() {PortalId, CollectionId, IncludeSelf})
    End Sub

    Public Overrides Function GetEntriesByPortalAndProvider(PortalId As Integer, ProviderId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntriesByPortalAndProvider", New Object() {PortalId, ProviderId})
    End Function

    Public Overrides Function GetEntryByEntry(PortalID As Integer, Entry As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryByEntry", New Object() {PortalID, Entry})
    End Function

    Public Overrides Function GetAllPortalCollections(PortalId As Integer, Locale As String) As IDataReader
        ' Sends Common.Globals.glbUserNothing as the user id to the same procedure the UserId
        ' overload uses.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAllPortalCollections", New Object() {PortalId, Common.Globals.glbUserNothing, Locale})
    End Function

    Public Overrides Function GetAllPortalCollections(PortalId As Integer, UserId As Integer, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAllPortalCollections", New Object() {PortalId, UserId, Locale})
    End Function

    Public Overrides Function GetEntryTitle(PortalId As Integer, EntryId As Integer, Locale As String) As String
        ' Returns the scalar result converted to String.
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryTitle", New Object() {PortalId, EntryId, Locale})
    End Function

    Public Overrides Function GetCollectionContents(PortalId As Integer, CollectionId As Integer) As IDataReader
        ' Uses the current thread's culture name, for example en-US, as the locale.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetCollectionContents", New Object() {PortalId, CollectionId, System.Threading.Thread.CurrentThread.CurrentCulture.Name})
    End Function

    Public Overrides Function GetCollectionContents(PortalId As Integer, CollectionId As Integer, Locale As String) As IDataReader
        ' Explicit-locale form of the two-argument overload; both call the same procedure.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetCollectionContents", New Object() {PortalId, CollectionId, Locale})
    End Function

    Public Overrides Function GetEntryByLockKey(PortalId As Integer, LockKey As Guid, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryByLockKey", New Object() {PortalId, LockKey, Locale})
    End Function

    Public Overrides Function GetEntryByTitle(PortalId As Integer, Title As String, Locale As String) As IDataReader
        ' Same procedure as the overload that takes a UserId, with Common.Globals.glbUserNothing
        ' in that position.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryByTitle", New Object() {PortalId, Common.Globals.glbUserNothing, Title, Locale})
    End Function

    Public Overrides Function GetEntryByTitle(PortalId As Integer, UserId As Integer, Title As String, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryByTitle", New Object() {PortalId, UserId, Title, Locale})
    End Function

    Public Overrides Function GetEntryByFilename(PortalId As Integer, UserId As Integer, CollectionId As Integer, Filename As String, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryByFilename", New Object() {PortalId, UserId, CollectionId, Filename, Locale})
    End Function

    Public Overrides Function GetEntryLocalizations(EntryId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryLocalizations", New Object() {EntryId})
    End Function

    Public Overrides Sub SetEntryLocalization(EntryId As Integer, Locale As String, Title As String, Remarks As String)
        ' Title goes through NoJs. Remarks goes through GetNull and then NoJs, so a sentinel
        ' becomes NULL instead of being filtered.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetEntryLocalization", New Object() {EntryId, Locale, NoJs(Title), NoJs(GetNull(Remarks))})
    End Sub

    Public Overrides Function GetEntryAttributeByEntryAndKey(PortalId As Integer, EntryId As Integer, AttributeKey As String, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryAttributeByEntryAndKey", New Object() {PortalId, EntryId, AttributeKey, Locale})
    End Function

    Public Overrides Function GetEntryAttributesByAttribute(AttributeId As Integer, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryAttributesByAttribute", New Object() {AttributeId, Locale})
    End Function

    Public Overrides Function GetEntryAttributesByEntry(EntryId As Integer, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryAttributesByEntry", New Object() {EntryId, Locale})
    End Function

    Public Overrides Function GetEntryAttributesByKeyAndValue(PortalID As Integer, AttributeKey As String, AttributeValue As String, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryAttributesByKeyAndValue", New Object() {PortalID, AttributeKey, AttributeValue, Locale})
    End Function

    Public Overrides Sub DeleteEntryAttributesByEntry(EntryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteEntryAttributesByEntry", New Object() {EntryId})
    End Sub

    Public Overrides Function GetEntryAttributeListForEntry(PortalId As Integer, EntryId As Integer, EntryType As String, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryAttributeListForEntry", New Object() {PortalId, EntryId, EntryType, Locale})
    End Function

    Public Overrides Function GetAttributeListForEntry(PortalId As Integer, CollectionId As Integer, EntryId As Integer, EntryType As String, IncludePrivate As Boolean, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetAttributeListForEntry", New Object() {PortalId, CollectionId, EntryId, EntryType, IncludePrivate, Locale})
    End Function

    Public Overrides Function GetPortalAttributeListWithEntryData(PortalId As Integer, EntryId As Integer, EntryType As String, IncludePrivate As Boolean, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPortalAttributeListWithEntryData", New Object() {PortalId, EntryId, EntryType, IncludePrivate, Locale})
    End Function

    Public Overrides Sub MoveEntryAttributes(Path As String, OldAttributeId As Integer, NewAttributeId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_MoveEntryAttributes", New Object() {Path, OldAttributeId, NewAttributeId})
    End Sub

    Public Overrides Function GetEntryCategoriesByCategory(Id As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryCategoriesByCategory", New Object() {Id})
    End Function

    Public Overrides Function GetEntryCategoriesByEntry(EntryId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryCategoriesByEntry", New Object() {EntryId})
    End Function

    Public Overrides Function GetEntryPermissionsByEntry(EntryId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryPermissionsByEntry", New Object() {EntryId})
    End Function

    Public Overrides Sub ResetPermissions(PortalId As Integer, EntryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_ResetPermissions", New Object() {PortalId, EntryId})
    End Sub

    Public Overrides Sub UnifyPermissions(PortalId As Integer, EntryId As Integer, UserId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UnifyPermissions", New Object() {PortalId, EntryId, UserId})
    End Sub

    Public Overrides Sub EntryPermissionMaintenance(PortalId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_EntryPermissionMaintenance", New Object() {PortalId})
    End Sub

    ''' <summary>
    ''' An empty collection is treated like Nothing, so the procedure receives NULL for the
    ''' permission set; SqlHelper sends a Nothing value as DBNull. Otherwise the result of
    ''' Permissions.RemoveNoAccess() is sent. The argument itself must not be Nothing, because Count
    ''' is read first.
    ''' </summary>
    Public Overrides Sub SetEntryPermissions(PortalId As Integer, EntryId As Integer, Permissions As Security.Permissions.EntryPermissionCollection)
        If Permissions.Count = 0 Then
            Permissions = Nothing
        End If
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetEntryPermissions", New Object() {PortalId, EntryId, If(Permissions Is Nothing, Nothing, Permissions.RemoveNoAccess())})
    End Sub

    Public Overrides Function GetExtensionsByAddon(AddonKey As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetExtensionsByAddon", New Object() {AddonKey})
    End Function

    Public Overrides Function GetExtensionsByPortal(PortalID As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetExtensionsByPortal", New Object() {PortalID})
    End Function

    Public Overrides Function GetLogsByEntry(EntryId As Integer, MaxRecords As Integer) As IDataReader
        ' MaxRecords is sent as given, after the entry id.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetLogsByEntry", New Object() {EntryId, MaxRecords})
    End Function

    Public Overrides Function GetLogsByPortal(PortalID As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetLogsByPortal", New Object() {PortalID})
    End Function

    Public Overrides Function GetLogsByUser(UserID As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetLogsByUser", New Object() {UserID})
    End Function

    Public Overrides Function GetLogByTime(PortalId As Integer, startTime As Date, endTime As Date) As IDataReader
        ' startTime and endTime are sent as given, without GetNull.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetLogByTime", New Object() {PortalId, startTime, endTime})
    End Function

    Public Overrides Function GetLastActionEvent(EntryId As Integer, Action As String) As Date
        ' The procedure's scalar is converted through Globals.GetADate, with Date.MinValue
        ' supplied as the second argument.
        Return Globals.GetADate(SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetLastActionEvent", New Object() {EntryId, Action}), Date.MinValue)
    End Function

    Public Overrides Sub MoveLog(OldEntryId As Integer, NewEntryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_MoveLog", New Object() {OldEntryId, NewEntryId})
    End Sub

    Public Overrides Function GetLogTypes(PortalId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetLogTypes", New Object() {PortalId})
    End Function

    Public Overrides Function GetUnsentNotifications(PortalID As Integer, UserId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetUnsentNotifications", New Object() {PortalID, UserId})
    End Function

    Public Overrides Function GetUsersToNotify(PortalID As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetUsersToNotify", New Object() {PortalID})
    End Function

    Public Overrides Sub RemoveOldUserNotifications()
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_RemoveOldUserNotifications")
    End Sub

    Public Overrides Function GetPermissionEntrytypesByPermission(PermissionId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPermissionEntrytypesByPermission", New Object() {PermissionId})
    End Function

    Public Overrides Function GetPermissionPermissions(portalId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPermissionPermissions", New Object() {portalId})
    End Function

    Public Overrides Sub SetPermissionPermission(portalId As Integer, allowAccess As Boolean, expires As Date, permissionId As Integer, roleId As Integer, userId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetPermissionPermission", New Object() {portalId, allowAccess, GetNull(expires), permissionId, roleId, userId})
    End Sub

    Public Overrides Sub DeletePermissionPermissions(portalId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeletePermissionPermissions", New Object() {portalId})
    End Sub

    Public Overrides Function GetPermission(PermissionKey As String, PortalId As Integer) As IDataReader
        ' Looks up a permission by key through a separately named procedure, unlike the id-based
        ' GetPermission overload.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPermissionByKey", New Object() {PermissionKey, PortalId})
    End Function

    Public Overrides Function ListProviders() As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_ListProviders")
    End Function

    Public Overrides Function GetProvidersByType(ProviderType As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetProvidersByType", New Object() {ProviderType})
    End Function

    Public Overrides Function GetSettings(PortalId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetSettings", New Object() {PortalId})
    End Function

    Public Overrides Sub SetSetting(PortalId As Integer, SettingName As String, SettingValue As String)
        ' SettingValue goes through GetNull, so an unset value is stored as NULL.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetSetting", New Object() {PortalId, SettingName, GetNull(SettingValue)})
    End Sub

    Public Overrides Sub DeleteSettings(PortalId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteSettings", New Object() {PortalId})
    End Sub

    Public Overrides Function GetSubscriptionsByEntry(EntryId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetSubscriptionsByEntry", New Object() {EntryId})
    End Function

    Public Overrides Function GetSubscriptionsForEntry(EntryId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetSubscriptionsForEntry", New Object() {EntryId})
    End Function

    Public Overrides Function GetSubscriptionsByUser(UserID As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetSubscriptionsByUser", New Object() {UserID})
    End Function

    Public Overrides Sub RemoveOldUserSubscriptions()
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_RemoveOldUserSubscriptions")
    End Sub

    Public Overrides Function GetWebDAVLogin(userId As Integer, portalId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetWebDAVLogin", New Object() {userId, portalId})
    End Function

    Public Overrides Sub SetWebDAVLogin(userId As Integer, portalId As Integer, hA1 As String, ByVal realm As String)
        ' hA1 and realm are stored as given, after the user and portal ids.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetWebDAVLogin", New Object() {userId, portalId, hA1, realm})
    End Sub

    'Deletes old search sessions except for the one specified
    Public Overrides Sub SearchResultsClean(SearchId As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SearchResultsClean", New Object() {SearchId})
    End Sub

    'Based on the provided parameters entries are selected from the searchresults table and are then limited
    Public Overrides Sub LimitSearch(PortalId As Integer, SearchId As String, CollectionId As Integer, CategoryId As Integer, OnlyLastVersion As Boolean, HideDeleted As Boolean, OnlyApproved As Boolean, NrHits As Integer, MaxSearchResults As Integer)
        ' All nine filter values are sent positionally, ending with NrHits and MaxSearchResults.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_LimitSearch", New Object() {PortalId, SearchId, CollectionId, CategoryId, OnlyLastVersion, HideDeleted, OnlyApproved, NrHits, MaxSearchResults})
    End Sub

    Public Overrides Sub ClearEntryPermissions(PortalId As Integer, EntryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_ClearEntryPermissions", New Object() {PortalId, EntryId})
    End Sub

    Public Overrides Function NumberOfCopies(Entry As String) As Integer
        ' Returns the scalar result converted to Integer.
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_NumberOfCopies", New Object() {Entry})
    End Function

    Public Overrides Function GetSpecificEntryPermission(PortalId As Integer, EntryId As Integer, PermissionKey As String, UserId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetSpecificEntryPermission", New Object() {PortalId, EntryId, PermissionKey, UserId})
    End Function

    Public Overrides Function GetEntryPermissionsForUser(PortalId As Integer, EntryId As Integer, UserId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryPermissionsForUser", New Object() {PortalId, EntryId, UserId})
    End Function

    Public Overrides Sub UserAccess(UserId As Integer, EntryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UserAccess", New Object() {UserId, EntryId})
    End Sub

    Public Overrides Function GetPermissionsByPortal(PortalID As Integer) As IDataReader
        ' Passes -1 as the user id to the procedure shared with the two-argument overload.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPermissionsByPortal", New Object() {PortalID, -1})
    End Function

    Public Overrides Function GetPermissionsByPortal(PortalID As Integer, UserId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPermissionsByPortal", New Object() {PortalID, UserId})
    End Function

    Public Overrides Function GetPermissionsForEntrytype(PortalID As Integer, Entrytype As String, UserId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPermissionsForEntrytype", New Object() {PortalID, Entrytype, UserId})
    End Function

    Public Overrides Function GetPermissionsForEntrytype(PortalID As Integer, Entrytype As String) As IDataReader
        ' Passes -4 as the user id to the procedure shared with the overload that takes a UserId.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPermissionsForEntrytype", New Object() {PortalID, Entrytype, -4})
    End Function

    Public Overrides Function GetCategories(PortalID As Integer, EntryId As Integer, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetCategories", New Object() {PortalID, EntryId, Locale})
    End Function

    Public Overrides Function GetCategoriesByEntry(PortalID As Integer, EntryId As Integer, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetCategoriesByEntry", New Object() {PortalID, EntryId, Locale})
    End Function

    Public Overrides Function GetSubCategories(PortalID As Integer, CategoryId As Integer, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetSubCategories", New Object() {PortalID, CategoryId, Locale})
    End Function

    Public Overrides Function NumberOfCategories(PortalId As Integer) As Integer
        ' Returns the scalar result converted to Integer.
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_NumberOfCategories", New Object() {PortalId})
    End Function

    Public Overrides Function GetUserPermissions(EntryId As Integer, PortalId As Integer, UserId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetUserPermissions", New Object() {EntryId, PortalId, UserId})
    End Function

    Public Overrides Function GetApprovedEntry(LastVersionId As Integer, PortalId As Integer, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetApprovedEntry", New Object() {LastVersionId, PortalId, Locale})
    End Function

    Public Overrides Function GetPublishedAndApprovedEntry(LastVersionId As Integer, PortalId As Integer, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPublishedAndApprovedEntry", New Object() {LastVersionId, PortalId, Locale})
    End Function

    Public Overrides Function GetEntryByTitleInCollection(PortalId As Integer, UserId As Integer, CollectionId As Integer, Title As String, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntryByTitleInCollection", New Object() {PortalId, UserId, CollectionId, Title, Locale})
    End Function

    Public Overrides Function GetEntriesByFilenameInCollection(PortalId As Integer, CollectionId As Integer, Filename As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEntriesByFilenameInCollection", New Object() {PortalId, CollectionId, Filename})
    End Function

    Public Overrides Sub RemoveDeadPermissions()
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_RemoveDeadPermissions")
    End Sub

    Public Overrides Sub ResetFolderSizes(PortalId As Integer, EntryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_ResetFolderSizes", New Object() {PortalId, EntryId})
    End Sub
    Public Overrides Sub ResetFolderSizes(PortalId As Integer)
        ' Passes -1 as EntryId to the same procedure as the two-argument overload.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_ResetFolderSizes", New Object() {PortalId, -1})
    End Sub

    Public Overrides Sub SetLastModified(PortalId As Integer, EntryId As Integer)
        ' Two overloads share this procedure: this one sends only portal and entry, while the
        ' other adds an explicit LastModified value.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetLastModified", New Object() {PortalId, EntryId})
    End Sub
    Public Overrides Sub SetLastModified(PortalId As Integer, EntryId As Integer, LastModified As Date)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetLastModified", New Object() {PortalId, EntryId, LastModified})
    End Sub

    Public Overrides Sub SetLastVersionID(PortalId As Integer)
        ' Passes -1 as the second value to the procedure.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetLastVersionID", New Object() {PortalId, -1})
    End Sub

    Public Overrides Sub UpdateFileSize(PortalId As Integer, EntryId As Integer, FileSize As Long)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateFileSize", New Object() {PortalId, EntryId, FileSize})
    End Sub

    Public Overrides Sub UpdatePaths(PortalId As Integer)
        ' Two overloads share this procedure, one with an EntryId and one without.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdatePaths", New Object() {PortalId})
    End Sub
    Public Overrides Sub UpdatePaths(PortalId As Integer, EntryId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdatePaths", New Object() {PortalId, EntryId})
    End Sub
    Public Overrides Function GetBreadCrumbs(RootId As Integer, EntryId As Integer, Locale As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetBreadCrumbs", New Object() {RootId, EntryId, Locale})
    End Function

    Public Overrides Sub ToggleDelete(PortalId As Integer, LastVersionId As Integer, [Delete] As Boolean)
        ' Same bracketed flag as SoftDeleteEntry, keyed here by LastVersionId.
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_ToggleDelete", New Object() {PortalId, LastVersionId, [Delete]})
    End Sub

    Public Overrides Sub ReparseDMXFileTypes(PortalId As Integer, ExtensionKey As String, Extension As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_ReparseDMXFileTypes", New Object() {PortalId, ExtensionKey, Extension})
    End Sub

    Public Overrides Sub SetEntryThumbnail(PortalId As Integer, EntryId As Integer, Thumbnail As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_SetEntryThumbnail", New Object() {PortalId, EntryId, Thumbnail})
    End Sub

    Public Overrides Sub DBCleanup()
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DBCleanup")
    End Sub

    Public Overrides Sub AddHostSetting(SettingName As String, SettingValue As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_AddHostSetting", New Object() {SettingName, SettingValue})
    End Sub

    Public Overrides Function GetHostSetting(SettingName As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetHostSetting", New Object() {SettingName})
    End Function

    Public Overrides Sub UpdateHostSetting(SettingName As String, SettingValue As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_UpdateHostSetting", New Object() {SettingName, SettingValue})
    End Sub

    Public Overrides Function GetPortal(PortalId As Integer, Locale As String) As IDataReader
        ' Locale is lower-cased before it is sent, so en-US becomes en-us.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPortal", New Object() {PortalId, Locale.ToLower})
    End Function

#End Region

#Region "Standard DNN Stored Procedures used in upgrades"
    Public Overrides Function GetDatabaseVersion() As IDataReader
        ' Calls the platform's own procedure, named with the same owner and qualifier but without
        ' the module's prefix. IsSuperUser, GetSchedule and GetScheduleHistory below work the same
        ' way.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "GetDatabaseVersion")
    End Function

    Public Overrides Function GetUserRoles(PortalId As Integer, UserId As Integer, RolesString As String) As IDataReader
        ' The role list is wrapped in semicolons, so 3;7 is sent as ;3;7;. Every id, first and
        ' last included, then has a semicolon on both sides.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetUserRoles", New Object() {PortalId, UserId, ";" & RolesString & ";"})
    End Function

    Public Overrides Function GetUsersByRoleId(RoleId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetUsersByRoleId", New Object() {RoleId})
    End Function

    Public Overrides Function IsSuperUser(UserId As Integer) As Boolean
        ' The scalar result is converted to Boolean.
        Return SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner & ObjectQualifier & "IsSuperUser", New Object() {UserId})
    End Function

    Public Overrides Function GetPortalDetails() As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetPortalDetails")
    End Function

    Public Overrides Function GetModuleUsageList() As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetModuleUsageList")
    End Function

    Public Overrides Function DatabaseUsage() As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DatabaseUsage")
    End Function

    Public Overrides Function GetEventLog() As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_GetEventLog")
    End Function

    Public Overrides Function GetSchedule() As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "GetSchedule", New Object() {""})
    End Function

    Public Overrides Function GetScheduleHistory() As IDataReader
        ' Passes -1 as the single value to the platform procedure.
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "GetScheduleHistory", New Object() {-1})
    End Function


    Public Overrides Function DMXInfo() As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DMXInfo")
    End Function

#End Region
#Region "DataDependencyProvider"
    ''' <summary>
    ''' Builds an Int input parameter. The overload is chosen by the value's static type, so Integer
    ''' arguments throughout this class become Int parameters.
    ''' </summary>
    Private Function GetInputParameter(ByVal paramName As String, ByVal paramValue As Integer) As SqlParameter
        Return New SqlParameter(paramName, SqlDbType.Int) With {.Value = paramValue, .Direction = ParameterDirection.Input}
    End Function

    ''' <summary>
    ''' Long values become BigInt parameters.
    ''' </summary>
    Private Function GetInputParameter(ByVal paramName As String, ByVal paramValue As Long) As SqlParameter
        Return New SqlParameter(paramName, SqlDbType.BigInt) With {.Value = paramValue, .Direction = ParameterDirection.Input}
    End Function

    ''' <summary>
    ''' Strings passed to this overload become VarChar; GetInputParameterN gives NVarChar instead.
    ''' </summary>
    Private Function GetInputParameter(ByVal paramName As String, ByVal paramValue As String) As SqlParameter
        Return New SqlParameter(paramName, SqlDbType.VarChar) With {.Value = paramValue, .Direction = ParameterDirection.Input}
    End Function

    ''' <summary>
    ''' Guid values become UniqueIdentifier parameters.
    ''' </summary>
    Private Function GetInputParameter(ByVal paramName As String, ByVal paramValue As Guid) As SqlParameter
        Return New SqlParameter(paramName, SqlDbType.UniqueIdentifier) With {.Value = paramValue, .Direction = ParameterDirection.Input}
    End Function

    ''' <summary>
    ''' NVarChar variant for strings, used for search terms and module names.
    ''' </summary>
    Private Function GetInputParameterN(ByVal paramName As String, ByVal paramValue As String) As SqlParameter
        Return New SqlParameter(paramName, SqlDbType.NVarChar) With {.Value = paramValue, .Direction = ParameterDirection.Input}
    End Function

    ''' <summary>
    ''' Runs composed SQL text after placeholder replacement and returns an open reader, or Nothing
    ''' if execution failed. Callers must therefore handle a Nothing result.
    ''' </summary>
    Public Function ExecuteSQL(ByVal SQL As String, ByVal ParamArray commandParameters() As IDataParameter) As IDataReader
        Dim parameters As SqlParameter()
        ' Every supplied parameter must be a SqlParameter. Any other IDataParameter raises
        ' InvalidCastException here, before the Try, so it reaches the caller. When no parameters
        ' are given, the ParamArray is an empty array rather than Nothing, and a zero-length
        ' parameter array is passed on.
        If Not commandParameters Is Nothing Then
            parameters = New SqlParameter(commandParameters.Length - 1) {}
            For i As Integer = 0 To commandParameters.Length - 1
                parameters(i) = CType(commandParameters(i), SqlParameter)
            Next
        Else
            parameters = Nothing
        End If
        ' Any exception from the database call, including SQL errors and connection failures, is
        ' swallowed and shows up only as a Nothing result.
        Try
            Return SqlHelper.ExecuteReader(ConnectionString, CommandType.Text, ReplacePlaceHolders(SQL), parameters)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same parameter conversion as ExecuteSQL, but returns the scalar as Integer. Any execution
    ''' failure returns -1, which cannot be told apart from a real result of -1.
    ''' </summary>
    Public Function ExecuteScalarInteger(ByVal SQL As String, ByVal ParamArray commandParameters() As IDataParameter) As Integer
        Dim parameters As SqlParameter()
        If Not commandParameters Is Nothing Then
            parameters = New SqlParameter(commandParameters.Length - 1) {}
            For i As Integer = 0 To commandParameters.Length - 1
                parameters(i) = CType(commandParameters(i), SqlParameter)
            Next
        Else
            parameters = Nothing
        End If
        SQL = ReplacePlaceHolders(SQL)
        Try
            Return SqlHelper.ExecuteScalar(ConnectionString, CommandType.Text, ReplacePlaceHolders(SQL), parameters)
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same two replacements as ReplaceParameters; ExecuteSQL and ExecuteScalarInteger rely on it.
    ''' </summary>
    Private Function ReplacePlaceHolders(sql As String) As String
        Return sql.Replace("{databaseOwner}", DatabaseOwner).Replace("{objectQualifier}", ObjectQualifier)
    End Function

    ''' <summary>
    ''' Lists the portal's deleted entries in title order. It passes -1 as UserId and treats the
    ''' caller as an administrator, so no permission or publish filters apply. It includes folder
    ''' names and attribute columns, keeps only the latest versions, and supplies a complete WHERE
    ''' clause.
    ''' </summary>
    Public Overrides Function GetDeletedEntriesByPortal(PortalID As Integer, Locale As String) As IDataReader
        Return GetEntriesByPortal(PortalID, -1, True, -1, False, True, True, True, True, False, Locale, "WHERE Deleted=1", "Title")
    End Function

    Public Overrides Function GetEntriesByPortal(PortalID As Integer, UserId As Integer, UserIsAdmin As Boolean, LimitToCollectionId As Integer, IncludeSubscription As Boolean, IncludeExtension As Boolean, IncludeRemarks As Boolean, IncludeAttributes As Boolean, IncludeFoldername As Boolean, AllVersions As Boolean, Locale As String, WhereClause As String, OrderByClause As String) As IDataReader
        Dim ExtraFields As String = ""
        ' FolderTitle is the parent collection's title localized for @Locale, falling back to the
        ' parent's base title when no localized row exists.
        If IncludeFoldername Then
            ExtraFields &= ", ISNULL((SELECT [Title] FROM {databaseOwner}{objectQualifier}DMX_EntriesML WHERE EntryId=e.CollectionId AND Locale=@Locale), (SELECT [Title] FROM {databaseOwner}{objectQualifier}DMX_Entries WHERE EntryId=e.CollectionId)) FolderTitle"
        End If
        ' Non-administrators get the VIEW permission join, since IncludePermission is Not
        ' UserIsAdmin.
        Dim sql As String = GetEntryBaseSql(PortalID, IncludeExtension, IncludeRemarks, IncludeAttributes, Not UserIsAdmin, IncludeSubscription, ExtraFields)
        ' A blank WhereClause is replaced by a WHERE of its own, either the latest-version filter
        ' or 1=1, so the later AND clauses always have a WHERE to attach to.
        If WhereClause.Trim = "" Then
            If Not AllVersions Then
                sql &= " WHERE " & GetLatestVersionWhereClause()
            Else
                sql &= " WHERE 1=1"
            End If
        Else
            sql &= " " & WhereClause
            ' After a caller's WHERE, the latest-version filter is ANDed on. With AllVersions set,
            ' every stored version is returned.
            If Not AllVersions Then
                sql &= " AND " & GetLatestVersionWhereClause()
            End If
        End If
        ' Non-administrators see only entries they own or whose publish window includes the
        ' current time.
        If Not UserIsAdmin Then
            sql &= " AND " & GetPublishWindowClause()
        End If
        sql &= " AND e.PortalId=" & PortalID.ToString
        ' A positive collection id prepends statements that declare @BasePath and load that
        ' collection's Path. Rows are then kept only when their Path starts with it and has at
        ' least one more character. The underscore in LIKE matches exactly one character, so the
        ' collection itself is excluded and its descendants are kept. If no entry has that id,
        ' @BasePath is NULL and no row matches.
        If LimitToCollectionId > 0 Then
            sql = "DECLARE @BasePath VARCHAR(2000)" & vbCrLf &
                  "SELECT @BasePath = (SELECT [Path] FROM {databaseOwner}{objectQualifier}DMX_Entries WHERE EntryId=" & LimitToCollectionId.ToString & ")" & vbCrLf & _
                  sql
            sql &= " AND e.[Path] LIKE @BasePath+'_%'"
        End If
        ' OrderByClause may be Nothing or empty, in which case no ORDER BY is added.
        If Not String.IsNullOrEmpty(OrderByClause) Then
            sql &= " ORDER BY " & OrderByClause
        End If
        Return ExecuteSQL(sql, GetInputParameter("Locale", Locale), GetInputParameter("UserId", UserId))
    End Function

    ''' <summary>
    ''' Variant of GetEntriesByPortal restricted to one category through an inner join on the
    ''' entry-category link table. Here WhereClause must not start with WHERE: a non-blank value is
    ''' wrapped as AND (...) after the built-in conditions. OrderByClause must not be Nothing
    ''' because it is trimmed. PortalId, CategoryId, Locale and UserId are all bound as parameters.
    ''' </summary>
    Public Overrides Function GetEntriesByPortalAndCategory(PortalId As Integer, CategoryId As Integer, UserId As Integer, UserIsAdmin As Boolean, LimitToCollectionId As Integer, IncludeSubscription As Boolean, IncludeExtension As Boolean, IncludeRemarks As Boolean, IncludeAttributes As Boolean, IncludeFoldername As Boolean, AllVersions As Boolean, Locale As String, WhereClause As String, OrderByClause As String) As IDataReader
        Dim ExtraFields As String = ""
        If IncludeFoldername Then
            ExtraFields &= ", ISNULL((SELECT [Title] FROM {databaseOwner}{objectQualifier}DMX_EntriesML WHERE EntryId=e.CollectionId AND Locale=@Locale), (SELECT [Title] FROM {databaseOwner}{objectQualifier}DMX_Entries WHERE EntryId=e.CollectionId)) FolderTitle"
        End If
        Dim sql As String = GetEntryBaseSql(PortalId, IncludeExtension, IncludeRemarks, IncludeAttributes, Not UserIsAdmin, IncludeSubscription, ExtraFields)
        ' The category join must come after the base joins and before WHERE, because
        ' GetEntryBaseSql ends with its FROM and JOIN clauses.
        sql &= " INNER JOIN {databaseOwner}{objectQualifier}DMX_EntryCategories entcats ON e.EntryId=entcats.EntryId"
        sql &= " WHERE entcats.CategoryId=@CategoryId"
        If Not AllVersions Then
            sql &= " AND " & GetLatestVersionWhereClause()
        End If
        If Not UserIsAdmin Then
            sql &= " AND " & GetPublishWindowClause()
        End If
        sql &= " AND e.PortalId=@PortalId"
        ' Rows with no locale are kept alongside those for the requested locale.
        sql &= " AND (e.Locale IS NULL OR e.Locale=@Locale)"
        If WhereClause.Trim <> "" Then
            sql &= " AND (" & WhereClause & ")"
        End If
        ' Same collection limit as in GetEntriesByPortal: only the collection's descendants, not
        ' the collection itself.
        If LimitToCollectionId > 0 Then
            sql = "DECLARE @BasePath VARCHAR(2000)" & vbCrLf &
                  "SELECT @BasePath = (SELECT [Path] FROM {databaseOwner}{objectQualifier}DMX_Entries WHERE EntryId=" & LimitToCollectionId.ToString & ")" & vbCrLf & _
                  sql
            sql &= " AND e.[Path] LIKE @BasePath+'_%'"
        End If
        If OrderByClause.Trim <> "" Then
            sql &= " ORDER BY " & OrderByClause
        End If
        ' The complete SQL text is written to the log at Debug level before execution.
        LoggingController.LogMessage(PortalId, Nothing, Nothing, Services.Logging.SimpleLogger.Level.Debug, sql)
        Return ExecuteSQL(sql, GetInputParameter("Locale", Locale), GetInputParameter("CategoryId", CategoryId), GetInputParameter("UserId", UserId), GetInputParameter("PortalId", PortalId))
    End Function

#End Region

#Region "Search"
    ''' <summary>
    ''' Copies each row of SearchResults into the results table through BulkCopyReader, with
    ''' same-named source and target columns, and closes the reader afterwards. The rows carry their
    ''' own SearchId values.
    ''' </summary>
    Public Overrides Sub SearchAddResults(PortalId As Integer, SearchId As String, SearchResults As System.Data.IDataReader)
        BulkCopyReader("DMX_SearchResults", SearchResults, True, "SearchId=SearchId", "EntryId=EntryId", "Rank=Rank", "Extract=Extract", "Hits=Hits")
    End Sub
    Public Overrides Sub Search(portalId As Integer, locale As String, searchId As String, searchTerms As List(Of SearchTerm), inclusiveJoin As Boolean)
        If searchTerms.Count <> 0 Then
            For Each term As SearchTerm In searchTerms
                Dim Sql As String = ""
                ' The field name is compared in lower case, so Title and TITLE both take the title
                ' branch.
                Select Case term.Field.ToLower
                    Case "title"
                        ' String.Format fills in the portal id, owner, qualifier, the condition
                        ' from SearchCondition and the extract expression. The search id itself is
                        ' bound as @SearchId rather than formatted into the text. Title hits get
                        ' rank 0 and an extract in which the search string is wrapped in bold
                        ' tags.
                        Sql = String.Format("INSERT INTO {2}{3}DMX_SearchResults ([SearchId], [EntryId], [Rank], [Extract], [Hits]) " &
                                      "SELECT @SearchId AS SearchId, e.EntryId, 0 AS Rank, {5} AS Extract, 1 AS Hits " &
                                      "FROM {2}{3}DMX_fn_GetEntriesLocalized(@Locale) e " &
                                      "WHERE e.PortalId={0} AND ({4})", portalId, searchId, DatabaseOwner, ObjectQualifier, SearchCondition(term, "e.Title", False), SearchExtractReplace(term))
                    Case "remarks"
                        Sql = String.Format("INSERT INTO {2}{3}DMX_SearchResults ([SearchId], [EntryId], [Rank], [Extract], [Hits]) " &
                                      "SELECT @SearchId AS SearchId, e.EntryId, 0 AS Rank, {5} AS Extract, 1 AS Hits " &
                                      "FROM {2}{3}DMX_fn_GetEntriesLocalized(@Locale) e " &
                                      "WHERE e.PortalId={0} AND ({4})", portalId, searchId, DatabaseOwner, ObjectQualifier, SearchCondition(term, "e.Remarks", False), "''")
                    ' These three field names are used directly as column names on the localized
                    ' entries; for example, keywords searches e.keywords and builds its extract
                    ' from that column.
                    Case "author", "keywords", "originalfilename"
                        Sql = String.Format("INSERT INTO {2}{3}DMX_SearchResults ([SearchId], [EntryId], [Rank], [Extract], [Hits]) " &
                                      "SELECT @SearchId AS SearchId, e.EntryId, 0 AS Rank, {5} AS Extract, 1 AS Hits " &
                                      "FROM {2}{3}DMX_fn_GetEntriesLocalized(@Locale) e " &
                                      "WHERE e.PortalId={0} AND ({4})", portalId, searchId, DatabaseOwner, ObjectQualifier, SearchCondition(term, "e." & term.Field, False), SearchExtractReplace(term))
                    ' These fields produce no SQL, so Sql stays empty and the term is skipped
                    ' below.
                    Case "created", "modified", "owner"
                        'Ignore these
                    Case Else
                        'First find the ItemKey, Attributes will have been checked to exist
                        Sql = String.Format("INSERT INTO {2}{3}DMX_SearchResults ([SearchId], [EntryId], [Rank], [Extract], [Hits]) " &
                                      "SELECT @SearchId AS SearchId, ea.EntryId, 1 AS Rank, '{6}' AS Extract, 1 AS Hits " &
                                      "FROM {2}{3}DMX_Attributes a INNER JOIN {2}{3}DMX_EntryAttributes ea ON a.AttributeId=ea.AttributeId " &
                                      "WHERE a.PortalId={0} AND a.[Key]=@Key AND ({4})", portalId, searchId, DatabaseOwner, ObjectQualifier, SearchCondition(term, "ea.Value", False), term.Field, "''")
                End Select
                ' Every statement gets the same parameter groups, @Locale, @SearchId, @Key,
                ' @SearchString and the @TermN set, whether or not its text refers to them.
                If Sql <> "" Then
                    Dim parameters As New List(Of SqlParameter)
                    parameters.Add(GetInputParameter("Locale", locale))
                    parameters.Add(GetInputParameter("SearchId", searchId))
                    parameters.Add(GetInputParameterN("Key", term.Field))
                    parameters.Add(GetInputParameterN("SearchString", term.SearchString))
                    ' The @TermN parameters come from SearchTermParameters and must match the
                    ' names SearchCondition writes for the same term.
                    parameters.AddRange(SearchTermParameters(term))
                    SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.Text, Sql, parameters.ToArray())
                End If
            Next
        End If
    End Sub

    Private Function SearchExtractReplace(st As SearchTerm) As String
        Return String.Format("REPLACE(e.{0}, @SearchString, '<b>'+@SearchString+'</b>')", st.Field)
    End Function

    Private Function SearchTermParameters(st As SearchTerm) As List(Of SqlParameter)
        Dim params As New List(Of SqlParameter)
        Select Case st.Inclusion
            Case IncludeType.All, IncludeType.Any
                ' Split works on single spaces, so red car gives @Term0=red and @Term1=car. Two
                ' spaces in a row produce an empty term, and LIKE '%'+''+'%' matches any non-NULL
                ' value.
                Dim scs() As String = st.SearchString.Split(" "c)
                For i As Integer = 0 To scs.Length - 1
                    params.Add(GetInputParameterN("Term" & i.ToString, scs(i)))
                Next
            Case IncludeType.Exact, IncludeType.Without
                params.Add(GetInputParameterN("Term0", st.SearchString))
        End Select
        Return params
    End Function

    Private Function SearchCondition(st As SearchTerm, Field As String, Localized As Boolean) As String
        Select Case st.Inclusion
            ' All: each word must occur in the field, and the tests are joined with AND.
            Case IncludeType.All
                Dim sc As String = ""
                Dim scs() As String = st.SearchString.Split(" "c)
                For i As Integer = 0 To scs.Length - 1
                    Dim p As String = "@Term" & i.ToString
                    If Localized Then
                        sc = sc & String.Format(" AND ({0} LIKE '%'+{1}+'%' OR ISNULL({0}Localized,'') LIKE '%'+{1}+'%')", Field, p)
                    Else
                        sc = sc & String.Format(" AND ({0} LIKE '%'+{1}+'%')", Field, p)
                    End If
                Next
                ' Mid from position 6 drops the leading ' AND ', which is five characters. For red
                ' car on e.Title the result is (e.Title LIKE '%'+@Term0+'%') AND (e.Title LIKE
                ' '%'+@Term1+'%').
                Return Mid(sc, 6)
            ' Any: at least one word must occur, and the tests are joined with OR.
            Case IncludeType.Any
                Dim sc As String = ""
                Dim scs() As String = st.SearchString.Split(" "c)
                For i As Integer = 0 To scs.Length - 1
                    Dim p As String = "@Term" & i.ToString
                    If Localized Then
                        sc = sc & String.Format(" OR {0} LIKE '%'+{1}+'%' OR ISNULL({0}Localized,'') LIKE '%'+{1}+'%'", Field, p)
                    Else
                        sc = sc & String.Format(" OR {0} LIKE '%'+{1}+'%'", Field, p)
                    End If
                Next
                ' Mid from position 5 drops the leading ' OR ', giving e.Title LIKE '%'+@Term0+'%'
                ' OR e.Title LIKE '%'+@Term1+'%'. Search wraps the whole condition in parentheses,
                ' so the ORs stay together.
                Return Mid(sc, 5)
            ' Exact compares the whole search string for equality rather than as a substring.
            Case IncludeType.Exact
                If Localized Then
                    Return String.Format("{0} = @Term0 OR ISNULL({0}Localized,'') = @Term0", Field)
                Else
                    Return String.Format("{0} = @Term0", Field)
                End If
            ' Without keeps rows in which the whole search string does not occur. A NULL field
            ' makes NOT LIKE unknown, so such rows are not kept either.
            Case IncludeType.Without
                If Localized Then
                    Return String.Format("NOT ({0} LIKE '%'+@Term0+'%' OR ISNULL({0}Localized,'') LIKE '%'+@Term0+'%')", Field)
                Else
                    Return String.Format("NOT {0} LIKE '%'+@Term0+'%'", Field)
                End If
        End Select
        ' Any other inclusion value yields 1=1, which matches every row of the portal.
        Return "1=1"
    End Function
    ''' <summary>
    ''' Pages through the entries found for SearchId, and super users skip the permission join.
    ''' TotalRecs is ByRef and is computed only when the caller passes 0. A caller can therefore
    ''' pass back the count from the first page and avoid the COUNT query on later pages.
    ''' </summary>
    Public Overrides Function GetSearchResults(PortalId As Integer, User As Security.DMXUser, PermissionKey As String, SearchId As String, Locale As String, CategoryId As Integer, Sort As String, StartRowIndex As Integer, MaximumRows As Integer, ByRef TotalRecs As Integer) As IDataReader
        Dim sql As String = GetSearchResultsSql(PortalId, Not User.IsSuperUser)
        If TotalRecs = 0 Then
            ' The count wraps the unsorted query, so it counts the same rows the paged query
            ' numbers.
            TotalRecs = GetRowCount(sql, GetInputParameter("PortalId", PortalId), GetInputParameter("Locale", Locale), GetInputParameter("UserId", User.UserID), GetInputParameter("SearchId", SearchId), GetInputParameter("CategoryId", CategoryId))
        End If
        ' Logs the SQL at Debug level under the SQL application name.
        LoggingController.LogMessage(PortalId, Services.Logging.LogApplications.SQL, Nothing, Services.Logging.SimpleLogger.Level.Debug, "GetSearchResults SQL: {0}", sql)
        ' The five parameters are bound again for the paged query. Sort becomes the ROW_NUMBER
        ' ordering and must not be empty.
        Return PageRequestSql(sql, Sort, StartRowIndex, MaximumRows, GetInputParameter("PortalId", PortalId), GetInputParameter("Locale", Locale), GetInputParameter("UserId", User.UserID), GetInputParameter("SearchId", SearchId), GetInputParameter("CategoryId", CategoryId))
    End Function

    ''' <summary>
    ''' Counts the rows a query returns by wrapping it as a derived table. If the count fails it
    ''' returns -1, as ExecuteScalarInteger does.
    ''' </summary>
    Private Function GetRowCount(sql As String, ByVal ParamArray Params As IDataParameter()) As Integer
        sql = String.Format("SELECT COUNT(*) FROM ({0}) AS Tbl", sql)
        Return ExecuteScalarInteger(sql, Params)
    End Function

    ''' <summary>
    ''' Adds a row number to a query that starts with SELECT DISTINCT and returns only the requested
    ''' window of rows, ordered by that number.
    ''' </summary>
    Private Function PageRequestSql(sql As String, sort As String, StartRowIndex As Integer, MaximumRows As Integer, ByVal ParamArray Params As IDataParameter()) As IDataReader
        ' Substring(16) removes the leading SELECT DISTINCT and its trailing space, 16 characters,
        ' so ROW_NUMBER can be placed first. The query passed in must start with exactly that
        ' text, as GetEntryBaseSql produces.
        sql = "SELECT ROW_NUMBER() OVER (ORDER BY " & sort & ") RowNum, " & sql.Substring(16)
        ' The window covers RowNum StartRowIndex+1 through StartRowIndex+MaximumRows, so
        ' StartRowIndex 20 with MaximumRows 10 returns rows 21 to 30. A StartRowIndex of -1
        ' satisfies the first condition for every row, so all rows are returned.
        sql = String.Format("SELECT * FROM ({0}) AS Tbl WHERE ((RowNum BETWEEN (@StartRowIndex + 1) AND (@MaximumRows + @StartRowIndex)) OR @StartRowIndex = -1) OR (@StartRowIndex = -1 AND (RowNum-1) % @MaximumRows = 0) ORDER BY RowNum ASC", sql)
        ' The array is declared with upper bound Params.Length + 2. The two paging parameters take
        ' indexes 0 and 1, and the caller's parameters are copied from index 2.
        Dim NewParams(Params.Length + 2) As IDataParameter
        NewParams(0) = GetInputParameter("StartRowIndex", StartRowIndex)
        NewParams(1) = GetInputParameter("MaximumRows", MaximumRows)
        Params.CopyTo(NewParams, 2)
        Return ExecuteSQL(sql, NewParams)
    End Function

    Private Function GetSearchResultsSql(PortalId As Integer, secure As Boolean) As String
        Dim ExtraFields As String = ", sr.Rank, ISNULL(sr.Extract, '') AS Extract, sr.SearchId, sr.Hits" &
                            ", f.Title FolderTitle"
        ' This five-argument overload adds no subscription columns and no permission join of its
        ' own.
        Dim sql As String = GetEntryBaseSql(PortalId, True, True, True, ExtraFields)
        ' The DISTINCT form of the permission subquery is used here, so an entry reached through
        ' several roles joins only once.
        If secure Then
            sql &= " INNER JOIN "
            sql &= GetPermissionsClause(True)
            sql &= " perm ON perm.EntryId=e.EntryId"
        End If

        ' The category table is LEFT joined on the requested category only. The final filter then
        ' keeps matches, or every row when @CategoryId is -1.
        sql &= " INNER JOIN (SELECT * FROM {databaseOwner}{objectQualifier}DMX_SearchResults) sr ON sr.EntryId=e.EntryId" &
               " LEFT JOIN {databaseOwner}{objectQualifier}DMX_fn_GetEntriesLocalized(@Locale) f ON f.EntryId=e.CollectionId" &
               " LEFT JOIN {databaseOwner}{objectQualifier}DMX_EntryCategories ec ON ec.EntryId=e.EntryId AND ec.CategoryId=@CategoryId" &
               " WHERE e.PortalId=@PortalId"
        sql &= " AND " & GetLatestVersionWhereClause()
        sql &= " AND " & GetPublishWindowClause()
        sql &= " AND e.Deleted=0"
        sql &= " AND sr.SearchId=@SearchId"
        sql &= " AND (ec.CategoryId=@CategoryId OR @CategoryId=-1)"
        Return sql
    End Function

    ''' <summary>
    ''' Unpaged form: the same query with ORDER BY Sort appended, returning every match.
    ''' </summary>
    Public Overrides Function GetSearchResults(PortalId As Integer, User As Security.DMXUser, PermissionKey As String, SearchId As String, Locale As String, CategoryId As Integer, Sort As String) As IDataReader
        Dim sql As String = GetSearchResultsSql(PortalId, Not User.IsSuperUser)
        sql &= " ORDER BY " & Sort
        LoggingController.LogMessage(PortalId, Services.Logging.LogApplications.SQL, Nothing, Services.Logging.SimpleLogger.Level.Debug, "GetSearchResults SQL: {0}", sql)
        Return ExecuteSQL(sql, GetInputParameter("PortalId", PortalId), GetInputParameter("Locale", Locale), GetInputParameter("UserId", User.UserID), GetInputParameter("SearchId", SearchId), GetInputParameter("CategoryId", CategoryId))
    End Function

    ''' <summary>
    ''' Rows whose SearchId does not start with today's date in yyyyMMdd form are deleted, so search
    ''' ids are expected to begin with their day in that form.
    ''' </summary>
    Public Overrides Sub ClearOldSearchResults(searchId As String)
        'The second condition deletes everything with the search id
        Dim sql As String = "DELETE FROM {databaseOwner}{objectQualifier}DMX_SearchResults WHERE (NOT SearchId LIKE '" & DateTime.Now.ToString("yyyyMMdd") & "%') OR (SearchId = @SearchId)"
        Call ExecuteSQL(sql, GetInputParameter("SearchId", searchId))
    End Sub

#End Region

#Region "Platform statistics"
    ''' <summary>
    ''' Counts distinct portals that have at least one module whose desktop module has the name
    ''' written in the query. It joins the platform's Modules, Portals, ModuleDefinitions and
    ''' DesktopModules tables.
    ''' </summary>
    Overrides Function NumberOfDMXPortals() As Integer
        Dim sql As String = "SELECT COUNT (*) FROM (SELECT DISTINCT m.PortalID FROM"
        sql &= " {databaseOwner}{objectQualifier}Modules m INNER JOIN {databaseOwner}{objectQualifier}Portals p ON m.PortalId=p.PortalId"
        sql &= " INNER JOIN {databaseOwner}{objectQualifier}ModuleDefinitions md ON m.ModuleDefID=md.ModuleDefID"
        sql &= " INNER JOIN {databaseOwner}{objectQualifier}DesktopModules dtm ON md.DesktopModuleID=dtm.DesktopModuleID"
        sql &= " WHERE dtm.ModuleName='Welnovel\DMX') AS DMXPortals"
        sql = ReplaceParameters(sql)
        Return SqlHelper.ExecuteScalar(ConnectionString, CommandType.Text, sql)
    End Function
    ''' <summary>
    ''' Counts one row per document: a row is counted only when its EntryId equals its
    ''' LastVersionId, so older versions of the same document are not counted.
    ''' </summary>
    Overrides Function NumberOfDMXDocuments() As Integer
        Dim sql As String = "SELECT COUNT (*) FROM "
        sql &= " {databaseOwner}{objectQualifier}DMX_Entries e"
        sql &= " WHERE e.EntryId=e.LastVersionId"
        sql = ReplaceParameters(sql)
        Return SqlHelper.ExecuteScalar(ConnectionString, CommandType.Text, sql)
    End Function
    ''' <summary>
    ''' Returns the portal ids that the portal-count query above counts. ExecuteSQL is called
    ''' without parameters.
    ''' </summary>
    Overrides Function GetDMXPortals() As IDataReader
        Dim sql As String = "SELECT DISTINCT m.PortalID FROM"
        sql &= " {databaseOwner}{objectQualifier}Modules m INNER JOIN {databaseOwner}{objectQualifier}Portals p ON m.PortalId=p.PortalId"
        sql &= " INNER JOIN {databaseOwner}{objectQualifier}ModuleDefinitions md ON m.ModuleDefID=md.ModuleDefID"
        sql &= " INNER JOIN {databaseOwner}{objectQualifier}DesktopModules dtm ON md.DesktopModuleID=dtm.DesktopModuleID"
        sql &= " WHERE dtm.ModuleName='Welnovel\DMX'"
        sql = ReplaceParameters(sql)
        Return ExecuteSQL(sql)
    End Function

#End Region

#Region " Entry Storage "

    'Gets a full list of versions based on the LastVersionId
    Public Overrides Function GetVersionList(PortalId As Integer, LastVersionId As Integer, UserId As Integer, Locale As String, OnlyApproved As Boolean, OnlyPublished As Boolean) As IDataReader
        ' Lists every stored version of one document, newest first. It uses the permission join
        ' without subscription columns and keeps the portal's rows that share @LastVersionId.
        ' Optionally it keeps only versions approved or owned by @UserId, and only those inside
        ' their publish window.
        Dim sql As String = Nothing
        If sql Is Nothing Then
            sql = GetEntryBaseSql(PortalId, True, True, True, True, False)
            sql &= " WHERE e.PortalId=@PortalId"
            If OnlyApproved Then
                sql &= " AND (e.IsApproved=1 OR e.Owner=@UserId)"
            End If
            sql &= " AND e.LastVersionId=@LastVersionId"
            If OnlyPublished Then
                sql &= " AND " & GetPublishWindowClause()
            End If
            sql &= " AND (e.Locale IS NULL OR e.Locale=@Locale)"
            ' Sorted by Version descending, so the highest version number comes first.
            sql &= " ORDER BY e.Version DESC"
        End If
        Return ExecuteSQL(sql, GetInputParameter("PortalId", PortalId), GetInputParameter("LastVersionId", LastVersionId), GetInputParameter("UserId", UserId), GetInputParameter("Locale", Locale))
    End Function

    ''' <summary>
    ''' Replaces the entry's category links: delete all existing links, then insert one row per
    ''' category. The text contains no GO line, so ExecuteScript runs it as a single batch. An empty
    ''' list removes every link.
    ''' </summary>
    Public Overrides Sub SetEntryCategories(EntryId As Integer, Categories As List(Of CategoryInfo))
        Dim sql As String = "BEGIN" & vbCrLf
        sql &= "DECLARE @EntryId INT" & vbCrLf
        sql &= "SET @EntryId=" & EntryId.ToString & vbCrLf
        sql &= "DELETE FROM {databaseOwner}{objectQualifier}DMX_EntryCategories WHERE [EntryId] = @EntryId" & vbCrLf
        sql &= vbCrLf
        For Each Category As CategoryInfo In Categories
            sql &= "INSERT INTO {databaseOwner}{objectQualifier}DMX_EntryCategories ([EntryId],[CategoryId])" & vbCrLf
            sql &= "VALUES (@EntryId," & Category.CategoryId.ToString & ")" & vbCrLf
        Next
        sql &= "END" & vbCrLf
        ExecuteScript(sql)
    End Sub

    'Gets the given entries as xml
    Public Overrides Function GetEntryListAsXml(EntryList As String, PortalId As Integer, UserId As Integer, Locale As String, IncludeFullPath As Boolean) As String
        ' Returns the concatenated outer XML of each top-level node the procedure returns, with no
        ' enclosing root. Any failure is logged at Error level and yields an empty string.
        Dim xmlDoc As New StringBuilder
        Try
            Using connection As New SqlConnection(ConnectionString)
                ' EntryList and UserId are passed to the procedure as its two values, in that
                ' order.
                Using xmlReader As System.Xml.XmlReader = SqlHelper.ExecuteXmlReader(connection, DatabaseOwner & ObjectQualifier & "DMX_GetEntryListAsXml", EntryList, UserId)
                    xmlReader.MoveToContent()
                    ' ReadOuterXml moves the reader past the node it returns, so the loop ends
                    ' when the reader leaves the Interactive state at the end of the stream.
                    Do While xmlReader.ReadState = System.Xml.ReadState.Interactive
                        xmlDoc.Append(xmlReader.ReadOuterXml)
                    Loop
                End Using
            End Using
            Return xmlDoc.ToString
        Catch exc As Exception
            LoggingController.LogMessage(PortalId, Nothing, exc, Services.Logging.SimpleLogger.Level.Error, "GetEntryXML Error")
        End Try
        Return ""
    End Function

    'Gets the entries awaiting approval
    Public Overrides Function GetNonApprovedItems(PortalId As Integer, UserId As Integer, Locale As String) As IDataReader
        ' Returns the portal's unapproved entries in the requested locale or with no locale,
        ' limited to those the user may approve.
        Dim sql As String = Nothing
        If sql Is Nothing Then
            sql = GetEntryBaseSql(PortalId, True, True, True, True, True)
            sql &= " WHERE e.PortalId=@PortalId"
            sql &= " AND e.IsApproved=0"
            sql &= " AND (e.Locale IS NULL OR e.Locale=@Locale)"

        End If
        ' The permission subquery from GetPermissionsClause filters on the literal 'VIEW'.
        ' Replacing it with 'APPROVE' makes the join test approval grants instead. Any other
        ' occurrence of the quoted text 'VIEW' in the SQL would be replaced as well.
        sql = sql.Replace("'VIEW'", "'APPROVE'")
        Return ExecuteSQL(sql, GetInputParameter("PortalId", PortalId), GetInputParameter("UserId", UserId), GetInputParameter("Locale", Locale))
    End Function

    'Gets the entries of the given owner awaiting approval
    Public Overrides Function GetNonApprovedOwnedItems(PortalId As Integer, UserId As Integer, Locale As String) As IDataReader
        ' Returns unapproved entries owned by @UserId; the VIEW permission join still applies.
        Dim sql As String = Nothing
        If sql Is Nothing Then
            sql = GetEntryBaseSql(PortalId, True, True, True, True, True)
            sql &= " WHERE e.PortalId=@PortalId"
            sql &= " AND e.IsApproved=0"
            sql &= " AND e.Owner=@UserId"
            sql &= " AND (e.Locale IS NULL OR e.Locale=@Locale)"
        End If
        Return ExecuteSQL(sql, GetInputParameter("PortalId", PortalId), GetInputParameter("UserId", UserId), GetInputParameter("Locale", Locale))
    End Function

    'Gets a full list of subscriptions of the current user
    Public Overrides Function GetSubscribedItems(PortalId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String) As IDataReader
        ' Returns the user's subscribed entries. Administrators skip the permission join and the
        ' deleted and publish filters.
        Dim sql As String = GetEntryBaseSql(PortalId, True, True, True, Not UserIsAdmin, True)
        ' The inner join on the subscription table keeps only entries the user subscribed to. The
        ' LEFT JOIN from GetEntryBaseSql still supplies the Subscribed and Changed flags.
        sql &= " INNER JOIN {databaseOwner}{objectQualifier}DMX_Subscriptions subs ON (e.EntryID=subs.EntryID AND subs.UserID=@UserId)"
        sql &= " WHERE e.PortalId=@PortalId"
        If Not UserIsAdmin Then
            ' A NULL Deleted value counts as not deleted.
            sql &= " AND (e.Deleted=0 OR e.Deleted IS NULL)"
            sql &= " AND " & GetPublishWindowClause()
        End If
        sql &= " AND " & GetLatestVersionWhereClause()
        sql &= " AND (e.Locale IS NULL OR e.Locale=@Locale)"
        Return ExecuteSQL(sql, GetInputParameter("PortalId", PortalId), GetInputParameter("UserId", UserId), GetInputParameter("Locale", Locale))
    End Function

    'Gets the collections within the given CollectionId
    Public Overrides Function GetSubCollections(PortalId As Integer, CollectionId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String) As IDataReader
        ' Returns the direct child collections of CollectionId: rows whose EntryType begins with
        ' Collection, latest versions only, sorted by Title. Non-administrators also get the
        ' permission, deleted and publish filters.
        Dim sql As String = GetEntryBaseSql(PortalId, True, True, True, Not UserIsAdmin, True)
        sql &= " WHERE e.CollectionId=@CollectionId"
        sql &= " AND " & GetLatestVersionWhereClause()
        If Not UserIsAdmin Then
            sql &= " AND (e.Deleted=0 OR e.Deleted IS NULL)"
            sql &= " AND " & GetPublishWindowClause()
        End If
        sql &= " AND e.EntryType LIKE 'Collection%'"
        sql &= " AND e.PortalId=@PortalId"
        sql &= " AND (e.Locale IS NULL OR e.Locale=@Locale)"
        sql &= " ORDER BY Title"
        Return ExecuteSQL(sql, GetInputParameter("PortalId", PortalId), GetInputParameter("CollectionId", CollectionId), GetInputParameter("UserId", UserId), GetInputParameter("Locale", Locale))
    End Function

    ''' <summary>
    ''' Reads a path from a database function and returns the first column of the first row. Three
    ''' cases return an empty string through the empty Catch or the fall-through: no row, a failing
    ''' query, or a Nothing reader from ExecuteSQL, whose Read call then throws.
    ''' </summary>
    Public Overrides Function GetEntryFullPath(EntryId As Integer, PortalId As Integer, Locale As String) As String
        Dim sql As String = "SELECT {databaseOwner}{objectQualifier}DMX_fn_GetPath(@EntryId, @PortalId, @Locale) AS FullPath"
        Try
            Using reader As IDataReader = ExecuteSQL(sql, GetInputParameter("EntryId", EntryId), GetInputParameter("PortalId", PortalId), GetInputParameter("Locale", Locale))
                If reader.Read Then
                    Return reader(0)
                End If
            End Using
        Catch exc As Exception

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Same as GetEntryFullPath, with the path passed through the URL-encoding function in the same
    ''' statement.
    ''' </summary>
    Public Overrides Function GetEntryUrlEncodedFullPath(EntryId As Integer, PortalId As Integer, Locale As String) As String
        Dim sql As String = "SELECT {databaseOwner}{objectQualifier}DMX_fn_UrlEncode({databaseOwner}{objectQualifier}DMX_fn_GetPath(@EntryId, @PortalId, @Locale)) AS FullPath"
        Try
            Using reader As IDataReader = ExecuteSQL(sql, GetInputParameter("EntryId", EntryId), GetInputParameter("PortalId", PortalId), GetInputParameter("Locale", Locale))
                If reader.Read Then
                    Return reader(0)
                End If
            End Using

        Catch exc As Exception

        End Try
        Return ""
    End Function

    Public Overrides Function GetModuleInstances(DesktopModuleName As String) As IDataReader
        ' Lists every page and instance of the named desktop module. Table names are concatenated
        ' from DatabaseOwner and ObjectQualifier directly rather than through placeholders.
        ' Description joins the tab name and module title, for example Home: Documents.
        Dim sql As String = "SELECT t.TabID, t.TabName, m.ModuleId, m.ModuleTitle, t.TabName+': '+m.ModuleTitle AS Description FROM " & DatabaseOwner & ObjectQualifier & "Modules m"
        sql &= " INNER JOIN " & DatabaseOwner & ObjectQualifier & "TabModules tm ON m.ModuleId=tm.ModuleId"
        sql &= " INNER JOIN " & DatabaseOwner & ObjectQualifier & "ModuleDefinitions md ON m.ModuleDefId=md.ModuleDefID"
        sql &= " INNER JOIN " & DatabaseOwner & ObjectQualifier & "DesktopModules dm ON md.DesktopModuleId=dm.DesktopModuleId"
        sql &= " INNER JOIN " & DatabaseOwner & ObjectQualifier & "Tabs t ON t.TabID=tm.TabID"
        sql &= " WHERE dm.ModuleName=@ModuleName"
        Return ExecuteSQL(sql, GetInputParameterN("ModuleName", DesktopModuleName))
    End Function

    Public Overrides Function GetModuleTabId(ModuleId As Integer) As Integer
        ' ExecuteScalar returns the first column of the first row, which is TabID. A module on
        ' several tabs yields whichever row the server returns first. A module on none yields
        ' Nothing, which converts to 0.
        Dim sql As String = "SELECT t.TabID, m.ModuleId FROM " & DatabaseOwner & ObjectQualifier & "Modules m"
        sql &= " INNER JOIN " & DatabaseOwner & ObjectQualifier & "TabModules tm ON m.ModuleId=tm.ModuleId"
        sql &= " INNER JOIN " & DatabaseOwner & ObjectQualifier & "Tabs t ON t.TabID=tm.TabID"
        sql &= " WHERE m.ModuleId=" & ModuleId
        Return SqlHelper.ExecuteScalar(ConnectionString, CommandType.Text, sql)
    End Function

    ''' <summary>
    ''' Returns a collection's contents from the cached collection query, with deleted entries
    ''' removed unless IncludeDeleted is set.
    ''' </summary>
    Public Overrides Function GetCollectionContents(PortalId As Integer, CollectionId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String, IncludeDeleted As Boolean) As IDataReader
        Dim sql As String = GetCollectionBaseSql(PortalId, UserIsAdmin)
        If Not IncludeDeleted Then
            sql &= " AND e.Deleted=0"
        End If
        Return ExecuteSQL(sql, GetInputParameter("PortalId", PortalId), GetInputParameter("CollectionId", CollectionId), GetInputParameter("UserId", UserId), GetInputParameter("Locale", Locale))
    End Function

    ''' <summary>
    ''' Adds optional deleted and hidden filters and a sort to the cached collection query.
    ''' </summary>
    Public Overrides Function GetCollectionContents(PortalId As Integer, CollectionId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String, IncludeDeleted As Boolean, IncludeHidden As Boolean, Sort As String) As IDataReader
        Dim sql As String = GetCollectionBaseSql(PortalId, UserIsAdmin)
        If Not IncludeDeleted Then
            sql &= " AND e.Deleted=0"
        End If
        If Not IncludeHidden Then
            sql &= " AND e.Hidden=0"
        End If
        ' Sort may already start with ORDER BY, in any letter case; otherwise the keyword is
        ' added, so Title and ORDER BY Title give the same text. Sort must not be Nothing.
        Sort = Sort.Trim
        If Sort <> "" Then
            If Sort.ToLower.StartsWith("order by") Then
                sql &= " " & Sort
            Else
                sql &= " ORDER BY " & Sort
            End If
        End If
        Return ExecuteSQL(sql, GetInputParameter("PortalId", PortalId), GetInputParameter("CollectionId", CollectionId), GetInputParameter("UserId", UserId), GetInputParameter("Locale", Locale))
    End Function

    ''' <summary>
    ''' Returns the base query for a collection's contents, cached per portal and per administrator
    ''' flag. Callers append further AND filters, so the text always ends inside its WHERE clause.
    ''' </summary>
    Public Function GetCollectionBaseSql(PortalId As Integer, UserIsAdmin As Boolean) As String
        ' Key example: portal 0 gives CollectionBaseSqlAdmin0 for administrators and
        ' CollectionBaseSql0 otherwise.
        Dim sql As String = "CollectionBaseSql" & IIf(UserIsAdmin, "Admin", "") & PortalId.ToString
        Dim Contents As String = Nothing
        ' Any failure while reading the cache is treated as a miss.
        Try
            Contents = DataCache.GetCache(sql)
        Catch
        End Try
        If Contents Is Nothing Then
            Contents = GetEntryBaseSql(PortalId, True, True, True, Not UserIsAdmin, True)
            Contents &= " WHERE e.CollectionId=@CollectionId"
            ' Non-administrators see the latest approved or own version within its publish window.
            ' Administrators see the row whose EntryId equals LastVersionId, with no publish
            ' filter.
            If Not UserIsAdmin Then
                Contents &= " AND " & GetLatestVersionWhereClause()
                Contents &= " AND " & GetPublishWindowClause()
            Else
                Contents &= " AND e.EntryId=e.LastVersionId"
            End If
            Contents &= " AND e.PortalId=@PortalId"
            If Not UserIsAdmin Then
                Contents &= " AND (e.Deleted=0 OR e.Deleted IS NULL)"
            End If
            ' Because the text is cached, it keeps the attribute columns GetEntryBaseSql produced
            ' when it was first built.
            DataCache.SetCache(sql, Contents)
        End If
        Return Contents
    End Function

    ''' <summary>
    ''' Overload without extra fields.
    ''' </summary>
    Public Function GetEntryBaseSql(PortalId As Integer, IncludeExtension As Boolean, IncludeRemarks As Boolean, IncludeAttributes As Boolean, IncludePermission As Boolean, IncludeSubscription As Boolean) As String
        Return GetEntryBaseSql(PortalId, IncludeExtension, IncludeRemarks, IncludeAttributes, IncludePermission, IncludeSubscription, "")
    End Function
    ''' <summary>
    ''' Adds optional subscription columns and the VIEW permission join to the basic entry query.
    ''' The permission subquery is not DISTINCT here; the outer SELECT DISTINCT from the basic query
    ''' collapses duplicate rows instead.
    ''' </summary>
    Public Function GetEntryBaseSql(PortalId As Integer, IncludeExtension As Boolean, IncludeRemarks As Boolean, IncludeAttributes As Boolean, IncludePermission As Boolean, IncludeSubscription As Boolean, ExtraFields As String) As String
        Dim sql As String = ""
        If IncludeSubscription Then
            ' Subscribed is 1 when the left join found a subscription row for @UserId and the
            ' entry. A missing row gives NULL, which fails the comparison and yields 0.
            Dim SubscriptionFields As String = ", CAST (CASE WHEN UserSubs.EntryId > -1 THEN 1 ELSE 0 END AS BIT) AS Subscribed"
            ' Changed is 1 when the user's last access comes before the entry's LastModified.
            SubscriptionFields &= ", CAST (CASE WHEN UserSubs.LastAccess < e.LastModified THEN 1 ELSE 0 END AS BIT) AS Changed"
            sql = GetEntryBaseSql(PortalId, IncludeExtension, IncludeRemarks, IncludeAttributes, SubscriptionFields & ExtraFields)
            ' The join refers to @UserId, so the caller must bind it.
            sql &= " LEFT JOIN {databaseOwner}{objectQualifier}DMX_Subscriptions UserSubs ON UserSubs.UserId=@UserId AND UserSubs.EntryId=e.EntryId"
        Else
            sql = GetEntryBaseSql(PortalId, IncludeExtension, IncludeRemarks, IncludeAttributes, ExtraFields)
        End If
        ' The inner join drops every entry without a matching VIEW grant for @UserId.
        If IncludePermission Then
            sql &= " INNER JOIN "
            sql &= GetPermissionsClause(False)
            sql &= " perm ON perm.EntryId=e.EntryId"
        End If
        Return sql
    End Function

    ''' <summary>
    ''' Overload without extra fields.
    ''' </summary>
    Public Function GetEntryBaseSql(PortalId As Integer, IncludeExtension As Boolean, IncludeRemarks As Boolean, IncludeAttributes As Boolean) As String
        Return GetEntryBaseSql(PortalId, IncludeExtension, IncludeRemarks, IncludeAttributes, "")
    End Function

    Public Function GetEntryBaseSql(PortalId As Integer, IncludeExtension As Boolean, IncludeRemarks As Boolean, IncludeAttributes As Boolean, ExtraFields As String) As String
        ' Key example: portal 3 with True, False, True gives EntryBaseSql3TrueFalseTrue.
        ' ExtraFields is not part of the key.
        Dim cacheKey As String = "EntryBaseSql" & PortalId.ToString & IncludeExtension.ToString & IncludeRemarks.ToString & IncludeAttributes.ToString
        Dim sql As String = Nothing
        Try
            sql = DataCache.GetCache(cacheKey)
        Catch
        End Try
        If sql Is Nothing Then
            sql &= " CAST(CASE WHEN (PATINDEX('Collection%',e.EntryType)>0) THEN 1 ELSE 0 END AS BIT) AS IsCollection,"
            sql = ""
            Dim joins As String = ""
            If IncludeAttributes Then
                ' Reads all of the portal's attributes, with an empty locale, to build the
                ' columns.
                Using dr As IDataReader = GetAttributesByPortal(PortalId, "")
                    While dr.Read
                        ' An attribute row that fails to read or convert is skipped without
                        ' affecting the others.
                        Try
                            Dim AttributeId As Integer = dr("AttributeId")
                            Dim AttributeName As String = Globals.GetAString(dr("Key"))
                            ' An attribute without a Key is named att plus its id, for example
                            ' att12.
                            If AttributeName = "" Then AttributeName = "att" & AttributeId.ToString
                            ' Each attribute gets its own alias eaN, so several attribute values
                            ' can be joined onto the same entry row. Attribute 7 keyed Color
                            ' yields ,ea7.Value [Color].
                            sql &= ",ea" & AttributeId.ToString & ".Value [" & AttributeName & "]"
                            ' LEFT OUTER JOIN keeps entries that have no value for the attribute;
                            ' the column is then NULL.
                            joins &= " LEFT OUTER JOIN {databaseOwner}{objectQualifier}DMX_EntryAttributes ea" & AttributeId.ToString & " ON ea" & AttributeId.ToString & ".EntryId=e.EntryId AND ea" & AttributeId.ToString & ".AttributeId=" & AttributeId.ToString
                        Catch exc As Exception
                        End Try
                    End While
                End Using
            End If
            ' The FROM clause follows the attribute columns and the joins follow the FROM, so
            ' callers can append further JOINs before their WHERE.
            sql &= " FROM {databaseOwner}{objectQualifier}DMX_fn_GetEntriesLocalized(@Locale) e"
            sql &= joins
            ' The cached text fixes the attribute columns; an attribute added later is included
            ' only after this key is rebuilt.
            DataCache.SetCache(cacheKey, sql)
        End If
        Return "SELECT DISTINCT e.*" & ExtraFields & sql
    End Function

    ''' <summary>
    ''' Passes -1 as CollectionId, so no collection restriction is applied.
    ''' </summary>
    Public Overrides Function GetCategoryContents(PortalId As Integer, CategoryId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String, IncludeDeleted As Boolean, Sort As String) As IDataReader
        Return GetCategoryContents(PortalId, CategoryId, UserId, UserIsAdmin, Locale, IncludeDeleted, Sort, -1)
    End Function
    ''' <summary>
    ''' Returns entries linked to a category. Administrators get the query without the permission
    ''' join, and everyone else gets it with the join. A positive CollectionId restricts the result
    ''' to that collection's Path prefix.
    ''' </summary>
    Public Overrides Function GetCategoryContents(PortalId As Integer, CategoryId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String, IncludeDeleted As Boolean, Sort As String, CollectionId As Integer) As IDataReader
        Dim sql As String = ""
        If UserIsAdmin Then
            'Need to bypass the permissions here
            sql = GetCategoryBaseSql(PortalId, False)
        Else
            'Need to apply the permissions here
            sql = GetCategoryBaseSql(PortalId, True)
        End If
        If Not IncludeDeleted Then
            sql &= " AND e.Deleted=0"
        End If
        Dim CollectionPath As String = ""
        ' The collection's own Path is read with an empty locale. If no row comes back, neither
        ' the filter nor @Path is added.
        If CollectionId > 0 Then
            Using entry As IDataReader = GetEntry(CollectionId, "")
                If entry.Read Then
                    CollectionPath = entry("Path")
                    ' Unlike the @BasePath filter in GetEntriesByPortal, this LIKE has no
                    ' underscore, so the collection itself matches as well as its descendants.
                    sql &= " AND e.Path LIKE @Path+'%'"
                End If
            End Using
        End If
        Sort = Sort.Trim
        If Sort <> "" Then
            If Sort.ToLower.StartsWith("order by") Then
                sql &= " " & Sort
            Else
                sql &= " ORDER BY " & Sort
            End If
        End If
        ' @Path is bound only when the filter was added, which keeps the parameter list in step
        ' with the SQL text.
        If CollectionPath <> "" Then
            Return ExecuteSQL(sql, GetInputParameter("PortalId", PortalId), GetInputParameter("CategoryId", CategoryId), GetInputParameter("UserId", UserId), GetInputParameter("Locale", Locale), GetInputParameter("Path", CollectionPath))
        Else
            Return ExecuteSQL(sql, GetInputParameter("PortalId", PortalId), GetInputParameter("CategoryId", CategoryId), GetInputParameter("UserId", UserId), GetInputParameter("Locale", Locale))
        End If
    End Function

    ''' <summary>
    ''' Cached category query. It combines the entry base with attributes and subscription columns,
    ''' an optional permission join, and the category link join. It adds the latest-version and
    ''' publish filters and the portal and locale conditions. Callers append AND clauses and a sort.
    ''' </summary>
    Public Function GetCategoryBaseSql(PortalId As Integer, IncludePermissions As Boolean) As String
        ' Key example: portal 2 with permissions gives CategoryBaseSql2-True.
        Dim cacheKey As String = "CategoryBaseSql" & PortalId.ToString & "-" & IncludePermissions.ToString
        Dim Results As String = Nothing
        Try
            Results = DataCache.GetCache(cacheKey)
        Catch
        End Try
        If Results Is Nothing Then
            Results = GetEntryBaseSql(PortalId, True, True, True, IncludePermissions, True)
            Results &= " INNER JOIN {databaseOwner}{objectQualifier}DMX_EntryCategories entcats ON e.EntryId=entcats.EntryId"
            Results &= " WHERE entcats.CategoryId=@CategoryId"
            Results &= " AND " & GetLatestVersionWhereClause()
            ' The publish window applies to administrators too, because it is part of the cached
            ' text for both variants.
            Results &= " AND " & GetPublishWindowClause()
            Results &= " AND e.PortalId=@PortalId"
            Results &= " AND (e.Locale IS NULL OR e.Locale=@Locale)"
            DataCache.SetCache(cacheKey, Results)
        End If
        Return Results
    End Function

    ''' <summary>
    ''' Lists live instances of a module definition on one portal's pages. The module title is read
    ''' from Modules for platform versions before 05.02.03 and from TabModules otherwise.
    ''' </summary>
    Public Overrides Function GetModuleInstancesByDefinition(PortalId As Integer, ModuleName As String) As IDataReader
        Dim sql As String = ""
        ' The comparison is ordinal on zero-padded strings, so each two-digit part compares in
        ' numeric order.
        If Globals.DNNVersionAsString < "05.02.03" Then
            sql = "SELECT m.ModuleId, m.ModuleTitle, t.TabID, t.TabName"
        Else
            sql = "SELECT m.ModuleId, tm.ModuleTitle, t.TabID, t.TabName"
        End If
        sql &= " FROM {databaseOwner}{objectQualifier}Modules m INNER JOIN {databaseOwner}{objectQualifier}ModuleDefinitions md ON m.ModuleDefID=md.ModuleDefID"
        sql &= " INNER JOIN {databaseOwner}{objectQualifier}TabModules tm ON tm.ModuleID=m.ModuleID"
        sql &= " INNER JOIN {databaseOwner}{objectQualifier}DesktopModules dm ON dm.DesktopModuleID=md.DesktopModuleID"
        sql &= " INNER JOIN {databaseOwner}{objectQualifier}Tabs t ON tm.TabID=t.TabID"
        sql &= " WHERE dm.ModuleName=@ModuleName"
        ' PortalId is written into the text, while the module name is bound as NVarChar.
        sql &= " AND m.PortalId=" & PortalId.ToString
        sql &= " AND m.IsDeleted=0"
        Return ExecuteSQL(sql, GetInputParameterN("ModuleName", ModuleName))
    End Function

    ''' <summary>
    ''' Inserts each row of the reader into the table, with one INSERT per row through a separate
    ''' SqlHelper call. Each mapping has the form source=target: the target names the column, and
    ''' the source names both the reader column and the SQL parameter. A Nothing reader does
    ''' nothing.
    ''' </summary>
    Public Overrides Sub BulkCopyReader(tableName As String, reader As IDataReader, closeReader As Boolean, ByVal ParamArray mappings() As String)
        If reader IsNot Nothing Then
            ' For SearchId=SearchId, IndexOf finds '=' at index 8. Mid from position 10 gives
            ' SearchId as the column, and Left up to index 8 gives @SearchId as the value
            ' placeholder.
            Dim sql As String = "INSERT INTO " & DatabaseOwner & ObjectQualifier & tableName & " ([" & String.Join("], [", mappings.Select(Function(m) Mid(m, m.IndexOf("="c) + 2))) & "]) VALUES (@" & String.Join(", @", mappings.Select(Function(m) Left(m, m.IndexOf("="c)))) & ")"
            While reader.Read()
                ' Each parameter's value is read from the reader column named by the source part
                ' of the mapping.
                SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.Text, sql, mappings.Select(Function(m) New SqlParameter(Left(m, m.IndexOf("="c)), reader(Left(m, m.IndexOf("="c))))).ToArray())
            End While
            ' When closeReader is False, the caller keeps ownership of the reader and must close
            ' it.
            If closeReader Then
                reader.Close()
                reader.Dispose()
            End If
        End If
    End Sub

#End Region

#Region " SQL "

    Public Function GetPublishWindowClause() As String
        Return "(e.Owner=@UserId OR (e.PublishFrom <= GETDATE() AND e.PublishTo >= GETDATE()))"
    End Function

    Public Function GetLatestVersionWhereClause() As String
        Return "(e.Version=(SELECT MAX(Version) FROM {databaseOwner}{objectQualifier}DMX_Entries e2 WHERE e2.LastVersionId=e.LastVersionId AND (e2.IsApproved=1 OR e2.Owner=@UserId)))"
    End Function

    ''' <summary>
    ''' Returns a parenthesised derived table of the EntryIds the user may view, meant to be aliased
    ''' perm and inner-joined on EntryId. Setting distinct adds DISTINCT, so an entry granted
    ''' several ways appears once.
    ''' </summary>
    Public Function GetPermissionsClause(distinct As Boolean) As String
        Dim sql As String = "(SELECT "
        If distinct Then
            sql &= "DISTINCT "
        End If
        ' Grant rows are those with UserId equal to @UserId or to -10. The left join finds the
        ' user's roles whose EffectiveDate has passed and whose ExpiryDate has not yet come; a
        ' missing date counts as already effective or never expiring. A row passes if it belongs
        ' to the user, or its role is one of the user's active roles. It also passes if its RoleId
        ' is -1, or if the user is -1 and the RoleId is -3.
        sql &= "ep.EntryId" &
               " FROM" &
               " (SELECT * FROM {databaseOwner}{objectQualifier}DMX_EntryPermissions WHERE UserId=@UserId OR UserId=-10) ep INNER JOIN {databaseOwner}{objectQualifier}DMX_Permissions pt ON pt.PermissionId=ep.PermissionId AND pt.PermissionKey='VIEW'" &
               " LEFT JOIN" &
               " (SELECT ur.UserID, ur.RoleId FROM {databaseOwner}{objectQualifier}UserRoles ur WHERE ISNULL(ur.EffectiveDate, DATEADD(day, -1, GETDATE())) < GETDATE()" &
               "  AND ISNULL(ur.ExpiryDate, DATEADD(day, 1, GETDATE())) > GETDATE()" &
               " AND ur.UserId=@UserId) r ON r.RoleId=ep.RoleId AND r.UserId=@UserId" &
               " WHERE (ep.UserId=@UserId OR NOT r.UserId IS NULL OR ep.RoleId=-1 OR (@UserId=-1 AND ep.RoleId=-3)))"
        Return sql
    End Function

#End Region

End Class
End Namespace
