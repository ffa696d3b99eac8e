Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports System.Xml.Linq
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Users
Imports Npgsql
Imports Xunit

''' <summary>
''' The example host served in-process: example/web.config and example/Default.aspx (the DNN stand-in's
''' host page) with the built parts in bin and the module's web folder at ~/DesktopModules/Welnovel/DMX, as
''' the ASP.NET application /name; its portal is the one whose alias is localhost/name. The scheduler is
''' left out (its timer would run the module's tasks against the shared database while tests run).
''' </summary>
Public Class HostSite
    Inherits MarshalByRefObject

    Private Shared ReadOnly Web As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HostSite")

    ''' <summary>Lays the site out and starts it.</summary>
    Public Shared Function Start(name As String) As HostSite
        Dim output = AppDomain.CurrentDomain.BaseDirectory
        Dim root = New DirectoryInfo(output)
        While Not Directory.Exists(Path.Combine(root.FullName, "example"))
            root = root.Parent
        End While
        Dim web = HostSite.Web
        Process.Start("rm", "-rf """ & web & """").WaitForExit()
        Dim bin = Directory.CreateDirectory(Path.Combine(web, "bin")).FullName
        For Each part In {"004_WelnovelDNNModulesDMX", "006_WelnovelDNNModulesDMXCore8", "008_WelnovelDNNModulesDMX", "009_System"}
            For Each file In Directory.GetFiles(Path.Combine(root.FullName, part, "src", "bin", New DirectoryInfo(output).Name), "*.dll")
                IO.File.Copy(file, Path.Combine(bin, Path.GetFileName(file)), True)
            Next
        Next
        IO.File.Copy(GetType(HostSite).Assembly.Location, Path.Combine(bin, "DMX.Tests.dll"), True)
        IO.File.Copy(Path.Combine(root.FullName, "example", "Default.aspx"), Path.Combine(web, "Default.aspx"))
        Dim config = XDocument.Load(Path.Combine(root.FullName, "example", "web.config"))
        config.Descendants("add").Where(Function(a) CStr(a.Attribute("name")) = "Scheduler").Remove()
        config.Save(Path.Combine(web, "web.config"))
        Directory.CreateDirectory(Path.Combine(web, "DesktopModules", "Welnovel"))
        Process.Start("ln", String.Format("-s ""{0}"" ""{1}""", Path.Combine(root.FullName, "008_WelnovelDNNModulesDMX", "src"), Path.Combine(web, "DesktopModules", "Welnovel", "DMX"))).WaitForExit()
        Return Open(name)
    End Function

    ''' <summary>Starts the site (again: ASP.NET ends the application when its web.config changes).</summary>
    Public Shared Function Open(name As String) As HostSite
        Return CType(ApplicationHost.CreateApplicationHost(GetType(HostSite), "/" & name, Web), HostSite)
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>One request for Default.aspx (a POST when form is given): status, Location, Set-Cookie, body.</summary>
    Public Function Send(query As String, cookie As String, Optional form As String = Nothing) As String()
        Dim request As New WorkerRequest(query, cookie, form)
        HttpRuntime.ProcessRequest(request)
        If Not request.Done.Wait(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException(query)
        Return {request.Status.ToString(), request.Location, request.Cookie, Encoding.UTF8.GetString(request.Body.ToArray())}
    End Function

    Private Class WorkerRequest
        Inherits SimpleWorkerRequest

        Public ReadOnly Done As New ManualResetEventSlim
        Public ReadOnly Body As New MemoryStream
        Public Status As Integer, Location As String = "", Cookie As String = ""
        Private ReadOnly _cookie As String, _form As Byte()

        Public Sub New(query As String, cookie As String, form As String)
            MyBase.New("Default.aspx", query, TextWriter.Null)
            _cookie = cookie
            _form = If(form Is Nothing, Nothing, Encoding.UTF8.GetBytes(form))
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return If(_form Is Nothing, "GET", "POST")
        End Function

        ' Addressed as a browser on this machine addresses the site: http://localhost/name/Default.aspx.
        Public Overrides Function GetServerName() As String
            Return "localhost"
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            Select Case index
                Case HeaderHost : Return "localhost"
                Case HeaderCookie : Return _cookie
                Case HeaderContentType : Return If(_form Is Nothing, Nothing, "application/x-www-form-urlencoded")
                Case HeaderContentLength : Return If(_form Is Nothing, Nothing, _form.Length.ToString())
            End Select
            Return Nothing
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return _form
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
            Status = statusCode
        End Sub

        Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
            If index = HeaderLocation Then Location = value
            If index = HeaderSetCookie Then Cookie = value
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
            If String.Equals(name, "Set-Cookie", StringComparison.OrdinalIgnoreCase) Then Cookie = value
        End Sub

        Public Overrides Sub SendResponseFromMemory(data() As Byte, length As Integer)
            Body.Write(data, 0, length)
        End Sub

        Public Overrides Sub EndOfRequest()
            Done.Set()
        End Sub
    End Class
End Class

''' <summary>The module through the example host's page: the view the host loads (Dispatch) for a signed-in user.</summary>
Public Class HostTests

    ' A portal of its own at localhost/name with an administrator, one tab and the module on it.
    Private Shared Function AddPortal(name As String, password As String) As Integer
        Dim portalId As Integer
        Using c As New NpgsqlConnection(Config.GetConnectionString())
            c.Open()
            Dim scalar = Function(sql As String, values As Object()) As Integer
                             Using cmd As New NpgsqlCommand(sql, c)
                                 For i = 0 To values.Length - 1
                                     cmd.Parameters.AddWithValue("p" & i, values(i))
                                 Next
                                 Return CInt(cmd.ExecuteScalar())
                             End Using
                         End Function
            portalId = scalar("INSERT INTO dbo.Portals (PortalName, HomeDirectory) VALUES (@p0, 'Portals/' || @p0) RETURNING PortalID", {name})
            Dim admins = scalar("INSERT INTO dbo.Roles (PortalID, RoleName) VALUES (@p0, 'Administrators') RETURNING RoleID", {portalId})
            Dim registered = scalar("INSERT INTO dbo.Roles (PortalID, RoleName) VALUES (@p0, 'Registered Users') RETURNING RoleID", {portalId})
            Dim tabId = scalar("INSERT INTO dbo.Tabs (PortalID, TabName) VALUES (@p0, 'Documents') RETURNING TabID", {portalId})
            scalar("UPDATE dbo.Portals SET AdministratorRoleId = @p1, RegisteredRoleId = @p2, HomeTabId = @p3 WHERE PortalID = @p0 RETURNING PortalID", {portalId, admins, registered, tabId})
            scalar("INSERT INTO dbo.PortalAlias (PortalID, HTTPAlias) VALUES (@p0, @p1) RETURNING PortalAliasID", {portalId, "localhost/" & name})
            scalar("INSERT INTO dbo.DesktopModules (ModuleName, FolderName) VALUES ('Welnovel\DMX', 'Welnovel/DMX') ON CONFLICT DO NOTHING RETURNING 0", {})
            scalar("INSERT INTO dbo.ModuleDefinitions (DesktopModuleID, FriendlyName) SELECT DesktopModuleID, ModuleName FROM dbo.DesktopModules d WHERE ModuleName = 'Welnovel\DMX'" &
                   " AND NOT EXISTS (SELECT 1 FROM dbo.ModuleDefinitions m WHERE m.DesktopModuleID = d.DesktopModuleID) RETURNING 0", {})
            Dim moduleId = scalar("INSERT INTO dbo.Modules (PortalID, ModuleDefID, ModuleTitle) SELECT @p0, min(m.ModuleDefID), 'Documents' FROM dbo.ModuleDefinitions m" &
                                  " JOIN dbo.DesktopModules d ON d.DesktopModuleID = m.DesktopModuleID WHERE d.ModuleName = 'Welnovel\DMX' RETURNING ModuleID", {portalId})
            scalar("INSERT INTO dbo.TabModules (TabID, ModuleID) VALUES (@p0, @p1) RETURNING TabModuleID", {tabId, moduleId})
            Dim admin As New UserInfo With {.PortalID = portalId, .Username = name & "-admin", .DisplayName = name & " admin"}
            admin.Membership.Password = password
            Assert.Equal(DotNetNuke.Security.Membership.UserCreateStatus.Success, UserController.CreateUser(admin))
            scalar("INSERT INTO dbo.UserRoles (UserID, RoleID) VALUES (@p0, @p1) RETURNING UserRoleID", {admin.UserID, admins})
        End Using
        Return portalId
    End Function

    ' The page's hidden field, as a form value (not through HttpUtility: under Mono it would put the web
    ' configuration in place in the test process).
    Private Shared Function Field(page As String, name As String) As String
        Return Uri.EscapeDataString(Regex.Match(page, "name=""" & name & """ id=""" & name & """ value=""([^""]*)""").Groups(1).Value)
    End Function

    <Fact>
    Public Sub TheModuleViewShowsTheRepositoryRootInItsTreeToASignedInAdministrator()
        Dim name = "host" & Guid.NewGuid.ToString("N").Substring(0, 10)
        Dim password = Guid.NewGuid.ToString()
        AddPortal(name, password)
        Dim site = HostSite.Start(name)

        Dim login = site.Send("ctl=Login", "")(3)
        Dim signedIn = site.Send("ctl=Login", "", "__VIEWSTATE=" & Field(login, "__VIEWSTATE") & "&__EVENTVALIDATION=" & Field(login, "__EVENTVALIDATION") &
                                 "&txtUsername=" & name & "-admin&txtPassword=" & password & "&cmdLogin=Sign+in")
        Assert.Equal("302", signedIn(0))
        Dim cookie = signedIn(2).Split(";"c)(0)

        ' On its first request in a portal the module registers its handlers in web.config, and ASP.NET
        ' ends the application: that request may go unanswered, so the view is asked for again.
        Dim view As String()
        Try
            view = site.Send("", cookie)
        Catch e As AppDomainUnloadedException
            view = HostSite.Open(name).Send("", cookie)
        End Try
        Assert.Equal("200", view(0))
        Assert.Contains("Signed in as " & name & " admin", view(3))
        Dim tree = Regex.Match(view(3), "<div id=""Dispatch_AjaxTwoPanel_TreeView1"".*?</ul>", RegexOptions.Singleline).Value
        Assert.Contains("data-id=""ent0""", tree)
        Assert.Contains("data-id=""recyclebin""", tree)
    End Sub

End Class
