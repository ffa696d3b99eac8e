Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Security
Imports System.Xml.Linq
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Storage

''' <summary>What the site sent back for one request (repeated headers joined with ", ").</summary>
<Serializable>
Public Class SiteReply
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
''' The example site served in-process as a web server runs it: an ASP.NET application in its own
''' AppDomain, each request through the whole pipeline. Its folder (under the test output folder) holds
''' example/web.config with the settings a test adds and without the scheduler (its timer would run the
''' module's tasks against the shared database while tests run) and, unless asked for, without the module
''' installer (it would upgrade the module on the shared database), example/Default.aspx (the DNN stand-in's
''' host page) and Install/Install.aspx (its resource pack installer), bin with the assemblies of the test
''' output folder, and the module's web folder at ~/DesktopModules/Welnovel/DMX. A portal is reached
''' through its alias: localhost:port, or localhost/name for the application /name.
''' </summary>
Public Class HostSite
    Inherits MarshalByRefObject

    ''' <summary>Lays the site out in the folder name and starts it as the application virtualPath.</summary>
    Public Shared Function Start(name As String, Optional virtualPath As String = "/", Optional appSettings As Dictionary(Of String, String) = Nothing, Optional install As Boolean = False) As HostSite
        Dim root = RepositoryRoot()
        Dim web = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
        Process.Start("rm", "-rf """ & web & """").WaitForExit()
        Dim bin = Directory.CreateDirectory(Path.Combine(web, "bin")).FullName
        For Each file In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            IO.File.Copy(file, Path.Combine(bin, Path.GetFileName(file)))
        Next
        IO.File.Copy(Path.Combine(root, "example", "Default.aspx"), Path.Combine(web, "Default.aspx"))
        Directory.CreateDirectory(Path.Combine(web, "Install", "Language"))
        IO.File.Copy(Path.Combine(root, "example", "Install", "Install.aspx"), Path.Combine(web, "Install", "Install.aspx"))
        Dim config = XDocument.Load(Path.Combine(root, "example", "web.config"))
        config.Descendants("add").Where(Function(a) CStr(a.Attribute("name")) = "Scheduler" OrElse (Not install AndAlso CStr(a.Attribute("name")) = "Install")).Remove()
        If appSettings IsNot Nothing Then
            ' The test's settings take the place of the example's settings of the same keys.
            Dim settings = config.Root.Element("appSettings")
            settings.Elements("add").Where(Function(a) appSettings.ContainsKey(CStr(a.Attribute("key")))).Remove()
            settings.Add(appSettings.Select(Function(s) New XElement("add", New XAttribute("key", s.Key), New XAttribute("value", s.Value))))
        End If
        config.Save(Path.Combine(web, "web.config"))
        Directory.CreateDirectory(Path.Combine(web, "DesktopModules", "Welnovel"))
        Process.Start("ln", String.Format("-s ""{0}"" ""{1}""", Path.Combine(root, "Welnovel.DNN.Modules.DMX", "src"), Path.Combine(web, "DesktopModules", "Welnovel", "DMX"))).WaitForExit()
        Return CType(ApplicationHost.CreateApplicationHost(GetType(HostSite), virtualPath, web), HostSite)
    End Function

    ''' <summary>The repository's folder: the one above the test output folder that holds example/.</summary>
    Friend Shared Function RepositoryRoot() As String
        Dim root = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(root.FullName, "example"))
            root = root.Parent
        End While
        Return root.FullName
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' One request: url relative to the application ("Default.aspx?ctl=Login") or absolute
    ''' ("https://localhost:20001/dmxdav.axd/Shared/", whose scheme, host and port the request has).
    ''' </summary>
    Public Function Send(method As String, url As String, Optional headers As Dictionary(Of String, String) = Nothing, Optional body As Byte() = Nothing) As SiteReply
        Dim address As New Uri(New Uri("http://localhost" & HttpRuntime.AppDomainAppVirtualPath.TrimEnd("/"c) & "/"), url)
        ' The file is the path up to its first segment with an extension (dmxdav.axd, Default.aspx), the
        ' rest is path info; a path without one (a Web API route) is all file.
        Dim file = Regex.Match(address.AbsolutePath, "^.*?/[^/]*\.[^/]*(?=/|$)").Value
        Dim request As New WorkerRequest(method, address, If(file = "", address.AbsolutePath, file), If(headers, New Dictionary(Of String, String)), If(body, New Byte() {}))
        ' On a thread of its own, so that a request that never ends fails the test instead of hanging it.
        Dim failure As Exception = Nothing
        ThreadPool.QueueUserWorkItem(Sub(state)
                                         Try
                                             HttpRuntime.ProcessRequest(request)
                                         Catch e As Exception
                                             failure = e
                                             request.Done.Set()
                                         End Try
                                     End Sub)
        If Not request.Done.Wait(TimeSpan.FromMinutes(1)) Then Throw New TimeoutException(method & " " & url & ": no answer within a minute")
        If failure IsNot Nothing Then Throw New InvalidOperationException(method & " " & url, failure)
        Return request.Reply
    End Function

    ''' <summary>The cookie that signs the user in, as the forms authentication module reads it.</summary>
    Public Function SignIn(username As String) As String
        Return FormsAuthentication.FormsCookieName & "=" & FormsAuthentication.Encrypt(New FormsAuthenticationTicket(username, False, 30))
    End Function

    ''' <summary>Stores the file through the portal's storage provider and adds its entry (approved, version 1).</summary>
    Public Function AddFile(portalId As Integer, collectionId As Integer, fileName As String, content As Byte(), ownerId As Integer) As Integer
        Dim e As New EntryInfo With {.PortalId = portalId, .CollectionId = collectionId, .Title = fileName, .OriginalFileName = fileName,
            .EntryType = Globals.GetFileType(portalId, Path.GetExtension(fileName)), .FileSize = content.Length, .Owner = ownerId,
            .IsApproved = True, .Version = 1, .Created = Now, .LastModified = Now, .LockedBy = -1, .LockedUntil = Now}
        If Not StorageProvider.Instance(portalId).StoreFile(e, New MemoryStream(content), fileName) Then Throw New IOException("not stored")
        Return DataProvider.Instance().AddEntry(e.PortalId, e.Author, e.CollectionId, e.Created, e.Deleted, e.Entry, e.EntryType, e.FileSize, e.Hidden, e.InheritAttributes, e.IsApproved, e.Keywords, -1, e.LockedBy, e.LockedUntil, e.LockKey, e.MD5Hash, e.OriginalFileName, e.Owner, e.PermissionsOnlyByAdmin, e.Remarks, e.State, e.StorageProviderID, e.Thumbnail, e.Title, e.Version, e.VersionsToKeep, e.WorkflowId, e.PublishFrom, e.PublishTo)
    End Function

    ''' <summary>A request as a web server hands it to ASP.NET: any verb, headers and body.</summary>
    Private Class WorkerRequest
        Inherits SimpleWorkerRequest

        Public ReadOnly Reply As New SiteReply
        Public ReadOnly Done As New ManualResetEventSlim
        Private ReadOnly _method As String, _address As Uri, _filePath As String, _pathInfo As String, _body As Byte()
        Private ReadOnly _headers As Dictionary(Of String, String)
        Private ReadOnly _content As New MemoryStream

        Public Sub New(method As String, address As Uri, filePath As String, headers As Dictionary(Of String, String), body As Byte())
            MyBase.New(filePath.Substring(HttpRuntime.AppDomainAppVirtualPath.TrimEnd("/"c).Length).TrimStart("/"c), address.Query.TrimStart("?"c), TextWriter.Null)
            _method = method
            _address = address
            _filePath = filePath
            _pathInfo = address.AbsolutePath.Substring(filePath.Length)
            _headers = New Dictionary(Of String, String)(headers, StringComparer.OrdinalIgnoreCase)
            _headers("Host") = address.Authority
            _body = body
            If body.Length > 0 Then _headers("Content-Length") = body.Length.ToString()
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return _method
        End Function

        Public Overrides Function GetUriPath() As String
            Return _address.AbsolutePath
        End Function

        Public Overrides Function GetFilePath() As String
            Return _filePath
        End Function

        Public Overrides Function GetPathInfo() As String
            Return _pathInfo
        End Function

        Public Overrides Function GetServerName() As String
            Return _address.Host
        End Function

        Public Overrides Function GetLocalPort() As Integer
            Return _address.Port
        End Function

        Public Overrides Function IsSecure() As Boolean
            Return _address.Scheme = Uri.UriSchemeHttps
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
            Reply.Status = statusCode
        End Sub

        Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
            SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
            Reply.Headers(name) = If(Reply.Headers.ContainsKey(name), Reply.Headers(name) & ", " & value, value)
        End Sub

        Public Overrides Sub SendResponseFromMemory(data() As Byte, length As Integer)
            _content.Write(data, 0, length)
        End Sub

        Public Overrides Sub EndOfRequest()
            Reply.Body = _content.ToArray()
            Done.Set()
        End Sub
    End Class
End Class
