' Code-behind for a two-panel document browser whose menus, tree, grid, command handling and view
' dialog are all refreshed through client callbacks rather than full postbacks. Page_Init fixes
' the root collection and base URL. Page_Load builds the first render: menus, tree, grid, search
' field lists and a hidden client-state string. After that, each callback handler rebuilds and
' renders only its own control into the callback output. Tree and grid content come from
' "Contents.%" extensions that implement IContentProvider, matched against node ids such as
' "ent12" or "cat3". The view dialog's detail tabs come from "DetailsPage.%" extensions matched
' the same way.
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Services.Subscription
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Services
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.UI
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.UI.UserControls
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Security
Imports Localization = DotNetNuke.Services.Localization.Localization

Namespace Views

Partial Class AjaxTwoPanel
    Inherits ModuleBaseViewUI

    ''' <summary>
    ''' A one-item menu site map asking the user to reload the page. It is passed as the last
    ''' argument to every menu XslTransform call in this class.
    ''' </summary>
    Const lclErrorMenu As String = "<SiteMap><Item Value=""Menu1"" LookId=""TopItemLook"" Enabled=""True"" Text=""Menu Error. Try Reloading Page."" /></SiteMap>"

    ''' <summary>
    ''' Module-relative path of the settings control that the framework loads for this view. It is
    ''' settable so a host can swap in another settings control.
    ''' </summary>
    Private _SettingsControl As String = "Welnovel/DMX/Views/Settings/AjaxSettings.ascx"
    Public Overrides Property SettingsControl() As String
        Get
            Return _SettingsControl
        End Get
        Set(ByVal value As String)
            _SettingsControl = value
        End Set
    End Property

    ''' <summary>
    ''' Root collection id for the tree. It starts at -1 and is replaced in Page_Init by the module
    ''' setting, or by a RootId request parameter when one is present.
    ''' </summary>
    Private _RootId As Integer = -1
    Public Property RootId() As Integer
        Get
            Return _RootId
        End Get
        Set(ByVal value As Integer)
            _RootId = value
        End Set
    End Property

    ''' <summary>
    ''' Page URL that client links start from. Page_Init rebuilds it with a RootId query parameter
    ''' when the root differs from the module setting, so navigation keeps the overridden root.
    ''' </summary>
    Private _BaseUrl As String = DotNetNuke.Common.Globals.NavigateURL(TabId)
    Public Property BaseUrl() As String
        Get
            Return _BaseUrl
        End Get
        Set(ByVal value As String)
            _BaseUrl = value
        End Set
    End Property

    ''' <summary>
    ''' Application-relative download endpoint, resolved once through Urls.CorrectUrl and settable
    ''' per instance.
    ''' </summary>
    Private _DownloadPath As String = Urls.CorrectUrl("~/DesktopModules/Welnovel/DMX/API/Entries/Download")
    Public Property DownloadPath() As String
        Get
            Return _DownloadPath
        End Get
        Set(ByVal value As String)
            _DownloadPath = value
        End Set
    End Property

    ''' <summary>
    ''' Runs before Load. It registers the services framework and the client scripts the callbacks
    ''' rely on, then fixes the resource file and RootId that Page_Load and every callback use
    ''' afterwards.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        AddDnnServicesFrameWork()
        Me.AddScript("dmx.ajaxui")
        Me.AddScript("AjaxTwoPanel")
        Page.ClientScript.RegisterClientScriptInclude("SAUploader", ResolveUrl("~/DesktopModules/Welnovel/DMX/js/SimpleAjaxUploader.min.js"))

        LocalResourceFile = "DesktopModules/Welnovel/DMX/Views/App_LocalResources/AjaxView"


        ' The module setting comes first. The RootId request parameter read next can replace it,
        ' so a link can open the browser at another root collection.
        RootId = Settings.ModuleSettings.RootId
        Request.Params.ReadValue("RootId", RootId)
        ' Only an overridden root changes BaseUrl. Example: the setting is 5 and the request has
        ' RootId=9, so BaseUrl gets "RootId=9" appended.
        If RootId <> Settings.ModuleSettings.RootId Then
            BaseUrl = DotNetNuke.Common.Globals.NavigateURL(TabId, "", {"RootId=" & RootId.ToString})
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The reset button is shown only to document admins; its handler does not check this
        ' again.
        cmdResetMenus.Visible = User.IsDocAdmin
        ' During any of these callbacks only the callback handler output is rendered, so the full
        ' page setup below is skipped to avoid rebuilding controls that are not sent back.
        If Not (MenuCallBack.IsCallback Or ContextMenuCallBack.IsCallback Or GridCallBack.IsCallback Or CommandCallBack.IsCallback) Then

            ' Callbacks post to the current path and query, so request values such as RootId or
            ' the entry id are seen again when a callback runs.
            MenuCallBack.CallbackPrefix = Request.Url.PathAndQuery
            ContextMenuCallBack.CallbackPrefix = Request.Url.PathAndQuery
            GridCallBack.CallbackPrefix = Request.Url.PathAndQuery
            CommandCallBack.CallbackPrefix = Request.Url.PathAndQuery

            If Not DotNetNuke.UI.Utilities.ClientAPI.ClientAPIDisabled Then
                DotNetNuke.UI.Utilities.ClientAPI.RegisterClientReference(Page, DotNetNuke.UI.Utilities.ClientAPI.ClientNamespaceReferences.dnn)
            End If

            tabQuickSearch.Text = Localization.GetString("tabQuickSearch", LocalResourceFile)
            tabRegularSearch.Text = Localization.GetString("tabRegularSearch", LocalResourceFile)

            ' The fixed prefix has six pipe-separated fields. The seventh field, read back by
            ' initTreeView as words(6), holds the node to select. With no entry, "|" is appended
            ' and words(6) is empty. For a collection 7, "ent7|" is appended and words(6) is
            ' "ent7". For a document 3 in collection 7, "ent7|3" is appended, so words(6) is
            ' "ent7" and words(7) is "3".
            Dim sClientState As String = "192|589|439|589|||"
            Dim sNodeList() As String = Nothing
            ' sNodeList lists the node ids CurrentRequest receives for the menu. It holds the root
            ' when no entry is requested, the collection itself for a collection entry, or the
            ' parent collection followed by the entry for any other entry.
            If Query.EntryId < 1 Then
                ReDim sNodeList(0)
                sNodeList(0) = "ent" & RootId.ToString
                sClientState = sClientState & "|"
            Else
                If Query.RequestedEntry.EntryType.StartsWith("Collection") Then
                    ReDim sNodeList(0)
                    sNodeList(0) = "ent" & Query.RequestedEntry.EntryId.ToString
                    sClientState = sClientState & sNodeList(0) & "|"
                Else
                    ReDim sNodeList(1)
                    sNodeList(0) = "ent" & Query.RequestedEntry.CollectionId.ToString
                    sNodeList(1) = "ent" & Query.RequestedEntry.EntryId.ToString
                    sClientState = sClientState & sNodeList(0) & "|" & Query.RequestedEntry.EntryId.ToString
                End If
            End If

            ' The hidden state is written only on the first load, so on a postback the value the
            ' client may have changed is kept and initTreeView reads that instead.
            If Not IsPostBack Then
                hidStuff.Text = sClientState
            End If

            ' The main menu is produced by applying the module's menu XSL to the request XML built
            ' from the node list. The admin menu below reuses the same XML with its own XSL.
            Dim cr As New CurrentRequest(PortalId, Me, User, Locale, False, RequestFixedXml, sNodeList)
            mnuMain.LoadXml(Globals.XslTransform(MenuController.MenuXsl(Settings.ModuleSettings.Menu, PortalId, ModuleId), XslParams, cr.Xml, lclErrorMenu))

            ' An empty AdminMenu setting leaves mnuAdmin unloaded.
            If Settings.ModuleSettings.AdminMenu <> "" Then
                mnuAdmin.LoadXml(Globals.XslTransform(MenuController.MenuXsl(Settings.ModuleSettings.AdminMenu, PortalId, ModuleId), XslParams, cr.Xml, lclErrorMenu))
            End If

            Services.Localization.Localization.LocalizeControl(Grid1, LocalResourceFile)

            Grid1.SearchText = Localization.GetString("Filter", LocalResourceFile)

            ' A requested node wins. Otherwise the overload without arguments takes the node from
            ' the hidden client state, and after that from the query.
            If Query.RequestedNode <> "" Then
                initTreeView(Query.RequestedNode)
            Else
                initTreeView()
            End If

            ' The grid is filled for the tree's selected node. The empty Catch means a missing
            ' selected node (for example an empty tree) or an entry id absent from the grid leaves
            ' the grid as built so far and does not stop the page.
            Try
                Dim tNodeId As String = TreeView1.SelectedNode.ID
                SetupGridView(tNodeId)
                Select Case Query.ViewType
                    Case ViewType.CollectionView, ViewType.DetailsView
                        If Query.EntryId > 0 Then
                            tNodeId = "ent" & Query.EntryId.ToString
                            ' In collection or details view the requested entry's row is located
                            ' by its EntryId column and selected. If IndexOf finds no row, the
                            ' exception is swallowed by the Catch below.
                            Grid1.Select(Grid1.Items(Grid1.Items.IndexOf("EntryId", Query.EntryId.ToString)))
                        End If
                End Select


            Catch

            End Try

            ' The four regular-search field lists are bound to the same search-term collection, so
            ' each of them offers the same fields. CommandCallBack receives the chosen values in
            ' groups of four parameters.
            Dim sl As WebControls.ListItemCollection = SearchController.SearchTerms(PortalId, Locale)
            dd1Field.Items.Clear()
            dd1Field.DataSource = sl
            dd1Field.DataBind()

            dd2Field.Items.Clear()
            dd2Field.DataSource = sl
            dd2Field.DataBind()

            dd3Field.Items.Clear()
            dd3Field.DataSource = sl
            dd3Field.DataBind()

            dd4Field.Items.Clear()
            dd4Field.DataSource = sl
            dd4Field.DataBind()

            ' The first quick-search option label matches the portal setting. The "core" branch of
            ' the quicksearch command uses the same setting to decide whether keywords and
            ' contents are searched too.
            If Settings.PortalSettings.QuickSearchTitleOnly Then
                rblFields.Items(0).Text = Localization.GetString("optCoreFieldsTitle", LocalResourceFile)
            Else
                rblFields.Items(0).Text = Localization.GetString("optCoreFields", LocalResourceFile)
            End If

            ' The same loading-panel template, built from the application path, is shown while
            ' each of these callbacks is pending.
            MenuCallBack.LoadingPanelClientTemplate = Utilities.GetLoadingPanelClientTemplate(AppPath)
            GridCallBack.LoadingPanelClientTemplate = Utilities.GetLoadingPanelClientTemplate(AppPath)
            ViewCallBack.LoadingPanelClientTemplate = Utilities.GetLoadingPanelClientTemplate(AppPath)

            divAdmin.Visible = User.IsDocAdmin

        End If
    End Sub

    ''' <summary>
    ''' Clears the portal's stored menus and redirects to the page so they are rebuilt. Passing
    ''' False to Redirect lets the current request finish instead of ending the thread.
    ''' </summary>
    Private Sub cmdResetMenus_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdResetMenus.Click
        MenuController.ResetMenus(PortalId)
        Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(), False)
    End Sub

    ''' <summary>
    ''' Rebuilds the main menu for the node ids the client sends as callback parameters and renders
    ''' only the menu into the callback output. The False flag matches the one used in Page_Load.
    ''' </summary>
    Public Sub MenuCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs)

        Dim cr As New CurrentRequest(PortalId, Me, User, Locale, False, RequestFixedXml, e.Parameters)
        mnuMain.LoadXml(Globals.XslTransform(MenuController.MenuXsl(Settings.ModuleSettings.Menu, PortalId, ModuleId), XslParams, cr.Xml, lclErrorMenu))
        mnuMain.RenderControl(e.Output)

    End Sub

    ''' <summary>
    ''' Builds the context menu the same way as the main menu and from the same menu XSL. The True
    ''' flag passed to CurrentRequest is the only difference.
    ''' </summary>
    Public Sub ContextMenuCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs)
        Dim cr As New CurrentRequest(PortalId, Me, User, Locale, True, RequestFixedXml, e.Parameters)
        mnuContext.LoadXml(Globals.XslTransform(MenuController.MenuXsl(Settings.ModuleSettings.Menu, PortalId, ModuleId), XslParams, cr.Xml, lclErrorMenu))
        mnuContext.RenderControl(e.Output)

    End Sub

    ''' <summary>
    ''' The parameter is the node id to select. The whole tree is rebuilt through initTreeView and
    ''' rendered alone.
    ''' </summary>
    Private Sub TreeviewCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs) Handles TreeviewCallBack.Callback
        initTreeView(e.Parameter)
        TreeView1.RenderControl(e.Output)

    End Sub

    ''' <summary>
    ''' Items are cleared and the grid re-localized before it is rebound for the node id in the
    ''' parameter, because only the grid is rendered back to the client.
    ''' </summary>
    Public Sub GridCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs)
        Grid1.Items.Clear()

        Services.Localization.Localization.LocalizeControl(Grid1, LocalResourceFile)

        Grid1.SearchText = Localization.GetString("Filter", LocalResourceFile)

        Dim sNodeId As String = e.Parameter

        SetupGridView(sNodeId)

        Grid1.RenderControl(e.Output)

    End Sub

    ''' <summary>
    ''' Runs one client command named by the first parameter, with the second as its argument list,
    ''' usually a comma-separated list of node ids. The outcome always goes back as a script
    ''' assigning cbresult to a JSON CallbackResult. Any exception is logged and returned as an
    ''' error message instead of failing the callback.
    ''' </summary>
    Private Sub CommandCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs) Handles CommandCallBack.Callback
        Dim oCBR As New CallbackResult
        Try
            Dim sCmd As String = e.Parameter
            Dim sArgs As String = e.Parameters(1)

            oCBR.Command = sCmd
            oCBR.ArgsList = sArgs

            Select Case sCmd.ToLower()
                ' Cut and copy both replace the portal clipboard contents with the given ids.
                ' ModeCopy records which one happened, so paste knows whether to copy or move.
                Case "cuttocb"
                    Dim oCB As ClipBoard = ClipBoard.GetClipBoard(PortalId)
                    oCB.Clear()
                    oCB.Add(sArgs)
                    oCB.ModeCopy = False
                    oCB.Save()
                Case "copytocb"
                    Dim oCB As ClipBoard = ClipBoard.GetClipBoard(PortalId)
                    oCB.Clear()
                    oCB.Add(sArgs)
                    oCB.ModeCopy = True
                    oCB.Save()
                ' The second parameter is parsed as the numeric target id, so a prefixed value
                ' such as "ent5" fails here and is reported through the outer Catch. The clipboard
                ' is cleared only after the copy or move call returns.
                Case "paste"
                    Dim oCB As ClipBoard = ClipBoard.GetClipBoard(PortalId)
                    EntriesController.CopyOrMoveEntries(PortalId, UserId, oCB.EntryIds, Integer.Parse(e.Parameters(1)), oCB.ModeCopy, Locale)
                    oCB.Clear()
                    oCB.Save()

                ' Parameters come in four groups of four: field at 1+i*4, inclusion at 2+i*4 and
                ' text at 3+i*4. For example, the third row (i=2) uses 9, 10 and 11. Rows with
                ' blank text are skipped. An unrecognized inclusion value leaves the term's
                ' default inclusion.
                Case "regularsearch"
                    Dim searchFolderId As Integer = -1
                    Dim slSearchTerms As New List(Of SearchTerm)
                    Dim isAND As Boolean
                    For i = 0 To 3
                        Dim sSearchString As String = e.Parameters(3 + i * 4).Trim
                        If sSearchString <> "" Then
                            Dim oST As New SearchTerm
                            oST.Field = e.Parameters(1 + i * 4)
                            oST.SearchString = sSearchString
                            Select Case e.Parameters(2 + i * 4)
                                Case "All"
                                    oST.Inclusion = IncludeType.All
                                Case "Any"
                                    oST.Inclusion = IncludeType.Any
                                Case "Exact"
                                    oST.Inclusion = IncludeType.ExactPhrase
                                Case "Without"
                                    oST.Inclusion = IncludeType.Without
                                Case "Phrase"
                                    oST.Inclusion = IncludeType.Phrase
                            End Select
                            slSearchTerms.Add(oST)
                        End If
                    Next
                    ' Parameter 19 selects folder scope and parameter 20 holds the folder node,
                    ' for example "ent42" gives 42. If parsing fails the search stays unscoped at
                    ' -1.
                    If e.Parameters(19) = "folder" Then
                        Try
                            searchFolderId = CInt(e.Parameters(20).Replace("ent", ""))
                        Catch

                        End Try
                    End If
                    isAND = True
                    ' Any value other than "AND" in parameter 17 joins the terms with OR.
                    If e.Parameters(17) <> "AND" Then isAND = False
                    ' Non-admins get the restricted search through Not User.IsDocAdmin. The
                    ' boolean before it is True only when parameter 18 is the literal "false".
                    SearchController.Search(PortalId, Locale, SearchController.SearchId, slSearchTerms, isAND, searchFolderId, e.Parameters(18) = "false", Not User.IsDocAdmin, False)
                ' Parameter 1 is the text and parameter 2 is the field scope: "core" searches
                ' title, plus keywords and contents unless the portal limits quick search to
                ' titles. Any other value targets every search field in the list.
                Case "quicksearch"
                    Dim slSearchTerms As New List(Of SearchTerm)
                    Dim sl As WebControls.ListItemCollection = SearchController.SearchTerms(PortalId, Locale)
                    Dim oFieldSearchTerm As New SearchTerm
                    oFieldSearchTerm.SearchString = e.Parameters(1).Trim
                    oFieldSearchTerm.Inclusion = IncludeType.Any
                    Select Case e.Parameters(2)
                        Case "core"
                            oFieldSearchTerm.Field = "title"
                            slSearchTerms.Add(oFieldSearchTerm)
                            If Not Settings.PortalSettings.QuickSearchTitleOnly Then
                                oFieldSearchTerm.Field = "keywords"
                                slSearchTerms.Add(oFieldSearchTerm)
                                oFieldSearchTerm.Field = "contents"
                                slSearchTerms.Add(oFieldSearchTerm)
                            End If

                        Case Else
                            For Each oLI As WebControls.ListItem In sl
                                oFieldSearchTerm.Field = oLI.Value
                                slSearchTerms.Add(oFieldSearchTerm)
                            Next
                    End Select
                    Dim searchFolderId As Integer = -1
                    ' Folder scope works as in the regular search, except that a folder value of
                    ' -2, as in "ent-2", maps to this view's RootId.
                    If e.Parameters(3) = "folder" Then
                        Try
                            searchFolderId = CInt(e.Parameters(4).Replace("ent", ""))
                            If searchFolderId = -2 Then searchFolderId = RootId
                        Catch

                        End Try
                    End If
                    SearchController.Search(PortalId, Locale, SearchController.SearchId, slSearchTerms, False, searchFolderId, True, Not User.IsDocAdmin, False)

                ' Delete and recover change the deleted status of the listed entries. Hard delete
                ' goes through its own controller call.
                Case "delete"
                    EntriesController.ChangeDeleteStatus(PortalId, User, sArgs, EntriesController.DeleteAction.Delete)
                Case "recover"
                    EntriesController.ChangeDeleteStatus(PortalId, User, sArgs, EntriesController.DeleteAction.Recover)
                Case "harddelete"
                    EntriesController.HardDeleteEntryList(PortalId, User, sArgs)
                Case "renameentry"
                    ' Parameter 1 is a node id such as "ent42"; Mid from position 4 drops the
                    ' three-letter prefix to give 42. Parameter 2 is the new title, passed with
                    ' the portal default language and the current locale.
                    EntriesController.RenameEntry(PortalId, Integer.Parse(Mid(e.Parameters(1), 4)), User, PortalSettings.DefaultLanguage, e.Parameters(2), Locale)
                Case "approve"
                    Approval.ApprovalController.ApproveEntryList(PortalId, User, sArgs)
                Case "subscribe"
                    SubscriptionsController.Subscribe(PortalId, sArgs, User, True)
                Case "unsubscribe"
                    SubscriptionsController.Unsubscribe(PortalId, sArgs, User, True)
                Case "lock"
                    EntriesController.LockEntries(PortalId, UserId, sArgs, Settings.PortalSettings.LockDuration)
                Case "unlock"
                    EntriesController.UnlockEntries(PortalId, UserId, User.IsDocAdmin, sArgs)
                ' The result is always shown as a popup. Mail goes to the current user's own
                ' address only when the portal allows it, and a non-empty return from MailEntries
                ' is shown as the error.
                Case "mailme"
                    oCBR.ShowPopup = True
                    If Settings.PortalSettings.AllowEmailMe Then
                        Dim err As String = EntryUtils.MailEntries(PortalId, sArgs, User, User)
                        If err = "" Then
                            oCBR.Message = String.Format(Localization.GetString("MailMeSent", LocalResourceFile), User.Email)
                        Else
                            oCBR.IsInError = True
                            oCBR.Message = err
                        End If
                    Else
                        oCBR.IsInError = True
                        oCBR.Message = Localization.GetString("MailMeNoAllowed", LocalResourceFile)
                    End If
                ' The last node in the list is the drop target and the rest are the nodes being
                ' moved. Example: "ent3,ent4,cat9" adds entries 3 and 4 to category 9. The target
                ' id is parsed before its prefix is checked.
                Case "move"
                    Dim sNodes() As String = sArgs.Split(",")
                    Dim target As String = sNodes(sNodes.Length - 1)
                    Dim TargetEntryId As Integer = Integer.Parse(Mid(target, 4))
                    If target.StartsWith("ent") Then
                        Dim err As String = ""
                        ' Each entry is moved on its own, so one failure does not stop the rest.
                        ' Failure texts or exception messages are collected into one message and
                        ' set IsInError.
                        For i = 0 To sNodes.Length - 2
                            Dim errPart As String = ""
                            Try
                                errPart = EntriesController.MoveEntry(PortalId, Integer.Parse(Mid(sNodes(i), 4)), User.UserID, TargetEntryId)
                            Catch ex As Exception
                                errPart = ex.Message
                            End Try
                            If errPart <> "" Then
                                ' A returned error key is looked up in the shared resources and
                                ' wrapped in a paragraph when a translation exists; otherwise the
                                ' raw text is kept.
                                Dim s As String = Localization.GetString(errPart, "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                                If Not String.IsNullOrEmpty(s) Then
                                    errPart = "<p>" & s & "</p>"
                                End If
                                oCBR.IsInError = True
                                err = err & errPart & "<br />"
                            End If
                        Next
                        If err = "" Then
                            oCBR.Message = Localization.GetString("MovedContent", LocalResourceFile)
                        Else
                            oCBR.Message = err
                        End If
                    ElseIf target.StartsWith("cat") Then
                        Dim err As String = ""
                        For i = 0 To sNodes.Length - 2
                            If Permissions.EntryPermissionController.HasEntryPermission(PortalId, Integer.Parse(Mid(sNodes(i), 4)), DefaultPermissionTypes.EDIT, UserId) Then
                                CategoriesController.SetEntryCategory(Integer.Parse(Mid(sNodes(i), 4)), TargetEntryId)
                                err = err & "<p>" & String.Format(Localization.GetString("AddToCategoryRes", LocalResourceFile), Integer.Parse(Mid(sNodes(i), 4)), TargetEntryId) & "</p>"
                            End If
                        Next
                        oCBR.Message = err & "<p>" & Localization.GetString("AddedContentToCategories", LocalResourceFile) & "</p>"
                    End If
            End Select
        Catch ex As Exception
            DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
            oCBR.IsInError = True
            oCBR.Message = ex.Message
        End Try
        ' The client reads the result from cbresult after this script block is inserted.
        e.Output.Write(String.Format("<script type=""text/javascript"">cbresult = {0};</script>", oCBR.ToJSON))

    End Sub

    ''' <summary>
    ''' Renders the modal view dialog for one entry. Parameters 0 and 1 are the available width and
    ''' height, parameter 2 the entry id with or without the "ent" prefix, and the optional
    ''' parameter 3 the display mode.
    ''' </summary>
    Private Sub ViewCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs) Handles ViewCallBack.Callback
        Dim width As Integer = Integer.Parse(e.Parameters(0))
        Dim height As Integer = Integer.Parse(e.Parameters(1))
        Dim entryId As Integer
        ' A plain number is used as is. Otherwise the first three characters are dropped, so
        ' "ent42" becomes 42 through implicit string conversion.
        If IsNumeric(e.Parameters(2)) Then
            entryId = e.Parameters(2)
        Else
            entryId = Mid(e.Parameters(2), 4)
        End If
        Dim entry As EntryInfo = EntriesController.GetEntry(PortalId, entryId, Threading.Thread.CurrentThread.CurrentCulture.Name, True, True)
        ' Nothing is written to the output when the user lacks view permission and is not a
        ' document admin, or when the entry is not found.
        If Permissions.EntryPermissionController.HasEntryPermission(PortalId, entryId, DefaultPermissionTypes.VIEW, UserId) OrElse User.IsDocAdmin Then
            If entry IsNot Nothing Then
                Dim displayMode As String = "view"
                ' Without a fourth parameter the mode is "view". An unknown mode falls through to
                ' the tabbed details dialog.
                If e.Parameters.Length > 3 Then displayMode = e.Parameters(3).ToLower

                Dim viewDialog As New ComponentArt.Web.UI.Dialog()
                viewDialog.ID = "dlgView"
                viewDialog.Header = UI.Utilities.GetDialogHeader("ViewDialog", "dlgView", Left(entry.Title, 70), AppPath)
                viewDialog.Footer = UI.Utilities.GetDialogFooter("ViewDialog", AppPath)
    
                viewDialog.Modal = True
                viewDialog.AllowResize = True
                viewDialog.CssClass = "dialogDMX"
                viewDialog.HeaderCssClass = "dialogHeaderCssClass"
                viewDialog.FooterCssClass = "dialogFooterCssClass"
                viewDialog.ContentCssClass = "dialogContentCssClass"
                viewDialog.ModalMaskCssClass = "modalMaskCssClass"
                viewDialog.ClientEvents.OnResizeComplete = New ComponentArt.Web.UI.ClientEvent("dglViewResize")
                ' The viewer gets its preferred size, shrunk to fit the space left after the
                ' dialog chrome. The dialog then wraps it. Example: width 800, offset 40,
                ' preferred 600 gives render 600 and dialog 640. With width 500 it gives render
                ' 460 and dialog 500.
                Dim dlgOffsetWidth As Integer = UI.Utilities.GetDialogOffsetWidth("ViewDialog")
                Dim dlgOffsetHeight As Integer = UI.Utilities.GetDialogOffsetHeight("ViewDialog")
                Select Case displayMode
                    Case "view"
                        Dim control As String = entry.Extension.ViewControl
                        ' An entry whose extension has no view control gets a dialog with header
                        ' and footer but no content or size set here.
                        If Not String.IsNullOrEmpty(control) Then
                            Dim viewer As ViewerBase = CType(LoadControl(DotNetNuke.Common.Globals.ApplicationPath + "/DesktopModules/" + control), ViewerBase)
                            viewer.ModuleConfiguration = ModuleConfiguration
                            viewer.ModuleContext.Configuration = ModuleConfiguration
                            viewer.Entry = entry
                            viewer.RenderWidth = Math.Min(viewer.PreferredWidth, width - dlgOffsetWidth)
                            viewer.RenderHeight = Math.Min(viewer.PreferredHeight, height - dlgOffsetHeight)
                            viewer.LoadMe()
                            viewDialog.Content = Utilities.GetDialogContentFrame("ViewDialog", viewer, AppPath)
                            viewDialog.Width = Math.Min(viewer.PreferredWidth + dlgOffsetWidth, width)
                            viewDialog.Height = Math.Min(viewer.PreferredHeight + dlgOffsetHeight, height)
                        End If
                    Case "properties"
                        Dim control As String = "Welnovel/DMX/Controls/View/Properties.ascx"
                        Dim viewer As ViewerBase = CType(LoadControl(DotNetNuke.Common.Globals.ApplicationPath + "/DesktopModules/" + control), ViewerBase)
                        viewer.ModuleConfiguration = ModuleConfiguration
                        viewer.ModuleContext.Configuration = ModuleConfiguration
                        viewer.Entry = entry
                        viewer.RenderWidth = Math.Min(viewer.PreferredWidth, width - dlgOffsetWidth)
                        viewer.RenderHeight = Math.Min(viewer.PreferredHeight, height - dlgOffsetHeight)
                        viewer.LoadMe()
                        viewDialog.Content = Utilities.GetDialogContentFrame("ViewDialog", viewer, AppPath)
                        viewDialog.Width = Math.Min(viewer.PreferredWidth + dlgOffsetWidth, width)
                        viewDialog.Height = Math.Min(viewer.PreferredHeight + dlgOffsetHeight, height)
                    ' Builds one tab and page view per matching "DetailsPage.%" extension, sorted
                    ' by the Custom column. Each tab is linked to its page through the multipage
                    ' id "detailspages".
                    Case Else
                        viewDialog.Content = New ComponentArt.Web.UI.DialogContent()
                        Dim tabs As New ComponentArt.Web.UI.TabStrip
                        viewDialog.Content.Controls.Add(tabs)
                        Dim pages As New ComponentArt.Web.UI.MultiPage
                        pages.ID = "detailspages"
                        viewDialog.Content.Controls.Add(pages)

                        tabs.AutoTheming = True
                        tabs.MultiPageId = "detailspages"

                        Dim extensions As DataView = ExtensionController.GetExtensions(PortalId, UserId, True, entry.EntryType, "DetailsPage.%")
                        extensions.Sort = "Custom"
                        For Each row As DataRowView In extensions
                            ' The extension's NodePattern regex is tested against the entry's node
                            ' id, so each details extension decides which entries it applies to.
                            If Text.RegularExpressions.Regex.Match("ent" & entry.EntryId.ToString, row("NodePattern")).Length > 0 Then
                                Dim strControlToLoad As String = row("ControlToLoad")
                                ' The page id joins the addon name and the control file name. For
                                ' example, addon "Core" with "x/History.ascx" gives
                                ' "Core_History", which the tab then references.
                                Dim pageId As String = row("Addon") & "_" & Path.GetFileNameWithoutExtension(strControlToLoad)
                                Dim tabText As String = row("Addon")
                                Try
                                    ' The tab falls back to the addon name when localization of
                                    ' the extension title throws.
                                    tabText = Localization.GetString(row("ExtensionKey") & ".Title", row("ResourceFile"))
                                Catch
                                End Try
                                Dim details As DetailsBase = DirectCast(LoadControl(ResolveUrl("~/DesktopModules/" & strControlToLoad)), DetailsBase)
                                details.Settings = Settings
                                details.User = User
                                With details
                                    .NodeId = "ent" & entry.EntryId.ToString
                                    .ModuleConfiguration = ModuleConfiguration
                                    .ModuleContext.Configuration = ModuleConfiguration
                                    ' The dialog is rendered outside the page, so the control's own Load does not bind it.
                                    .DataBind()
                                End With
                                ' load the control and set its identifier
                                Dim pageView As New ComponentArt.Web.UI.PageView
                                With pageView.Controls
                                    .Add(details)
                                End With
                                pageView.ID = pageId

                                ' add the page view to the multipages collection
                                pages.PageViews.Add(pageView)

                                Dim tab As New ComponentArt.Web.UI.TabStripTab
                                tab.Text = tabText
                                tab.PageViewId = pageId
                                ' add the tab view to the tabs collection
                                tabs.Tabs.Add(tab)
                            End If
                        Next
                        ' make the first tab the selected tab
                        If tabs.Tabs.Count > 0 Then
                            tabs.SelectedTab = tabs.Tabs(0)
                        End If
                        ' Details dialogs use a fixed 500 by 400 pixel size, unlike the view
                        ' modes, which size to their viewer.
                        viewDialog.Width = System.Web.UI.WebControls.Unit.Pixel(500)
                        viewDialog.Height = System.Web.UI.WebControls.Unit.Pixel(400)

                End Select
                viewDialog.RenderControl(e.Output)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds the grid for a node id. Every "Contents.%" extension whose NodePattern matches the id
    ''' and that implements IContentProvider is asked for grid contents. A later match replaces the
    ''' data source set by an earlier one.
    ''' </summary>
    Private Sub SetupGridView(ByVal nodeId As String)
        Dim extensions As DataView = ExtensionController.GetExtensions(PortalId, UserId, True, "", "Contents.%")
        extensions.Sort = "Custom"
        For Each row As DataRowView In extensions
            ' Extensions are tried in Custom sort order, and ones that do not match the node id
            ' are skipped.
            If Text.RegularExpressions.Regex.Match(nodeId, row("NodePattern")).Length > 0 Then
                Dim SourceControl As String = row("ControlToLoad")
                Dim sContent As Object = DotNetNuke.Framework.Reflection.CreateObject(SourceControl, SourceControl)
                If TypeOf sContent Is IContentProvider Then
                    Dim oCP As IContentProvider = CType(sContent, IContentProvider)
                    With Grid1
                        .DataSource = oCP.GetGridContents(PortalSettings, TabId, ModuleId, Settings.ModuleSettings, User, User.IsDocAdmin, nodeId)
                        .DataBind()
                    End With
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Builds a details control for one entry. An entry id below 1 yields a blank DetailsBase
    ''' instead of the loaded control.
    ''' </summary>
    Private Function GetDetails(ByVal entry As EntryInfo) As DetailsBase
        Dim details As DetailsBase = DirectCast(LoadControl(ResolveUrl("~/DesktopModules/Welnovel/DMX/Controls/Details.ascx")), DetailsBase)
        details.Settings = Settings
        details.User = User
        With details
            .NodeId = entry.EntryId.ToString
            .Entry = entry
            .EntryId = entry.EntryId
            .ModuleConfiguration = ModuleConfiguration
            .ModuleContext.Configuration = ModuleConfiguration
        End With
        If details.EntryId < 1 Then details = New DetailsBase
        Return details

    End Function

    ''' <summary>
    ''' Reads the node to select from the seventh pipe-separated field of the hidden client state;
    ''' see the client-state example in Page_Load. A state without pipes or with fewer fields gives
    ''' an empty id.
    ''' </summary>
    Private Sub initTreeView()
        Dim clientState As String = hidStuff.Text
        Dim selectedId As String = ""
        If clientState.Contains("|") Then
            Dim words() As String = clientState.Split("|")
            If words.Length > 6 Then selectedId = words(6)
        End If
        initTreeView(selectedId)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree from the content providers and then selects a node. With an empty
    ''' id, the query's collection or category is tried before falling back to the first root node.
    ''' </summary>
    Private Sub initTreeView(ByVal selectedId As String)

        Dim nodesPath As Hashtable
        nodesPath = Nothing
        ' For a document in collection or details view the parent collection is selected, because
        ' the tree shows collections. For category view "cat" plus the category id is used.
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

        ' The chain of nodes leading to the selected one is fetched so providers can expand that
        ' path. A bare number is treated as an entry id. An id with another prefix leaves
        ' nodesPath as Nothing.
        If IsNumeric(selectedId) Then
            nodesPath = EntryUtils.GetCollectionNodeChain(PortalId, CInt(selectedId))
        ElseIf selectedId.StartsWith("ent") Then
            nodesPath = EntryUtils.GetCollectionNodeChain(PortalId, Integer.Parse(Mid(selectedId, 4)))
        ElseIf selectedId.StartsWith("cat") Then
            nodesPath = CategoryUtils.GetCategoryNodeChain(PortalId, Integer.Parse(Mid(selectedId, 4)))
        End If

        TreeView1.Nodes.Clear()

        Dim extensions As DataView = ExtensionController.GetExtensions(PortalId, UserId, True, "", "Contents.%")
        extensions.Sort = "Custom"


        ' Unlike SetupGridView, no NodePattern check is made here. Every "Contents.%" provider
        ' contributes its root nodes, each filled with its contents and expanded along nodesPath.
        For Each row As DataRowView In extensions
            Dim SourceControl As String = row("ControlToLoad")
            Dim sContent As Object = DotNetNuke.Framework.Reflection.CreateObject(SourceControl, SourceControl)
            If TypeOf sContent Is IContentProvider Then
                Dim oCP As IContentProvider = CType(sContent, IContentProvider)
                Dim nodes As List(Of ComponentArt.Web.UI.TreeViewNode) = oCP.GetRootNodes(PortalSettings, TabId, ModuleId,
                                                                   RootId, Settings.ModuleSettings, User, User.IsDocAdmin)
                For Each oNode As ComponentArt.Web.UI.TreeViewNode In nodes
                    TreeView1.Nodes.Add(oNode)
                    oCP.AddContentsToTreeNode(PortalSettings, TabId, ModuleId, Settings.ModuleSettings, User, User.IsDocAdmin, oNode.ID, Nothing, oNode, nodesPath)
                Next
            End If
        Next

        ' FindNodeById can return nothing when the id is not in the rebuilt tree, which leaves the
        ' tree without a selection. Page_Load's grid setup then hits its empty Catch.
        If selectedId = "" Then
            If TreeView1.Nodes.Count > 0 Then
                TreeView1.SelectedNode = TreeView1.Nodes(0)
            End If
        Else
            TreeView1.SelectedNode = TreeView1.FindNodeById(selectedId)
        End If

    End Sub

End Class
End Namespace
