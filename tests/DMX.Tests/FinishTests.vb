Imports System.IO
Imports System.Text
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.FileSystem
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Xunit

''' <summary>What DNN's file manager does with a folder in a request: lists its files with their content (?folder=), after adding a file (&amp;add=name).</summary>
Public Class FinishFolderPage
    Inherits System.Web.UI.Page

    Protected Overrides Sub OnLoad(e As EventArgs)
        Dim folder = FolderManager.Instance.GetFolder(PortalSettings.Current.PortalId, Request("folder"))
        If Request("add") IsNot Nothing Then FileManager.Instance.AddFile(folder, Request("add"), New MemoryStream(Encoding.UTF8.GetBytes("added")))
        For Each file In FolderManager.Instance.GetFiles(folder)
            Using content As New StreamReader(FileManager.Instance.GetFileContent(file))
                Response.Write(file.FileName & ": " & content.ReadToEnd() & vbLf)
            End Using
        Next
    End Sub
End Class

''' <summary>The library folder added to DNN's file system (AddToDnn, the folder provider).</summary>
Public Class FinishTests
    Implements IClassFixture(Of AdminSite)

    Private ReadOnly _a As AdminSite

    Public Sub New(a As AdminSite)
        _a = a
    End Sub

    ' AddToDnn maps a library folder as a DNN folder of the module's folder provider; DNN's folder and
    ' file managers then list its files, read them and add one, which the module's view shows.
    <Fact>
    Public Sub AddToDnnMapsALibraryFolderThatDnnsFileManagerListsReadsAndAddsTo()
        Dim owner = UserController.GetUserByName(_a.PortalId, _a.Administrator).UserID
        Dim library = DataProvider.Instance().AddEntry(_a.PortalId, "", 0, Now, False, "", "Collection", 0, False, True, True, "", -1, -1, Now, Guid.Empty, "", "", owner, False, "", "", 0, "", "Library", 1, 0, "", Nothing, Nothing)
        Dim report = _a.Site.AddFile(_a.PortalId, library, "report.txt", Encoding.UTF8.GetBytes("report"), owner)
        ' The provider lists what everybody may see (DNN keeps its own folder permissions).
        EntryPermissionController.AddRolePermission(_a.PortalId, library, "VIEW", -1)
        EntryPermissionController.AddRolePermission(_a.PortalId, report, "VIEW", -1)

        Dim url = "Default.aspx?tabid=" & _a.TabId & "&ctl=AddToDnn&mid=" & _a.ModuleId
        Dim page = _a.Send(url, _a.Administrator)
        Assert.Contains("<option value=""" & library & """>", page.Text)
        Assert.Equal(302, _a.PostBack(url, _a.Administrator, page.Text, "AddToDnn$cmdAdd", "AddToDnn$ddFolder$ctl00=" & library, "AddToDnn$txtFolderName=Shared").Status)

        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AdminSite", "FinishFolders.aspx"), "<%@ Page Inherits=""Welnovel.DNN.Modules.DMX.Tests.FinishFolderPage"" %>")
        Assert.Equal("report.txt: report" & vbLf, _a.Send("FinishFolders.aspx?folder=Shared", _a.Administrator).Text)
        Dim listed = _a.Send("FinishFolders.aspx?folder=Shared&add=notes.txt", _a.Administrator).Text
        Assert.Contains("notes.txt: added" & vbLf, listed)
        Assert.Contains("report.txt: report" & vbLf, listed)
        Assert.Contains(">notes<", _a.Send("Default.aspx?tabid=" & _a.TabId & "&EntryId=" & library, _a.Administrator).Text)
    End Sub

End Class
