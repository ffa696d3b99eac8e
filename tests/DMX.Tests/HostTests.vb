Imports System.Text
Imports System.Text.RegularExpressions
Imports DotNetNuke.Entities.Users
Imports Xunit

''' <summary>The module through the example host's page: the view the host loads (Dispatch) for a signed-in user.</summary>
Public Class HostTests

    ' A portal of its own at localhost/name with an administrator, one tab and the module on it.
    Friend Shared Function AddPortal(name As String, password As String) As Integer
        ' Every statement here ends in RETURNING, so Scalar gets back the row's first value;
        ' HomeDirectory is built in SQL with || from the portal name.
        Dim portalId = DatabaseFixture.Scalar("INSERT INTO dbo.Portals (PortalName, HomeDirectory) VALUES (@p0, 'Portals/' || @p0) RETURNING PortalID", name)
        Dim admins = DatabaseFixture.Scalar("INSERT INTO dbo.Roles (PortalID, RoleName) VALUES (@p0, 'Administrators') RETURNING RoleID", portalId)
        Dim registered = DatabaseFixture.Scalar("INSERT INTO dbo.Roles (PortalID, RoleName) VALUES (@p0, 'Registered Users') RETURNING RoleID", portalId)
        Dim tabId = DatabaseFixture.Scalar("INSERT INTO dbo.Tabs (PortalID, TabName) VALUES (@p0, 'Documents') RETURNING TabID", portalId)
        ' The portal's administrator role, registered role and home tab can only be set after
        ' their inserts above have produced their ids.
        DatabaseFixture.Scalar("UPDATE dbo.Portals SET AdministratorRoleId = @p1, RegisteredRoleId = @p2, HomeTabId = @p3 WHERE PortalID = @p0 RETURNING PortalID", portalId, admins, registered, tabId)
        ' The alias localhost/name is what lets the site started below as the application /name
        ' resolve its requests to this portal.
        DatabaseFixture.Scalar("INSERT INTO dbo.PortalAlias (PortalID, HTTPAlias) VALUES (@p0, @p1) RETURNING PortalAliasID", portalId, "localhost/" & name)
        ' The desktop module is shared by every portal in the database, so ON CONFLICT DO NOTHING
        ' lets a second portal's setup leave the first one's row in place.
        DatabaseFixture.Scalar("INSERT INTO dbo.DesktopModules (ModuleName, FolderName, BusinessControllerClass) VALUES ('Welnovel\DMX', 'Welnovel/DMX'," &
                               " 'Welnovel.DNN.Modules.DMX.Framework.ModuleController, Welnovel.DNN.Modules.DMX.Core') ON CONFLICT DO NOTHING RETURNING 0")
        ' NOT EXISTS keeps this to one definition for the module, however many portals are added.
        DatabaseFixture.Scalar("INSERT INTO dbo.ModuleDefinitions (DesktopModuleID, FriendlyName) SELECT DesktopModuleID, ModuleName FROM dbo.DesktopModules d WHERE ModuleName = 'Welnovel\DMX'" &
               " AND NOT EXISTS (SELECT 1 FROM dbo.ModuleDefinitions m WHERE m.DesktopModuleID = d.DesktopModuleID) RETURNING 0")
        ' min() picks a single definition, which becomes the module placed on the portal's tab.
        Dim moduleId = DatabaseFixture.Scalar("INSERT INTO dbo.Modules (PortalID, ModuleDefID, ModuleTitle) SELECT @p0, min(m.ModuleDefID), 'Documents' FROM dbo.ModuleDefinitions m" &
                              " JOIN dbo.DesktopModules d ON d.DesktopModuleID = m.DesktopModuleID WHERE d.ModuleName = 'Welnovel\DMX' RETURNING ModuleID", portalId)
        DatabaseFixture.Scalar("INSERT INTO dbo.TabModules (TabID, ModuleID) VALUES (@p0, @p1) RETURNING TabModuleID", tabId, moduleId)
        ' The display name "name admin" is what the view test later expects in "Signed in as ...".
        Dim admin As New UserInfo With {.PortalID = portalId, .Username = name & "-admin", .DisplayName = name & " admin"}
        admin.Membership.Password = password
        Assert.Equal(DotNetNuke.Security.Membership.UserCreateStatus.Success, UserController.CreateUser(admin))
        ' Membership in the Administrators role is written straight into UserRoles rather than
        ' through a role API.
        DatabaseFixture.Scalar("INSERT INTO dbo.UserRoles (UserID, RoleID) VALUES (@p0, @p1) RETURNING UserRoleID", admin.UserID, admins)
        Return portalId
    End Function

    ' The page's hidden field, as a form value (not through HttpUtility: under Mono it would put the web
    ' configuration in place in the test process).
    Friend Shared Function Field(page As String, name As String) As String
        ' The pattern only matches the attributes in the order name, id, value. A field that is
        ' not found gives an empty value. EscapeDataString makes the value fit for a url-encoded
        ' body.
        Return Uri.EscapeDataString(Regex.Match(page, "name=""" & name & """ id=""" & name & """ value=""([^""]*)""").Groups(1).Value)
    End Function

    <Fact>
    Public Sub TheModuleViewShowsTheRepositoryRootInItsTreeToASignedInAdministrator()
        ' A fresh name on each run keeps this portal and its alias apart from those left in the
        ' shared database by earlier runs.
        Dim name = "host" & Guid.NewGuid.ToString("N").Substring(0, 10)
        Dim password = Guid.NewGuid.ToString()
        AddPortal(name, password)
        Dim site = HostSite.Start("HostSite", "/" & name)

        ' The GET supplies the __VIEWSTATE and __EVENTVALIDATION values that the login postback
        ' must send back.
        Dim login = site.Send("GET", "Default.aspx?ctl=Login").Text
        Dim signedIn = site.Send("POST", "Default.aspx?ctl=Login", New Dictionary(Of String, String) From {{"Content-Type", "application/x-www-form-urlencoded"}},
                                 Encoding.UTF8.GetBytes("__VIEWSTATE=" & Field(login, "__VIEWSTATE") & "&__EVENTVALIDATION=" & Field(login, "__EVENTVALIDATION") &
                                                        "&txtUsername=" & name & "-admin&txtPassword=" & password & "&cmdLogin=Sign+in"))
        Assert.Equal(302, signedIn.Status)
        ' SiteReply joins repeated Set-Cookie headers with ", ", so the match stops at ; or , and
        ' keeps only the .DOTNETNUKE cookie.
        Dim cookie = New Dictionary(Of String, String) From {{"Cookie", Regex.Match(signedIn.Headers("Set-Cookie"), "\.DOTNETNUKE=[^;,]*").Value}}

        ' On its first request in a portal the module registers its handlers in web.config, which has them
        ' already: the application goes on and answers.
        Dim view = site.Send("GET", "Default.aspx", cookie)
        Assert.Equal(200, view.Status)
        Assert.Contains("Signed in as " & name & " admin", view.Text)
        ' With Singleline the lazy .*? can cross line breaks, and it stops at the tree's first
        ' </ul>.
        Dim tree = Regex.Match(view.Text, "<div id=""Dispatch_AjaxTwoPanel_TreeView1"".*?</ul>", RegexOptions.Singleline).Value
        Assert.Contains("data-id=""ent0""", tree)
        Assert.Contains("data-id=""recyclebin""", tree)
    End Sub

    ' DNN's installer on the host's start: the business controller's UpgradeModule for each version the
    ' manifest names above the installed one, then the manifest's version; a later start does nothing.
    <Fact>
    Public Sub TheHostsStartUpgradesTheModuleOnceForTheManifestsVersionsAboveTheInstalledOne()
        Dim name = "install" & Guid.NewGuid.ToString("N").Substring(0, 10)
        AddPortal(name, Guid.NewGuid.ToString())
        ' The version is kept so that the Finally block can restore it for other tests on the
        ' shared database.
        Dim installed = DotNetNuke.Entities.Modules.DesktopModuleController.GetDesktopModules(-1).Values.Single(Function(d) d.ModuleName = "Welnovel\DMX").Version
        ' Only log rows after this id are counted, which leaves out upgrades logged by earlier
        ' runs.
        Dim lastLog = DatabaseFixture.Scalar("SELECT COALESCE(max(LogEventID), 0) FROM dbo.EventLog")
        ' Lowering the installed version to 05.03.02 is what makes the manifest's later versions
        ' run as upgrades.
        DatabaseFixture.Scalar("UPDATE dbo.DesktopModules SET Version = '05.03.02' WHERE ModuleName = 'Welnovel\DMX' RETURNING 0")
        ' The host's database version, as the example's seed gives it (the 06.00.00 step reads it).
        DatabaseFixture.Scalar("INSERT INTO dbo.Version (Major, Minor, Build) SELECT 9, 0, 0 WHERE NOT EXISTS (SELECT 1 FROM dbo.Version) RETURNING 0")
        Try
            Assert.Equal(200, HostSite.Start("InstallSite", "/" & name, install:=True).Send("GET", "Default.aspx").Status)
            Dim upgrades = "SELECT count(*) FROM dbo.EventLog WHERE LogEventID > @p0 AND LogTypeKey = 'MODULE_UPDATED' AND LogProperties LIKE @p1"
            ' Without a trailing %, the LIKE pattern requires the properties to end at "Results:
            ' ". This matches one step whose results are empty.
            Assert.Equal(1, DatabaseFixture.Scalar(upgrades, lastLog, "%Version: 05.03.06" & vbLf & "Results: "))
            Assert.Equal(1, DatabaseFixture.Scalar(upgrades, lastLog, "%Version: 06.00.00" & vbLf & "Results: "))
            ' The bare % counts every MODULE_UPDATED row since lastLog, so exactly these two steps
            ' ran.
            Assert.Equal(2, DatabaseFixture.Scalar(upgrades, lastLog, "%"))
            Assert.Equal(1, DatabaseFixture.Scalar("SELECT count(*) FROM dbo.DesktopModules WHERE ModuleName = 'Welnovel\DMX' AND Version = '06.06.01'"))

            ' A second start from a new folder against the same database must log no further
            ' upgrade.
            Assert.Equal(200, HostSite.Start("InstallSite2", "/" & name, install:=True).Send("GET", "Default.aspx").Status)
            Assert.Equal(2, DatabaseFixture.Scalar(upgrades, lastLog, "%"))
        Finally
            ' If the kept version is Nothing, DBNull.Value is sent so that the column is set to
            ' NULL.
            DatabaseFixture.Scalar("UPDATE dbo.DesktopModules SET Version = @p0 WHERE ModuleName = 'Welnovel\DMX' RETURNING 0", If(CObj(installed), DBNull.Value))
        End Try
    End Sub

End Class
