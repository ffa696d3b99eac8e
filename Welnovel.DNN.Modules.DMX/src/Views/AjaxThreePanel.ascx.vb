Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.IO
Imports DotNetNuke.Common.Utilities

'had to add these ones
Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI.Utilities

Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.DataProvider
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.Framework

Namespace Views

    Partial Public Class AjaxThreePanel
        Inherits UI.ModuleBaseViewUI

#Region "Members"
        ''' <summary>
        ''' Single-item menu definition handed to every menu transform in this class as its last
        ''' argument, next to the configured menu XSL; its text asks the user to reload the page.
        ''' </summary>
        Const lclErrorMenu As String = "<SiteMap><Item Value=""Menu1"" LookId=""TopItemLook"" Enabled=""True"" Text=""Menu Error. Try Reloading Page."" /></SiteMap>"
        Private _SettingsControl As String = "Welnovel/DMX/Views/Settings/AjaxSettings.ascx"
        ''' <summary>
        ''' Starts at -1. Page_Init replaces it with the module's configured root and then with any
        ''' RootId sent in the request.
        ''' </summary>
        Private _RootId As Integer = -1
        ''' <summary>
        ''' Page_Init replaces this only when the request's RootId differs from the configured root,
        ''' so that the URL then carries the RootId.
        ''' </summary>
        Private _BaseUrl As String = DotNetNuke.Common.Globals.NavigateURL(TabId)
        Private _DownloadPath As String = Common.Urls.CorrectUrl("~/DesktopModules/Welnovel/DMX/API/Entries/Download")

