Imports System.IO
Imports System.Threading
Imports System.Web.Hosting
Imports System.Web.Security
Imports System.Xml.Linq
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Storage

''' <summary>
''' The module's Web API served in-process as a web server runs it: an ASP.NET application in its own
''' AppDomain whose bin holds the built parts, with the tests' configuration as its web.config plus forms
''' authentication and the DNN stand-in's ServicesModule (which maps the module's routes), and the
''' module's web folder at ~/DesktopModules/Welnovel/DMX. Requests go through the whole pipeline.
''' </summary>
Public Class ApiSite
    Inherits MarshalByRefObject

    ' The licence server's address in the site's configuration: a port on this machine.
    Public Shared ReadOnly LicenseServerPort As Integer = FreePort()
    Private Shared _site As ApiSite

    Public Shared ReadOnly Property Site As ApiSite
        Get
            SyncLock GetType(ApiSite)
                If _site Is Nothing Then _site = Start()
                Return _site
            End SyncLock
        End Get
    End Property

    Private Shared Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Function Start() As ApiSite
        Dim root = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Dim buildConfiguration = root.Name
        While Not Directory.Exists(Path.Combine(root.FullName, "006_WelnovelDNNModulesDMXCore8"))
            root = root.Parent
        End While
        Dim web = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ApiSite")
        Process.Start("rm", "-rf """ & web & """").WaitForExit()
        Dim bin = Directory.CreateDirectory(Path.Combine(web, "bin")).FullName
        For Each part In {"006_WelnovelDNNModulesDMXCore8", "008_WelnovelDNNModulesDMX"}
            Dim output = Path.Combine(root.FullName, part, "src", "bin", buildConfiguration)
            If Not Directory.Exists(output) Then Continue For
            For Each file In Directory.GetFiles(output, "*.dll")
                IO.File.Copy(file, Path.Combine(bin, Path.GetFileName(file)), True)
            Next
        Next
        Dim tests = GetType(ApiSite).Assembly.Location
        IO.File.Copy(tests, Path.Combine(bin, Path.GetFileName(tests)), True)
        Directory.CreateDirectory(Path.Combine(web, "DesktopModules", "Welnovel"))
        Process.Start("ln", String.Format("-s ""{0}"" ""{1}""", Path.Combine(root.FullName, "008_WelnovelDNNModulesDMX", "src"), Path.Combine(web, "DesktopModules", "Welnovel", "DMX"))).WaitForExit()

        Dim config = XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        config.Root.Element("connectionStrings").AddAfterSelf(
            <appSettings>
                <add key="DMX_LicenseServer" value=<%= "http://127.0.0.1:" & LicenseServerPort %>/>
            </appSettings>,
            <system.web>
                <authentication mode="Forms"/>
                <httpModules>
                    <add name="Services" type="DotNetNuke.Web.Api.ServicesModule, DotNetNuke"/>
                </httpModules>
            </system.web>)
        config.Save(Path.Combine(web, "web.config"))
        Return CType(ApplicationHost.CreateApplicationHost(GetType(ApiSite), "/", web), ApiSite)
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ' The cookie that signs the user in, as the forms authentication module reads it.
    Public Function SignIn(username As String) As String
        Return FormsAuthentication.FormsCookieName & "=" & FormsAuthentication.Encrypt(New FormsAuthenticationTicket(username, False, 30))
    End Function

    ' Stores the file through the portal's storage provider and adds its entry (approved, version 1).
    Public Function AddFile(portalId As Integer, collectionId As Integer, fileName As String, content As Byte(), ownerId As Integer) As Integer
        Dim e As New EntryInfo With {.PortalId = portalId, .CollectionId = collectionId, .Title = fileName, .OriginalFileName = fileName,
            .EntryType = Globals.GetFileType(portalId, Path.GetExtension(fileName)), .FileSize = content.Length, .Owner = ownerId,
            .IsApproved = True, .Version = 1, .Created = Now, .LastModified = Now, .LockedBy = -1, .LockedUntil = Now}
        If Not StorageProvider.Instance(portalId).StoreFile(e, New MemoryStream(content), fileName) Then Throw New IOException("not stored")
        Return DataProvider.Instance().AddEntry(e.PortalId, e.Author, e.CollectionId, e.Created, e.Deleted, e.Entry, e.EntryType, e.FileSize, e.Hidden, e.InheritAttributes, e.IsApproved, e.Keywords, -1, e.LockedBy, e.LockedUntil, e.LockKey, e.MD5Hash, e.OriginalFileName, e.Owner, e.PermissionsOnlyByAdmin, e.Remarks, e.State, e.StorageProviderID, e.Thumbnail, e.Title, e.Version, e.VersionsToKeep, e.WorkflowId, e.PublishFrom, e.PublishTo)
    End Function

    ' One request through the application: "GET", "DesktopModules/…/API/Entries/Permissions?entryId=5".
    Public Function Send(method As String, url As String, headers As Dictionary(Of String, String), Optional body As Byte() = Nothing) As ApiResponse
        Dim parts = url.Split({"?"c}, 2)
        Dim request As New WorkerRequest(method, parts(0), If(parts.Length > 1, parts(1), ""), headers, If(body, New Byte() {}))
        Web.HttpRuntime.ProcessRequest(request)
        If Not request.Done.Wait(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException(url)
        Return request.Response
    End Function

    Private Class WorkerRequest
        Inherits SimpleWorkerRequest

        Public ReadOnly Response As New ApiResponse
        Public ReadOnly Done As New ManualResetEventSlim
        Private ReadOnly _method As String, _path As String, _headers As Dictionary(Of String, String), _body As Byte()
        Private ReadOnly _content As New MemoryStream

        Public Sub New(method As String, page As String, query As String, headers As Dictionary(Of String, String), body As Byte())
            MyBase.New(page, query, TextWriter.Null)
            _method = method
            _path = "/" & page
            _headers = New Dictionary(Of String, String)(headers, StringComparer.OrdinalIgnoreCase)
            _body = body
            If body.Length > 0 Then _headers("Content-Length") = body.Length.ToString()
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return _method
        End Function

        ' The whole path names the resource (the base class would take its first segment as the page).
        Public Overrides Function GetUriPath() As String
            Return _path
        End Function

        Public Overrides Function GetFilePath() As String
            Return _path
        End Function

        Public Overrides Function GetPathInfo() As String
            Return ""
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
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
            Response.Status = statusCode
        End Sub

        Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
            Response.Headers(GetKnownResponseHeaderName(index)) = value
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
            Response.Headers(name) = value
        End Sub

        Public Overrides Sub SendResponseFromMemory(data() As Byte, length As Integer)
            _content.Write(data, 0, length)
        End Sub

        Public Overrides Sub EndOfRequest()
            Response.Body = _content.ToArray()
            Done.Set()
        End Sub
    End Class
End Class

<Serializable>
Public Class ApiResponse
    Public Status As Integer
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Body As Byte() = {}

    Public ReadOnly Property Text As String
        Get
            Return System.Text.Encoding.UTF8.GetString(Body)
        End Get
    End Property
End Class
