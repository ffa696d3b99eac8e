Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.UI
Imports Xunit

''' <summary>
''' A portal of its own at localhost/name (HostTests.AddPortal) whose page shows the two-pane view, with two
''' more pages whose module instances show the three-pane and the search view; a folder holding a text file.
''' </summary>
Public Class BrowsePortal
    ''' <summary>
    ''' Name is also the URL path of the portal's site and the prefix of its admin username
    ''' ("Name-admin").
    ''' </summary>
    Public ReadOnly Name As String, PortalId As Integer, Site As HostSite
    Public ReadOnly TwoPane As (TabId As Integer, ModuleId As Integer), ThreePane As (TabId As Integer, ModuleId As Integer), SearchView As (TabId As Integer, ModuleId As Integer)
    Public ReadOnly FolderId As Integer, FileId As Integer, AdminId As Integer

    Public Sub New()
        ' Ten hex characters of a fresh Guid keep the portal name unique per fixture.
        Name = "browse" & Guid.NewGuid.ToString("N").Substring(0, 10)
        PortalId = HostTests.AddPortal(Name, Guid.NewGuid.ToString())
        ' Returns a (tab, module) pair. It starts from the portal's lowest-numbered module; for an
        ' empty view it returns that module and the tab it sits on.
        Dim page = Function(view As String) As (Integer, Integer)
                       Dim moduleId = DatabaseFixture.Scalar("SELECT ModuleID FROM dbo.Modules WHERE PortalID = @p0 ORDER BY ModuleID LIMIT 1", PortalId)
                       If view <> "" Then
                           ' For a named view, the portal's first module is copied under the same
                           ' ModuleDefID into a new module titled after the view.
                           moduleId = DatabaseFixture.Scalar("INSERT INTO dbo.Modules (PortalID, ModuleDefID, ModuleTitle) SELECT PortalID, ModuleDefID, @p1 FROM dbo.Modules WHERE ModuleID = @p2 RETURNING ModuleID", PortalId, view, moduleId)
                           ' The new tab takes the view's name, and TabModules puts the new module
                           ' on it.
                           Dim newTab = DatabaseFixture.Scalar("INSERT INTO dbo.Tabs (PortalID, TabName) VALUES (@p0, @p1) RETURNING TabID", PortalId, view)
                           ' Each write ends in RETURNING so that Scalar has a value to read back.
                           DatabaseFixture.Scalar("INSERT INTO dbo.TabModules (TabID, ModuleID) VALUES (@p0, @p1) RETURNING TabModuleID", newTab, moduleId)
                           ' DefaultViewPane points the new module at the view's control, e.g.
                           ' "Welnovel/DMX/Views/Search.ascx".
                           DatabaseFixture.Scalar("INSERT INTO dbo.ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@p0, 'DefaultViewPane', @p1) RETURNING ModuleID", moduleId, "Welnovel/DMX/Views/" & view & ".ascx")
                       End If
                       ' The tab is looked up through TabModules, so the empty-view case finds the
                       ' page the original module already sits on.
                       Return (DatabaseFixture.Scalar("SELECT TabID FROM dbo.TabModules WHERE ModuleID = @p0", moduleId), moduleId)
                   End Function
        TwoPane = page("")
        ThreePane = page("AjaxThreePanel")
        SearchView = page("Search")
        ' One INSERT writes four rows. SearchResultsScreenMode and CategoryRootId go to the search
        ' module; RssEnabled and RssDownloadLinks go to the two-pane module, whose feed the RSS
        ' tests read.
        DatabaseFixture.Scalar("INSERT INTO dbo.ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@p0, 'SearchResultsScreenMode', '1'), (@p0, 'CategoryRootId', '-1'), (@p1, 'RssEnabled', 'True'), (@p1, 'RssDownloadLinks', 'True') RETURNING ModuleID", SearchView.ModuleId, TwoPane.ModuleId)
        ' The admin is found by the "Name-admin" username, which Admin() also signs in as.
        AdminId = DatabaseFixture.Scalar("SELECT UserID FROM dbo.Users WHERE Username = @p0", Name & "-admin")
        ' Prepared already (HostTests covers the first use, whose web.config rewrite restarts the application).
        Dim settings = Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings.GetPortalSettings(PortalId)
        ' IsInitialized is set and saved before HostSite.Start below.
        settings.IsInitialized = True
        settings.UpdateSettings()
        ' The site is rooted at "/Name", so relative paths such as "Default.aspx" resolve inside
        ' this portal.
        Site = HostSite.Start("BrowseSite", "/" & Name)
        ' A top-level Collection titled "Minutes" under parent 0, owned by the admin. The tree
        ' test finds it among ent0's children.
        FolderId = DataProvider.Instance().AddEntry(PortalId, "", 0, Now, False, "", "Collection", 0, False, True, True, "", -1, -1, Now, Guid.Empty, "", "", AdminId, False, "", "", 0, "", "Minutes", 1, 0, "", Nothing, Nothing)
        FileId = Site.AddFile(PortalId, FolderId, "board-minutes.txt", Encoding.UTF8.GetBytes("The board met on Monday."), AdminId)
        ' Everybody may see them (role -1: all users).
        EntryPermissionController.AddRolePermission(PortalId, FolderId, "VIEW", -1)
        ' The query test without a request needs this: the anonymous current user reaches the file
        ' only through the all-users VIEW.
        EntryPermissionController.AddRolePermission(PortalId, FileId, "VIEW", -1)
    End Sub

    ''' <summary>
    ''' Cookie header signed in as the admin. "more" is appended verbatim, so extra cookies must
    ''' start with "; ", as the session cookie does below.
    ''' </summary>
    Public Function Admin(Optional more As String = "") As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"Cookie", Site.SignIn(Name & "-admin") & more}}
    End Function

    ''' <summary>A ComponentArt callback of the view on the page: what the client script posts.</summary>
    Public Function Callback(tabId As Integer, clientId As String, ParamArray parameters As String()) As SiteReply
        ' Forwards with no extra cookies to the overload that builds the form.
        Return Callback(tabId, clientId, "", parameters)
    End Function

    ''' <summary>
    ''' The same post, but with extra cookies and with the parameters as a plain array.
    ''' </summary>
    Public Function Callback(tabId As Integer, clientId As String, cookies As String, parameters As String()) As SiteReply
        Dim headers = Admin(cookies)
        headers("Content-Type") = "application/x-www-form-urlencoded"
        ' Parameters become repeated __CAPARAM fields in their given order, each URL-escaped;
        ' clientId is not escaped. For example, ("X", "ent5", "ent9") gives
        ' "__CACALLBACK=X&__CAPARAM=ent5&__CAPARAM=ent9".
        Dim form = "__CACALLBACK=" & clientId & String.Concat(parameters.Select(Function(p) "&__CAPARAM=" & Uri.EscapeDataString(p)))
        ' The callback is posted to the page of the given tab, as a postback of that page.
        Return Site.Send("POST", "Default.aspx?tabid=" & tabId, headers, Encoding.UTF8.GetBytes(form))
    End Function
