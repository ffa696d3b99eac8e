' Lets administrators list, add, edit and delete the portal's non-private extension records whose
' key starts with "Command.". On the first request the control dropdown is filled by scanning
' DesktopModules. The grid is rebound on every request. Editing loads a record by key into the
' edit panel, and saving writes it back as a new or existing record. The hidden field hidId
' carries the "addon:key" id between postbacks, and an empty value means a new record. Each
' handler switches between pnlEdit and pnlList.
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke.Common
Imports DotNetNuke.UI.Utilities
Imports DotNetNuke.Services.Localization

Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.UI.WebControls
Imports Welnovel.DNN.Modules.DMX.Security
Imports DotNetNuke.Entities.Modules
Imports Welnovel.DNN.Modules.DMX.Framework

Namespace Admin

	Partial Public Class Extensions
		Inherits AdminPanel

#Region "Overrides"

		Public Overrides ReadOnly Property RequiredPermission() As String
			Get
				Return "DOCADMIN"
			End Get
		End Property

#End Region

#Region "Event Handlers"

		Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

			If Not Page.IsPostBack Then
				' The delete confirmation script is attached once, on the first load, together
				' with the back links.
				ClientAPI.AddButtonConfirm(cmdDelete, Localization.GetString("Delete.Confirm", MyBase.LocalResourceFile))
				' Both back links return to the referring page when there is one, and otherwise to
				' the URL from NavigateURL().
				If Not (Request.UrlReferrer Is Nothing) Then
					cmdBackTop.NavigateUrl = Request.UrlReferrer.ToString
					cmdBackBottom.NavigateUrl = Request.UrlReferrer.ToString
				Else
					cmdBackTop.NavigateUrl = DotNetNuke.Common.Globals.NavigateURL()
					cmdBackBottom.NavigateUrl = DotNetNuke.Common.Globals.NavigateURL()
				End If
			End If

		End Sub

		Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender

			If Not Page.IsPostBack Then
				' Each insert at index 0 lands above the one before it, so the list starts with
				' "<None Specified>" (empty value), "<Download>", "{defaultview}" and
				' "{defaultedit}", followed by the scanned controls.
				BindControlList("DesktopModules", True)
				ddControls.Items.Insert(0, New ListItem("{defaultedit}", "{defaultedit}"))
				ddControls.Items.Insert(0, New ListItem("{defaultview}", "{defaultview}"))
				ddControls.Items.Insert(0, New ListItem("<Download>", "Download"))
				ddControls.Items.Insert(0, New ListItem("<None Specified>", ""))
			End If
			' This runs in PreRender on every request, after the click handlers, so the grid
			' already shows an add, update or delete made in the same postback.
			BindGrid()

		End Sub

		Private Sub dgExtensions_EditCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dgExtensions.EditCommand

			' The argument is split at the first colon: "Core:Command.Open" gives addon "Core" and
			' key "Command.Open". Only the key is used for the lookup.
			Dim id As String = CStr(e.CommandArgument)
			Dim strAddon As String = Left(id, InStr(id, ":") - 1)
			Dim strExtensionKey As String = Mid(id, InStr(id, ":") + 1)
			Dim obj As ExtensionInfo
			obj = ExtensionController.GetExtension(strExtensionKey, PortalId)
			' Kept so that the update and delete postbacks act on this record.
			hidId.Value = id
			With obj
				txtResourceFile.Text = .ResourceFile
				txtExtensionKey.Text = .ExtensionKey
				txtEntryTypes.Text = .EntryTypes
				txtCustom.Text = .Custom
				txtDownloadUrl.Text = .DownloadUrl
				Try
					ddControls.ClearSelection()
					' The stored control is matched regardless of case. A value not in the list makes
					' First throw, and the catch leaves no item selected.
					ddControls.Items.Cast(Of ListItem).First(Function(i) String.Equals(i.Value, .ControlToLoad, StringComparison.OrdinalIgnoreCase)).Selected = True
				Catch ex As Exception

				End Try
				With ctlAuthRoles
					.Assigned = obj.AccessRights
					.Available = SecurityController.PortalRoles(PortalId)
					.InitLists()
				End With
			End With
			pnlEdit.Visible = True
			pnlList.Visible = False
			' Delete is offered only for an existing record.
			cmdDelete.Visible = True

		End Sub

		Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click

			With Me
				' An empty id tells cmdUpdate_Click to add a new record. The role selector is not
				' reset here.
				.hidId.Value = ""
				.txtResourceFile.Text = ""
				.txtExtensionKey.Text = ""
				.txtEntryTypes.Text = ""
				.txtCustom.Text = ""
				.txtDownloadUrl.Text = ""
				.ddControls.ClearSelection()
				pnlEdit.Visible = True
				pnlList.Visible = False
				cmdDelete.Visible = False
			End With

		End Sub

		Private Sub cmdUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click

			Dim id As String = Me.hidId.Value
			Dim obj As ExtensionInfo
			If id = "" Then
				obj = New ExtensionInfo()
			Else
				Dim strAddon As String = Left(id, InStr(id, ":") - 1)
				Dim strExtensionKey As String = Mid(id, InStr(id, ":") + 1)
				' An existing record is reloaded, so its stored fields that are absent from the
				' form survive unless overwritten below.
				obj = ExtensionController.GetExtension(strExtensionKey, PortalId)
			End If
			With obj
				.AccessRights = ctlAuthRoles.Assigned
				' Addon, the icons, MimeType, IsPrivate and ViewByDefault are overwritten with
				' fixed values on every save, including for existing records.
				.Addon = "Core"
				.ControlToLoad = ddControls.SelectedValue
				' A blank box leaves the stored Custom or EntryTypes value unchanged instead of
				' clearing it.
				If txtCustom.Text <> "" Then
					.Custom = txtCustom.Text
				End If
				.ExtensionKey = txtExtensionKey.Text
				If txtEntryTypes.Text <> "" Then
					.EntryTypes = txtEntryTypes.Text
				End If
				.Icon16 = Nothing
				.Icon32 = Nothing
				.IsPrivate = False
				.MimeType = Nothing
				.ResourceFile = txtResourceFile.Text
				.PortalId = PortalId
				.ViewByDefault = False
				.DownloadUrl = txtDownloadUrl.Text
			End With

			If id = "" Then
				ExtensionController.AddExtension(obj)
			Else
				ExtensionController.UpdateExtension(obj)
			End If
			pnlEdit.Visible = False
			pnlList.Visible = True
			' Called after adds and updates, but not after deletes.
			Configuration.Touch()

		End Sub

		Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

			pnlEdit.Visible = False
			pnlList.Visible = True

		End Sub

		Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click

			Dim id As String = hidId.Value
			If id = "" Then
				Exit Sub
			Else
				Dim strAddon As String = Left(id, InStr(id, ":") - 1)
				Dim strExtensionKey As String = Mid(id, InStr(id, ":") + 1)
				Try
					ExtensionController.DeleteExtension(strExtensionKey, PortalId)
				Catch ex As Exception
					' Only the message is carried into the new exception. The original type and
					' stack trace are lost.
					Throw New Exception(ex.Message)
				End Try
				pnlEdit.Visible = False
				pnlList.Visible = True
			End If

		End Sub

