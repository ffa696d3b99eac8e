Imports System.IO
Imports System.Text
Imports DotNetNuke.Entities.Users
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Xunit

''' <summary>The library folder added to DNN's file system (AddToDnn, the folder provider).</summary>
Public Class FinishTests
    Implements IClassFixture(Of AdminSite)

    Private ReadOnly _adminSite As AdminSite

    Public Sub New(site As AdminSite)
        _adminSite = site
    End Sub

    ' AddToDnn maps a library folder as a DNN folder of the module's folder provider; the host's file page
    ' (example/Files.aspx, through DNN's folder and file managers) then lists its sub-folders and files, sends
    ' a file's bytes and adds an uploaded file, which the module's view shows.
    <Fact>
    Public Sub AddToDnnMapsALibraryFolderThatTheHostsFilePageListsReadsAndAddsTo()
        Dim owner = UserController.GetUserByName(_adminSite.PortalId, _adminSite.Administrator).UserID
        Dim library = DataProvider.Instance().AddEntry(_adminSite.PortalId, "", 0, Now, False, "", "Collection", 0, False, True, True, "", -1, -1, Now, Guid.Empty, "", "", owner, False, "", "", 0, "", "Library", 1, 0, "", Nothing, Nothing)
        Dim minutes = DataProvider.Instance().AddEntry(_adminSite.PortalId, "", library, Now, False, "", "Collection", 0, False, True, True, "", -1, -1, Now, Guid.Empty, "", "", owner, False, "", "", 0, "", "Minutes", 1, 0, "", Nothing, Nothing)
        Dim report = _adminSite.Site.AddFile(_adminSite.PortalId, library, "report.txt", Encoding.UTF8.GetBytes("report"), owner)
        ' The provider lists what everybody may see (DNN keeps its own folder permissions).
        For Each entry In {library, minutes, report}
            EntryPermissionController.AddRolePermission(_adminSite.PortalId, entry, "VIEW", -1)
        Next

        Dim url = "Default.aspx?tabid=" & _adminSite.TabId & "&ctl=AddToDnn&mid=" & _adminSite.ModuleId
        Dim page = _adminSite.Send(url, _adminSite.Administrator)
        Assert.Contains("<option value=""" & library & """>", page.Text)
        Assert.Equal(302, _adminSite.PostBack(url, _adminSite.Administrator, page.Text, "AddToDnn$cmdAdd", "AddToDnn$ddFolder$ctl00=" & library, "AddToDnn$txtFolderName=Shared").Status)

        File.Copy(Path.Combine(HostSite.RepositoryRoot(), "example", "Files.aspx"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AdminSite", "Files.aspx"), True)
        Dim listed = _adminSite.Send("Files.aspx?folder=Shared/", _adminSite.Administrator).Text
        Assert.Contains(">Shared/Minutes/</a>", listed)
        Assert.Contains(">report.txt</a>", listed)
        Assert.Equal("report", _adminSite.Send("Files.aspx?folder=Shared/&file=report.txt", _adminSite.Administrator).Text)

        Dim boundary = Guid.NewGuid.ToString("N")
        Dim upload = Encoding.UTF8.GetBytes("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""notes.txt""" & vbCrLf & vbCrLf & "added" & vbCrLf & "--" & boundary & "--" & vbCrLf)
        Assert.Equal(302, _adminSite.Site.Send("POST", "Files.aspx?folder=Shared/", New Dictionary(Of String, String) From {
                         {"Cookie", _adminSite.Site.SignIn(_adminSite.Administrator)}, {"Content-Type", "multipart/form-data; boundary=" & boundary}}, upload).Status)
        Assert.Equal("added", _adminSite.Send("Files.aspx?folder=Shared/&file=notes.txt", _adminSite.Administrator).Text)
        Assert.Contains(">notes<", _adminSite.Send("Default.aspx?tabid=" & _adminSite.TabId & "&EntryId=" & library, _adminSite.Administrator).Text)
    End Sub

End Class
