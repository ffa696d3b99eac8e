Imports System.IO
Imports System.Text
Imports System.Xml.Linq
Imports DotNetNuke.Entities.Users
Imports Newtonsoft.Json.Linq
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Services.Subscription
Imports Xunit

''' <summary>
''' A portal of its own (HostTests.AddPortal) also reached at http://localhost:PORT/ on the shared in-process
''' site (ApiSite): an administrator with a password (who owns the folder Inbox and is the portal's
''' administrator), a registered user, a superuser, and the module on the home tab.
''' </summary>
Public Class ServicePortal
    Public ReadOnly PortalId, Port, ModuleId, InboxId As Integer
    Public ReadOnly Admin, Member, Host As UserInfo
    Public Const Password As String = "Service-pass-1"

    Public Sub New()
        Dim name = "service-" & Guid.NewGuid.ToString("N").Substring(0, 10)
        PortalId = HostTests.AddPortal(name, Password)
        Port = 20000 + PortalId
        DatabaseFixture.Scalar("INSERT INTO dbo.PortalAlias (PortalID, HTTPAlias) VALUES (@p0, @p1) RETURNING PortalID", PortalId, "localhost:" & Port)
        Admin = UserController.GetUserByName(PortalId, name & "-admin")
        Member = NewUser(name & "-member", False)
        Host = NewUser(name & "-host", True)
        DatabaseFixture.Scalar("UPDATE dbo.Portals SET AdministratorId = @p1 WHERE PortalID = @p0 RETURNING PortalID", PortalId, Admin.UserID)
        ModuleId = DatabaseFixture.Scalar("SELECT ModuleID FROM dbo.Modules WHERE PortalID = @p0", PortalId)
        DataProvider.Instance().SetSetting(PortalId, "DefaultDMXModuleId", ModuleId.ToString())
        InboxId = AddFolder("Inbox", 0)
        ' The host's allowed file extensions, which the Web API upload checks (the example's seed sets them).
        DatabaseFixture.Scalar("INSERT INTO dbo.HostSettings (SettingName, SettingValue) VALUES ('FileExtensions', 'txt,zip,pdf,png') ON CONFLICT DO NOTHING RETURNING 0")
    End Sub

    ' A registered user of the portal (its registered role comes with it), or a superuser.
    Protected Function NewUser(username As String, superUser As Boolean) As UserInfo
        Dim user As New UserInfo With {.PortalID = If(superUser, -1, PortalId), .Username = username, .DisplayName = username, .Email = username & "@example.com", .IsSuperUser = superUser}
        user.Membership.Password = Password
        user.Membership.Approved = True
        Assert.Equal(DotNetNuke.Security.Membership.UserCreateStatus.Success, UserController.CreateUser(user))
        Return user
    End Function

    ''' <summary>A folder of the administrator; a synchronised folder when it names a server folder.</summary>
    Public Function AddFolder(title As String, collectionId As Integer, Optional serverFolder As String = "") As Integer
        Return DataProvider.Instance().AddEntry(PortalId, "", collectionId, Now, False, If(serverFolder = "", "", "Import"), If(serverFolder = "", "Collection", "Collection.SyncFolder"),
                                                0, False, True, True, "", -1, -1, Now.AddMinutes(-1), Guid.Empty, "", serverFolder, Admin.UserID, False, "", "", 0, "", title, 1, 0, "", Nothing, Nothing)
    End Function

    Public Function Titles(collectionId As Integer) As String()
        Return EntriesController.GetCollectionContents(PortalId, collectionId, -1, True, "", False, False, False, False, "").Select(Function(e) e.Title).OrderBy(Function(t) t).ToArray()
    End Function

    Public Function Send(method As String, page As String, Optional headers As Dictionary(Of String, String) = Nothing, Optional body As Byte() = Nothing) As SiteReply
        Return ApiSite.Site.Send(method, "http://localhost:" & Port & "/" & page, headers, body)
    End Function

    ''' <summary>The header that signs the user (the administrator unless given) in.</summary>
    Public Function Cookie(Optional user As UserInfo = Nothing) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"Cookie", ApiSite.Site.SignIn(If(user, Admin).Username)}}
    End Function

    ''' <summary>The entry's file through the Web API download, as the user (signed out without one).</summary>
    Public Function Download(entryId As Integer, Optional user As UserInfo = Nothing) As SiteReply
        Return Send("GET", "DesktopModules/Welnovel/DMX/API/Entries/Download?PortalId=" & PortalId & "&EntryId=" & entryId, If(user Is Nothing, Nothing, Cookie(user)))
    End Function

    ''' <summary>A postback of the page's form (EditEntryTests.FormOf) as the user (the administrator unless given), from the control target, with the fields changed.</summary>
    Public Function PostBack(url As String, page As String, target As String, Optional fields As Dictionary(Of String, String) = Nothing, Optional user As UserInfo = Nothing) As SiteReply
        Dim form = EditEntryTests.FormOf(page)
        For Each f In If(fields, New Dictionary(Of String, String))
            form(f.Key) = f.Value
        Next
        form("__EVENTTARGET") = target
        Dim headers = Cookie(user)
        headers("Content-Type") = "application/x-www-form-urlencoded"
        Return Send("POST", url, headers, Encoding.UTF8.GetBytes(String.Join("&", form.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value)))))
    End Function
End Class

''' <summary>
''' The module's services: the SOAP web service, the import of a server folder, the Web API upload
''' through the public API class, the scheduled tasks (synchronised folders, notifications for
''' subscribers) and the module's export and import as DNN's host calls them.
''' </summary>
Public Class ServiceTests
    Implements IClassFixture(Of ServicePortal)

    Private ReadOnly _portal As ServicePortal

    Public Sub New(portal As ServicePortal)
        _portal = portal
    End Sub

    Private Function Soap(method As String, body As String) As XElement
        Dim envelope = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Header>" &
            "<LoginCredentials xmlns=""http://docs.example/dmx""><Password>" & ServicePortal.Password & "</Password><Username>" & _portal.Admin.Username &
            "</Username><PortalId>" & _portal.PortalId & "</PortalId></LoginCredentials></soap:Header><soap:Body><" & method & " xmlns=""http://docs.example/dmx"">" &
            body & "</" & method & "></soap:Body></soap:Envelope>"
        Dim reply = _portal.Send("POST", "DesktopModules/Welnovel/DMX/Webservice/Service.asmx",
                                 New Dictionary(Of String, String) From {{"Content-Type", "text/xml; charset=utf-8"}, {"SOAPAction", """http://docs.example/dmx/" & method & """"}},
                                 Encoding.UTF8.GetBytes(envelope))
        Assert.True(reply.Status = 200, reply.Text)
        Return XDocument.Parse(reply.Text).Descendants(XName.Get(method & "Result", "http://docs.example/dmx")).Single()
    End Function

    ' Runs the module's scheduled task as a superuser does on the host's schedule page ("Run now"),
    ' its row added as the example's seed adds it.
    Private Sub RunNow(task As String)
        Dim typeName = "Welnovel.DNN.Modules.DMX." & task & ", Welnovel.DNN.Modules.DMX.Core"
        DatabaseFixture.Scalar("INSERT INTO dbo.Schedule (TypeFullName, FriendlyName, TimeLapse, TimeLapseMeasurement, Enabled) SELECT @p0, @p0, 1, 'd', 1" &
                               " WHERE NOT EXISTS (SELECT 1 FROM dbo.Schedule WHERE TypeFullName = @p0) RETURNING 0", typeName)
        Dim scheduleId = DatabaseFixture.Scalar("SELECT min(ScheduleID) FROM dbo.Schedule WHERE TypeFullName = @p0", typeName)
        Dim signedIn = _portal.Cookie(_portal.Host)
        Dim page = _portal.Send("GET", "Default.aspx?ctl=Schedule", signedIn).Text
        signedIn("Content-Type") = "application/x-www-form-urlencoded"
        Dim reply = _portal.Send("POST", "Default.aspx?ctl=Schedule", signedIn, Encoding.UTF8.GetBytes("__EVENTTARGET=cmdRun" & scheduleId & "&__EVENTARGUMENT=&__VIEWSTATE=" & HostTests.Field(page, "__VIEWSTATE") &
                                                                                                       "&__EVENTVALIDATION=" & HostTests.Field(page, "__EVENTVALIDATION")))
        Assert.True(reply.Status = 302, reply.Text)
    End Sub

    ' UploadEntry takes an entry with only its folder: the new entry gets the file's name and size and
    ' its id comes back; DownloadEntry then gives the file back in chunks of exactly ChunkSize bytes.
    <Fact>
    Public Sub SoapUploadEntryAddsTheFileAndDownloadEntryReturnsItInChunks()
        Dim id = CInt(Soap("UploadEntry", "<Entry><CollectionId>" & _portal.InboxId & "</CollectionId><Title>Digits</Title></Entry>" &
                                          "<File>" & Convert.ToBase64String(Encoding.UTF8.GetBytes("0123456789")) & "</File><OriginalFilename>digits.txt</OriginalFilename>").Value)
        Dim stored = EntriesController.GetEntry(_portal.PortalId, id)
        Assert.Equal(_portal.InboxId, stored.CollectionId)
        Assert.Equal("digits.txt", stored.OriginalFileName)
        Assert.Equal(10L, stored.FileSize)

        Dim chunk = Soap("DownloadEntry", "<EntryId>" & id & "</EntryId><ChunkSize>4</ChunkSize><ChunkNumber>1</ChunkNumber>")
        Assert.Equal("4567", Encoding.UTF8.GetString(Convert.FromBase64String(chunk.Value)))
    End Sub

    ' SetEntry of an existing entry (as GetEntry gave it, with new keywords) writes it, keeps its
    ' permissions and attributes, and logs the edit.
    <Fact>
    Public Sub SoapSetEntryUpdatesAnExistingEntryAndKeepsItsPermissionsAndAttributes()
        Dim id = ApiSite.Site.AddFile(_portal.PortalId, _portal.InboxId, "budget.txt", Encoding.UTF8.GetBytes("budget"), _portal.Admin.UserID)
        Welnovel.DNN.Modules.DMX.Security.Permissions.EntryPermissionController.AddUserPermission(_portal.PortalId, id, "VIEW", _portal.Member.UserID)
        Dim attributeId = Welnovel.DNN.Modules.DMX.Entities.Attributes.AttributesController.AddAttribute(New Welnovel.DNN.Modules.DMX.Entities.Attributes.AttributeInfo With {
            .PortalId = _portal.PortalId, .Addon = "Core", .AttributeName = "Cost centre", .CollectionId = -1, .Key = "CostCentre", .ValueType = "String"})
        DataProvider.Instance().AddEntryAttribute(attributeId, id, "CC-7")

        Dim entry = Soap("GetEntry", "<EntryId>" & id & "</EntryId>")
        entry.Name = entry.Name.Namespace + "Entry"
        entry.SetElementValue(entry.Name.Namespace + "Keywords", "costs")
        Assert.Equal(id.ToString(), Soap("SetEntry", entry.ToString()).Value)
        Dim stored = EntriesController.GetEntry(_portal.PortalId, id)
        Assert.Equal("costs", stored.Keywords)
        Assert.True(Welnovel.DNN.Modules.DMX.Security.Permissions.EntryPermissionController.HasEntryPermission(_portal.PortalId, id, "VIEW", _portal.Member.UserID))
        Assert.Equal("CC-7", stored.CustomAttributes.Cast(Of Welnovel.DNN.Modules.DMX.Entities.Attributes.EntryAttributeInfo)().Single().Value)
        Assert.Equal(1, DatabaseFixture.Scalar("SELECT count(*) FROM dbo.DMX_Log WHERE EntryId = @p0 AND Action = 'Edit'", id))
    End Sub

    ' ImportExecute.aspx (where the import screen sends the administrator) imports the files and
    ' sub-folders of a server folder into the repository folder; empty files are skipped.
    <Fact>
    Public Sub ImportExecuteImportsAServerFolderIntoTheFolder()
        Dim source = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "dmx-import-" & Guid.NewGuid.ToString("N"))).FullName
        Try
            File.WriteAllText(Path.Combine(source, "minutes.txt"), "minutes")
            File.WriteAllText(Path.Combine(source, "empty.txt"), "")
            File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(source, "plans")).FullName, "plan.txt"), "plan")
            Dim target = _portal.AddFolder("Imported", _portal.InboxId)

            Dim reply = _portal.Send("GET", "DesktopModules/Welnovel/DMX/Admin/ImportExecute.aspx?portalid=" & _portal.PortalId & "&tabid=-1&mid=" & _portal.ModuleId &
                                     "&c=" & target & "&d=" & Uri.EscapeDataString(source), _portal.Cookie())
            Assert.Contains("Finished Importing Content", reply.Text)
            Assert.Equal({"minutes", "plans"}, _portal.Titles(target))
            Dim plans = EntriesController.GetCollectionContents(_portal.PortalId, target, -1, True, "", False, False, False, False, "").Single(Function(e) e.Title = "plans")
            Assert.Equal({"plan"}, _portal.Titles(plans.EntryId))
        Finally
            Directory.Delete(source, True)
        End Try
    End Sub

    ' The Web API upload adds a file through the public API class (API.AddFile) and replaces it when a
    ' file of that name is already in the folder (API.GetFileInFolder).
    <Fact>
    Public Sub WebApiUploadAddsThroughTheApiClassThenReplaces()
        Dim upload = Function() As JObject
                         Dim token = Guid.NewGuid.ToString("N")
                         Dim body = "--b" & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""agenda.txt""" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf &
                                    "agenda " & token & vbCrLf & "--b--" & vbCrLf
                         Dim reply = _portal.Send("POST", "DesktopModules/Welnovel/DMX/API/Entries/Upload?collectionId=" & _portal.InboxId,
                             New Dictionary(Of String, String) From {{"Content-Type", "multipart/form-data; boundary=b"}, {"RequestVerificationToken", token}, {"ModuleId", _portal.ModuleId.ToString()},
                                                                     {"Cookie", ApiSite.Site.SignIn(_portal.Admin.Username) & "; __RequestVerificationToken=" & token}},
                             Encoding.UTF8.GetBytes(body))
                         Assert.True(reply.Status = 200, reply.Text)
                         Return JObject.Parse(reply.Text)
                     End Function
        Assert.Equal("agenda.txt", CStr(upload()("Uploaded")(0)))
        Assert.Equal("agenda.txt", CStr(upload()("Replaced")(0)))
        Dim agenda = EntriesController.GetCollectionContents(_portal.PortalId, _portal.InboxId, -1, True, "", False, False, False, False, "").Single(Function(e) e.Title = "agenda")
        Assert.Equal(2, agenda.Version)
    End Sub

    ' The scheduler's task for synchronised folders imports a file dropped into the server folder, on
    ' every run: each run locks the folder and unlocks it when done.
    <Fact>
    Public Sub SyncFolderTaskBringsFilesDroppedInTheServerFolderOnEachRun()
        Dim source = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "dmx-sync-" & Guid.NewGuid.ToString("N"))).FullName
        Try
            Dim folder = _portal.AddFolder("Synced", _portal.InboxId, source)
            File.WriteAllText(Path.Combine(source, "first.txt"), "first")
            RunNow("Services.SyncFolders.SyncFolderTask")
            Assert.Equal({"first"}, _portal.Titles(folder))
            Threading.Thread.Sleep(1100)
            File.WriteAllText(Path.Combine(source, "second.txt"), "second")
            RunNow("Services.SyncFolders.SyncFolderTask")
            Assert.Equal({"first", "second"}, _portal.Titles(folder))
        Finally
            Directory.Delete(source, True)
        End Try
    End Sub

    ' A user subscribed to a folder (the menu's subscribe command) is notified by the scheduled task of
    ' an edit inside it, when the log type Edit notifies subscribers (the notification rules screen).
    <Fact>
    Public Sub ScheduledTaskNotifiesASubscriberOfAnEditInTheFolder()
        Dim folder = _portal.AddFolder("Watched", _portal.InboxId)
        Dim document = DataProvider.Instance().AddEntry(_portal.PortalId, "", folder, Now, False, "", "File", 1, False, True, True, "", -1, -1, Now, Guid.Empty, "", "report.txt",
                                                        _portal.Admin.UserID, False, "", "", 0, "", "report", 1, 0, "", Nothing, Nothing)
        Dim edit = LogTypesController.GetLogType("Edit", _portal.PortalId)
        edit.NotifySubscribers = "CORE_NOTIFY"
        LogTypesController.UpdateLogType(edit)
        Welnovel.DNN.Modules.DMX.Security.Permissions.EntryPermissionController.AddUserPermission(_portal.PortalId, folder, "VIEW", _portal.Member.UserID)
        SubscriptionsController.Subscribe(_portal.PortalId, "ent" & folder, New Welnovel.DNN.Modules.DMX.Security.DMXUser(_portal.Member), True)
        LoggingController.Log(_portal.PortalId, document, _portal.Admin.UserID, "Edit")

        RunNow("Services.Schedule.ScheduledTask")
        Assert.Equal(1, DatabaseFixture.Scalar("SELECT count(*) FROM dbo.DMX_Notifications n JOIN dbo.DMX_Log l ON l.LogId = n.LogId" &
                                               " WHERE l.EntryId = @p0 AND l.Action = 'Edit' AND n.UserId = @p1 AND n.Template = 'CORE_NOTIFY'", document, _portal.Member.UserID))
    End Sub

    ' Mail me (the view's command) mails the user the selected documents, listed and zipped, as the log
    ' type MailMe of a new portal says. The mail goes to the host's SMTP server, the example's sink on
    ' 127.0.0.1:2525: this test listens there itself when nothing else does, and reads the mail.
    <Fact>
    Public Sub MailMeMailsTheSelectedDocumentsToTheUser()
        DatabaseFixture.Scalar("INSERT INTO dbo.HostSettings (SettingName, SettingValue) VALUES ('SMTPServer', '127.0.0.1:2525') ON CONFLICT DO NOTHING RETURNING 0")
        DatabaseFixture.Scalar("UPDATE dbo.Portals SET Email = 'office@example.com' WHERE PortalID = @p0 RETURNING PortalID", _portal.PortalId)
        Dim ids = {"timetable", "rota"}.Select(Function(t) ApiSite.Site.AddFile(_portal.PortalId, _portal.InboxId, t & ".txt", Encoding.UTF8.GetBytes(t), _portal.Admin.UserID)).ToArray()
        For Each id In ids
            Welnovel.DNN.Modules.DMX.Security.Permissions.EntryPermissionController.AddUserPermission(_portal.PortalId, id, "VIEW", _portal.Member.UserID)
        Next
        Dim mails As New List(Of String), sink As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 2525)
        Try
            sink.Start()
            Threading.Tasks.Task.Run(Sub() Receive(sink, mails))
        Catch ex As Net.Sockets.SocketException
            sink = Nothing
        End Try
        Try
            Dim headers = _portal.Cookie(_portal.Member)
            headers("Content-Type") = "application/x-www-form-urlencoded"
            Dim reply = _portal.Send("POST", "Default.aspx", headers, Encoding.UTF8.GetBytes("__CACALLBACK=Dispatch_AjaxTwoPanel_CommandCallBack&__CAPARAM=mailme&__CAPARAM=ent" & String.Join(",ent", ids)))
            Assert.True(reply.Text.Contains("The documents were sent to " & _portal.Member.Email), reply.Text)
            If sink IsNot Nothing Then
                Dim mail = mails.Single(Function(m) m.Contains("To: " & _portal.Member.Email))
                Assert.Contains("timetable.txt (version 1", mail)
                Assert.Contains("rota.txt (version 1", mail)
                Assert.Contains("filename=Files.zip", mail)
                Assert.DoesNotMatch("\[\w+:\w+\]", mail)
            End If
        Finally
            sink?.Stop()
        End Try
    End Sub

    ' A plain SMTP server: keeps each message it takes until the listener stops.
    Private Shared Sub Receive(listener As Net.Sockets.TcpListener, mails As List(Of String))
        Do
            Using client = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                writer.WriteLine("220 test")
                Dim line = reader.ReadLine()
                Do Until line Is Nothing OrElse line.StartsWith("QUIT")
                    If line = "DATA" Then
                        writer.WriteLine("354 go on")
                        Dim mail As New StringBuilder
                        line = reader.ReadLine()
                        Do Until line Is Nothing OrElse line = "."
                            mail.AppendLine(line)
                            line = reader.ReadLine()
                        Loop
                        mails.Add(mail.ToString())
                    End If
                    writer.WriteLine("250 OK")
                    line = reader.ReadLine()
                Loop
                writer.WriteLine("221 bye")
            End Using
        Loop
    End Sub

    ' DNN's host offers Export Content and Import Content for a module whose business controller is
    ' IPortable: the text the one gives, pasted into the other on a module of another portal, brings the
    ' folder and its documents there (the import restarts the application: a site of its own).
    <Fact>
    Public Sub ContentExportedOnTheHostPageImportsIntoAnotherPortalsModule()
        Dim folder = "Contracts " & Guid.NewGuid.ToString("N")
        Dim folderId = _portal.AddFolder(folder, 0)
        For Each title In {"lease", "service"}
            DataProvider.Instance().AddEntry(_portal.PortalId, "", folderId, Now, False, "", "File", 1, False, True, True, "", -1, -1, Now, Guid.Empty, "", title & ".txt",
                                             _portal.Admin.UserID, False, "", "", 0, "", title, 1, 0, "", Nothing, Nothing)
        Next
        Dim target As New ServicePortal
        Dim site = HostSite.Start("PortableSite")
        Dim admin = New Dictionary(Of String, String) From {{"Cookie", site.SignIn(_portal.Admin.Username)}}
        Dim view = site.Send("GET", "http://localhost:" & _portal.Port & "/Default.aspx", admin).Text
        Dim export = site.Send("GET", "http://localhost:" & _portal.Port & Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Match(view, "href=""([^""]*)"">Export Content<").Groups(1).Value), admin).Text
        Dim content = EditEntryTests.FormOf(export)("txtContent").Trim()
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-8"" ?><content type=""WelnovelDMX"" version=", content)

        Dim import = "http://localhost:" & target.Port & "/Default.aspx?ctl=ImportModule&moduleid=" & target.ModuleId
        Dim headers = New Dictionary(Of String, String) From {{"Cookie", site.SignIn(target.Admin.Username)}, {"Content-Type", "application/x-www-form-urlencoded"}}
        Dim form = EditEntryTests.FormOf(site.Send("GET", import, headers).Text)
        form("txtContent") = content
        form("__EVENTTARGET") = "cmdImport"
        Dim imported = site.Send("POST", import, headers, Encoding.UTF8.GetBytes(String.Join("&", form.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value)))))
        Assert.True(imported.Status = 302, imported.Text)
        Dim copy = EntriesController.GetEntryByTitle(target.PortalId, 0, folder, "", False, False)
        Assert.Equal({"lease", "service"}, target.Titles(copy.EntryId))
    End Sub

End Class
