Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports System.Xml.Linq
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.ApplicationPermissions
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Xunit

''' <summary>What the host sent back for one request.</summary>
<Serializable>
Public Class WebDavReply
    Public Status As Integer
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Body As Byte() = {}

    Public ReadOnly Property Text As String
        Get
            Return Encoding.UTF8.GetString(Body)
        End Get
    End Property
End Class

''' <summary>
''' One request as a web server hands it to ASP.NET: any verb, its headers and body, over HTTPS to
''' the host named in its Host header; the reply is collected as bytes.
''' </summary>
Public Class WebDavWorkerRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly _verb As String, _host As String, _port As Integer, _body As Byte()
    Private ReadOnly _headers As Dictionary(Of String, String)
    Private ReadOnly _done As New ManualResetEvent(False)
    Public ReadOnly Reply As New WebDavReply
    Private ReadOnly _output As New MemoryStream

    Public Sub New(verb As String, page As String, headers As Dictionary(Of String, String), body As Byte())
        MyBase.New(page, "", TextWriter.Null)
        _verb = verb
        _headers = headers
        _body = If(body, New Byte() {})
        Dim hostHeader = headers("Host").Split(":"c)
        _host = hostHeader(0)
        _port = CInt(hostHeader(1))
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return _verb
    End Function

    Public Overrides Function GetServerName() As String
        Return _host
    End Function

    Public Overrides Function GetLocalPort() As Integer
        Return _port
    End Function

    Public Overrides Function IsSecure() As Boolean
        Return True
    End Function

    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        If index = HeaderContentLength Then Return _body.Length.ToString()
        Dim value As String = Nothing
        _headers.TryGetValue(GetKnownRequestHeaderName(index), value)
        Return value
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Return _headers.Where(Function(h) GetKnownRequestHeaderIndex(h.Key) < 0).Select(Function(h) New String() {h.Key, h.Value}).ToArray()
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return _body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
        Reply.Status = statusCode
    End Sub

    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
        SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        Reply.Headers(name) = If(Reply.Headers.ContainsKey(name), Reply.Headers(name) & ", " & value, value)
    End Sub

    Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
        _output.Write(data, 0, length)
    End Sub

    Public Overrides Sub EndOfRequest()
        Reply.Body = _output.ToArray()
        _done.Set()
    End Sub

    Public Sub WaitForEnd()
        _done.WaitOne(TimeSpan.FromMinutes(2))
    End Sub
End Class

''' <summary>The web application in its own application domain, answering one request at a time.</summary>
Public Class WebDavHost
    Inherits MarshalByRefObject

    Public Function Send(verb As String, page As String, headers As Dictionary(Of String, String), body As Byte()) As WebDavReply
        Dim request As New WebDavWorkerRequest(verb, page, headers, body)
        HttpRuntime.ProcessRequest(request)
        request.WaitForEnd()
        Return request.Reply
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' The database portal of DatabaseFixture, reached at https://localhost:PORT/ (its own alias), with
''' WebDAV on, a user of the Readers role (who may use WebDAV) with a password, a folder Shared the
''' role may view, add to and edit, and a document beside it; and the web application that has
''' DavHandler on dmxdav.axd and AuthenticationModule, as the module's web.config entries set them.
''' </summary>
Public Class WebDavFixture
    Inherits DatabaseFixture
    Implements IDisposable

    Public ReadOnly Port, SharedId As Integer
    Public ReadOnly UserName As String = "dav" & Guid.NewGuid().ToString("N").Substring(0, 8), Password As String = "Dav-pass-1"
    Private ReadOnly _webDir As String = Path.Combine(Path.GetTempPath(), "dmx-webdav-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _host As WebDavHost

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

        ' The test assembly's configuration with the module's handler and module entries is the site's web.config.
        Directory.CreateDirectory(Path.Combine(_webDir, "bin"))
        For Each file In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            System.IO.File.Copy(file, Path.Combine(_webDir, "bin", Path.GetFileName(file)))
        Next
        Dim config = XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        config.Root.Add(XElement.Parse(
            "<system.web><compilation batch='false' /><httpRuntime requestValidationMode='2.0' /><authentication mode='Forms' />" &
            "<httpModules><add name='WebDAVAuthenticationModule' type='Welnovel.DNN.Modules.DMX.WebDAV.AuthenticationModule, Welnovel.DNN.Modules.DMX.WebDAV' /></httpModules>" &
            "<httpHandlers><add verb='GET,HEAD,PUT,OPTIONS,PROPFIND,PROPPATCH,COPY,MOVE,DELETE,MKCOL,LOCK,UNLOCK,DEBUG' path='dmxdav.axd' type='Welnovel.DNN.Modules.DMX.WebDAV.DavHandler, Welnovel.DNN.Modules.DMX.WebDAV' /></httpHandlers></system.web>"))
        config.Save(Path.Combine(_webDir, "web.config"))
        _host = CType(ApplicationHost.CreateApplicationHost(GetType(WebDavHost), "/", _webDir), WebDavHost)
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
    Public Function Send(verb As String, page As String, Optional body As String = Nothing, Optional signedIn As Boolean = True, Optional headers As String() = Nothing) As WebDavReply
        Dim all As New Dictionary(Of String, String) From {{"Host", "localhost:" & Port}}
        If signedIn Then all("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(UserName & ":" & Password))
        For i = 0 To If(headers, {}).Length - 1 Step 2
            all(headers(i)) = headers(i + 1)
        Next
        Return _host.Send(verb, page.TrimStart("/"c), all, If(body Is Nothing, Nothing, Encoding.UTF8.GetBytes(body)))
    End Function

    Private Sub DisposeSite() Implements IDisposable.Dispose
        Scalar("DELETE FROM dbo.PortalAlias WHERE PortalID = @p0 RETURNING PortalID", PortalId)
        Dispose()
        Try
            Directory.Delete(_webDir, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
