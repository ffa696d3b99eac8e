' Admin page for one entry, chosen by the query's entry id, that lists who is notified about that
' entry's log events: the owner, approvers, editors and subscribers, each shown with the log types
' that notify that group. Page_Load sends the visitor away when no entry id is given; otherwise,
' on first load, it localizes the grids and calls BindData. The add and delete handlers change
' subscriptions and then call BindData again to refresh the grids. BindData collects distinct
' approvers and editors through AddUsers and AddUser, which share a dictionary keyed by user id.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Services.Subscription

Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI.Utilities

Namespace Admin
    Partial Public Class SubscriptionMgr
        Inherits AdminPanel

#Region " Event Handlers "

        Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As EventArgs) Handles MyBase.Load
            Try
                ' An entry id below 1 means there is no entry to manage, so the visitor goes back
                ' to the referring page's path and query, or to the portal's default navigation
                ' URL when no referrer exists.
                If Query.EntryId < 1 Then
                    If Request.UrlReferrer Is Nothing Then
                        Response.Redirect(DotNetNuke.Common.Globals.NavigateURL())
                    Else
                        Response.Redirect(Request.UrlReferrer.PathAndQuery)
                    End If
                ElseIf (Not Page.IsPostBack) Then
                    ' Localizing and binding happen only on first load; on postbacks the click and
                    ' delete handlers call BindData themselves.
                    Localization.LocalizeDataGrid(dgApprovers, LocalResourceFile)
                    Localization.LocalizeDataGrid(dgEditors, LocalResourceFile)
                    Localization.LocalizeDataGrid(dgOwner, LocalResourceFile)
                    Localization.LocalizeDataGrid(dgSubscribers, LocalResourceFile)
                    BindData()
                    cmdReturn.NavigateUrl = Common.Urls.DMXUrl(Query.EntryId, TabId, ModuleId)
                End If
            Catch exc As Exception
                Exceptions.ProcessModuleLoadException(Me, exc)
            End Try
        End Sub

        Private Sub cmdAddSubscriber_Click( _
            ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddSubscriber.Click

            ' The typed text is tried as a login name first, then as an email address, then as a
            ' numeric user id; the first match wins.
            Dim name As String = txtAddSubscriber.Text.Trim
            Dim user As UserInfo = UserController.GetUserByName(PortalId, name)
            ' Try to find user in case Login Name was Email Address
            If user Is Nothing Then
                Try
                    ' The result is limited to one record. Indexing an empty result throws, and
                    ' the empty Catch treats that as no match.
                    user = CType(UserController.GetUsersByEmail(PortalId, name, 0, 1, 1)(0), UserInfo)
                Catch
                    ' user was not found
                End Try
            End If
            ' Try to find user in case Login Name was UserId
            If user Is Nothing And IsNumeric(name) Then
                Try
                    ' CInt can still throw for numeric text outside the Integer range, so the
                    ' lookup is wrapped like the email lookup.
                    user = UserController.GetUserById(PortalId, CInt(name))
                Catch
                    ' user was not found
                End Try
            End If

            If Not user Is Nothing Then
                ' A user who is already subscribed is not added again, and the textbox keeps its
                ' text. An unknown name is also ignored without a message.
                If SubscriptionsController.GetSubscription(Query.EntryId, user.UserID) Is Nothing Then
                    SubscriptionsController.AddSubscription(New SubscriptionInfo(user.UserID, Query.EntryId, Now))
                    txtAddSubscriber.Text = ""
                End If
            End If

            ' Rebinding on every click, even when nothing changed, keeps the grids in step with
            ' the stored subscriptions.
            BindData()

        End Sub

        Private Sub dgSubscribers_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) _
            Handles dgSubscribers.DeleteCommand

            ' The row key holds entry id and user id joined by a dash. For "12-34", IndexOf gives
            ' 2, so Left returns "12". Mid is 1-based, so the +2 starts at position 4 and returns
            ' "34".
            Dim key As String = CStr(dgSubscribers.DataKeys(e.Item.ItemIndex))
            Dim subscriberId As Integer = CInt(Mid(key, key.IndexOf("-") + 2))
            SubscriptionsController.DeleteSubscription(CInt(Left(key, key.IndexOf("-"))), subscriberId)

            BindData()

        End Sub

        Private Sub dgSubscribers_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) _
            Handles dgSubscribers.ItemDataBound

            Try
                ' The first control in cell 4 is taken as the delete button and given a
                ' confirmation prompt. Rows without such a control, such as the header, throw, and
                ' the empty Catch skips them.
                ClientAPI.AddButtonConfirm(CType(e.Item.Cells(4).Controls(0), WebControl), _
                    Localization.GetString("Delete.Confirm", LocalResourceFile))
            Catch
            End Try

        End Sub

#End Region