#End Region

#Region "Methods"

		Private Sub BindGrid()

			' The reader is copied into a table so that the DataView can sort and filter it in
			' memory.
			Dim dv As New DataView(DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetExtensionsByPortal(PortalId)))
			dv.Sort = "Addon, ExtensionKey"
			' LIKE 'Command.*' keeps keys that begin with "Command.", and IsPrivate=0 hides
			' private records.
			dv.RowFilter = "IsPrivate=0 AND ExtensionKey LIKE 'Command.*'"
			With dgExtensions
				.DataSource = dv
				.DataBind()
			End With

		End Sub

		''' <summary>
		''' Subfolders are walked before the current folder's files are added, so deeper controls
		''' appear earlier in the list. A subfolder that throws is skipped silently.
		''' </summary>
		Private Sub BindControlList(ByVal strRoot As String, Optional ByVal blnRecurse As Boolean = True)

			Dim strFolder As String
			Dim strFile As String
			Dim arrControls As String()
			If Directory.Exists(Request.MapPath(DotNetNuke.Common.Globals.ApplicationPath & "/" & strRoot)) Then
				Dim arrFolders As String() = Directory.GetDirectories(Request.MapPath(DotNetNuke.Common.Globals.ApplicationPath & "/" & strRoot))
				If blnRecurse Then
					For Each strFolder In arrFolders
						Try
							' Makes the subfolder path relative to the application root: with root
							' "C:\site", "C:\site\DesktopModules\DMX" becomes
							' "DesktopModules/DMX". Trimming the root's trailing slash lets +1
							' skip exactly one separator.
							BindControlList(strFolder.Substring(Request.MapPath(DotNetNuke.Common.Globals.ApplicationPath).TrimEnd("/"c, "\"c).Length + 1).Replace("\", "/"), blnRecurse)
						Catch ex As Exception
						End Try
					Next
				End If
				' control list
				arrControls = Directory.GetFiles(Request.MapPath(DotNetNuke.Common.Globals.ApplicationPath & "/" & strRoot), "*.as?x")
				For Each strFile In arrControls
					strFile = strRoot.Replace("\", "/") & "/" & Path.GetFileName(strFile)
					Dim strValue As String = strFile
					If strValue.ToLower.StartsWith("desktopmodules/") Then
						' Mid is 1-based, so starting at 16 drops the 15-character
						' "DesktopModules/" prefix: "DesktopModules/DMX/View.ascx" becomes
						' "DMX/View.ascx".
						strValue = Mid(strValue, 16)
					End If
					' The text shows the full path, while the value drops the DesktopModules
					' prefix.
					ddControls.Items.Add(New ListItem(strFile, strValue))
				Next
			Else
				' A missing folder adds nothing.
				Exit Sub
			End If

		End Sub

#End Region

	End Class

End Namespace
