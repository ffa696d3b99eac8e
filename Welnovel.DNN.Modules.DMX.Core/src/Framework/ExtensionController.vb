' Static helpers that read and write extension records through Data.DataProvider and build cached,
' filtered views of a portal's extensions. GetExtensions is the core. It loads every extension of
' a portal into a DataTable and adds computed CanExecute and CompositeCommand columns plus a
' localized Name column. It caches the table as schema-bearing XML per portal and user, then
' applies row filters for entry type, key pattern and permissions. GetExtensionList and
' GetEntryTypeList filter that view further, and GetExtensionList and GetAllTypeControls cache
' their own hashtables. EnsureExtension and EnsureAttribute insert a record only when a lookup by
' key finds none.
Imports System.IO
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Services.Cache
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Security

Namespace Framework
Public Class ExtensionController

    ''' <summary>
    ''' EnsureExtension treats a Nothing result from this lookup as meaning no extension exists for
    ''' this key and portal.
    ''' </summary>
    Public Shared Function GetExtension(ExtensionKey As String, PortalId As Int32) As ExtensionInfo

        Return DotNetNuke.Common.Utilities.CBO.FillObject(Of ExtensionInfo)(Data.DataProvider.Instance().GetExtension(ExtensionKey, PortalId))

    End Function
    ''' <summary>
    ''' The arguments are positional and must stay in the data provider's order; UpdateExtension
    ''' passes exactly the same sequence.
    ''' </summary>
    Public Shared Sub AddExtension(objExtension As ExtensionInfo)
        Dim objResult As Int32
        Data.DataProvider.Instance().AddExtension(objExtension.PortalId, objExtension.AccessRights, objExtension.Addon, objExtension.ControlToLoad, objExtension.Custom, objExtension.DownloadUrl, objExtension.EditControl, objExtension.EntryTypes, objExtension.ExtensionKey, objExtension.Icon16, objExtension.Icon32, objExtension.IsPrivate, objExtension.MimeType, objExtension.NodePattern, objExtension.ResourceFile, objExtension.SettingsControl, objExtension.ViewByDefault, objExtension.ViewControl)

    End Sub
    Public Shared Sub UpdateExtension(objExtension As ExtensionInfo)

        Data.DataProvider.Instance().UpdateExtension(objExtension.PortalId, objExtension.AccessRights, objExtension.Addon, objExtension.ControlToLoad, objExtension.Custom, objExtension.DownloadUrl, objExtension.EditControl, objExtension.EntryTypes, objExtension.ExtensionKey, objExtension.Icon16, objExtension.Icon32, objExtension.IsPrivate, objExtension.MimeType, objExtension.NodePattern, objExtension.ResourceFile, objExtension.SettingsControl, objExtension.ViewByDefault, objExtension.ViewControl)

    End Sub
    ''' <summary>
    ''' An extension is identified by the key and portal pair, the same pair GetExtension looks up.
    ''' </summary>
    Public Shared Sub DeleteExtension(ExtensionKey As String, PortalId As Int32)

        Data.DataProvider.Instance().DeleteExtension(ExtensionKey, PortalId)

    End Sub
    ''' <summary>
    ''' CBO.FillCollection returns an untyped ArrayList whose items are ExtensionInfo objects.
    ''' </summary>
    Public Shared Function GetExtensionsByAddon(AddonKey As String) As ArrayList

        Return CBO.FillCollection(Data.DataProvider.Instance().GetExtensionsByAddon(AddonKey), GetType(ExtensionInfo))

    End Function
    Public Shared Function GetExtensionsByPortal(PortalID As Int32) As ArrayList

        Return CBO.FillCollection(Data.DataProvider.Instance().GetExtensionsByPortal(PortalID), GetType(ExtensionInfo))

    End Function
    ''' <summary>
    ''' Returns a hashtable that maps display names to command values. The cache key includes every
    ''' argument and the lowercased UI culture, because both the matched rows and the localized
    ''' names depend on them.
    ''' </summary>
    Public Shared Function GetExtensionList(PortalId As Int32, UserId As Int32, ExtensionPattern As String, Optional ByVal IncludeAddonInValue As Boolean = False, Optional ByVal IncludePrivateForAddon As String = Nothing) As Hashtable
        Dim CacheKey As String = "CommandsPortal" & PortalId & "User" & UserId.ToString() & "Type" & ExtensionPattern & "InclAddon" & IncludeAddonInValue.ToString() & "Private" & IncludePrivateForAddon & "Locale" & System.Threading.Thread.CurrentThread.CurrentUICulture.ToString().ToLower()
        Dim objPortals As Hashtable = Nothing
        Dim objCache As Object
        Dim doExtensions As DataView
        Dim SearchCommand As String
        Dim secAddCommand As String = "True"

        ' A missing or unreadable cache entry, including one that is not a Hashtable, is swallowed
        ' so the list is rebuilt below.
        Try
            objCache = CachingProvider.Instance().GetItem(CacheKey)
            objPortals = CType(objCache, Hashtable)
        Catch ex As Exception

        End Try

        If objPortals Is Nothing Then
            ' GetExtensions returns a new DataView on each call, so setting RowFilter on it below
            ' does not affect other callers.
            doExtensions = GetExtensions(PortalId, UserId)
            objPortals = New Hashtable

            ' Patterns are separated by semicolons and joined with OR. For "Command.%;Tool.%",
            ' Mid(…,5) drops the leading " OR ", giving "(ExtensionKey LIKE 'Command.%' OR
            ' ExtensionKey LIKE 'Tool.%') AND CanExecute AND IsPrivate=0".
            Dim ExtPatterns As String() = ExtensionPattern.Split(";")
            SearchCommand = ""
            For Each sPattern As String In ExtPatterns
                SearchCommand = SearchCommand & " OR ExtensionKey LIKE '" & sPattern.Replace("'", "''") & "'"
            Next
            SearchCommand = "(" & Mid(SearchCommand, 5) & ") AND CanExecute"
            ' Nothing excludes all private extensions; an addon pattern admits the private ones of
            ' matching addons.
            If IncludePrivateForAddon Is Nothing Then
                SearchCommand &= " AND IsPrivate=0"
            Else
                SearchCommand &= " AND (IsPrivate=0 OR Addon LIKE '" & IncludePrivateForAddon.Replace("'", "''") & "')"
            End If

            doExtensions.RowFilter = SearchCommand

            For Each Row As DataRowView In doExtensions
                Dim sName As String
                ' get the name of the extension
                sName = Localization.GetString(CStr(Row("ExtensionKey")), Common.Globals.GetAString(Row("ResourceFile")))
                ' fallback
                If sName Is Nothing Then
                    sName = CType(Row("ExtensionKey"), String)
                    ' LastIndexOf is zero-based and Mid is one-based, so +2 starts right after the
                    ' last dot: "Command.Edit" gives 7+2=9, which yields "Edit". A key without a
                    ' dot gives -1+2=1, which keeps the whole key.
                    sName = Mid(sName, sName.LastIndexOf(".") + 2)
                End If
                ' The value is an optional "Addon." prefix plus the key, with a leading "Command."
                ' (8 characters, so Mid from 9) removed. For example, addon "Core" and key
                ' "Command.Edit" give "Core.Edit". Hashtable.Add throws if two rows resolve to the
                ' same display name.
                objPortals.Add(sName, CStr(IIf(IncludeAddonInValue, CStr(Row("Addon")) & ".", "")) & CStr(IIf(CType(Row("ExtensionKey"), String).StartsWith("Command."), Mid(CStr(Row("ExtensionKey")), 9), Row("ExtensionKey"))))
            Next
            DataCache.SetCache(CacheKey, objPortals)
        End If

        Return objPortals
    End Function
    Public Shared Function GetExtensions(PortalId As Int32, UserId As Int32) As DataView

        Return GetExtensions(PortalId, UserId, False, "", "")

    End Function
    Public Shared Function GetExtensions(PortalId As Int32, UserId As Int32, FilterPermissions As Boolean, ForEntryType As String) As DataView

        Return GetExtensions(PortalId, UserId, FilterPermissions, ForEntryType, "")

    End Function
    ''' <summary>
    ''' The cached table is shared by all filter combinations for one portal and user. It is rebuilt
    ''' when either cache entry is missing or when the stored culture differs from the current
    ''' culture, because Name is localized at build time.
    ''' </summary>
    Public Shared Function GetExtensions(PortalId As Int32, UserId As Int32, FilterPermissions As Boolean, ForEntryType As String, ExtensionKeyPattern As String) As DataView
        Dim CacheKey As String = "ExtensionsPortal" & PortalId & "User" & UserId.ToString()
        Dim dv As DataView
        Dim rCommand As IDataReader
        Dim sFilterCommand As String

        Dim udExtensions As DataTable = Nothing
        Dim bReload As Boolean = False
        If DataCache.GetCache(CacheKey) Is Nothing Or DataCache.GetCache(CacheKey & "Locale") Is Nothing Then
            ' there is no cache - we need to reload
            bReload = True
        Else
            ' there is a cache
            If CType(DataCache.GetCache(CacheKey & "Locale"), String) <> System.Threading.Thread.CurrentThread.CurrentCulture.ToString().ToLower() Then
                'different language
                bReload = True
            End If
        End If


        If bReload Then
            rCommand = Data.DataProvider.Instance().GetExtensionsByPortal(PortalId)
            udExtensions = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(rCommand)

            ' clear security
            If UserId = Common.Globals.glbUserNothing Then
                ' With no user, every row gets a constant True. Otherwise the role filter returned
                ' by SecurityController becomes a column expression evaluated against each row's
                ' AccessRights.
                udExtensions.Columns.Add("CanExecute", GetType(Boolean), "True")
            Else
                udExtensions.Columns.Add("CanExecute", GetType(Boolean), SecurityController.GetRoleFilter(PortalId, UserId, "AccessRights"))
            End If
            ' A computed column such as "Core.Command.Edit", available to callers' filters and
            ' sorts.
            udExtensions.Columns.Add("CompositeCommand", GetType(String), "Addon + '.' + ExtensionKey")
            udExtensions.Columns.Add("Name", GetType(String))
            For Each drExt As DataRow In udExtensions.Rows
                Dim sName As String = ""
                ' The name falls back to the text after the last dot when localization yields
                ' nothing or throws, using the same arithmetic as in GetExtensionList.
                Try  'apparently, if sname cannot be solved, DNN *sometimes* returns -null-, probably due to caching
                    sName = Common.Globals.GetAString(Localization.GetString(CStr(drExt("ExtensionKey")), Common.Globals.GetAString(drExt("ResourceFile"))))
                Catch ex As Exception

                End Try

                If String.IsNullOrEmpty(sName) Then
                    sName = Mid(CStr(drExt("ExtensionKey")), CStr(drExt("ExtensionKey")).LastIndexOf(".") + 2)
                End If
                drExt("Name") = sName
            Next
            ' The table is cached as an XML string with its schema, not as an object. Each cache
            ' hit therefore parses it into a fresh DataTable with its column types, so callers'
            ' filters and changes never reach the cached data.
            Dim oSet As New DataSet
            oSet.Tables.Add(udExtensions)
            oSet.AcceptChanges()

            Dim oStrWriter As New StringWriter
            oSet.WriteXml(oStrWriter, XmlWriteMode.WriteSchema)

            Dim oDep As System.Web.Caching.CacheDependency
            ' Each cache entry gets its own portal dependency, because an ASP.NET CacheDependency
            ' instance can be attached to only one cache item. Both entries expire together when
            ' the portal changes.
            oDep = Common.Globals.PortalDependency(PortalId)
            DataCache.SetCache(CacheKey, oStrWriter.ToString, New DotNetNuke.Services.Cache.DNNCacheDependency(oDep))
            oDep = Common.Globals.PortalDependency(PortalId)
            DataCache.SetCache(CacheKey & "Locale", (System.Threading.Thread.CurrentThread.CurrentCulture.ToString().ToLower()), New DotNetNuke.Services.Cache.DNNCacheDependency(oDep))

        Else
            Dim oSet As New DataSet
            ' ReadSchema restores the columns written above; the DataSet holds only that one
            ' table.
            Dim oStrReader As New StringReader(DataCache.GetCache(CacheKey).ToString)
            oSet.ReadXml(oStrReader, XmlReadMode.ReadSchema)
            udExtensions = oSet.Tables(0)
        End If

        dv = New DataView(udExtensions)
        ' Each condition starts with " AND ", and Mid(…,6) strips the first one. For pattern
        ' "Doc%" with FilterPermissions True, the filter becomes "ExtensionKey LIKE 'Doc%'  AND
        ' CanExecute AND IsPrivate=0"; with no conditions it is empty and no filter applies.
        sFilterCommand = ""
        If ForEntryType <> "" Then
            sFilterCommand &= " AND " & MakeFilter(ForEntryType)
        End If
        If ExtensionKeyPattern <> "" Then
            sFilterCommand &= " AND ExtensionKey LIKE '" & ExtensionKeyPattern.Replace("'", "''") & "' "
        End If
        If FilterPermissions Then
            sFilterCommand &= " AND CanExecute AND IsPrivate=0"
        End If
        sFilterCommand = Mid(sFilterCommand, 6)
        dv.RowFilter = sFilterCommand

        Return dv

    End Function
    Public Shared Function GetEntryTypeList(PortalId As Int32, UserId As Int32, BaseEntryType As String) As DataView
        Dim LoadEntryTypes As DataView ' seems like we use the same, simple filtered dataview
        ' Matches keys that start with the base type, limited to executable, non-private rows, and
        ' sorted by key and then by localized name.
        LoadEntryTypes = GetExtensions(PortalId, UserId, True, "", BaseEntryType & "%")
        LoadEntryTypes.Sort = "ExtensionKey, Name"

        Return LoadEntryTypes
    End Function
    ''' <summary>
    ''' Returns the text before the first dot: "Folder.Special" gives "Folder", and a value without
    ''' a dot is returned unchanged.
    ''' </summary>
    Public Shared Function GetBaseEntryType(EntryType As String) As String
        If EntryType.Contains(".") Then
            Return Left(EntryType, EntryType.IndexOf("."))
        Else
            Return EntryType
        End If
    End Function
    ''' <summary>
    ''' Matches rows with no EntryTypes or whose semicolon list names the type or any dotted prefix
    ''' of it. "Document.Image" gives "(EntryTypes IS NULL OR ';'+EntryTypes+';' LIKE '%;Document;%'
    ''' OR ';'+EntryTypes+';' LIKE '%;Document.Image;%')". Wrapping in ';' matches whole entries
    ''' only, so "Doc" does not match "Document".
    ''' </summary>
    Private Shared Function MakeFilter(sType As String) As String

        Dim aDetailedTypes As String() = sType.Split(".")
        Dim sCheck As String
        Dim typePrefix As String = ""
        Dim sCriteria As String = "EntryTypes IS NULL"

        For Each sCheck In aDetailedTypes
            typePrefix = typePrefix & CStr(IIf(typePrefix = "", "", ".")) & sCheck
            sCriteria = sCriteria & " OR ';'+EntryTypes+';' LIKE '%;" & typePrefix.Replace("'", "''") & ";%'"
        Next

        Return "(" & sCriteria & ")"

    End Function
    ''' <summary>
    ''' An existing record is left as is even if the arguments differ. Properties not set here, such
    ''' as DownloadUrl, EditControl, NodePattern, SettingsControl and ViewControl, keep the
    ''' ExtensionInfo defaults.
    ''' </summary>
    Public Shared Sub EnsureExtension(ByVal PortalId As Integer, ByVal Addon As String, ByVal ExtensionKey As String, ByVal ResourceFile As String, ByVal AccessRights As String, ByVal ControlToLoad As String, Optional ByVal EntryTypes As String = Nothing, Optional ByVal IsPrivate As Boolean = False, Optional ByVal Custom As String = Nothing, Optional ByVal Icon16 As String = Nothing, Optional ByVal Icon32 As String = Nothing, Optional ByVal MimeType As String = Nothing, Optional ByVal ViewByDefault As Boolean = False)

        If GetExtension(ExtensionKey, PortalId) Is Nothing Then
            AddExtension(New ExtensionInfo With {.AccessRights = AccessRights, .Addon = Addon, .ControlToLoad = ControlToLoad,
                         .Custom = Custom, .EntryTypes = EntryTypes, .ExtensionKey = ExtensionKey, .Icon16 = Icon16,
                         .Icon32 = Icon32, .IsPrivate = IsPrivate, .MimeType = MimeType, .ResourceFile = ResourceFile, .PortalId = PortalId, .ViewByDefault = ViewByDefault})
        End If

    End Sub
    Public Shared Sub EnsureAttribute(ByVal PortalId As Integer, ByVal Addon As String, ByVal Key As String, ByVal ValueType As String, ByVal EntryTypes As List(Of String), ByVal ResourceFile As String, ByVal IsPrivate As Boolean)

        ' The lookup is by key within the portal, and AttributeName is set to the key itself.
        If Entities.Attributes.AttributesController.FindAttributeByKey(Key, PortalId, "") Is Nothing Then
            Dim oAttr As New Entities.Attributes.AttributeInfo
            With oAttr
                .Addon = Addon
                .EntryTypes = EntryTypes
                .ResourceFile = ResourceFile
                .IsPrivate = IsPrivate
                .Key = Key
                .AttributeName = Key
                .PortalId = PortalId
                .ValueType = ValueType
            End With
            Entities.Attributes.AttributesController.AddAttribute(oAttr)
        End If

    End Sub
    Public Shared Function GetAllTypeControls(PortalId As Integer) As Hashtable
        Dim CacheKey As String = "TypeControls4Portal" & PortalId

        Dim oCommands As Hashtable = Nothing
        Dim objCache As Object
        Dim doExtensions As DataTable
        Dim vExtensions As DataView
        Dim oRow As DataRowView

        Try
            objCache = CachingProvider.Instance().GetItem(CacheKey)
            oCommands = CType(objCache, Hashtable)
        Catch ex As Exception

        End Try

        If oCommands Is Nothing Then
            doExtensions = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(Data.DataProvider.Instance().GetExtensionsByPortal(PortalId))

            ' Case-insensitive so that the LIKE prefixes below ignore case.
            doExtensions.CaseSensitive = False
            vExtensions = New DataView(doExtensions)
            ' AND binds tighter than OR, so IsPrivate=0 restricts only the 'Custom.%' term; File,
            ' Collection and Hyperlink keys are included whether private or not.
            vExtensions.RowFilter = "ExtensionKey LIKE 'File%' OR ExtensionKey LIKE 'Collection%' OR ExtensionKey LIKE 'Hyperlink%' OR ExtensionKey LIKE 'Custom.%' AND IsPrivate=0"

            oCommands = New Hashtable
            For Each oRow In vExtensions
                oCommands.Add(oRow("ExtensionKey"), oRow("ControlToLoad"))
            Next
            DataCache.SetCache(CacheKey, oCommands)
        End If

        Return oCommands

    End Function

End Class
End Namespace