#End Region



        Public Overrides Property SettingsControl() As String
            Get
                Return _SettingsControl
            End Get
            Set(ByVal Value As String)
                _SettingsControl = Value
            End Set
        End Property

        ''' <summary>
        ''' Root entry id that root nodes are built from. It is passed to each content provider's
        ''' GetRootNodes and used as the default node when no entry is requested.
        ''' </summary>
        Public Property RootId() As Integer
            Get
                Return _RootId
            End Get
            Set(ByVal Value As Integer)
                _RootId = Value
            End Set
        End Property

        Public Property BaseUrl() As String
            Get
                Return _BaseUrl
            End Get
            Set(ByVal Value As String)
                _BaseUrl = Value
            End Set
        End Property

        Public Property DownloadPath() As String
            Get
                Return _DownloadPath
            End Get
            Set(ByVal Value As String)
                _DownloadPath = Value
            End Set
        End Property

        ''' <summary>
        ''' Runs at Init so the client scripts and the uploader include are registered before the
        ''' page renders. It also settles RootId and BaseUrl before Page_Load uses them.
        ''' </summary>
        Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
            AddDnnServicesFrameWork()
            AddScript("dmx.ajaxui")
            AddScript("AjaxThreePanel")
            Page.ClientScript.RegisterClientScriptInclude("SAUploader", ResolveUrl("~/DesktopModules/Welnovel/DMX/js/SimpleAjaxUploader.min.js"))
            LocalResourceFile = "DesktopModules/Welnovel/DMX/Views/App_LocalResources/AjaxView"
            RootId = Settings.ModuleSettings.RootId
            ' RootId is a property passed to a ByRef parameter, so VB copies the value written by
            ' ReadValue back into the property after the call.
            Request.Params.ReadValue("RootId", RootId)

            ' Only an overridden root is written into BaseUrl. With the configured root the plain
            ' tab URL set at construction stays in place.
            If RootId <> Settings.ModuleSettings.RootId Then
                BaseUrl = DotNetNuke.Common.Globals.NavigateURL(TabId, "", "RootId=" & RootId.ToString)
            End If

        End Sub

        Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

            ' The admin-only reset button is set before the callback check, so its visibility is
            ' also settled during callbacks.
            cmdResetMenus.Visible = User.IsDocAdmin

            ' A callback request renders only its own control into the callback output. Returning
            ' here skips rebuilding menus, tree, grid and search controls that the callback does
            ' not render.
            If (MenuCallBack.IsCallback Or ContextMenuCallBack.IsCallback Or GridCallBack.IsCallback Or DetailsCallBack.IsCallback Or CommandCallBack.IsCallback) Then
                Return
            End If
            ' Each callback control posts to the current path and query, so query values such as
            ' EntryId or RootId reach the callback handlers.
            Dim Prefix As String = Request.Url.PathAndQuery
            MenuCallBack.CallbackPrefix = Prefix
            ContextMenuCallBack.CallbackPrefix = Prefix
            GridCallBack.CallbackPrefix = Prefix
            CommandCallBack.CallbackPrefix = Prefix
            If Not ClientAPI.ClientAPIDisabled() Then
                ClientAPI.RegisterClientReference(Me.Page, ClientAPI.ClientNamespaceReferences.dnn)
            End If

            tabQuickSearch.Text = Localization.GetString("tabQuickSearch", LocalResourceFile)
            tabRegularSearch.Text = Localization.GetString("tabRegularSearch", LocalResourceFile)

            ' The localized splitter sizes get the node ids appended with "|" separators. The
            ' parameterless initTreeView later splits this text on "|" and reads index 6 as the
            ' node to select.
            Dim initSizes As String = Localization.GetString("SplitterInitialSizes.Text", LocalResourceFile)
            Dim nodeList() As String = Nothing

            ' The suffix and nodeList depend on the request. With no entry the suffix is "|" and
            ' the list is the root. For collection 7 the suffix is "ent7|". For document 42 inside
            ' collection 7 the suffix is "ent7|42" and the list is ent7 then ent42.
            If Query.EntryId < 1 Then
                ReDim nodeList(0)
                nodeList(0) = "ent" & RootId.ToString
                initSizes = initSizes & "|"
            ElseIf Query.RequestedEntry.EntryType.StartsWith("Collection") Then
                ReDim nodeList(0)
                nodeList(0) = "ent" & Query.RequestedEntry.EntryId.ToString
                initSizes = initSizes & nodeList(0) & "|"
            Else
                ReDim nodeList(1)
                nodeList(0) = "ent" & Query.RequestedEntry.CollectionId.ToString
                nodeList(1) = "ent" & Query.RequestedEntry.EntryId.ToString
                initSizes = initSizes & nodeList(0) & "|" & Query.RequestedEntry.EntryId.ToString()
            End If
            ' The hidden field is seeded only on the first load. On postbacks it keeps whatever
            ' the client wrote back, which is how the tree selection survives postbacks.
            If IsPostBack = False Then
                hidStuff.Text = initSizes
            End If

            ' The node list gives the request context that the menu XSL transforms against. The
            ' context-menu callback builds the same object with True as the fifth argument.
            Dim currentReq As New Framework.CurrentRequest(PortalId, Me, User, Locale, False, RequestFixedXml, nodeList)

            ' The main menu is rebuilt on every full load from the configured menu XSL. The admin
            ' menu is built only when an admin menu is configured; otherwise it keeps whatever its
            ' markup holds.
            mnuMain.LoadXml(Common.Globals.XslTransform(UI.MenuController.MenuXsl(Settings.ModuleSettings.Menu, PortalId, ModuleId), XslParams, currentReq.Xml, lclErrorMenu))
            If Settings.ModuleSettings.AdminMenu <> "" Then
                mnuAdmin.LoadXml(Common.Globals.XslTransform(UI.MenuController.MenuXsl(Settings.ModuleSettings.AdminMenu, PortalId, ModuleId), XslParams, currentReq.Xml, lclErrorMenu))
            End If

            ' The grid is localized before binding. GridCallBack_Callback repeats these two steps
            ' because callbacks return before reaching this point.
            Services.Localization.Localization.LocalizeControl(Grid1, LocalResourceFile)
            Grid1.SearchText = Localization.GetString("Filter", LocalResourceFile)

            ' An explicit "node" request value takes precedence over the selection stored in the
            ' hidden field.
            If Request.Params("node") IsNot Nothing Then
                initTreeView(Request.Params("node"))
            Else
                initTreeView()
            End If

            ' When the tree ends up with no selected node, reading SelectedNode.ID throws. The
            ' empty Catch then skips grid and details, and the rest of the load still runs.
            Try
                Dim NodeId As String = TreeView1.SelectedNode.ID

                SetupGridView(NodeId)
                ' Only collection and details views get a details panel. When an entry is
                ' requested, the details panel shows that entry, and the grid row whose EntryId
                ' column matches it is selected.
                Select Case Query.ViewType
                    Case ViewType.CollectionView, ViewType.DetailsView
                        Dim DetNodeId As String = NodeId
                        If Query.EntryId > 0 Then
                            DetNodeId = "ent" & Query.EntryId.ToString
                            Grid1.Select(Grid1.Items(Grid1.Items.IndexOf("EntryId", Query.EntryId.ToString)))
                        End If
                        plhDetails.Controls.Add(GetDetails(GetEntryByNodeCode(DetNodeId)))
                End Select
            Catch
            End Try
            ' The same list of searchable fields feeds all four field dropdowns. These are the
            ' four rows that the "regularsearch" command reads back from its callback parameters.
            Dim words As ListItemCollection = Services.Search.SearchController.SearchTerms(PortalId, Locale)

            dd1Field.Items.Clear()
            dd1Field.DataSource = words
            dd1Field.DataBind()
            dd2Field.Items.Clear()
            dd2Field.DataSource = words
            dd2Field.DataBind()
            dd3Field.Items.Clear()
            dd3Field.DataSource = words
            dd3Field.DataBind()
            dd4Field.Items.Clear()
            dd4Field.DataSource = words
            dd4Field.DataBind()

            ' The first radio option's label follows QuickSearchTitleOnly. This mirrors the "core"
            ' quick search, which adds keywords and contents fields only when that setting is off.
            If Settings.PortalSettings.QuickSearchTitleOnly = True Then
                rblFields.Items(0).Text = Localization.GetString("optCoreFieldsTitle", LocalResourceFile)
            Else
                rblFields.Items(0).Text = Localization.GetString("optCoreFields", LocalResourceFile)
            End If

            MenuCallBack.LoadingPanelClientTemplate = UI.Utilities.GetLoadingPanelClientTemplate(AppPath)

            GridCallBack.LoadingPanelClientTemplate = UI.Utilities.GetLoadingPanelClientTemplate(AppPath)

            DetailsCallBack.LoadingPanelClientTemplate = UI.Utilities.GetLoadingPanelClientTemplate(AppPath)

            ViewCallBack.LoadingPanelClientTemplate = UI.Utilities.GetLoadingPanelClientTemplate(AppPath)

            divAdmin.Visible = User.IsDocAdmin

        End Sub

        Private Sub cmdResetMenus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdResetMenus.Click
            UI.MenuController.ResetMenus(PortalId)
            ' Passing False to Redirect keeps the current response from being ended by an abort.
            ' The menus are rebuilt on the next request after the reset.
            Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(), False)
        End Sub

        Public Sub MenuCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs)

            ' The callback's parameter array is used as the node list, so the client decides which
            ' nodes the menu is built for.
            Dim currentReq As New Framework.CurrentRequest(PortalId, Me, User, Locale, False, RequestFixedXml, e.Parameters)

            mnuMain.LoadXml(Common.Globals.XslTransform(Welnovel.DNN.Modules.DMX.UI.MenuController.MenuXsl(Settings.ModuleSettings.Menu, PortalId, ModuleId), XslParams, currentReq.Xml, lclErrorMenu))
            mnuMain.RenderControl(e.Output)

        End Sub

        Public Sub ContextMenuCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs)

            ' Builds from the same menu XSL as the main menu. It differs only in the True passed
            ' to CurrentRequest and in rendering into the context-menu control.
            Dim currentReq As New Framework.CurrentRequest(PortalId, Me, User, Locale, True, RequestFixedXml, e.Parameters)

            mnuContext.LoadXml(Common.Globals.XslTransform(Welnovel.DNN.Modules.DMX.UI.MenuController.MenuXsl(Settings.ModuleSettings.Menu, PortalId, ModuleId), XslParams, currentReq.Xml, lclErrorMenu))
            mnuContext.RenderControl(e.Output)


        End Sub

