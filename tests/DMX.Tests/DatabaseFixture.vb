Imports System.Data.SqlClient
Imports DotNetNuke.Common.Utilities
Imports Microsoft.ApplicationBlocks.Data
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Xunit

''' <summary>
''' A portal of its own in the PostgreSQL database for the database tests (the schema gives it the
''' module's rows): an administrator who owns the entries, a user in the role Readers and a user in no
''' role, and an attribute DocNumber. Everything of the portal goes when the tests end.
''' </summary>
Public Class DatabaseFixture
    Implements IDisposable

    ''' <summary>
    ''' Set once by the constructor from the ids the inserts return; the tests read them to build
    ''' rows and to act as owner, reader or outsider.
    ''' </summary>
    Public ReadOnly PortalId, ReadersRoleId, OwnerId, ReaderId, OutsiderId, DocNumberId As Integer

    ''' <summary>
    ''' The order matters: the roles need the portal's id, the portal's administrator role can be
    ''' set only once that role exists, and the users need both; the random name keeps this portal
    ''' apart from any other.
    ''' </summary>
    Public Sub New()
        Dim name = "DMX tests " & Guid.NewGuid().ToString("N")
        PortalId = Scalar("INSERT INTO dbo.Portals (PortalName) VALUES (@p0) RETURNING PortalID", name)
        Dim adminRoleId = Scalar("INSERT INTO dbo.Roles (PortalID, RoleName) VALUES (@p0, 'Administrators') RETURNING RoleID", PortalId)
        ReadersRoleId = Scalar("INSERT INTO dbo.Roles (PortalID, RoleName) VALUES (@p0, 'Readers') RETURNING RoleID", PortalId)
        ' RETURNING gives the update a row, so it can go through Scalar like the inserts.
        Scalar("UPDATE dbo.Portals SET AdministratorRoleId = @p0 WHERE PortalID = @p1 RETURNING PortalID", adminRoleId, PortalId)
        ' Appending the portal id gives each fixture's users their own names.
        OwnerId = AddUser("owner" & PortalId, adminRoleId)
        ReaderId = AddUser("reader" & PortalId, ReadersRoleId)
        ' A role id of -1 makes AddUser skip the role row, leaving this user in no role.
        OutsiderId = AddUser("outsider" & PortalId, -1)
        DocNumberId = AttributesController.AddAttribute(New AttributeInfo With {.PortalId = PortalId, .Addon = "Core", .AttributeName = "Document number",
                                                                                .CollectionId = -1, .Key = "DocNumber", .ShowInUI = True, .ValueType = "STRING"})
    End Sub

    ''' <summary>
    ''' Each user is linked to the portal through UserPortals, which is also how Dispose finds the
    ''' portal's users and their roles.
    ''' </summary>
    Private Function AddUser(username As String, roleId As Integer) As Integer
        Dim userId = Scalar("INSERT INTO dbo.Users (Username, DisplayName) VALUES (@p0, @p0) RETURNING UserID", username)
        Scalar("INSERT INTO dbo.UserPortals (UserId, PortalId) VALUES (@p0, @p1) RETURNING UserId", userId, PortalId)
        If roleId > -1 Then Scalar("INSERT INTO dbo.UserRoles (UserID, RoleID) VALUES (@p0, @p1) RETURNING UserID", userId, roleId)
        Return userId
    End Function

    ''' <summary>An entry as the program stores one (DataProvider.AddEntry), owned by the administrator.</summary>
    Public Function AddEntry(title As String, entryType As String, collectionId As Integer, Optional lastVersionId As Integer = -1, Optional version As Integer = 1) As Integer
        Return DataProvider.Instance().AddEntry(PortalId, "Tester", collectionId, Now, False, "store/" & title, entryType, 100, False, True, True, "", lastVersionId,
                                                -1, Date.MinValue, Guid.Empty, "", title & ".pdf", OwnerId, False, "About " & title, "", 1, "", title, version, 0, "", Nothing, Nothing)
    End Function

    ''' <summary>An entry (AddEntry) that the role Readers may view.</summary>
    Public Function Visible(title As String, entryType As String, collectionId As Integer) As Integer
        Dim id = AddEntry(title, entryType, collectionId)
        ' VIEW goes to the role Readers only; the outsider gets no permission on the entry.
        EntryPermissionController.AddRolePermission(PortalId, id, DefaultPermissionTypes.VIEW, ReadersRoleId)
        Return id
    End Function

    Public Shared Function Scalar(sql As String, ParamArray values() As Object) As Integer
        Dim parameters = values.Select(Function(v, i) New SqlParameter("p" & i, v)).ToArray()
        Return CInt(SqlHelper.ExecuteScalar(Config.GetConnectionString(), CommandType.Text, sql, parameters))
    End Function

    ''' <summary>
    ''' Rows reached through other tables go first: the first loop selects through DMX_Entries and
    ''' UserPortals, so those must still hold the portal's rows, and Users must go before
    ''' UserPortals loses them. Portals comes last, after the other tables in the list.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim cs = Config.GetConnectionString()
        Dim portal = New SqlParameter("p0", CObj(PortalId))
        For Each statement In {"DELETE FROM dbo.DMX_SearchResults WHERE EntryId IN (SELECT EntryId FROM dbo.DMX_Entries WHERE PortalId = @p0)",
                         "DELETE FROM dbo.DMX_Subscriptions WHERE UserId IN (SELECT UserId FROM dbo.UserPortals WHERE PortalId = @p0)",
                         "DELETE FROM dbo.UserRoles WHERE UserID IN (SELECT UserId FROM dbo.UserPortals WHERE PortalId = @p0)",
                         "DELETE FROM dbo.Users WHERE UserID IN (SELECT UserId FROM dbo.UserPortals WHERE PortalId = @p0)"}
            SqlHelper.ExecuteNonQuery(cs, CommandType.Text, statement, portal)
        Next
        ' Each table is named from this fixed list and cleared by its PortalId column.
        For Each table In {"DMX_Entries", "DMX_Attributes", "DMX_Categories", "DMX_Log", "DMX_LogTypes", "DMX_Extensions", "DMX_Settings",
                           "DMX_Permissions", "DMX_ApplicationPermissions", "DMX_PermissionPermissions", "DMX_DirectAccessKeys",
                           "UserPortals", "Roles", "Portals"}
            SqlHelper.ExecuteNonQuery(cs, CommandType.Text, "DELETE FROM dbo." & table & " WHERE PortalId = @p0", portal)
        Next
    End Sub

End Class

''' <summary>
''' Test classes in the xUnit collection "Database" share one DatabaseFixture, so they work on one
''' portal, disposed after the last of them.
''' </summary>
<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class
