' Manages per-entry permission rows. It stores and deletes them through the data provider, answers
' whether a user holds a permission key on an entry, and builds the permission set a child entry
' should inherit. Inheritance starts from the parent's permissions. With no parent, it starts from
' a generated root set that gives the portal administrator role VIEW, EDIT and ADD, and optionally
' gives all users VIEW. The remove, rename, copy and filter helpers then reshape that set
' depending on whether parent and child are collections. The reset methods compute this set,
' assign it to the entry and hand it to SetEntryPermissions; document admins pass every permission
' check without any rows being examined.
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Common
Imports DotNetNuke.Common.Utilities

Namespace Security.Permissions

    Public Class EntryPermissionController
        ''' <summary>
        ''' Stores one permission row exactly as given, with no key lookup or defaulting, unlike
        ''' AddUserPermission and AddRolePermission.
        ''' </summary>
        Public Shared Sub AddEntryPermission(objEntryPermission As EntryPermissionInfo)
            DataProvider.Instance().AddEntryPermission(objEntryPermission.PortalId, _
                                                       objEntryPermission.AllowAccess, _
                                                       objEntryPermission.EntryId, _
                                                       objEntryPermission.Expires, _
                                                       objEntryPermission.PermissionId, _
                                                       objEntryPermission.RoleId, _
                                                       objEntryPermission.UserId)
        End Sub
        Public Shared Sub DeleteEntryPermission(EntryId As Integer, _
                                                PermissionId As Integer, _
                                                RoleId As Integer, _
                                                UserId As Integer)
            DataProvider.Instance().DeleteEntryPermission(EntryId, PermissionId, RoleId, UserId)
        End Sub
        ''' <summary>
        ''' Checks the signed-in user against an in-memory collection, typically one filled by
        ''' GetEntryPermissionsCollection.
        ''' </summary>
        Public Shared Function HasEntryPermission(objEntryPermissions As EntryPermissionCollection, _
                                         PermissionKey As String) As Boolean
            Dim hasPerm As Boolean
            ' Document admins get True before the collection is looked at, so even an empty
            ' collection grants them access.
            If DMXUser.GetCurrentUser.IsDocAdmin Then
                hasPerm = True
            Else
                For Each objEntryPermission As EntryPermissionInfo In objEntryPermissions
                    ' Because And binds tighter than Or, the user test reads: in the row's role,
                    ' or (same username and the row carries a real user id). Expiry passes for a
                    ' future date or Date.MinValue, which means no expiry. The first matching row
                    ' stops the loop; with no match hasPerm stays False.
                    If objEntryPermission.PermissionKey = PermissionKey _
                    AndAlso (DotNetNuke.Security.PortalSecurity.IsInRoles(objEntryPermission.RoleName) Or DotNetNuke.Framework.ServiceLocator(Of DotNetNuke.Entities.Users.IUserController, DotNetNuke.Entities.Users.UserController).Instance.GetCurrentUserInfo.Username = objEntryPermission.Username And objEntryPermission.UserId <> Common.Globals.glbUserNothing) _
                    AndAlso (objEntryPermission.Expires > Now Or objEntryPermission.Expires = Date.MinValue) Then
                        hasPerm = True
                        Exit For
                    End If
                Next
            End If
            Return hasPerm
        End Function
        ''' <summary>
        ''' Same test as the previous overload, but for a given UserInfo, using its IsInRole and
        ''' Username, so a user other than the signed-in one can be checked.
        ''' </summary>
        Public Shared Function HasEntryPermission(objEntryPermissions As EntryPermissionCollection, _
                                         PermissionKey As String, _
                                         User As DotNetNuke.Entities.Users.UserInfo) As Boolean
            Dim hasPerm As Boolean
            If DMXUser.GetUser(User).IsDocAdmin Then
                hasPerm = True
            Else
                For Each objEntryPermission As EntryPermissionInfo In objEntryPermissions
                    If objEntryPermission.PermissionKey = PermissionKey _
                     AndAlso (User.IsInRole(objEntryPermission.RoleName) Or User.Username = objEntryPermission.Username And objEntryPermission.UserId <> Common.Globals.glbUserNothing) _
                     AndAlso (objEntryPermission.Expires > Now Or objEntryPermission.Expires = Date.MinValue) Then
                        hasPerm = True
                        Exit For
                    End If
                Next
            End If
            Return hasPerm
        End Function
        Public Shared Function HasEntryPermission(PortalId As Integer, _
                                                  EntryId As Integer, _
                                         PermissionKey As String, _
                                         UserId As Integer) As Boolean
            Dim hasPerm As Boolean
            ' This overload asks the database instead of a collection: the provider query does the
            ' key, user and expiry matching for the portal and entry.
            If DMXUser.GetUser(PortalId, UserId).IsDocAdmin Then
                hasPerm = True
            Else
                'We gebruiken hier dr.Read(), omdat dr niet leeg is als de values van GetExhibitPermission niet
                'in het table bestaat.
                Using dr As System.Data.IDataReader = DataProvider.Instance().GetSpecificEntryPermission(PortalId, EntryId, PermissionKey, UserId)
                    hasPerm = dr.Read
                End Using
            End If
            Return hasPerm
        End Function
        Public Shared Function GetEntryPermissionsForUser(PortalId As Integer, _
                                                          EntryId As Integer, _
                                                          UserId As Integer) As List(Of String)
            Dim lst As New List(Of String)
            Using dr As System.Data.IDataReader = DataProvider.Instance().GetEntryPermissionsForUser(PortalId, EntryId, UserId)
                Do While dr.Read
                    ' Keys are upper-cased so callers can compare them against upper-case
                    ' constants whatever case is stored; duplicate keys from the query are kept.
                    lst.Add(CType(dr("PermissionKey"), String).ToUpper)
                Loop
            End Using
            Return lst
        End Function
        Public Shared Function GetEntryPermissionsCollection(PortalId As Integer, _
                                                             EntryId As Integer) As EntryPermissionCollection
            Dim collection As New EntryPermissionCollection
            ' Entry ids of zero or below skip the database and yield an empty collection.
            If EntryId > 0 Then
                Using dr As System.Data.IDataReader = DataProvider.Instance().GetEntryPermissionsByEntry(EntryId)
                    'Fill collection
                    Do While dr.Read()
                        ' The loop already advances the reader and the Using block disposes it, so
                        ' the fill helper is told neither to Read nor to Close.
                        collection.Add(FillEntryPermissionInfo(dr, False, False))
                    Loop
                End Using
            End If
            Return collection
        End Function
        Public Shared Function GetPermissionsByEntryId(PortalId As Integer, _
                                                       EntryId As Integer) As ArrayList
            ' Unlike GetEntryPermissionsCollection, there is no EntryId guard, and CBO maps
            ' columns to properties by name into an untyped ArrayList, bypassing the RoleName rule
            ' in FillEntryPermissionInfo.
            Return CBO.FillCollection(DataProvider.Instance().GetEntryPermissionsByEntry(EntryId), _
                                      GetType(EntryPermissionInfo))
        End Function
        Public Shared Sub DeleteEntryPermissionsByEntryId(PortalId As Integer, _
                                                          EntryId As Integer)

            DataProvider.Instance().ClearEntryPermissions(PortalId, EntryId)
        End Sub
        Public Shared Sub AddUserPermission(PortalId As Integer, _
                                            EntryId As Integer, _
                                            PermissionKey As String, _
                                            UserId As Integer)
            ' Resolves the key to the portal's permission id before the row is written.
            Dim PermissionId As Integer = PermissionsController.GetPermission(PermissionKey, PortalId).PermissionId
            ' User grant: access allowed, no expiry (Null.NullDate, which the checks accept as
            ' Date.MinValue), and role set to glbRoleNothing so the row applies to this user
            ' alone.
            DataProvider.Instance().AddEntryPermission(PortalId, True, EntryId, Null.NullDate, PermissionId, Common.Globals.glbRoleNothing, UserId)
        End Sub
        Public Shared Sub AddRolePermission(PortalId As Integer, _
                                            EntryId As Integer, _
                                            PermissionKey As String, _
                                            RoleId As Integer)
            Dim PermissionId As Integer = PermissionsController.GetPermission(PermissionKey, PortalId).PermissionId
            ' Role grant: the mirror of AddUserPermission, with the user set to glbUserNothing so
            ' the row matches by role only.
            DataProvider.Instance().AddEntryPermission(PortalId, True, EntryId, Null.NullDate, PermissionId, RoleId, Common.Globals.glbUserNothing)
        End Sub
        Public Shared Sub UpdateEntryPermissions(entry As EntryInfo)
            ' Sends the entry's whole Permissions collection to the provider in a single call.
            DataProvider.Instance().SetEntryPermissions(entry.PortalId, entry.EntryId, entry.Permissions)
        End Sub
        Public Shared Sub ResetEntryPermissionsToParent(portalId As Integer, _
                                                        entryId As Integer)
            Dim objEntry As EntryInfo = EntriesController.GetEntry(portalId, entryId)
            ' The parent is looked up through CollectionId; if that gives Nothing,
            ' GetDefaultEntryChildPermissions falls back to the root collection set.
            Dim objParent As EntryInfo = EntriesController.GetEntry(objEntry.PortalId, objEntry.CollectionId)
            objEntry.Permissions = GetDefaultEntryChildPermissions(objEntry.PortalId, _
                                                                   objParent, _
                                                                   objEntry.EntryType)
            UpdateEntryPermissions(objEntry)
        End Sub
        ''' <summary>
        ''' Same as the id overload, but for an entry object already in hand; its Permissions
        ''' property is overwritten before saving.
        ''' </summary>
        Public Shared Sub ResetEntryPermissionsToParent(entry As EntryInfo)
            Dim objParent As EntryInfo = EntriesController.GetEntry(entry.PortalId, entry.CollectionId)
            entry.Permissions = GetDefaultEntryChildPermissions(entry.PortalId, _
                                                                objParent, _
                                                                entry.EntryType)
            UpdateEntryPermissions(entry)
        End Sub
        Public Shared Function GetDefaultEntryChildPermissions(PortalId As Integer, _
                                                          EntryId As Integer, _
                                                          EntryType As String) As EntryPermissionCollection
            ' Loads the parent by id and delegates; a missing parent leads to the root collection
            ' rules below.
            Dim objParent As EntryInfo = EntriesController.GetEntry(PortalId, EntryId)
            Return GetDefaultEntryChildPermissions(PortalId, objParent, EntryType)
        End Function
        Public Shared Function GetDefaultEntryChildPermissions(PortalId As Integer, _
                                                               Entry As EntryInfo, _
                                                               EntryType As String) As EntryPermissionCollection
            Dim objReturn As EntryPermissionCollection = Nothing
            Dim ParentEntryType As String
            'If Portal is empty, the child entry wil be just real entry or a collection
            ParentEntryType = "Collection"
            If Entry IsNot Nothing Then
                objReturn = Entry.Permissions
                ' GetBaseEntryType reduces the parent's type to its base type, which the
                ' StartsWith tests compare against the child's type.
                ParentEntryType = Framework.ExtensionController.GetBaseEntryType(Entry.EntryType)
            Else
                'Root collection
                objReturn = GetRootCollectionPermissions(PortalId)
            End If
            ' A child type starting with the parent's base type counts as the same kind. Example:
            ' parent "Collection", child a collection type: every ADD row is copied as EDIT, so
            ' whoever could add to the parent can edit the subcollection. Same kind but not a
            ' collection: the parent's permissions pass through unchanged.
            If EntryType.StartsWith(ParentEntryType) Then
                If ParentEntryType = "Collection" Then
                    'Only collection inherits parent's add permission.
                    objReturn = CopyPermissionKeyInPermissions(PortalId, objReturn, _
                                                           DefaultPermissionTypes.ADD, _
                                                           DefaultPermissionTypes.EDIT)
                End If
            Else
                'When parent is collection and child not, the default child permission wil be the edit permission
                If ParentEntryType = "Collection" Then
                    ' EDIT rows are dropped first, then ADD rows become EDIT, so the child's
                    ' editors are exactly the parent's adders. Example: parent ADD for role 5 and
                    ' EDIT for role 7 gives the child EDIT for role 5 only; VIEW rows are kept.
                    objReturn = RemovePermissionKeyFromPermissions(PortalId, objReturn, DefaultPermissionTypes.EDIT)
                    objReturn = RenamePermissionKeyInPermissions(PortalId, objReturn, DefaultPermissionTypes.ADD, DefaultPermissionTypes.EDIT)
                Else
                    ' Parent and child are different non-collection kinds: only keys registered
                    ' for the child's entry type survive.
                    objReturn = FilterEntryPermissionsCollection(PortalId, objReturn, EntryType)
                    'When parent is entry and child is collection, children should be allowed to post content themselves.
                    If EntryType.StartsWith("Collection") Then
                        'Entries that are getting EDIT permission are also allowed to add entries themselves
                        objReturn = CopyPermissionKeyInPermissions(PortalId, objReturn, _
                                                               DefaultPermissionTypes.EDIT, _
                                                               DefaultPermissionTypes.ADD)
                    End If
                End If
            End If
            Return objReturn
        End Function
        Public Shared Function FilterEntryPermissionsCollection(PortalId As Integer, _
                                                                      Permissions As EntryPermissionCollection, _
                                                                      EntryType As String) As EntryPermissionCollection
            ' Fetches the keys registered for this entry type in the portal, which decide which
            ' rows are kept.
            Dim dicAllowedPermissions As PermissionCollection = PermissionsController.GetPermissionsForEntrytype(PortalId, EntryType)
            ' Keys are joined with ";" at both ends so the search matches whole keys only.
            ' Example: VIEW and EDIT give ";VIEW;EDIT;", and a key "EDI" searches for ";EDI;" and
            ' finds nothing. An empty allowed set leaves ";", so the result is empty.
            Dim allowedKeys As String = ";"
            'Dirty way to add permission keys in string.
            For Each perm As PermissionInfo In dicAllowedPermissions.Values
                allowedKeys &= perm.PermissionKey & ";"
            Next
            Dim col As New EntryPermissionCollection
            ' Builds a new collection in the input order; the input collection itself is not
            ' reordered or shrunk.
            For Each perm As EntryPermissionInfo In Permissions
                'Only permissionkey which are allowed for the entrytype will be copied
                'Like this it's possible to reset a collection permission for subcollection only to add and edit
                'permissions which can be used by entries.
                If allowedKeys.IndexOf(";" & perm.PermissionKey & ";") > -1 Then
                    col.Add(perm)
                End If
            Next
            Return col
        End Function
        Public Shared Function RemovePermissionKeyFromPermissions(PortalId As Integer, _
                                                                      Permissions As EntryPermissionCollection, _
                                                                      KeyToRemove As String) As EntryPermissionCollection
            ' Builds a new collection without every row whose key equals KeyToRemove, keeping the
            ' order of the rest.
            Dim col As New EntryPermissionCollection
            For Each perm As EntryPermissionInfo In Permissions
                'When it's just ignored it wil be deleted
                If perm.PermissionKey <> KeyToRemove Then
                    col.Add(perm)
                End If
            Next
            Return col
        End Function
        Public Shared Function RenamePermissionKeyInPermissions(PortalId As Integer, _
                                                                      Permissions As EntryPermissionCollection, _
                                                                      OldKey As String, _
                                                                      NewKey As String) As EntryPermissionCollection
            Dim objNewPermission As PermissionInfo = PermissionsController.GetPermission(NewKey, PortalId)
            If objNewPermission Is Nothing Then
                'Permissionkey doesn't exists so just return same collection
                Return Permissions
            Else
                Dim col As New EntryPermissionCollection
                For Each perm As EntryPermissionInfo In Permissions
                    ' A matching row gets both the new id and the new key so it refers to the
                    ' right permission when saved; role, user, expiry and access are kept.
                    If perm.PermissionKey = OldKey Then
                        'Change permissionkey and id and add it
                        perm.PermissionId = objNewPermission.PermissionId
                        perm.PermissionKey = NewKey
                    End If
                    col.Add(perm)
                Next
                Return col
            End If
        End Function
        ''' <summary>
        ''' Keeps every input row and, right after each SourceKey row, adds a copy carrying
        ''' DestinationKey for the same role or user. An unknown DestinationKey returns the input
        ''' unchanged.
        ''' </summary>
        Public Shared Function CopyPermissionKeyInPermissions(PortalId As Integer, _
                                                                      Permissions As EntryPermissionCollection, _
                                                                      SourceKey As String, _
                                                                      DestinationKey As String) As EntryPermissionCollection
            Dim objNewPermission As PermissionInfo = PermissionsController.GetPermission(DestinationKey, PortalId)
            If objNewPermission Is Nothing Then
                'Permissionkey doesn't exists so just return same collection
                Return Permissions
            Else
                Dim col As New EntryPermissionCollection
                For Each perm As EntryPermissionInfo In Permissions
                    If perm.PermissionKey = SourceKey Then
                        col.Add(perm)
                        'Copy current and change permissionkey and id
                        If Not Permissions.ContainsPermission(DestinationKey, perm.RoleId, perm.UserId) Then
                            Dim newPerm As EntryPermissionInfo = perm.Clone
                            ' The copy takes the destination permission's id as well as its key,
                            ' so both fields agree.
                            newPerm.PermissionId = objNewPermission.PermissionId
                            newPerm.PermissionKey = DestinationKey
                            col.Add(newPerm)
                        End If
                    Else
                        col.Add(perm)
                    End If
                Next
                Return col
            End If
        End Function
        ''' <summary>
        ''' Admin-only root set: passes False for all-users view, so no all-users VIEW row is
        ''' produced whatever the portal setting; an unknown portal gives an empty collection.
        ''' </summary>
        Public Shared Function GetAdminCollectionPermissions(PortalId As Integer) As EntryPermissionCollection
            Dim objPortal As DotNetNuke.Entities.Portals.PortalInfo = (New DotNetNuke.Entities.Portals.PortalController).GetPortal(PortalId)
            If objPortal IsNot Nothing Then
                Return GetRootCollectionPermissions(PortalId, objPortal.AdministratorRoleId, False)
            Else
                Return New EntryPermissionCollection
            End If
        End Function
        Public Shared Function GetRootCollectionPermissions(PortalId As Integer) As EntryPermissionCollection
            Dim objPortal As DotNetNuke.Entities.Portals.PortalInfo = (New DotNetNuke.Entities.Portals.PortalController).GetPortal(PortalId)
            If objPortal IsNot Nothing Then
                ' Grants the portal's administrator role, then lets the next overload read the
                ' portal's IncludeAllUsersByDefault setting.
                Return GetRootCollectionPermissions(PortalId, objPortal.AdministratorRoleId)
            Else
                Return New EntryPermissionCollection
            End If
        End Function
        Public Shared Function GetRootCollectionPermissions(PortalId As Integer, AdminRoleId As Integer) As EntryPermissionCollection
            Return GetRootCollectionPermissions(PortalId, AdminRoleId, Common.Settings.PortalSettings.GetPortalSettings(PortalId).IncludeAllUsersByDefault)
        End Function
        Public Shared Function GetRootCollectionPermissions(PortalId As Integer, _
                                                            AdminRoleId As Integer, _
                                                            IncludeAllUsersView As Boolean) As EntryPermissionCollection
            Dim col As New EntryPermissionCollection
            ' Only VIEW, EDIT and ADD are granted; other portal permissions are skipped. Example:
            ' a portal with VIEW, EDIT, ADD and DELETE and IncludeAllUsersView True yields four
            ' rows: three for the admin role plus one all-users VIEW.
            For Each objPermission As PermissionInfo In PermissionsController.GetPermissionsByPortal(PortalId).Values

                'Add full permissions to administrators        
                Select Case objPermission.PermissionKey
                    Case DefaultPermissionTypes.VIEW, DefaultPermissionTypes.EDIT, DefaultPermissionTypes.ADD
                        'do nothing
                    Case Else
                        Continue For
                End Select
                ' Rows are allowed, have no user and leave EntryId unset, so they grant by the
                ' admin role only and can be attached to any entry.
                Dim objEntryPermission As New EntryPermissionInfo(objPermission)
                objEntryPermission.AllowAccess = True
                objEntryPermission.PermissionId = objPermission.PermissionId
                objEntryPermission.PermissionKey = objPermission.PermissionKey
                objEntryPermission.PortalId = PortalId
                objEntryPermission.RoleId = AdminRoleId
                objEntryPermission.UserId = Common.Globals.glbUserNothing
                col.Add(objEntryPermission)

                'Give all user view permissions
                If objPermission.PermissionKey = DefaultPermissionTypes.VIEW Then
                    If IncludeAllUsersView Then
                        Dim objAllUsersViewPermission As New EntryPermissionInfo(objPermission)
                        objAllUsersViewPermission.AllowAccess = True
                        objAllUsersViewPermission.PermissionId = objPermission.PermissionId
                        objAllUsersViewPermission.PermissionKey = objPermission.PermissionKey
                        objAllUsersViewPermission.PortalId = PortalId
                        objAllUsersViewPermission.RoleId = -1 'Get all users
                        objAllUsersViewPermission.UserId = Common.Globals.glbUserNothing
                        col.Add(objAllUsersViewPermission)
                    End If
                End If
            Next
            Return col
        End Function
        Public Shared Sub ResetPermissions(PortalId As Integer, _
                                           EntryId As Integer)
            DataProvider.Instance().ResetPermissions(PortalId, EntryId)
        End Sub
        Public Shared Sub UnifyPermissions(PortalId As Integer, _
                                           EntryId As Integer)
            ' With no user given, glbUserNothing is passed, the same value this class uses for
            ' rows that belong to no user.
            DataProvider.Instance().UnifyPermissions(PortalId, EntryId, Common.Globals.glbUserNothing)
        End Sub
        Public Shared Sub UnifyPermissions(PortalId As Integer, _
                                           EntryId As Integer, _
                                           UserId As Integer)
            DataProvider.Instance().UnifyPermissions(PortalId, EntryId, UserId)
        End Sub
        Public Shared Sub UnifyPermissions(Entry As EntryInfo, _
                                           UserId As Integer)
            DataProvider.Instance().UnifyPermissions(Entry.PortalId, Entry.EntryId, UserId)
        End Sub
        Public Shared Function IsEntryPermissionByAdmin(PortalId As Integer, _
                                                        EntryId As Integer) As Boolean
            Dim PermissionByAdmin As Boolean = False
            ' Only the first column of the first row is read; no row means False.
            Using dr As System.Data.IDataReader = DataProvider.Instance().IsEntryPermissionByAdmin(PortalId, EntryId)
                If dr.Read Then
                    PermissionByAdmin = CType(dr.Item(0), Boolean)
                End If
            End Using
            Return PermissionByAdmin
        End Function
        Public Shared Sub EntryPermissionMaintenance(PortalId As Integer)
            DataProvider.Instance().EntryPermissionMaintenance(PortalId)
        End Sub
        ''' <summary>
        ''' Reads one row itself and then closes the reader; it returns Nothing when the reader has
        ''' no row.
        ''' </summary>
        Private Shared Function FillEntryPermissionInfo(dr As System.Data.IDataReader) As EntryPermissionInfo
            Return FillEntryPermissionInfo(dr, True, True)
        End Function
        Private Shared Function FillEntryPermissionInfo(dr As System.Data.IDataReader, _
                                                        CheckForOpenDataReader As Boolean, _
                                                        CloseReader As Boolean) As EntryPermissionInfo
            Dim objEntryPermissionInfo As New EntryPermissionInfo
            Dim canContinue As Boolean = True
            ' With the check on, the helper calls Read itself; callers already looping over Read
            ' pass False so that no row is skipped.
            If CheckForOpenDataReader Then
                canContinue = False
                If dr.Read Then
                    canContinue = True
                End If
            End If
            If canContinue Then
                With objEntryPermissionInfo
                    ' Null.SetNull turns a DBNull column into the property's current default
                    ' value, so the conversion does not fail on nulls.
                    .Addon = Convert.ToString(Null.SetNull(dr("Addon"), .Addon))
                    .AllowAccess = Convert.ToBoolean(Null.SetNull(dr("AllowAccess"), .AllowAccess))
                    .DisplayName = Convert.ToString(Null.SetNull(dr("DisplayName"), .DisplayName))
                    .EntryId = Convert.ToInt32(Null.SetNull(dr("EntryId"), .EntryId))
                    .Expires = Convert.ToDateTime(Null.SetNull(dr("Expires"), .Expires))
                    ' The edit flag mirrors AllowAccess as read from the row.
                    .IsAllowedToEdit = .AllowAccess
                    .PermissionId = Convert.ToInt32(Null.SetNull(dr("PermissionId"), .PermissionId))
                    .PermissionKey = Convert.ToString(Null.SetNull(dr("PermissionKey"), .PermissionKey))
                    .ResourceFile = Convert.ToString(Null.SetNull(dr("ResourceFile"), .ResourceFile))
                    .PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), .PortalId))
                    .RoleId = Convert.ToInt32(Null.SetNull(dr("RoleID"), .RoleId))
                    ' RoleName is read only for role ids above -1, so user rows and the all-users
                    ' role keep RoleName at its default.
                    If .RoleId > -1 Then
                        Dim RoleName As String = Convert.ToString(Null.SetNull(dr("RoleName"), ""))
                        .RoleName = RoleName
                    End If
                    .UserId = Convert.ToInt32(Null.SetNull(dr("UserID"), .UserId))
                    .Username = Convert.ToString(Null.SetNull(dr("UserName"), .Username))

                End With
            Else
                objEntryPermissionInfo = Nothing
            End If
            ' Closing is optional so that callers reading in a loop keep the reader open for the
            ' next rows.
            If CloseReader Then
                dr.Close()
            End If
            Return objEntryPermissionInfo
        End Function
    End Class


End Namespace