#Region "TreeViewMethods"
        Private Sub TreeviewCallBack_Callback(ByVal sender As System.Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs) Handles TreeviewCallBack.Callback

            ' The callback parameter is the node id to select. It goes through the same chain
            ' lookup and provider loading as a full page load.
            initTreeView(e.Parameter)

            TreeView1.RenderControl(e.Output)


        End Sub
#End Region


#Region "GridMethods"
        Public Sub GridCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs)

            ' Existing rows are cleared before SetupGridView binds the rows for the node sent by
            ' the client.
            Grid1.Items.Clear()

            Dim NodeId As String

            Services.Localization.Localization.LocalizeControl(Grid1, LocalResourceFile)
            Grid1.SearchText = Localization.GetString("Filter", LocalResourceFile)

            NodeId = e.Parameter

            SetupGridView(NodeId)

            Grid1.RenderControl(e.Output)

        End Sub
#End Region

#Region "TreeInitialization"
        ''' <summary>
        ''' Turns a tree node id into an entry. "ent12" becomes entry 12. "cat5" stays non-numeric
        ''' after the replace and yields Nothing, as does any id that is not "ent" plus digits.
        ''' </summary>
        Private Function GetEntryByNodeCode(ByVal nodeId As String) As EntryInfo
            nodeId = nodeId.Replace("ent", "")
            If IsNumeric(nodeId) = False Then Return Nothing
            Return EntriesController.GetEntry(PortalId, Integer.Parse(nodeId))


        End Function
#End Region

#Region "GridInitialization"

        ''' <summary>
        ''' Every content extension, in "Custom" order, is tested against the node id with its
        ''' NodePattern regex. Each matching IContentProvider binds the grid, so when several match,
        ''' the last one in that order provides the rows. A pattern that matches only an empty
        ''' string counts as no match, because the match length is checked.
        ''' </summary>
        Private Sub SetupGridView(ByVal nodeId As String)

            Dim contents As DataView = Framework.ExtensionController.GetExtensions(PortalId, UserId, True, "", "Contents.%")
            contents.Sort = "Custom"
            For Each content As DataRowView In contents
                If Regex.Match(nodeId, content("NodePattern")).Length > 0 Then
                    Dim controlToLoad As String = content("ControlToLoad")
                    Dim ctrl As Object = DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad)
                    If TypeOf ctrl Is IContentProvider Then
                        Dim contentCtrl As IContentProvider = ctrl
                        Me.Grid1.DataSource = contentCtrl.GetGridContents(PortalSettings, TabId, ModuleId, Settings.ModuleSettings, User, User.IsDocAdmin, nodeId)
                        Me.Grid1.DataBind()
                    End If

                End If

            Next

        End Sub
#End Region


