' Lets a document administrator edit the notification settings of every log type in the portal. On
' the first request the log types are bound to a DataList, with one row per type. On Update, each
' row's key label is used to fetch that log type again, the row's check boxes and text boxes are
' copied onto it, and it is saved. Both buttons then return to the module's page.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Security
Imports DotNetNuke.Services.Exceptions

Imports Welnovel.DNN.Modules.DMX.BusinessLogic
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.Framework

Namespace Controls.Admin

    Partial Class Notifications
        Inherits AdminPanel

        Public Overrides ReadOnly Property RequiredPermission As String
            Get
                Return "DOCADMIN"
            End Get
        End Property

        Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

            ' Binds only on the first request, so the values a user typed survive the postback and
            ' reach cmdUpdate_Click instead of being replaced by stored data.
            If Not IsPostBack Then
                dlLogtypes.DataSource = Services.Logging.LogTypesController.GetLogTypes(PortalId)
                dlLogtypes.DataBind()
            End If

        End Sub

        Private Sub cmdUpdate_Click(sender As Object, e As EventArgs) Handles cmdUpdate.Click
            For Each item As DataListItem In dlLogtypes.Items
                ' The row's hidden key label ties it back to its log type; a key that no longer
                ' resolves gives Nothing and the row is skipped.
                Dim logType As Services.Logging.LogTypeInfo = Services.Logging.LogTypesController.GetLogType(CType(item.FindControl("lblKey"), Label).Text, PortalId)
                If logType IsNot Nothing Then
                    logType.AttachFile = CType(item.FindControl("chkAttachFile"), CheckBox).Checked
                    logType.CustomSend = CType(item.FindControl("chkCustomSend"), CheckBox).Checked
                    ' The Notify fields other than NotifyAudit are stored as free text, exactly as
                    ' typed, while AttachFile, CustomSend and NotifyAudit come from check boxes.
                    logType.NotifyApprovers = CType(item.FindControl("txtNotifyApprovers"), TextBox).Text
                    logType.NotifyAudit = CType(item.FindControl("chkNotifyAudit"), CheckBox).Checked
                    logType.NotifyEditors = CType(item.FindControl("txtNotifyEditors"), TextBox).Text
                    logType.NotifyOwner = CType(item.FindControl("txtNotifyOwner"), TextBox).Text
                    logType.NotifySelf = CType(item.FindControl("txtNotifySelf"), TextBox).Text
                    logType.NotifySubscribers = CType(item.FindControl("txtNotifySubscribers"), TextBox).Text
                    logType.ResourceFile = CType(item.FindControl("txtResourceFile"), TextBox).Text
                    Services.Logging.LogTypesController.UpdateLogType(logType)
                End If
            Next
            ' Redirects only after every row has been written, so a partial edit on one row does
            ' not stop the others from being saved.
            Response.Redirect(NavigateURL(), False)
        End Sub

        Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
            ' Any edits in the list are discarded because nothing is saved before the redirect.
            Response.Redirect(NavigateURL(), False)
        End Sub

    End Class

End Namespace
