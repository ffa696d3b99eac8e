Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.ApplicationPermissions
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Xunit

''' <summary>
''' The database portal of DatabaseFixture, reached at https://localhost:PORT/ (its own alias), with
''' WebDAV on, a user of the Readers role (who may use WebDAV) with a password, a folder Shared the
''' role may view, add to and edit, and a document beside it; on the shared example site (ApiSite), which has
''' DavHandler on dmxdav.axd and AuthenticationModule, as the module's web.config entries set them.
''' </summary>
Public Class WebDavFixture
    Inherits DatabaseFixture
    Implements IDisposable

    Public ReadOnly Port, SharedId As Integer
    Public ReadOnly UserName As String = "dav" & Guid.NewGuid().ToString("N").Substring(0, 8), Password As String = "Dav-pass-1"
    Private ReadOnly _site As HostSite

    Public Sub New()
        Port = 20000 + PortalId
        Scalar("UPDATE dbo.Portals SET HomeDirectory = @p0 WHERE PortalID = @p1 RETURNING PortalID", "Portals/" & PortalId, PortalId)
        Scalar("INSERT INTO dbo.PortalAlias (PortalID, HTTPAlias) VALUES (@p0, @p1) RETURNING PortalID", PortalId, "localhost:" & Port)
        DataProvider.Instance().SetSetting(PortalId, "EnableWebDAV", "True")
        ApplicationPermissionsController.SetApplicationPermission(New ApplicationPermissionInfo(PermissionsController.GetPermission("WEBDAV", -1).PermissionId, PortalId, ReadersRoleId, -10, True, Date.MinValue))

        Dim user As New DotNetNuke.Entities.Users.UserInfo With {.PortalID = PortalId, .Username = UserName, .DisplayName = UserName}
        user.Membership.Password = Password
        user.Membership.Approved = True
        DotNetNuke.Entities.Users.UserController.CreateUser(user)
        Scalar("INSERT INTO dbo.UserRoles (UserID, RoleID) VALUES (@p0, @p1) RETURNING UserID", user.UserID, ReadersRoleId)

        SharedId = AddItem("Shared", "", 0, DefaultPermissionTypes.VIEW, DefaultPermissionTypes.ADD, DefaultPermissionTypes.EDIT)
        AddItem("Report", "Report.pdf", 0, DefaultPermissionTypes.VIEW)

        _site = ApiSite.Site
    End Sub

    ''' <summary>A folder (no file name) or document of the administrator, with these permissions for the Readers role.</summary>
    Public Function AddItem(title As String, originalFileName As String, collectionId As Integer, ParamArray permissionKeys() As String) As Integer
        Dim entryType = If(originalFileName = "", "Collection", "File.Pdf")
        Dim id = DataProvider.Instance().AddEntry(PortalId, "Tester", collectionId, Now, False, "", entryType, 100, False, True, True, "", -1, -1, Date.MinValue,
                                                  Guid.Empty, "", originalFileName, OwnerId, False, "", "", 1, "", title, 1, 0, "", Nothing, Nothing)
        For Each key In permissionKeys
            EntryPermissionController.AddRolePermission(PortalId, id, key, ReadersRoleId)
        Next
        Return id
    End Function

    ''' <summary>Sends a request to the path under https://localhost:PORT/; headers come in name, value pairs.</summary>
    Public Function Send(verb As String, page As String, Optional body As String = Nothing, Optional signedIn As Boolean = True, Optional headers As String() = Nothing) As SiteReply
        Dim all As New Dictionary(Of String, String)
        If signedIn Then all("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(UserName & ":" & Password))
        For i = 0 To If(headers, {}).Length - 1 Step 2
            all(headers(i)) = headers(i + 1)
        Next
        Return _site.Send(verb, "https://localhost:" & Port & "/" & page.TrimStart("/"c), all, If(body Is Nothing, Nothing, Encoding.UTF8.GetBytes(body)))
    End Function

    Private Sub DisposeSite() Implements IDisposable.Dispose
        Scalar("DELETE FROM dbo.PortalAlias WHERE PortalID = @p0 RETURNING PortalID", PortalId)
        Dispose()
    End Sub

End Class