#Region "DetailsInitialization"
        ''' <summary>
        ''' Loads the shared details control and passes it this module's settings, user and
        ''' configuration. Entry fields are filled only when an entry was found.
        ''' </summary>
        Private Function GetDetails(ByVal entry As EntryInfo) As UI.DetailsBase
            Dim objViewer As DetailsBase
            objViewer = DirectCast(LoadControl(ResolveUrl("~/DesktopModules/Welnovel/DMX/Controls/Details.ascx")), DetailsBase)
            With objViewer
                .Settings = Settings
                .User = User
                .ModuleConfiguration = ModuleConfiguration
                .ModuleContext.Configuration = ModuleConfiguration
                If entry IsNot Nothing Then
                    .NodeId = entry.EntryId.ToString
                    .Entry = entry
                    .EntryId = entry.EntryId
                End If
            End With
            ' Without an entry the loaded control is replaced by a bare DetailsBase. A category
            ' node or an unknown id therefore adds an empty details control instead of the loaded
            ' one.
            If objViewer.EntryId < 1 Then
                objViewer = New UI.DetailsBase
            End If
            Return objViewer
        End Function

#End Region

#Region "TreeViewInitialization"

        ''' <summary>
        ''' Reads the selection that the client kept in the hidden field. Text without "|" or with
        ''' fewer than seven parts gives an empty id, which the overload turns into a default from
        ''' the query.
        ''' </summary>
        Private Sub initTreeView()
            Dim clientState As String = hidStuff.Text
            Dim selectId As String = ""
            If clientState.Contains("|") Then
                Dim InitArray() As String = clientState.Split("|")

                If InitArray.Length > 6 Then
                    selectId = InitArray(6)
                End If
            End If
            initTreeView(selectId)
        End Sub

        ''' <summary>
        ''' Rebuilds the whole tree from the content providers. nodeChain holds the path from the
        ''' root to the selected node and is handed to each provider so that it can expand the nodes
        ''' along that path.
        ''' </summary>
        Private Sub initTreeView(ByVal selectedId As String)

            Dim nodeChain As Hashtable = Nothing

            Dim coll As DataView


            ' With no explicit id the query picks the selection. A requested collection selects
            ' itself. A requested document selects its parent collection. A category view selects
            ' "cat" plus CategoryId. Other cases leave the id empty.
            If selectedId = "" Then
                Select Case Query.ViewType
                    Case ViewType.CollectionView, ViewType.DetailsView
                        If Query.EntryId > 0 Then
                            If Query.RequestedEntry.IsCollection Then
                                selectedId = "ent" & Query.EntryId.ToString
                            Else
                                selectedId = "ent" & Query.RequestedEntry.CollectionId.ToString
                            End If
                        End If
                    Case ViewType.CategoryView

                        If Query.CategoryId > 0 Then
                            selectedId = "cat" & Query.CategoryId.ToString
                        End If
                End Select
            End If

            ' Mid is 1-based, so Mid(id, 4) drops the three-letter prefix: "ent15" gives 15 and
            ' "cat3" gives 3. A bare number is treated as a collection id. Other text leaves
            ' nodeChain as Nothing.
            If IsNumeric(selectedId) Then
                nodeChain = Common.EntryUtils.GetCollectionNodeChain(PortalId, CInt(selectedId))
            ElseIf selectedId.StartsWith("ent") Then
                nodeChain = Common.EntryUtils.GetCollectionNodeChain(PortalId, Integer.Parse(Mid(selectedId, 4)))
            ElseIf selectedId.StartsWith("cat") Then
                nodeChain = Common.CategoryUtils.GetCategoryNodeChain(PortalId, Integer.Parse(Mid(selectedId, 4)))
            End If

            TreeView1.Nodes.Clear()

            ' Every content extension that implements IContentProvider adds its own root nodes.
            ' Children are added to each root right after it is attached to the tree.
            coll = Framework.ExtensionController.GetExtensions(PortalId, UserId, True, "", "Contents.%")
            coll.Sort = "Custom"
            For Each exten As DataRowView In coll
                Dim controlToLoad As String = exten("ControlToLoad")
                Dim ctrl As Object = DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad)
                If TypeOf ctrl Is IContentProvider Then
                    Dim contentCtrl As IContentProvider = ctrl
                    Dim rootnodes As List(Of ComponentArt.Web.UI.TreeViewNode) = contentCtrl.GetRootNodes(PortalSettings, TabId, ModuleId, RootId, Settings.ModuleSettings, User, User.IsDocAdmin)
                    For Each node As ComponentArt.Web.UI.TreeViewNode In rootnodes
                        TreeView1.Nodes.Add(node)
                        contentCtrl.AddContentsToTreeNode(PortalSettings, TabId, ModuleId, Settings.ModuleSettings, User, User.IsDocAdmin, node.ID, Nothing, node, nodeChain)
                    Next
                End If
            Next

            ' With no id the first root node is selected, if any exists. Otherwise the node is
            ' looked up by id, and SelectedNode is given whatever FindNodeById returns for that
            ' id.
            If String.IsNullOrEmpty(selectedId) Then
                If TreeView1.Nodes.Count > 0 Then
                    TreeView1.SelectedNode = TreeView1.Nodes(0)
                End If
            Else
                TreeView1.SelectedNode = TreeView1.FindNodeById(selectedId)
            End If

        End Sub

