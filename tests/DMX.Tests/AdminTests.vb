Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports DotNetNuke.Entities.Users
Imports Welnovel.DNN.Modules.DMX.Services
Imports Xunit

''' <summary>
''' The administration screens of a portal of their own (HostTests.AddPortal: its administrator, a tab with
''' the module), also at the alias localhost:port/name, whose requests a listener hands to the site, so the
''' module can call its own site back; German as a second language; the module's installed package (as the example's seed adds it); a superuser; the stand-in servers of
''' stubs/Servers (example/packs) in-process, the pack server's address in the site's settings. The portal counts as
''' prepared (the schema gave it its rows), so the module's first view leaves web.config as it is.
''' </summary>
Public Class AdminSite
    Implements IDisposable

    Public ReadOnly Name As String = "admin" & Guid.NewGuid.ToString("N").Substring(0, 10)
    Public ReadOnly Root As String, PortalId, TabId, ModuleId, Port As Integer
    Public ReadOnly Superuser As String = Name & "-host", Administrator As String = Name & "-admin"
    Public ReadOnly Site As HostSite
    Private ReadOnly _servers As HttpListener, _bridge As New HttpListener

    Public Sub New()
        Root = HostSite.RepositoryRoot()
        PortalId = HostTests.AddPortal(Name, Guid.NewGuid.ToString())
        Port = ApiSite.FreePort()
        DatabaseFixture.Scalar("INSERT INTO dbo.PortalAlias (PortalID, HTTPAlias) VALUES (@p0, @p1) RETURNING PortalID", PortalId, "localhost:" & Port & "/" & Name)
        DatabaseFixture.Scalar("INSERT INTO dbo.PortalLanguages (PortalID, CultureCode) VALUES (@p0, 'en-US'), (@p0, 'de-DE') RETURNING PortalID", PortalId)
        DatabaseFixture.Scalar("INSERT INTO dbo.dmx_settings (PortalID, SettingName, SettingValue) VALUES (@p0, 'IsInitialized', 'True') RETURNING PortalID", PortalId)
        DatabaseFixture.Scalar("INSERT INTO dbo.Packages (Name, FriendlyName, PackageType, Version, Owner, Organization) SELECT 'Welnovel.DMX', 'DMX', 'Module', '06.06.01', 'Welnovel', 'Welnovel'" &
                               " WHERE NOT EXISTS (SELECT 1 FROM dbo.Packages WHERE Name = 'Welnovel.DMX') RETURNING 0")
        ModuleId = DatabaseFixture.Scalar("SELECT ModuleID FROM dbo.Modules WHERE PortalID = @p0", PortalId)
        TabId = DatabaseFixture.Scalar("SELECT TabID FROM dbo.TabModules WHERE ModuleID = @p0", ModuleId)
        Dim host As New UserInfo With {.PortalID = -1, .Username = Superuser, .DisplayName = Superuser, .Email = Superuser & "@example.com", .IsSuperUser = True}
        host.Membership.Password = Guid.NewGuid.ToString()
        Assert.Equal(DotNetNuke.Security.Membership.UserCreateStatus.Success, UserController.CreateUser(host))

        Dim packPort = ApiSite.FreePort()
        _servers = Servers.Program.Start(packPort, Path.Combine(Root, "example", "packs"))
        Site = HostSite.Start("AdminSite", "/" & Name, New Dictionary(Of String, String) From {{"DMX_LanguagePackServer", "http://127.0.0.1:" & packPort}})
        _bridge.Prefixes.Add("http://*:" & Port & "/")
        _bridge.Start()
        _bridge.BeginGetContext(AddressOf Bridge, Nothing)
    End Sub

    Private Sub Bridge(result As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = _bridge.EndGetContext(result)
        Catch
            Return
        End Try
        _bridge.BeginGetContext(AddressOf Bridge, Nothing)
        Dim reply = Send(context.Request.Url.ToString)
        context.Response.StatusCode = reply.Status
        context.Response.OutputStream.Write(reply.Body, 0, reply.Body.Length)
        context.Response.Close()
    End Sub

    ''' <summary>A GET, or a POST of the form.</summary>
    Public Function Send(url As String, Optional user As String = Nothing, Optional form As String = Nothing) As SiteReply
        Dim headers As New Dictionary(Of String, String)
        If user IsNot Nothing Then headers("Cookie") = Site.SignIn(user)
        If form Is Nothing Then Return Site.Send("GET", url, headers)
        headers("Content-Type") = "application/x-www-form-urlencoded"
        Return Site.Send("POST", url, headers, Encoding.UTF8.GetBytes(form))
    End Function

    ''' <summary>Posts the page's form back (EditEntryTests.FormOf) with the event target and the given "name=value" fields.</summary>
    Public Function PostBack(url As String, user As String, page As String, target As String, ParamArray fields As String()) As SiteReply
        Dim values = EditEntryTests.FormOf(page)
        values("__EVENTTARGET") = target
        For Each field In fields
            values(field.Substring(0, field.IndexOf("="c))) = field.Substring(field.IndexOf("="c) + 1)
        Next
        Return Send(url, user, String.Join("&", values.Select(Function(v) Uri.EscapeDataString(v.Key) & "=" & Uri.EscapeDataString(v.Value))))
    End Function

    Public Function PortalFolder(ParamArray parts As String()) As String
        Return Path.Combine({AppDomain.CurrentDomain.BaseDirectory, "AdminSite", "Portals", Name, "DMX"}.Concat(parts).ToArray())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _bridge.Close()
        _servers.Close()
    End Sub
End Class

''' <summary>The administration screens, scripts and maintenance as the host site serves them.</summary>
Public Class AdminTests
    Implements IClassFixture(Of AdminSite)

    Private ReadOnly _adminSite As AdminSite

    Public Sub New(site As AdminSite)
        _adminSite = site
    End Sub

    Private Function Screen(key As String) As String
        Return String.Format("Default.aspx?tabid={0}&ctl={1}&mid={2}", _adminSite.TabId, key, _adminSite.ModuleId)
    End Function

    ' The pack server lists the German pack of the module's package; the screen downloads it and has the
    ' site's installer (called back over HTTP) put its resource file in place.
    <Fact>
    Public Sub LanguagesDownloadsAndInstallsTheChosenPack()
        Dim url = "http://localhost:" & _adminSite.Port & "/" & _adminSite.Name & "/" & Screen("Languages")
        Dim page = _adminSite.Send(url, _adminSite.Superuser)
        Assert.True(page.Status = 200, page.Text)
        Dim listed = _adminSite.PostBack(url, _adminSite.Superuser, page.Text, "Languages$ddLocale", "Languages$ddLocale=de-DE").Text
        Dim pack = Regex.Match(listed, "name=""SelectedDownloads"" value=""([^""]*)""").Groups(1).Value
        Assert.StartsWith("http://127.0.0.1:", pack)
        Assert.EndsWith("|de-DE|Welnovel.DMX|06.06.01", pack)

        Dim installed = Path.Combine(_adminSite.Root, "Welnovel.DNN.Modules.DMX", "src", "Admin", "App_LocalResources", "Languages.ascx.de-DE.resx")
        Try
            _adminSite.PostBack(url, _adminSite.Superuser, listed, "Languages$cmdDownload", "Languages$ddLocale=de-DE", "SelectedDownloads=" & pack)
            For i = 1 To 60
                If File.Exists(installed) Then Exit For
                Threading.Thread.Sleep(500)
            Next
            Assert.Contains("Herunterladen und installieren", File.ReadAllText(installed))
        Finally
            File.Delete(installed)
        End Try
    End Sub

    ' GenerateThumbnails finds the portal's thumbnail maker for a picture; emptying the recycle bin keeps
    ' the file and its entry's description (.config, what Recover lists) in the graveyard.
    <Fact>
    Public Sub ScriptsMakeThumbnailsAndKeepHardDeletedEntriesInTheGraveyard()
        Dim owner = UserController.GetUserByName(_adminSite.PortalId, _adminSite.Administrator).UserID
        Dim run = Function(script As String) _adminSite.Send(String.Format("DesktopModules/Welnovel/DMX/Admin/RunScriptExecute.aspx?PortalId={0}&TabId={1}&ModuleId={2}&Script={3}",
                                                                   _adminSite.PortalId, _adminSite.TabId, _adminSite.ModuleId, script), _adminSite.Administrator).Text
        Dim picture = _adminSite.Site.AddFile(_adminSite.PortalId, 0, "picture.png", Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg=="), owner)
        Dim notes = _adminSite.Site.AddFile(_adminSite.PortalId, 0, "notes.txt", Encoding.UTF8.GetBytes("notes"), owner)

        Assert.Contains("Processing picture.png (EntryId " & picture & ")", run("GenerateThumbnails"))
        Dim thumbnail = Welnovel.DNN.Modules.DMX.Entities.Entries.EntriesController.GetEntry(_adminSite.PortalId, picture).Thumbnail
        Assert.True(File.Exists(_adminSite.PortalFolder("Thumbnails", thumbnail)), thumbnail)

        DatabaseFixture.Scalar("UPDATE dbo.dmx_entries SET deleted = 1 WHERE entryid = @p0 RETURNING 0", notes)
        Assert.Contains("Hard deleting entry " & notes, run("EmptyRecycleBin"))
        Dim kept = Directory.GetFiles(_adminSite.PortalFolder("Graveyard"), notes & "-*.config")
        Assert.Single(kept)
        Assert.Contains("<originalfilename>notes.txt</originalfilename>", File.ReadAllText(kept(0)))
    End Sub

    ' CheckS3 asks the portal's S3-compatible endpoint (the stand-in of build.sh): it lists the bucket and
    ' finds, and deletes as asked, an object that no entry names.
    <Fact>
    Public Sub CheckS3ListsTheBucketOfTheConfiguredEndpointAndFindsAnOrphan()
        For Each address In {"/dmx-check-tests", "/dmx-check-tests/orphan.txt"}
            Dim request = WebRequest.Create("http://127.0.0.1:5055" & address)
            request.Method = "PUT"
            request.GetResponse().Close()
        Next
        Dim report = CheckS3()
        Assert.Contains("Found 1 items in bucket", report)
        Assert.Contains("Item orphan.txt has no entry in DMX. Deleting: ", report)
    End Sub

    ' The report of CheckS3 with DeleteOrphans on the portal's bucket dmx-check-tests.
    Private Function CheckS3() As String
        Dim settings = Storage.S3StorageProvider.ProviderSettings.GetProviderSettings(_adminSite.PortalId)
        settings.UseAmazon = False
        settings.ServiceUrl = "http://127.0.0.1:5055"
        settings.ForcePathStyle = True
        settings.AccessKeyId = "testing"
        settings.SecretAccessKey = "testing"
        settings.BucketName = "dmx-check-tests"
        settings.UpdateSettings()
        Return _adminSite.Send(String.Format("DesktopModules/Welnovel/DMX/Admin/RunScriptExecute.aspx?PortalId={0}&TabId={1}&ModuleId={2}&Script=CheckS3&DeleteOrphans=True",
                                     _adminSite.PortalId, _adminSite.TabId, _adminSite.ModuleId), _adminSite.Administrator).Text
    End Function

    ' An entry whose object still has its older (decoded) key is repaired by a copy; when the copy fails (an
    ' archived object can't be copied) the object stays the entry's, no orphan. The stand-in lets only a
    ' signed request (any signature) replace an object.
    <Fact>
    Public Sub CheckS3KeepsALegacyObjectWhoseRepairFailed()
        For Each address In {"", "/a%20b.txt"}
            Dim request = WebRequest.Create("http://127.0.0.1:5055/dmx-check-tests" & address)
            request.Method = "PUT"
            request.Headers("Authorization") = "AWS testing:any"
            If address <> "" Then request.Headers("x-amz-storage-class") = "GLACIER"
            request.GetResponse().Close()
        Next
        Dim owner = UserController.GetUserByName(_adminSite.PortalId, _adminSite.Administrator).UserID
        Dim id = _adminSite.Site.AddFile(_adminSite.PortalId, 0, "a b.txt", Encoding.UTF8.GetBytes("a b"), owner)
        DatabaseFixture.Scalar("UPDATE dbo.dmx_entries SET entry = 'dmx-check-tests|a%20b.txt', storageproviderid =" &
                               " (SELECT providerid FROM dbo.dmx_providers WHERE providername = 'S3StorageProvider') WHERE entryid = @p0 RETURNING 0", id)

        Dim report = CheckS3()
        Assert.Contains("But it is stored as a b.txt", report)
        Assert.DoesNotContain("Item a b.txt has no entry in DMX", report)
        Dim repair = report.Substring(report.IndexOf("But it is stored as a b.txt"))
        Assert.DoesNotContain("Success", repair.Substring(0, repair.IndexOf("Finished comparing")))
        ' Without its entry the object is an orphan, and goes.
        DatabaseFixture.Scalar("DELETE FROM dbo.dmx_entries WHERE entryid = @p0 RETURNING 0", id)
        Assert.Contains("Item a b.txt has no entry in DMX", CheckS3())
    End Sub

    ' The command editor offers every control of the modules' folders.
    <Fact>
    Public Sub CommandEditorOffersTheModulesControls()
        Dim page = _adminSite.Send(Screen("Extensions"), _adminSite.Administrator)
        Dim adding = _adminSite.PostBack(Screen("Extensions"), _adminSite.Administrator, page.Text, "Extensions$cmdAdd")
        Assert.Contains("<option value=""Welnovel/DMX/Apps/Mail.ascx"">DesktopModules/Welnovel/DMX/Apps/Mail.ascx</option>", adding.Text)
    End Sub

    ' A copy of the system template becomes the portal's own; the web.config screen is the host's only.
    <Fact>
    Public Sub ViewTemplateManagerCopiesTheSystemTemplateIntoThePortal()
        Dim url = "Default.aspx?tabid=" & _adminSite.TabId & "&Command=ViewTemplateEdit"
        Dim page = _adminSite.Send(url, _adminSite.Administrator)
        Assert.True(page.Status = 200, page.Text)
        _adminSite.PostBack(url, _adminSite.Administrator, page.Text, "Dispatch$ViewTemplateEdit$cmdCopy", "Dispatch$ViewTemplateEdit$ddTemplates=[G]Default", "Dispatch$ViewTemplateEdit$txtCopy=mine")
        Assert.True(File.Exists(_adminSite.PortalFolder("ViewTemplates", "mine", "Entry.resources")))

        Dim refused = _adminSite.Send("Default.aspx?tabid=" & _adminSite.TabId & "&Command=WebConfig", _adminSite.Administrator)
        Assert.Equal(500, refused.Status)
        Assert.Contains("No Access", refused.Text)
    End Sub

    ' The maintenance task adds each month's old logs to the month's archive: an archive that exists
    ' takes more files (and the files leave the log folder).
    <Fact>
    Public Sub AnExistingArchiveTakesMoreFiles()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "admin" & Guid.NewGuid.ToString("N"))).FullName
        Try
            Dim zip = Path.Combine(folder, "2020-01.resources")
            For Each name In {"first.log", "second.log"}
                File.WriteAllText(Path.Combine(folder, name), name)
                Compression.AddFilesToZip(zip, New List(Of String) From {Path.Combine(folder, name)}, folder, True)
            Next
            Using archive As New IO.Compression.ZipArchive(File.OpenRead(zip))
                Assert.Equal({"first.log", "second.log"}, archive.Entries.Select(Function(e) e.FullName).ToArray())
            End Using
            Assert.False(File.Exists(Path.Combine(folder, "second.log")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