#Region " Private Methods "

        Private Sub BindData()

            ' Each list collects labels for the log types that notify one group. An empty list
            ' hides that group's grid further down.
            Dim ownerList As New List(Of String)
            Dim approverList As New List(Of String)
            Dim editorList As New List(Of String)
            Dim subscribersList As New List(Of String)
            For Each logType As LogTypeInfo In LogTypesController.GetLogTypes(PortalId)
                ' A non-empty Notify field marks the log type as notifying the group. The label
                ' reads "key (localized phrase)".
                If logType.NotifyOwner <> "" Then
                    ownerList.Add( _
                        logType.LogTypeKey & " (" & _
                        Localization.GetString(logType.LogTypeKey & ".Phrase", logType.ResourceFile) & ")" _
                    )
                End If
                If logType.NotifyApprovers <> "" Then
                    approverList.Add( _
                        logType.LogTypeKey & " (" & _
                        Localization.GetString(logType.LogTypeKey & ".Phrase", logType.ResourceFile) & ")" _
                    )
                End If
                If logType.NotifyEditors <> "" Then
                    editorList.Add( _
                        logType.LogTypeKey & " (" & _
                        Localization.GetString(logType.LogTypeKey & ".Phrase", logType.ResourceFile) & ")" _
                    )
                End If
                If logType.NotifySubscribers <> "" Then
                    subscribersList.Add( _
                        logType.LogTypeKey & " (" & _
                        Localization.GetString(logType.LogTypeKey & ".Phrase", logType.ResourceFile) & ")" _
                    )
                End If
            Next

            ' When a list is empty, only the grid is hidden. Its "no …" label stays visible, and
            ' no phrase literal is added.
            If ownerList.Count > 0 Then
                lblNoOwner.Visible = False
                Dim owner As UserInfo = UserController.GetUserById(PortalId, Query.RequestedEntry.Owner)
                Dim arrDefs As New ArrayList
                ' The owner is wrapped in a one-item ArrayList so the grid can bind a single user.
                arrDefs.Add(owner)
                dgOwner.DataSource = arrDefs
                dgOwner.DataBind()
                ' The literal is added on every bind. It is not kept in view state, so each
                ' postback builds it again from the current log types.
                plhOwner.Controls.Add(New LiteralControl(ConcatenateList(ownerList, "<br/>")))
            Else
                dgOwner.Visible = False
            End If
            If approverList.Count > 0 Then
                lblNoApprovers.Visible = False
                ' Keying by user id removes duplicates when a user holds the permission both
                ' directly and through one or more roles.
                Dim users As New Dictionary(Of Integer, UserInfo)
                AddUsers(users, Query.RequestedEntry.Permissions, DefaultPermissionTypes.APPROVE)
                dgApprovers.DataSource = users.Values
                dgApprovers.DataBind()
                plhApprovers.Controls.Add(New LiteralControl(ConcatenateList(approverList, "<br/>")))
            Else
                dgApprovers.Visible = False
            End If
            If editorList.Count > 0 Then
                lblNoEditors.Visible = False
                Dim users As New Dictionary(Of Integer, UserInfo)
                AddUsers(users, Query.RequestedEntry.Permissions, DefaultPermissionTypes.EDIT)
                dgEditors.DataSource = users.Values
                dgEditors.DataBind()
                plhEditors.Controls.Add(New LiteralControl(ConcatenateList(editorList, "<br/>")))
            Else
                dgEditors.Visible = False
            End If

            If subscribersList.Count > 0 Then
                lblNoSubscribers.Visible = False
                Dim subscribers As New Dictionary(Of Integer, SubscriptionMgrInfo)
                ' Add subscribers
                For Each subscription As SubscriptionInfo In SubscriptionsController.GetSubscriptionsForEntry(Portal.PortalID, Query.EntryId)
                    ' Only the first subscription returned for each user is kept, so each
                    ' subscriber appears in one row.
                    If Not subscribers.ContainsKey(subscription.UserId) Then
                        subscribers.Add(subscription.UserId, New SubscriptionMgrInfo(PortalId, Query.EntryId, subscription))
                    End If
                Next
                dgSubscribers.DataSource = subscribers.Values
                dgSubscribers.DataBind()
                plhSubscribers.Controls.Add(New LiteralControl(ConcatenateList(subscribersList, "<br/>")))
            Else
                dgSubscribers.Visible = False
            End If

        End Sub

        Private Sub AddUsers( _
            ByRef list As Dictionary(Of Integer, UserInfo), _
            ByVal permissions As EntryPermissionCollection, _
            ByVal permissionKey As String _
            )

            ' A matching permission may name a user (UserId > 0), a role (RoleId > -1), or both.
            ' Each is handled independently.
            For Each permission As EntryPermissionInfo In permissions
                If permission.PermissionKey = permissionKey Then
                    ' Add user
                    If permission.UserId > 0 Then
                        AddUser(list, permission.UserId)
                    End If
                    ' Add users in role
                    If permission.RoleId > -1 Then
                        ' Every member of the role returned by the provider is added. The Using
                        ' block closes the reader even if AddUser throws.
                        Using dr As IDataReader = Data.DataProvider.Instance().GetUsersByRoleId(permission.RoleId)
                            While dr.Read
                                AddUser(list, CInt(dr("UserID")))
                            End While
                        End Using
                    End If
                End If
            Next

        End Sub

        Private Sub AddUser(ByRef list As Dictionary(Of Integer, UserInfo), ByVal newUserId As Integer)

            ' A user already in the dictionary is skipped without another lookup. An id that
            ' resolves to no user is left out.
            If Not list.ContainsKey(newUserId) Then
                Dim user As UserInfo = UserController.GetUserById(PortalId, newUserId)
                If Not user Is Nothing Then
                    list.Add(newUserId, user)
                End If
            End If

        End Sub

        Private Function ConcatenateList(ByVal list As List(Of String), ByVal separator As String) As String

            Dim sb As New Text.StringBuilder
            ' The separator goes only between items. For example, ["A","B","C"] with "<br/>" gives
            ' "A<br/>B<br/>C", and an empty list gives an empty string.
            Dim i As Integer = list.Count
            Dim j As Integer = 0
            For Each item As String In list
                sb.Append(item)
                j += 1
                If j < i Then
                    sb.Append(separator)
                End If
            Next
            Return sb.ToString

        End Function

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property RequiredPermission() As String
            Get
                ' The permission key this panel reports as required to open it.
                Return "DOCADMIN"
            End Get
        End Property

#End Region

    End Class
End Namespace