#End Region

#Region "CommandMethods"
        ''' <summary>
        ''' Single entry point for client commands. e.Parameter names the command and
        ''' e.Parameters(1) carries its argument list. The outcome goes back as a script that
        ''' assigns the JSON of a CallbackResult to the client variable cbresult.
        ''' </summary>
        Private Sub CommandCallBack_Callback(ByVal sender As System.Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs) Handles CommandCallBack.Callback

            Dim result As CallbackResult
            Dim Command As String

            ' The result is created before the Try, so the Catch can still mark it as an error and
            ' the script at the end is always written.
            result = New CallbackResult

            Try

                Command = e.Parameter

                Dim ArgsList As String = e.Parameters(1)

                result.Command = Command
                result.ArgsList = ArgsList

                Select Case Command.ToLower
                    ' Cut and copy both replace the portal's clipboard contents with the argument
                    ' list. They differ only in ModeCopy, which "paste" later uses to choose
                    ' between copying and moving.
                    Case "cuttocb"
                        Dim cb As ClipBoard = ClipBoard.GetClipBoard(PortalId)
                        cb.Clear()
                        cb.Add(ArgsList)
                        cb.ModeCopy = False
                        cb.Save()
                    Case "copytocb"
                        Dim cb As ClipBoard = ClipBoard.GetClipBoard(PortalId)
                        cb.Clear()
                        cb.Add(ArgsList)
                        cb.ModeCopy = True
                        cb.Save()
                    Case "paste"

                        ' The paste target in e.Parameters(1) must be a plain integer.
                        ' Integer.Parse throws on an "ent"-prefixed id, which is then reported
                        ' through the outer Catch. The clipboard is emptied only after the copy or
                        ' move returns.
                        Dim cb As ClipBoard = ClipBoard.GetClipBoard(PortalId)
                        EntriesController.CopyOrMoveEntries(PortalId, UserId, cb.EntryIds, Integer.Parse(e.Parameters(1)), cb.ModeCopy, Locale)
                        cb.Clear()
                        cb.Save()

                    Case "regularsearch"
                        Dim searchFolderId As Integer = -1
                        Dim searchList As New List(Of SearchTerm)
                        Dim SearchTermInput As String
                        Dim searchterm As SearchTerm
                        Dim searchParam As String
                        ' Each of the four rows uses four parameter slots: field at 1+4x,
                        ' inclusion at 2+4x and text at 3+4x. Row x=1 reads field 5, inclusion 6
                        ' and text 7. Rows with blank text are skipped.
                        For x As Integer = 0 To 3

                            SearchTermInput = e.Parameters(3 + x * 4).Trim
                            If SearchTermInput <> "" Then
                                searchterm = New SearchTerm
                                searchterm.Field = e.Parameters(1 + x * 4)
                                searchterm.SearchString = SearchTermInput
                                searchParam = e.Parameters(2 + x * 4)
                                ' An inclusion value that is not listed leaves the term's default.
                                ' "Phrase" combines the Exact and PartialOK flags.
                                Select Case searchParam
                                    Case "All"
                                        searchterm.Inclusion = IncludeType.All
                                    Case "Any"
                                        searchterm.Inclusion = IncludeType.Any
                                    Case "Exact"
                                        searchterm.Inclusion = IncludeType.Exact
                                    Case "Without"
                                        searchterm.Inclusion = IncludeType.None
                                    Case "Phrase"
                                        searchterm.Inclusion = IncludeType.Exact Or IncludeType.PartialOK
                                End Select
                                searchList.Add(searchterm)
                            End If
                        Next
                        ' Parameter 19 set to "folder" limits the search to the node in parameter
                        ' 20. An id that fails to convert leaves -1 in place.
                        If e.Parameters(19) = "folder" Then
                            Try
                                searchFolderId = CInt(e.Parameters(20).Replace("ent", ""))
                            Catch
                            End Try

                        End If
                        ' Terms are combined with AND only when parameter 17 is exactly "AND"; any
                        ' other value clears the flag.
                        Dim bAND As Boolean = True
                        If e.Parameters(17) <> "AND" Then
                            bAND = False
                        End If
                        Services.Search.SearchController.Search(PortalId, Locale, Services.Search.SearchController.SearchId(), searchList, bAND, searchFolderId, e.Parameters(18) = "false", Not User.IsDocAdmin, False)
                    Case "quicksearch"
                        Dim searchList As New List(Of SearchTerm)
                        Dim words As ListItemCollection = Services.Search.SearchController.SearchTerms(PortalId, Locale)

                        ' SearchString and Inclusion are set once on a single SearchTerm instance,
                        ' and that instance is added to the list for each field.
                        Dim searchterm As New SearchTerm
                        searchterm.SearchString = e.Parameters(1).Trim
                        searchterm.Inclusion = IncludeType.Any
                        Dim word As ListItem
                        Select Case e.Parameters(2)
                            Case "core"
                                searchterm.Field = "title"
                                searchList.Add(searchterm)
                                If Settings.PortalSettings.QuickSearchTitleOnly = False Then
                                    searchterm.Field = "keywords"
                                    searchList.Add(searchterm)
                                    searchterm.Field = "contents"
                                    searchList.Add(searchterm)
                                End If

                            Case Else
                                For Each word In words
                                    searchterm.Field = word.Value
                                    searchList.Add(searchterm)

                                Next
                        End Select
                        Dim searchFolderId As Integer = -1
                        If e.Parameters(3) = "folder" Then
                            Try
                                searchFolderId = CInt(e.Parameters(4).Replace("ent", ""))
                                ' A folder value of -2 is mapped to the current RootId. A value
                                ' that fails to convert leaves -1.
                                If searchFolderId = -2 Then
                                    searchFolderId = RootId
                                End If
                            Catch
                            End Try

                        End If

                        Services.Search.SearchController.Search(PortalId, Locale, Services.Search.SearchController.SearchId(), searchList, False, searchFolderId, True, Not User.IsDocAdmin, False)
                    Case "delete"
                        EntriesController.ChangeDeleteStatus(PortalId, User, ArgsList, EntriesController.DeleteAction.Softdelete)
                    Case "recover"
                        EntriesController.ChangeDeleteStatus(PortalId, User, ArgsList, EntriesController.DeleteAction.Recover)
                    Case "harddelete"
                        EntriesController.HardDeleteEntryList(PortalId, User, ArgsList)
                    Case "renameentry"
                        ' Parameter 1 is an "ent" node id whose digits after the prefix give the
                        ' entry. Parameter 2 is the new name, applied with the portal's default
                        ' language and the current locale.
                        EntriesController.RenameEntry(PortalId, Integer.Parse(Mid(e.Parameters(1), 4)), User, PortalSettings.DefaultLanguage, e.Parameters(2), Locale)
                    Case "approve"

                        Services.Approval.ApprovalController.ApproveEntryList(PortalId, User, ArgsList)

                    Case "subscribe"
                        Services.Subscription.SubscriptionsController.Subscribe(PortalId, ArgsList, User, True)
                    Case "unsubscribe"
                        Services.Subscription.SubscriptionsController.Unsubscribe(PortalId, ArgsList, User, True)
                    Case "lock"
                        EntriesController.LockEntries(PortalId, UserId, ArgsList, Settings.PortalSettings.LockDuration)
                    Case "unlock"
                        EntriesController.UnlockEntries(PortalId, UserId, User.IsDocAdmin, ArgsList)

                    ' ShowPopup is set on every path, so the client shows the message in all three
                    ' outcomes. An empty response from MailEntries means success, and the message
                    ' then names the user's email address.
                    Case "mailme"
                        result.ShowPopup = True
                        If Settings.PortalSettings.AllowEmailMe Then
                            Dim MailResponse As String = EntryUtils.MailEntries(PortalId, ArgsList, User, User)
                            If MailResponse = "" Then
                                result.Message = String.Format(Localization.GetString("MailMeSent", LocalResourceFile), User.Email)
                            Else
                                result.IsInError = True
                                result.Message = MailResponse
                            End If
                        Else
                            result.IsInError = True
                            result.Message = Localization.GetString("MailMeNoAllowed", LocalResourceFile)
                        End If
                    Case "move"
                        ' The comma list ends with the drop target and the sources come before it.
                        ' "ent3,ent4,ent9" moves entries 3 and 4 into entry 9. "ent3,cat5" files
                        ' entry 3 in category 5.
                        Dim ar() As String = ArgsList.Split(",")
                        Dim lastNode As String = ar(ar.Length - 1)
                        ' The target is parsed before its prefix is checked, so a target whose
                        ' text after three characters is not an integer throws into the outer
                        ' Catch.
                        Dim targetNode As Integer = Integer.Parse(Mid(lastNode, 4))
                        If lastNode.StartsWith("ent") Then
                            Dim finalResult As String = ""
                            For x As Integer = 0 To ar.Length - 2
                                Dim errMsg As String = ""
                                ' Each move is attempted separately, so one failure does not stop
                                ' the rest. A returned or thrown message is treated as a resource
                                ' key first, and the raw text is kept when no localized string is
                                ' found.
                                Try
                                    errMsg = EntriesController.MoveEntry(PortalId, Integer.Parse(Mid(ar(x), 4)), User.UserID, targetNode)
                                Catch ex As Exception
                                    errMsg = ex.Message
                                End Try
                                If errMsg <> "" Then
                                    Dim msg As String = Localization.GetString(errMsg, "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                                    If Not String.IsNullOrEmpty(msg) Then
                                        errMsg = "<p>" & msg & "</p>"
                                    End If

                                    result.IsInError = True
                                    finalResult = finalResult & errMsg & "<br />"
                                End If
                            Next
                            If finalResult = "" Then
                                result.Message = Localization.GetString("MovedContent", LocalResourceFile)
                            Else
                                result.Message = finalResult
                            End If
                        ElseIf lastNode.StartsWith("cat") Then
                            Dim finalResult As String = ""
                            For x As Integer = 0 To ar.Length - 2
                                ' Only entries the user may edit are assigned to the category.
                                ' Others are skipped without a message, while each assigned entry
                                ' gets a line naming the entry and category ids.
                                If Permissions.EntryPermissionController.HasEntryPermission(PortalId, Integer.Parse(Mid(ar(x), 4)), DefaultPermissionTypes.EDIT, UserId) Then
                                    Entities.Categories.CategoriesController.SetEntryCategory(Integer.Parse(Mid(ar(x), 4)), targetNode)
                                    finalResult = finalResult & String.Format("<p>" & Localization.GetString("AddToCategoryRes", LocalResourceFile) & "</p>", Integer.Parse(Mid(ar(x), 4)), targetNode)
                                End If
                            Next
                            result.Message = finalResult & "<p>" & Localization.GetString("AddedContentToCategories", LocalResourceFile) & "</p>"

                        End If
                End Select

            Catch ex As Exception
                LogException(ex)
                result.IsInError = True
                result.Message = ex.Message
            End Try
            ' Written outside the Try, so the client receives a result whether the command
            ' succeeded, failed or matched no known case.
            e.Output.Write("<script type=""text/javascript"">cbresult = " & result.ToJSON & ";</script>")

        End Sub
#End Region

        ''' <summary>
        ''' Builds a modal dialog for one entry. Parameters are available width, available height,
        ''' the entry id (digits or "ent" plus digits) and an optional display mode that defaults to
        ''' "view".
        ''' </summary>
        Private Sub ViewCallBack_Callback(ByVal sender As System.Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs) Handles ViewCallBack.Callback

            Dim width As Integer = Integer.Parse(e.Parameters(0))
            Dim height As Integer = Integer.Parse(e.Parameters(1))
            Dim entryId As Integer
            If IsNumeric(e.Parameters(2)) Then
                entryId = e.Parameters(2)
            Else
                entryId = Mid(e.Parameters(2), 4)
            End If
            Dim entry As EntryInfo = EntriesController.GetEntry(PortalId, entryId, System.Threading.Thread.CurrentThread.CurrentCulture.Name, True, True)

            ' Without view permission, and for non-admins, nothing is rendered. The permission
            ' check runs before the existence check, so both cases give empty output.
            If (Not EntryPermissionController.HasEntryPermission(PortalId, entryId, DefaultPermissionTypes.VIEW, UserId)) AndAlso (Not User.IsDocAdmin) Then
                Return
            End If

            If entry Is Nothing Then
                Exit Sub
            End If

            Dim displayMode As String = "view"
            If e.Parameters.Length > 3 Then
                displayMode = e.Parameters(3).ToLower
            End If

            Dim View As New ComponentArt.Web.UI.Dialog
            View.ID = "dlgView"
            ' The dialog title is cut to the first 70 characters of the entry title.
            View.Header = UI.Utilities.GetDialogHeader("ViewDialog", "dlgView", Left(entry.Title, 70), AppPath)
            View.Footer = UI.Utilities.GetDialogFooter("ViewDialog", AppPath)
            View.Modal = True
            View.AllowResize = True
            View.CssClass = "dialogDMX"
            View.HeaderCssClass = "dialogHeaderCssClass"
            View.FooterCssClass = "dialogFooterCssClass"
            View.ContentCssClass = "dialogContentCssClass"
            View.ModalMaskCssClass = "modalMaskCssClass"
            View.ClientEvents.OnResizeComplete = New ComponentArt.Web.UI.ClientEvent("dglViewResize")
            ' hDelta and vDelta are the dialog chrome sizes. The viewer renders at the smaller of
            ' its preferred size and the space left after the chrome, and the dialog at the
            ' smaller of preferred plus chrome and the space given. With width 800, hDelta 20 and
            ' preferred 600, the viewer gets 600 and the dialog 620; with width 500 they get 480
            ' and 500.
            Dim hDelta As Integer = UI.Utilities.GetDialogOffsetWidth("ViewDialog")
            Dim vDelta As Integer = UI.Utilities.GetDialogOffsetHeight("ViewDialog")

            Select Case displayMode
                Case "view"

                    Dim ctrl As String = entry.Extension.ViewControl

                    ' When the entry's extension has no view control, neither content nor size is
                    ' assigned to the dialog in this branch.
                    If String.IsNullOrEmpty(ctrl) = False Then
                        Dim objViewer As ViewerBase
                        objViewer = DirectCast(LoadControl(DotNetNuke.Common.Globals.ApplicationPath & "/DesktopModules/" & ctrl), ViewerBase)
                        With objViewer
                            .ModuleConfiguration = ModuleConfiguration
                            .ModuleContext.Configuration = ModuleConfiguration
                            .Entry = entry
                            .RenderWidth = Math.Min(.PreferredWidth, width - hDelta)
                            .RenderHeight = Math.Min(.PreferredHeight, height - vDelta)
                            .LoadMe()
                        End With
                        View.Content = UI.Utilities.GetDialogContentFrame("ViewDialog", objViewer, AppPath)

                        View.Width = Math.Min(objViewer.PreferredWidth + hDelta, width)
                        View.Height = Math.Min(objViewer.PreferredHeight + vDelta, height)

                    End If
                Case "properties"
                    Dim ctrl As String = "Welnovel/DMX/Controls/View/Properties.ascx"

                    Dim objViewer As ViewerBase
                    objViewer = DirectCast(LoadControl(DotNetNuke.Common.Globals.ApplicationPath & "/DesktopModules/" & ctrl), ViewerBase)
                    With objViewer
                        .ModuleConfiguration = ModuleConfiguration
                        .ModuleContext.Configuration = ModuleConfiguration
                        .Entry = entry
                        .RenderWidth = Math.Min(.PreferredWidth, width - hDelta)
                        .RenderHeight = Math.Min(.PreferredHeight, height - vDelta)
                        .LoadMe()
                    End With
                    View.Content = UI.Utilities.GetDialogContentFrame("ViewDialog", objViewer, AppPath)

                    View.Width = Math.Min(objViewer.PreferredWidth + hDelta, width)
                    View.Height = Math.Min(objViewer.PreferredHeight + vDelta, height)

                ' Any other mode builds tabs. The tab strip and multipage are linked through the
                ' id "detailspages", and each details-page extension whose NodePattern matches
                ' "ent" plus the entry id adds one page and one tab.
                Case Else
                    View.Content = New ComponentArt.Web.UI.DialogContent
                    Dim ts As New ComponentArt.Web.UI.TabStrip
                    View.Content.Controls.Add(ts)
                    Dim mpv As New ComponentArt.Web.UI.MultiPage
                    mpv.ID = "detailspages"
                    View.Content.Controls.Add(mpv)
                    ts.AutoTheming = True
                    ts.MultiPageId = "detailspages"

                    Dim TabList As DataView = Framework.ExtensionController.GetExtensions(PortalId, UserId, True, entry.EntryType, "DetailsPage.%")
                    TabList.Sort = "Custom"
                    For Each tab As DataRowView In TabList
                        If Regex.Match("ent" & entry.EntryId.ToString, tab("NodePattern")).Length > 0 Then
                            Dim ctrlTabPage As String = tab("ControlToLoad")
                            ' The page view id joins the addon name and the control's file name
                            ' without extension, and the tab refers to the page view by that id.
                            Dim pageviewId As String = tab("Addon") & "_" & Path.GetFileNameWithoutExtension(ctrlTabPage)
                            Dim title As String = tab("Addon")
                            ' The title starts as the addon name and is replaced by the localized
                            ' value when the lookup does not throw.
                            Try
                                title = Localization.GetString(tab("ExtensionKey") & ".Title", tab("ResourceFile"))
                            Catch

                            End Try
                            Dim ctrl As DetailsBase = LoadControl(ResolveUrl("~/DesktopModules/" & ctrlTabPage))
                            With ctrl
                                .Settings = Settings
                                .User = User
                                .NodeId = "ent" & entry.EntryId.ToString
                                .ModuleConfiguration = ModuleConfiguration
                                .ModuleContext.Configuration = ModuleConfiguration
                            End With
                            Dim pageview As New ComponentArt.Web.UI.PageView
                            With pageview
                                .Controls.Add(ctrl)
                                .ID = pageviewId
                                mpv.PageViews.Add(pageview)
                            End With
                            Dim tabTab As New ComponentArt.Web.UI.TabStripTab
                            With tabTab
                                .Text = title
                                .PageViewId = pageviewId
                            End With
                            ts.Tabs.Add(tabTab)
                        End If
                    Next
                    ' When any tab was added the first one is selected, and the dialog gets a
                    ' fixed 500 by 400 pixel size.
                    If ts.Tabs.Count > 0 Then
                        ts.SelectedTab = ts.Tabs(0)
                    End If
                    View.Width = Unit.Pixel(500)
                    View.Height = Unit.Pixel(400)
            End Select


            View.RenderControl(e.Output)

        End Sub


#Region "DetailsMethods"

        ''' <summary>
        ''' Renders the details panel for the node id sent by the client. Errors are logged and
        ''' returned as an HTML-encoded paragraph instead of breaking the callback.
        ''' </summary>
        Public Sub DetailsCallBack_Callback(ByVal sender As System.Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs)

            Try
                plhDetails.Controls.Add(GetDetails(GetEntryByNodeCode(e.Parameter)))
                plhDetails.RenderControl(e.Output)

            Catch ex As Exception
                LogException(ex)
                e.Output.Write("<p>")
                e.Output.Write(HttpUtility.HtmlEncode(ex.Message))
                e.Output.Write("</p>")
            End Try


        End Sub
#End Region


    End Class

End Namespace