End Class

''' <summary>Browsing the repository in the module's views, their menus and commands, the search, the RSS feed.</summary>
Public Class BrowseTests
    Implements IClassFixture(Of BrowsePortal)

    Private ReadOnly _portal As BrowsePortal

    Public Sub New(portal As BrowsePortal)
        _portal = portal
    End Sub

    <Fact>
    Public Sub TheTwoPaneGridListsAFoldersEntriesByTitleAndTheTreeLoadsItsSubfoldersOnExpand()
        ' Nodes are named "ent" plus the entry id; the grid callback receives the folder node.
        Dim grid = _portal.Callback(_portal.TwoPane.TabId, "Dispatch_AjaxTwoPanel_GridCallBack", "ent" & _portal.FolderId)
        Assert.Equal(200, grid.Status)
        ' Each title is a link that opens the entry by id through dmxOpen.
        Assert.Contains("<a href=""javascript:dmxOpen('" & _portal.FileId & "')"" class=""dmxTitle"">board-minutes.txt</a>", grid.Text)

        ' ent0 is the root node; the folder created under parent 0 shows up among its children as
        ' an li with data-id.
        Dim children = _portal.Site.Send("GET", "DesktopModules/Welnovel/DMX/GetTreeviewContents.aspx?NodeId=ent0&TabId=" & _portal.TwoPane.TabId & "&ModuleId=" & _portal.TwoPane.ModuleId, _portal.Admin())
        Assert.Matches("<li class=""[^""]*"" data-id=""ent" & _portal.FolderId & """", children.Text)
    End Sub

    <Fact>
    Public Sub TheMenusOfferTheCommandsOfTheSelectedDocument()
        ' The menu callbacks take the open folder node and then the selected file node.
        Dim menu = _portal.Callback(_portal.TwoPane.TabId, "Dispatch_AjaxTwoPanel_MenuCallBack", "ent" & _portal.FolderId, "ent" & _portal.FileId)
        ' The single quotes come back HTML-encoded as &#39;.
        Assert.Contains("dmxMenu(&#39;download&#39;)", menu.Text)
        Dim context = _portal.Callback(_portal.TwoPane.TabId, "Dispatch_AjaxTwoPanel_ContextMenuCallBack", "ent" & _portal.FolderId, "ent" & _portal.FileId)
        Assert.Contains("dmxMenu(&#39;renameentry&#39;)", context.Text)
    End Sub

    <Fact>
    Public Sub RenameThroughTheViewsCommandRenamesTheEntry()
        ' A fresh subfolder for this test, so the rename leaves the shared folder and file
        ' untouched.
        Dim folder = DataProvider.Instance().AddEntry(_portal.PortalId, "", _portal.FolderId, Now, False, "", "Collection", 0, False, True, True, "", -1, -1, Now, Guid.Empty, "", "", _portal.AdminId, False, "", "", 0, "", "Drafts", 1, 0, "", Nothing, Nothing)
        ' Parameters are the command, the target node and the new title.
        Dim reply = _portal.Callback(_portal.TwoPane.TabId, "Dispatch_AjaxTwoPanel_CommandCallBack", "renameentry", "ent" & folder, "Final drafts")
        ' The reply is a script block assigning cbresult. The regex cuts out the JSON between
        ' "cbresult = " and ";</script>".
        Dim result = JObject.Parse(Regex.Match(reply.Text, "cbresult = (.*);</script>").Groups(1).Value)("result")
        ' isinerror comes back as the string "false", not a boolean.
        Assert.Equal("false", CStr(result("isinerror")))
        Assert.Equal("Final drafts", EntriesController.GetEntry(_portal.PortalId, folder).Title)
    End Sub

    ' A query built from an entry id alone (no request) takes the current user: here no one signed in, whom the file's VIEW for all users reaches.
    <Fact>
    Public Sub AQueryForAnEntryIdResolvesItForTheCurrentUser()
        Dim settings = Common.Settings.ModuleSettings.GetModuleSettings(_portal.TwoPane.ModuleId)
        ' Built from an entry id alone, with no request, so no user is signed in.
        Dim query As New Framework.Query(_portal.FileId, _portal.PortalId, settings)
        Assert.Equal(_portal.FileId, query.RequestedEntry.EntryId)
        Assert.Contains("VIEW", query.Permissions)
    End Sub

    <Fact>
    Public Sub AQueryForParametersResolvesThePermissionsOfTheCurrentUser()
        Dim settings = Common.Settings.ModuleSettings.GetModuleSettings(_portal.TwoPane.ModuleId)
        ' The id is given in node form ("ent" plus id), as the views post it.
        Dim query As New Framework.Query(New Specialized.NameValueCollection From {{"EntryId", "ent" & _portal.FileId}}, _portal.PortalId, settings)
        Assert.Contains("VIEW", query.Permissions)
    End Sub

    ' The client runs the result as script: a message with quotes or line breaks (an exception's text) must stay one string.
    <Fact>
    Public Sub ACommandResultCarriesAMessageWithQuotesAndLineBreaksAsOneString()
        ' The message holds quotes, a line feed and a closing script tag, the three things that
        ' could break the script block.
        Dim message = "Cannot connect to ""db""" & vbLf & "second line </script>"
        Dim json = JObject.Parse(New CallbackResult With {.IsInError = True, .Message = message, .Command = "move"}.ToJSON())
        Assert.Equal(message, CStr(json("result")("message")))
        ' The closing tag must not appear literally in the JSON, or it would end the script block
        ' that the regex above cuts the result from.
        Assert.DoesNotContain("</script>", New CallbackResult With {.Message = message}.ToJSON())
    End Sub

    <Fact>
    Public Sub TheViewsSearchOnTitleFillsTheSearchResultsNode()
        ' Four rows of field, selection, text and a flag, only the first carrying a term ("board"
        ' in title). Then the combination AND, then the remaining arguments ending with the start
        ' node ent0.
        Dim search = _portal.Callback(_portal.TwoPane.TabId, "Dispatch_AjaxTwoPanel_CommandCallBack", "regularsearch",
                                 "title", "All", "board", "false", "title", "All", "", "false", "title", "All", "", "false", "title", "All", "", "false",
                                 "AND", "false", "all", "ent0")
        ' The JSON carries a space after the colon, and the assertion depends on it.
        Assert.Contains("""isinerror"": ""false""", search.Text)
        ' The grid call below must reuse this search's session: the session cookie is cut out of
        ' Set-Cookie.
        Dim session = Regex.Match(search.Headers("Set-Cookie"), "ASP\.NET_SessionId=[^;,]*").Value
        ' The array argument selects the overload with a cookies string; "; " plus the session id
        ' is appended to the admin cookie.
        Dim results = _portal.Callback(_portal.TwoPane.TabId, "Dispatch_AjaxTwoPanel_GridCallBack", "; " & session, {"searchresults"})
        Assert.Contains("class=""dmxTitle"">board-minutes.txt</a>", results.Text)
    End Sub

    ' After the Reindex script, "title, keywords and contents": the full-text provider's hits go through SearchAddResults into the results.
    <Fact>
    Public Sub TheViewsQuickSearchFindsADocumentByAWordOfItsContents()
        ' Reindex runs first: "Monday" appears only in the file's contents, not its title, so only
        ' a full-text hit can find it.
        Dim reindex = _portal.Site.Send("GET", String.Format("DesktopModules/Welnovel/DMX/Admin/RunScriptExecute.aspx?PortalId={0}&TabId={1}&ModuleId={2}&Script=Reindex", _portal.PortalId, _portal.TwoPane.TabId, _portal.TwoPane.ModuleId), _portal.Admin())
        Assert.True(reindex.Status = 200, reindex.Text)
        ' The quick search takes the term "Monday", the "core" and "all" arguments, and the start
        ' node ent0.
        Dim search = _portal.Callback(_portal.TwoPane.TabId, "Dispatch_AjaxTwoPanel_CommandCallBack", "quicksearch", "Monday", "core", "all", "ent0")
        Assert.Contains("""isinerror"": ""false""", search.Text)
        Dim session = Regex.Match(search.Headers("Set-Cookie"), "ASP\.NET_SessionId=[^;,]*").Value
        Dim results = _portal.Callback(_portal.TwoPane.TabId, "Dispatch_AjaxTwoPanel_GridCallBack", "; " & session, {"searchresults"})
        Assert.Contains("class=""dmxTitle"">board-minutes.txt</a>", results.Text)
    End Sub

    <Fact>
    Public Sub TheThreePaneDetailsShowTheVersionsWithTheirDownloadLinks()
        Dim details = _portal.Callback(_portal.ThreePane.TabId, "Dispatch_AjaxThreePanel_DetailsCallBack", "ent" & _portal.FileId)
        ' The link's query is HTML-encoded, so its separators appear as &amp;.
        Assert.Contains("/DesktopModules/Welnovel/DMX/API/Entries/Download?PortalId=" & _portal.PortalId & "&amp;TabId=" & _portal.ThreePane.TabId & "&amp;EntryId=" & _portal.FileId & """>board-minutes.txt</a>", details.Text)
    End Sub

    ' A node the lookup cannot take (an id beyond Int32) answers with the message alone, encoded, and no stack trace.
    <Fact>
    Public Sub TheThreePaneDetailsOfANodeThatFailsShowNoStackTrace()
        ' 99999999999 exceeds Int32.MaxValue (2147483647), so parsing the id fails.
        Dim details = _portal.Callback(_portal.ThreePane.TabId, "Dispatch_AjaxThreePanel_DetailsCallBack", "ent99999999999")
        Assert.Equal(200, details.Status)
        ' The message is the one .NET's OverflowException carries for this parse.
        Assert.Contains("<p>Value was either too large or too small for an Int32.</p>", details.Text)
        ' "Int32.Parse" would appear only in a stack trace frame.
        Assert.DoesNotContain("Int32.Parse", details.Text)
    End Sub

    ' The details dialog of the two-pane view shows the details control's tab; "View" only where the type has a view control.
    <Fact>
    Public Sub TheTwoPaneDetailsDialogShowsTheDetailsAndViewIsOfferedOnlyWithAViewControl()
        ' The last parameter asks for the details tab of the file's dialog.
        Dim details = _portal.Callback(_portal.TwoPane.TabId, "Dispatch_AjaxTwoPanel_ViewCallBack", "800", "600", "ent" & _portal.FileId, "details")
        Assert.Contains("data-pv=""Core_Details"">Details</a>", details.Text)
        Assert.Contains("&amp;EntryId=" & _portal.FileId & """>board-minutes.txt</a>", details.Text)

        ' A function, so the menu is fetched again after the update below.
        Dim menu = Function() _portal.Callback(_portal.TwoPane.TabId, "Dispatch_AjaxTwoPanel_ContextMenuCallBack", "ent" & _portal.FolderId, "ent" & _portal.FileId).Text
        Assert.DoesNotContain("dmxMenu(&#39;view&#39;)", menu())
        ' Sets a view control on the File.Txt type of this portal. This changes shared fixture
        ' state, and later tests in the class see it.
        DatabaseFixture.Scalar("UPDATE dbo.dmx_extensions SET viewcontrol = 'Welnovel/DMX/Controls/View/Properties.ascx' WHERE portalid = @p0 AND extensionkey = 'File.Txt' RETURNING 0", _portal.PortalId)
        Assert.Contains("dmxMenu(&#39;view&#39;)", menu())
    End Sub

    <Fact>
    Public Sub TheSearchViewFindsADocumentByItsTitle()
        ' The page is fetched first so the postback can return its __VIEWSTATE and
        ' __EVENTVALIDATION.
        Dim form = _portal.Site.Send("GET", "Default.aspx?tabid=" & _portal.SearchView.TabId, _portal.Admin()).Text
        Dim headers = _portal.Admin()
        headers("Content-Type") = "application/x-www-form-urlencoded"
        ' The button's UniqueID goes in __EVENTTARGET with "$" escaped as %24. Field title,
        ' selection All and text "board" form the single search row.
        Dim post = "__EVENTTARGET=Dispatch%24Search%24cmdSearch&__EVENTARGUMENT=&__VIEWSTATE=" & HostTests.Field(form, "__VIEWSTATE") &
                   "&__EVENTVALIDATION=" & HostTests.Field(form, "__EVENTVALIDATION") & "&Dispatch%24Search%24dd1Field=title&Dispatch%24Search%24dd1Selection=All" &
                   "&Dispatch%24Search%24txt1Search=board&Dispatch%24Search%24ddCombination=AND"
        Dim results = _portal.Site.Send("POST", "Default.aspx?tabid=" & _portal.SearchView.TabId, headers, Encoding.UTF8.GetBytes(post))
        Assert.Equal(200, results.Status)
        Assert.Matches("<a class=""NormalBold"" href=""[^""]*EntryId=" & _portal.FileId & """>board-minutes.txt</a>", results.Text)
    End Sub

    <Fact>
    Public Sub TheDownloadCommandGoesOnToTheWebApiDownload()
        ' Core_Download on the page answers with a redirect, not with the file.
        Dim reply = _portal.Site.Send("GET", "Default.aspx?tabid=" & _portal.TwoPane.TabId & "&Command=Core_Download&EntryId=" & _portal.FileId, _portal.Admin())
        Assert.Equal(302, reply.Status)
        Dim location = reply.Headers("Location")
        Assert.Contains("/DesktopModules/Welnovel/DMX/API/Entries/Download?", location)
        ' Following Location with the admin cookie returns the file's text.
        Assert.Equal("The board met on Monday.", _portal.Site.Send("GET", location, _portal.Admin()).Text)
    End Sub

    <Fact>
    Public Sub TheModuleSettingsOfferTheViewsAndTheViewsOwnSettings()
        ' ctl=Module opens the module settings page for the two-pane module.
        Dim settings = _portal.Site.Send("GET", "Default.aspx?tabid=" & _portal.TwoPane.TabId & "&ctl=Module&ModuleId=" & _portal.TwoPane.ModuleId, _portal.Admin()).Text
        Assert.Contains("value=""Welnovel/DMX/Views/AjaxThreePanel.ascx""", settings)
        Assert.Contains("value=""Welnovel/DMX/Views/Search.ascx""", settings)
        Assert.Contains("name=""Settings$ViewSettings$chkShowCollections""", settings)
    End Sub

    ' The reader only moves forward, so it must ask for the elements in the order WriteXml writes them.
    <Fact>
    Public Sub AModulesSettingsWrittenAsXmlReadBackWithTheirTemplateAndSortOrder()
        Dim source As New Common.Settings.ModuleSettings(_portal.SearchView.ModuleId) With {.Template = "[L]Compact", .DefaultSortOrder = "Title DESC"}
        Dim written As New StringBuilder
        Using writer = Xml.XmlWriter.Create(written)
            source.WriteXml(writer)
        End Using
        ' A fresh settings object for the same module, so Template and DefaultSortOrder can only
        ' come from the XML.
        Dim target As New Common.Settings.ModuleSettings(_portal.SearchView.ModuleId)
        Using reader = Xml.XmlReader.Create(New StringReader(written.ToString()))
            target.ReadXml(reader)
        End Using
        Assert.Equal("[L]Compact", target.Template)
        Assert.Equal("Title DESC", target.DefaultSortOrder)
    End Sub

    ' A root pattern with a query token lets the request name the root: a folder that exists already is
    ' taken only when the user may view it and gives him no rights; one that the walk makes is given to him.
    <Fact>
    Public Sub ARootThatTheQueryNamesGivesRightsOnlyOnAFolderTheWalkMakes()
        ' A separate module and tab, so the RootPattern applies only to this page.
        Dim moduleId = DatabaseFixture.Scalar("INSERT INTO dbo.Modules (PortalID, ModuleDefID, ModuleTitle) SELECT PortalID, ModuleDefID, 'Teams' FROM dbo.Modules WHERE ModuleID = @p0 RETURNING ModuleID", _portal.TwoPane.ModuleId)
        Dim tabId = DatabaseFixture.Scalar("INSERT INTO dbo.Tabs (PortalID, TabName) VALUES (@p0, 'Teams') RETURNING TabID", _portal.PortalId)
        DatabaseFixture.Scalar("INSERT INTO dbo.TabModules (TabID, ModuleID) VALUES (@p0, @p1) RETURNING TabModuleID", tabId, moduleId)
        ' "[query:team]" takes the root from the request's team parameter.
        DatabaseFixture.Scalar("INSERT INTO dbo.ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@p0, 'RootPattern', '[query:team]') RETURNING ModuleID", moduleId)
        Dim member As New DotNetNuke.Entities.Users.UserInfo With {.PortalID = _portal.PortalId, .Username = _portal.Name & "-member", .DisplayName = "Member"}
        ' The password is random because the test only signs in through SignIn.
        member.Membership.Password = Guid.NewGuid.ToString()
        DotNetNuke.Entities.Users.UserController.CreateUser(member)
        ' Payroll already exists at the top level, and the member has no grant on it.
        Dim payroll = DataProvider.Instance().AddEntry(_portal.PortalId, "", 0, Now, False, "", "Collection", 0, False, True, True, "", -1, -1, Now, Guid.Empty, "", "", _portal.AdminId, False, "", "", 0, "", "Payroll", 1, 0, "", Nothing, Nothing)
        ' Each visit signs in as the member and sends the team name in the query.
        Dim visit = Function(team As String) _portal.Site.Send("GET", "Default.aspx?tabid=" & tabId & "&team=" & team, New Dictionary(Of String, String) From {{"Cookie", _portal.Site.SignIn(member.Username)}}).Status

        Assert.Equal(200, visit("Payroll"))
        Assert.False(EntryPermissionController.HasEntryPermission(_portal.PortalId, payroll, "VIEW", member.UserID))
        ' The page answers 200 with Payroll as root, yet the member got neither VIEW nor ADD.
        Assert.False(EntryPermissionController.HasEntryPermission(_portal.PortalId, payroll, "ADD", member.UserID))
        Assert.Equal(200, visit("Travel"))
        ' Travel did not exist; the walk made it at the top level (parent 0), where it is looked
        ' up by title.
        Dim travel = EntriesController.GetEntryByTitle(_portal.PortalId, 0, "Travel", "", False, False)
        Assert.True(EntryPermissionController.HasEntryPermission(_portal.PortalId, travel.EntryId, "ADD", member.UserID))
    End Sub

    <Fact>
    Public Sub TheRssFeedListsTheDocumentsWithDownloadLinks()
        ' The two-pane module has RssEnabled and RssDownloadLinks from the fixture.
        Dim reply = _portal.Site.Send("GET", String.Format("DesktopModules/Welnovel/DMX/DmxRss.aspx?PortalId={0}&TabId={1}&ModuleId={2}", _portal.PortalId, _portal.TwoPane.TabId, _portal.TwoPane.ModuleId), _portal.Admin())
        Assert.StartsWith("text/xml", reply.Headers("Content-Type"))
        ' Single also asserts that exactly one item carries this title.
        Dim item = XDocument.Parse(reply.Text).Descendants("item").Single(Function(i) i.Element("title").Value = "board-minutes.txt")
        ' The link ends in the Core_Download page command that the download test follows to the
        ' Web API.
        Assert.EndsWith("Command=Core_Download&EntryId=" & _portal.FileId, item.Element("link").Value)
    End Sub

    ' Up moves an attribute within its folder (a portal-wide one in between); breaking inheritance below
    ' copies the folder's attributes with keys of their own, and the feed, which reads them by key, still answers.
    <Fact>
    Public Sub AttributesMoveWithinTheirFolderAndCopiesBreakingInheritanceKeepTheFeedWorking()
        ' Each call adds a visible String attribute of the Core addon to the given collection with
        ' the given ViewOrder.
        Dim add = Function(collection As Integer, name As String, order As Integer) AttributesController.AddAttribute(New AttributeInfo With {
                      .PortalId = _portal.PortalId, .Addon = "Core", .AttributeName = name, .CollectionId = collection, .ValueType = "String", .ShowInUI = True, .ViewOrder = order})
        add(_portal.FolderId, "Ward", 0)
        add(_portal.FolderId, "Bed", 1)
        ' Collection -1 stands for the portal-wide attribute, also at ViewOrder 0.
        add(-1, "Region", 0)
        Dim child = DataProvider.Instance().AddEntry(_portal.PortalId, "", _portal.FolderId, Now, False, "", "Collection", 0, False, True, True, "", -1, -1, Now, Guid.Empty, "", "", _portal.AdminId, False, "", "", 0, "", "Annex", 1, 0, "", Nothing, Nothing)
        ' Loads the attributes page, keeps its form fields and posts them back with the given
        ' event target.
        Dim post = Function(collection As Integer, target As String) As String
                       Dim url = "Default.aspx?tabid=" & _portal.TwoPane.TabId & "&ctl=Attributes&mid=" & _portal.TwoPane.ModuleId & "&CollectionId=" & collection
                       Dim form = EditEntryTests.FormOf(_portal.Site.Send("GET", url, _portal.Admin()).Text)
                       ' For the Inherit checkbox, its field is dropped, which posts it unchecked
                       ' as a browser would.
                       If target.EndsWith("chkInherit") Then form.Remove(target)
                       form("__EVENTTARGET") = target
                       Dim headers = _portal.Admin()
                       headers("Content-Type") = "application/x-www-form-urlencoded"
                       Return _portal.Site.Send("POST", url, headers, Encoding.UTF8.GetBytes(String.Join("&", form.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value))))).Text
                   End Function
        ' Takes the word before " (" in each Normal span, i.e. the attribute names in page order.
        Dim names = Function(page As String) Regex.Matches(page, "<span class=""Normal"">(\w+) \(").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        ' Up on row ctl02 must leave Bed ahead of Ward; before the post, Ward was 0 and Bed 1.
        Assert.Equal({"Bed", "Ward"}, names(post(_portal.FolderId, "Attributes$dlAttributes$ctl02$cmdUp")))

        ' After breaking inheritance, the child shows the copies in the folder's new order.
        Assert.Equal({"Bed", "Ward"}, names(post(child, "Attributes$chkInherit")))
        ' Zero means no key appears twice among the portal's attributes: each copy got a key of
        ' its own.
        Assert.Equal(0, DatabaseFixture.Scalar("SELECT count(*) - count(DISTINCT key) FROM dbo.dmx_attributes WHERE portalid = @p0", _portal.PortalId))
        Dim feed = _portal.Site.Send("GET", String.Format("DesktopModules/Welnovel/DMX/DmxRss.aspx?PortalId={0}&TabId={1}&ModuleId={2}", _portal.PortalId, _portal.TwoPane.TabId, _portal.TwoPane.ModuleId), _portal.Admin())
        Assert.Equal(200, feed.Status)
    End Sub

    ' Without query.dll (not Windows) there is no IFilter: a PDF's text comes from the PDF reader.
    <Fact>
    Public Sub APdfsTextIsIndexedAndFoundByAWordOfIt()
        Dim provider = SearchProvider.Instance(_portal.PortalId)
        ' A unique temp name, so parallel runs don't share the file.
        Dim file = Path.Combine(Path.GetTempPath(), "browse-" & Guid.NewGuid.ToString("N") & ".pdf")
        IO.File.WriteAllBytes(file, Pdf("Quarterly report of the pelican harbour"))
        Try
            ' The id is offset by a million from the fixture's file, so the hit checked below is
            ' this document's. The file is handed to the provider by path.
            provider.AddDocument(New EntryInfo With {.PortalId = _portal.PortalId, .EntryId = _portal.FileId + 1000000, .EntryType = "File.Pdf", .FileSize = 600, .OriginalFileName = "report.pdf"}, file)
        Finally
            ' Finally deletes the file even if indexing throws; the provider has to read it during
            ' AddDocument.
            IO.File.Delete(file)
        End Try
        ' Must makes "pelican" a required term; the word occurs only in the PDF's text.
        Using hits As IDataReader = provider.Search(_portal.PortalId, "browse", New SearchTerm With {.SearchString = "pelican", .Inclusion = IncludeType.Must})
            Assert.True(hits.Read())
            Assert.Equal(_portal.FileId + 1000000, CInt(hits("EntryId")))
        End Using
    End Sub

    ' One page with one line of text in the standard Helvetica font.
    Private Shared Function Pdf(text As String) As Byte()
        ' Standard PDF text operators: BT and ET bound the text, Tf selects font F1 at 18, Td
        ' moves to (72, 700), and Tj draws the string.
        Dim content = "BT /F1 18 Tf 72 700 Td (" & text & ") Tj ET"
        ' Objects are numbered 1 to 5 by position. The catalog points to pages 2, which holds page
        ' 3; page 3 uses contents 4 and font 5. /Length counts characters, equal to bytes since
        ' the output is ASCII.
        Dim objects = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                       "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
                       "<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream",
                       "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
        Dim pdfText As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i = 0 To objects.Length - 1
            ' The offset is taken before the object is appended. Since the file is ASCII, the
            ' StringBuilder length equals the byte offset.
            offsets.Add(pdfText.Length)
            pdfText.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        ' Where the xref table begins, written later after startxref.
        Dim xref = pdfText.Length
        ' "0 6" gives six entries: the free object 0 and the five objects. Each entry is 20 bytes
        ' including the trailing space and line feed.
        pdfText.Append("xref" & vbLf & "0 6" & vbLf & "0000000000 65535 f " & vbLf)
        ' Each offset is written as ten digits with generation 00000 and n for in use, in object
        ' order.
        offsets.ForEach(Sub(o) pdfText.Append(o.ToString("0000000000") & " 00000 n " & vbLf))
        ' /Size 6 matches the xref count; /Root names object 1, the catalog.
        pdfText.Append("trailer" & vbLf & "<< /Size 6 /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return Encoding.ASCII.GetBytes(pdfText.ToString())
    End Function

End Class
