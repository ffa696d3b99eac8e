Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Xunit

''' <summary>
''' Creating and editing entries as the administrator does it through the host page (the edit wizard,
''' the jQuery uploader's Web API, the view's commands, the recover screen), and the approval rule of
''' the download, on a portal of its own (ServicePortal) with every file type allowed.
''' </summary>
Public Class EditEntryTests
    Implements IClassFixture(Of ServicePortal)

    Private ReadOnly _portal As ServicePortal
    Private Const Wizard As String = "Default.aspx?Command=Core_Edit&CollectionId="

    Public Sub New(portal As ServicePortal)
        _portal = portal
        DataProvider.Instance().SetSetting(portal.PortalId, "AllowAllFileTypes", "True")
        ' As the module settings screen stores "no root category".
        Dim modules As New DotNetNuke.Entities.Modules.ModuleController()
        modules.UpdateModuleSetting(portal.ModuleId, "CategoryRootId", "-1")
    End Sub

    Private Shared Function Attr(tag As String, name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(tag, "\s" & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    ' What a browser posts for the page: hidden and text fields, ticked boxes, chosen options, text areas.
    Friend Shared Function FormOf(page As String) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(page, "<input[^>]*>")
            Dim name = Attr(m.Value, "name"), type = Attr(m.Value, "type").ToLowerInvariant()
            If name = "" OrElse m.Value.Contains("disabled") OrElse {"submit", "button", "file", "image"}.Contains(type) Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not m.Value.Contains("checked") Then Continue For
            form(name) = If(type = "checkbox" AndAlso Attr(m.Value, "value") = "", "on", Attr(m.Value, "value"))
        Next
        For Each m As Match In Regex.Matches(page, "<select[^>]*name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim options = Regex.Matches(m.Groups(2).Value, "<option[^>]*>").Cast(Of Match)().Select(Function(o) o.Value).ToList()
            If options.Count > 0 Then form(m.Groups(1).Value) = Attr(If(options.FirstOrDefault(Function(o) o.Contains("selected")), options(0)), "value")
        Next
        For Each m As Match In Regex.Matches(page, "<textarea[^>]*name=""([^""]*)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        Return form
    End Function

    ' The jQuery uploader's request: the file to API/BlueImp/UploadFile under the upload id, for the folder
    ' (Inbox unless given), as the user (the administrator unless given); a chunk of it names its byte range
    ' ("bytes 0-5/12") and the file.
    Private Sub UploadToTheApi(uploadId As String, fileName As String, content As Byte(), Optional range As String = Nothing,
                               Optional user As DotNetNuke.Entities.Users.UserInfo = Nothing, Optional folder As Integer = -1)
        Dim token = Guid.NewGuid().ToString("N"), boundary = "----" & token
        Dim head = Encoding.UTF8.GetBytes("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""files[]""; filename=""" & fileName & """" & vbCrLf &
                                          "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        Dim headers = _portal.Cookie(user)
        headers("Cookie") &= "; __RequestVerificationToken=" & token
        For Each h In {"Content-Type=multipart/form-data; boundary=" & boundary, "RequestVerificationToken=" & token, "uploadid=" & uploadId,
                       "collectionId=" & If(folder = -1, _portal.InboxId, folder), "ModuleId=" & _portal.ModuleId}
            headers(h.Split("="c)(0)) = h.Substring(h.IndexOf("="c) + 1)
        Next
        If range IsNot Nothing Then
            headers("Content-Range") = range
            headers("Content-Disposition") = "attachment; filename=""" & fileName & """"
        End If
        Dim reply = _portal.Send("POST", "DesktopModules/Welnovel/DMX/API/BlueImp/UploadFile", headers, head.Concat(content).Concat(Encoding.UTF8.GetBytes(vbCrLf & "--" & boundary & "--" & vbCrLf)).ToArray())
        Assert.True(reply.Status = 200 AndAlso reply.Text.Contains(fileName), reply.Text)
    End Sub

    ' Uploads the file through the API, then Next on the wizard with the upload id: the wizard's second step.
    Private Function UploadedStep(fileName As String, content As Byte()) As String
        Dim uploadId = "upl" & Guid.NewGuid().ToString("N")
        UploadToTheApi(uploadId, fileName, content)
        Return NextStep(uploadId)
    End Function

    Private Function NextStep(uploadId As String, Optional user As DotNetNuke.Entities.Users.UserInfo = Nothing, Optional folder As Integer = -1) As String
        If folder = -1 Then folder = _portal.InboxId
        Dim first = _portal.Send("GET", Wizard & folder, _portal.Cookie(user)).Text
        Dim second = _portal.PostBack(Wizard & folder, first, "Dispatch$EditEntryPB$cmdNext", New Dictionary(Of String, String) From {{"uploadid", uploadId}}, user)
        Assert.True(second.Status = 200 AndAlso second.Text.Contains("ctlCoreMetaData$steTitle"), second.Text)
        Return second.Text
    End Function

    ' A zip of the named files, each holding "contents of " and its name.
    Private Shared Function ZipOf(ParamArray items As String()) As Byte()
        Dim zip As New MemoryStream
        Using archive As New ZipArchive(zip, ZipArchiveMode.Create, True)
            For Each item In items
                Using w As New StreamWriter(archive.CreateEntry(item).Open())
                    w.Write("contents of " & item)
                End Using
            Next
        End Using
        Return zip.ToArray()
    End Function

    Private Function Child(collectionId As Integer, title As String) As EntryInfo
        Return EntriesController.GetCollectionContents(_portal.PortalId, collectionId, -1, True, "", False, False, False, False, "").Single(Function(e) e.Title = title)
    End Function

    ' New folder: the File/Folder/Link picker's Folder tab, Next, the title typed, Save. The second step
    ' shows the portal's top-level categories (the module's category root is "none").
    <Fact>
    Public Sub TheWizardMakesAFolderWithTheTypedTitle()
        Dim categoryId = DatabaseFixture.Scalar("INSERT INTO dbo.DMX_Categories (PortalId, CategoryName, ParentId, ViewOrder) VALUES (@p0, 'Minutes', 0, 0) RETURNING CategoryId", _portal.PortalId)
        Dim first = _portal.Send("GET", Wizard & _portal.InboxId, _portal.Cookie())
        Assert.True(first.Status = 200 AndAlso first.Text.Contains("Dispatch$EditEntryPB$cmdNext"), first.Text)

        Dim second = _portal.PostBack(Wizard & _portal.InboxId, first.Text, "Dispatch$EditEntryPB$cmdNext",
                          New Dictionary(Of String, String) From {{"Dispatch_EditEntryPB_ctlUpload_tsUpload_SelectedNode", "p_Collection"}})
        Assert.Contains("checker_p_Cat" & categoryId, second.Text)
        Dim saved = _portal.PostBack(Wizard & _portal.InboxId, second.Text, "Dispatch$EditEntryPB$cmdUpdate",
                         New Dictionary(Of String, String) From {{"Dispatch$EditEntryPB$ctlCoreMetaData$steTitle", "Board minutes"}})
        Assert.True(saved.Status = 302, saved.Text)
        Assert.True(Child(_portal.InboxId, "Board minutes").IsCollection)
    End Sub

    ' A zip uploaded with the jQuery uploader and unzipped into a folder of its name: its files become
    ' entries of that folder and its sub-folder, with their bytes, owned by the uploader.
    <Fact>
    Public Sub AnUploadedZipUnzipsIntoAFolderOfItsName()
        Dim second = UploadedStep("papers.zip", ZipOf("agenda.txt", "annex/budget.txt"))
        Dim saved = _portal.PostBack(Wizard & _portal.InboxId, second, "Dispatch$EditEntryPB$cmdUpdate", New Dictionary(Of String, String) From {
                         {"Dispatch$EditEntryPB$ctlCoreMetaData$chkUnzip", "on"}, {"Dispatch$EditEntryPB$ctlCoreMetaData$chkUseNameAsFolder", "on"}})
        Assert.True(saved.Status = 302, saved.Text)

        Dim folder = Child(_portal.InboxId, "papers")
        Assert.True(folder.IsCollection)
        Assert.Equal("contents of agenda.txt", _portal.Download(Child(folder.EntryId, "agenda").EntryId, _portal.Admin).Text)
        Assert.Equal("contents of annex/budget.txt", _portal.Download(Child(Child(folder.EntryId, "annex").EntryId, "budget").EntryId, _portal.Admin).Text)
        Assert.Equal(_portal.Admin.UserID, Child(folder.EntryId, "agenda").Owner)
    End Sub

    ' A user who may add to a folder unzips a zip there whose sub-folder is a folder he may not add to: the
    ' file beside the sub-folder comes in, the sub-folder's file is skipped.
    <Fact>
    Public Sub AnUnzippedFileOfAFolderTheUserMayNotAddToIsSkipped()
        Dim folder = _portal.AddFolder("Drop", _portal.InboxId)
        For Each permission In {"VIEW", "ADD"}
            EntryPermissionController.AddUserPermission(_portal.PortalId, folder, permission, _portal.Member.UserID)
        Next
        _portal.AddFolder("Closed", folder)
        Dim uploadId = "upl" & Guid.NewGuid().ToString("N")
        UploadToTheApi(uploadId, "papers.zip", ZipOf("agenda.txt", "Closed/minutes.txt"), user:=_portal.Member, folder:=folder)
        Dim saved = _portal.PostBack(Wizard & folder, NextStep(uploadId, _portal.Member, folder), "Dispatch$EditEntryPB$cmdUpdate",
                                     New Dictionary(Of String, String) From {{"Dispatch$EditEntryPB$ctlCoreMetaData$chkUnzip", "on"}}, _portal.Member)
        Assert.True(saved.Status = 302, saved.Text)

        Assert.Equal("agenda", Child(folder, "agenda").Title)
        Assert.Equal(0, DatabaseFixture.Scalar("SELECT count(*) FROM dbo.DMX_Entries WHERE PortalId = @p0 AND OriginalFileName = 'minutes.txt'", _portal.PortalId))
    End Sub

    ' A file the uploader sends in chunks keeps its bytes when a chunk is sent again (as a resumed upload does).
    <Fact>
    Public Sub AFileUploadedInChunksKeepsItsBytesWhenAChunkIsSentAgain()
        Dim uploadId = "upl" & Guid.NewGuid().ToString("N")
        For Each range In {"bytes 0-5/12", "bytes 6-11/12", "bytes 6-11/12"}
            UploadToTheApi(uploadId, "chunks.txt", Encoding.UTF8.GetBytes("first second".Substring(CInt(range.Substring(6, 1)), 6)), range)
        Next
        Dim saved = _portal.PostBack(Wizard & _portal.InboxId, NextStep(uploadId), "Dispatch$EditEntryPB$cmdUpdate")
        Assert.True(saved.Status = 302, saved.Text)
        Assert.Equal("first second", _portal.Download(Child(_portal.InboxId, "chunks").EntryId, _portal.Admin).Text)
    End Sub

    ' A custom attribute of the uploaded file's type shows in the wizard and keeps the value typed.
    <Fact>
    Public Sub TheWizardStoresACustomAttributeOfTheFilesType()
        Dim attributeId = AttributesController.AddAttribute(New AttributeInfo With {.PortalId = _portal.PortalId, .Addon = "Core", .AttributeName = "Reference",
                                                                                  .CollectionId = -1, .Key = "Ref" & Guid.NewGuid().ToString("N"), .ShowInUI = True, .ValueType = "String"})
        DatabaseFixture.Scalar("INSERT INTO dbo.DMX_AttributeEntryTypes (AttributeId, EntryType) VALUES (@p0, @p1) RETURNING AttributeId",
                               attributeId, Welnovel.DNN.Modules.DMX.Common.Globals.GetFileType(_portal.PortalId, ".txt"))
        Dim second = UploadedStep("letter.txt", Encoding.UTF8.GetBytes("Dear reader"))
        Dim saved = _portal.PostBack(Wizard & _portal.InboxId, second, "Dispatch$EditEntryPB$cmdUpdate",
                         New Dictionary(Of String, String) From {{"Dispatch$EditEntryPB$ctlCustomAttributes$ctrl" & attributeId, "L-42"}})
        Assert.True(saved.Status = 302, saved.Text)

        Dim letter = Child(_portal.InboxId, "letter")
        Assert.Equal("Dear reader", _portal.Download(letter.EntryId, _portal.Admin).Text)
        Assert.Equal("L-42", EntryAttributesController.GetEntryAttributesByEntry(letter.EntryId, "").Cast(Of EntryAttributeInfo)().Single(Function(a) a.AttributeId = attributeId).Value)
    End Sub

    ' Two attributes of a folder that load the same editor control each get their own control: a folder made
    ' in it is saved (on a portal of its own, without categories for the control to list).
    <Fact>
    Public Sub TwoAttributesWithTheSameEditorControlBothShowInTheWizard()
        Dim portal As New ServicePortal
        Dim folder = portal.AddFolder("Ledgers", 0)
        For Each name In {"Topic", "Region"}
            Dim attributeId = AttributesController.AddAttribute(New AttributeInfo With {.PortalId = portal.PortalId, .Addon = "Core", .AttributeName = name, .CollectionId = folder,
                                                           .Key = name, .ShowInUI = True, .ValueType = "String", .ControlToLoad = "Welnovel/DMX/Controls/EditCategories.ascx"})
            DatabaseFixture.Scalar("INSERT INTO dbo.DMX_AttributeEntryTypes (AttributeId, EntryType) VALUES (@p0, 'Collection') RETURNING AttributeId", attributeId)
        Next
        Dim first = portal.Send("GET", Wizard & folder, portal.Cookie()).Text
        Dim second = portal.PostBack(Wizard & folder, first, "Dispatch$EditEntryPB$cmdNext",
                          New Dictionary(Of String, String) From {{"Dispatch_EditEntryPB_ctlUpload_tsUpload_SelectedNode", "p_Collection"}})
        Dim saved = portal.PostBack(Wizard & folder, second.Text, "Dispatch$EditEntryPB$cmdUpdate",
                         New Dictionary(Of String, String) From {{"Dispatch$EditEntryPB$ctlCoreMetaData$steTitle", "Ledger 2024"}})
        Assert.True(saved.Status = 302, saved.Text)
        Assert.Equal({"Ledger 2024"}, portal.Titles(folder))
    End Sub

    ' Two categories ticked in the wizard are both stored; the edit screen with one of them unticked keeps the other only.
    <Fact>
    Public Sub TheWizardStoresTheTickedCategoriesAndAnEditKeepsTheOneLeftTicked()
        Dim cats = {"Budget", "Harbour"}.Select(Function(n) DatabaseFixture.Scalar("INSERT INTO dbo.DMX_Categories (PortalId, CategoryName, ParentId, ViewOrder) VALUES (@p0, @p1, 0, 0) RETURNING CategoryId", _portal.PortalId, n)).ToArray()
        Dim second = UploadedStep("plan.txt", Encoding.UTF8.GetBytes("harbour plan"))
        Dim saved = _portal.PostBack(Wizard & _portal.InboxId, second, "Dispatch$EditEntryPB$cmdUpdate", cats.ToDictionary(Function(c) "checker_p_Cat" & c, Function(c) "on"))
        Assert.True(saved.Status = 302, saved.Text)
        Dim plan = Child(_portal.InboxId, "plan").EntryId
        Dim stored = Function() CategoriesController.GetEntryCategories(_portal.PortalId, plan, "").Select(Function(c) c.CategoryId).OrderBy(Function(c) c).ToArray()
        Assert.Equal(cats, stored())

        Dim edit = "Default.aspx?Command=Core_Edit&EntryId=" & plan
        Dim page = _portal.Send("GET", edit, _portal.Cookie()).Text.Replace("checker_p_Cat" & cats(1), "unticked")
        Assert.True(_portal.PostBack(edit, page, "Dispatch$EditEntryPB$cmdUpdate").Status = 302)
        Assert.Equal({cats(0)}, stored())
    End Sub

    ' Each upload provider offered, chosen on the upload settings screen, takes a file through the wizard:
    ' the jQuery one (the default, chosen last) through its Web API, the others with the wizard's postback.
    <Fact>
    Public Sub EachUploadProviderOfferedTakesAFileThroughTheWizard()
        Dim offered = Welnovel.DNN.Modules.DMX.Framework.ProvidersController.GetProviders(Welnovel.DNN.Modules.DMX.Framework.ProvidersController.ProviderType.UploadProvider).Values.Select(Function(p) p.ProviderName).ToArray()
        Assert.Equal({"JsUploadProvider", "AspnetUploadProvider", "CAUploadProvider", "RadUploadProvider"}, offered)
        Dim screen = "Default.aspx?ctl=UploadSettings&mid=" & _portal.ModuleId & "&Provider="
        For Each name In offered.Skip(1).Concat(offered.Take(1))
            Dim chosen = _portal.PostBack(screen & name, _portal.Send("GET", screen & name, _portal.Cookie()).Text, "UploadSettings$cmdUpdate")
            Assert.True(chosen.Status = 302, chosen.Text)
            Dim second As String
            If name = "JsUploadProvider" Then
                second = UploadedStep("via-" & name & ".txt", Encoding.UTF8.GetBytes("sent with " & name))
            Else
                Dim form = FormOf(_portal.Send("GET", Wizard & _portal.InboxId, _portal.Cookie()).Text), boundary = "----" & Guid.NewGuid().ToString("N")
                form("__EVENTTARGET") = "Dispatch$EditEntryPB$cmdNext"
                ' The file part: its name carries the file name.
                form("Dispatch$EditEntryPB$ctlUpload$ctl00$ctlUpload""; filename=""via-" & name & ".txt") = "sent with " & name
                Dim headers = _portal.Cookie()
                headers("Content-Type") = "multipart/form-data; boundary=" & boundary
                second = _portal.Send("POST", Wizard & _portal.InboxId, headers, Encoding.UTF8.GetBytes(String.Concat(form.Select(Function(f) "--" & boundary & vbCrLf &
                             "Content-Disposition: form-data; name=""" & f.Key & """" & vbCrLf & vbCrLf & f.Value & vbCrLf)) & "--" & boundary & "--" & vbCrLf)).Text
            End If
            Dim saved = _portal.PostBack(Wizard & _portal.InboxId, second, "Dispatch$EditEntryPB$cmdUpdate")
            Assert.True(saved.Status = 302, name & ": " & saved.Text)
            Assert.Equal("sent with " & name, _portal.Download(Child(_portal.InboxId, "via-" & name).EntryId, _portal.Admin).Text)
        Next
    End Sub

    ' A hard delete from the view keeps the file in the graveyard, and the recover screen brings it back.
    <Fact>
    Public Sub AHardDeletedFileComesBackThroughTheRecoverScreen()
        Dim content = Encoding.UTF8.GetBytes("kept in the graveyard")
        Dim id = ApiSite.Site.AddFile(_portal.PortalId, _portal.InboxId, "contract.txt", content, _portal.Admin.UserID)
        Dim headers = _portal.Cookie()
        headers("Content-Type") = "application/x-www-form-urlencoded"
        Dim deleted = _portal.Send("POST", "Default.aspx", headers, Encoding.UTF8.GetBytes("__CACALLBACK=Dispatch_AjaxTwoPanel_CommandCallBack&__CAPARAM=harddelete&__CAPARAM=ent" & id))
        Assert.True(deleted.Status = 200, deleted.Text)
        Assert.Null(EntriesController.GetEntry(_portal.PortalId, id))

        Dim screen = "Default.aspx?ctl=Recover&mid=" & _portal.ModuleId
        Dim page = _portal.Send("GET", screen, _portal.Cookie()).Text
        Assert.Contains("checker_p_ent" & id, page)
        ' Ticking its box: the tree the page's script posts, with the file checked under its folder.
        Dim tree = "{""nodes"":[{""id"":""ent" & _portal.InboxId & """,""nodes"":[{""id"":""ent" & id & """,""showCheckBox"":true,""checked"":true}]}]}"
        Dim recovered = _portal.PostBack(screen, page, "Recover$cmdImport", New Dictionary(Of String, String) From {{"Recover$tvDocuments", tree}})
        Assert.True(recovered.Status < 400, recovered.Text)
        Assert.Equal(content, _portal.Download(Child(_portal.InboxId, "contract.txt").EntryId, _portal.Admin).Body)
    End Sub

    ' A hard-deleted folder's file ticked on the recover screen, the folder left unticked: the file comes
    ' back into the folder's parent, listed and downloadable there.
    <Fact>
    Public Sub AFileTickedWithoutItsDeletedFolderComesBackIntoTheFoldersParent()
        Dim content = Encoding.UTF8.GetBytes("archived text")
        Dim folder = _portal.AddFolder("Archive", _portal.InboxId)
        Dim id = ApiSite.Site.AddFile(_portal.PortalId, folder, "a.txt", content, _portal.Admin.UserID)
        Dim headers = _portal.Cookie()
        headers("Content-Type") = "application/x-www-form-urlencoded"
        Dim deleted = _portal.Send("POST", "Default.aspx", headers, Encoding.UTF8.GetBytes("__CACALLBACK=Dispatch_AjaxTwoPanel_CommandCallBack&__CAPARAM=harddelete&__CAPARAM=ent" & folder))
        Assert.True(deleted.Status = 200, deleted.Text)
        Assert.Null(EntriesController.GetEntry(_portal.PortalId, id))

        Dim screen = "Default.aspx?ctl=Recover&mid=" & _portal.ModuleId
        Dim page = _portal.Send("GET", screen, _portal.Cookie()).Text
        Assert.Contains("checker_p_ent" & id, page)
        Dim tree = "{""nodes"":[{""id"":""ent" & _portal.InboxId & """,""nodes"":[{""id"":""ent" & folder & """,""showCheckBox"":true,""checked"":false," &
                   """nodes"":[{""id"":""ent" & id & """,""showCheckBox"":true,""checked"":true}]}]}]}"
        Dim recovered = _portal.PostBack(screen, page, "Recover$cmdImport", New Dictionary(Of String, String) From {{"Recover$tvDocuments", tree}})
        Assert.True(recovered.Status < 400, recovered.Text)
        Assert.Contains("a.txt", _portal.Titles(_portal.InboxId))
        Assert.Equal(content, _portal.Download(Child(_portal.InboxId, "a.txt").EntryId, _portal.Admin).Body)
    End Sub

    ' Where the entry has approvers, a reader gets the last approved version (404 when there is none)
    ' and an approver the newest.
    <Fact>
    Public Sub AnUnapprovedVersionGoesToApproversOnly()
        Dim live = ApiSite.Site.AddFile(_portal.PortalId, _portal.InboxId, "memo.txt", Encoding.UTF8.GetBytes("second draft"), _portal.Admin.UserID)
        Dim approved = ApiSite.Site.AddFile(_portal.PortalId, _portal.InboxId, "memo.txt", Encoding.UTF8.GetBytes("approved text"), _portal.Admin.UserID)
        Dim draft = ApiSite.Site.AddFile(_portal.PortalId, _portal.InboxId, "draft.txt", Encoding.UTF8.GetBytes("never approved"), _portal.Admin.UserID)
        DatabaseFixture.Scalar("UPDATE dbo.DMX_Entries SET IsApproved = 0, Version = 2 WHERE EntryId IN (@p0, @p1) RETURNING 0", live, draft)
        DatabaseFixture.Scalar("UPDATE dbo.DMX_Entries SET LastVersionId = @p0 WHERE EntryId = @p1 RETURNING 0", live, approved)
        For Each id In {live, approved, draft}
            EntryPermissionController.AddUserPermission(_portal.PortalId, id, "VIEW", _portal.Member.UserID)
            EntryPermissionController.AddUserPermission(_portal.PortalId, id, "APPROVE", _portal.Admin.UserID)
        Next

        Assert.Equal("approved text", _portal.Download(live, _portal.Member).Text)
        Assert.Equal("second draft", _portal.Download(live, _portal.Admin).Text)
        Assert.Equal(404, _portal.Download(draft, _portal.Member).Status)
    End Sub

End Class
