' Manages the portal's document types: a grid lists the non-private File, Hyperlink and Collection
' extensions, and an edit panel adds, replaces or deletes one entry through ExtensionController.
' Page_Load fills the type and control dropdowns once, and then the grid's edit command or cmdAdd
' loads the panel. The selected record's "ext:key" argument is kept in hidId between postbacks,
' and cmdUpdate and cmdDelete read it back from there. BindGrid runs on every PreRender, so the
' grid already shows any change handled earlier in the same request, while pnlEdit and pnlList are
' switched so only one shows.
Imports System.IO
Imports System.Web.UI.WebControls
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Globals
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.UI
Imports DotNetNuke.Framework
Imports DotNetNuke.Security
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Framework

Namespace Admin
        Partial Public Class FileTypes
                        Inherits AdminPanel



        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

                If Not IsPostBack Then

                        Localization.LocalizeDataGrid(dgExtensions, LocalResourceFile)


                        DotNetNuke.UI.Utilities.ClientAPI.AddButtonConfirm(cmdDelete, Localization.GetString("Delete.Confirm", LocalResourceFile))

                        If Not Request.UrlReferrer Is Nothing Then
                                cmdBackTop.NavigateUrl = Request.UrlReferrer.ToString()
                                cmdBackBottom.NavigateUrl = Request.UrlReferrer.ToString()
                        Else
                                cmdBackTop.NavigateUrl = NavigateURL()
                                cmdBackBottom.NavigateUrl = NavigateURL()
                        End If

                        ' The lists are filled only on the first request, so later postbacks rely
                        ' on the dropdowns keeping their items between requests.
                        BindControlList("DesktopModules", True)
                        ' Both placeholders go in at index 0, so "{defaultview}" ends up first and
                        ' "{defaultedit}" second, ahead of every .ascx path from BindControlList.
                        ddControls.Items.Insert(0, New ListItem("{defaultedit}", "{defaultedit}"))
                        ddControls.Items.Insert(0, New ListItem("{defaultview}", "{defaultview}"))

                        ddTypes.Items.Add(New ListItem("File", "File"))
                        ddTypes.Items.Add(New ListItem("Hyperlink", "Hyperlink"))
                        ddTypes.Items.Add(New ListItem("Collection", "Collection"))

                End If

        End Sub

        Public Overrides ReadOnly Property RequiredPermission() As String
                Get
                        ' The permission name is returned to the AdminPanel base for this panel.
                        Return "DOCADMIN"
                End Get
        End Property


        Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

                ' Rebinding here, after the click handlers, lets the grid show the rows as they
                ' are after any add, update or delete in this request.
                BindGrid()

        End Sub


        Private Sub dgExtensions_EditCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgExtensions.EditCommand
                ' The command argument has the form "ext:key" and is split at its first colon;
                ' only the part after the colon is used for the lookup.
                Dim args As String = CType(e.CommandArgument, String)
                Dim ext As String = Left(args, InStr(args, ":") - 1)
                Dim key As String = Mid(args, InStr(args, ":") + 1)
                Dim objExt As ExtensionInfo = ExtensionController.GetExtension(key, PortalId)
                hidId.Value = args
                With objExt
                        txtResourceFile.Text = .ResourceFile
                        ' The key is split at its first dot, so "File.pdf" gives the type "File"
                        ' and the name "pdf"; a key with no dot gives the whole key for both.
                        Dim thisAddon As String = CStr(IIf(InStr(.ExtensionKey, ".") = 0, .ExtensionKey, Left(.ExtensionKey, InStr(.ExtensionKey, ".")))).TrimEnd("."c)
                        Dim thisType As String = CStr(IIf(InStr(.ExtensionKey, ".") = 0, .ExtensionKey, Mid(.ExtensionKey, InStr(.ExtensionKey, ".") + 1)))
                        ' FindByValue returns Nothing for a type outside File, Hyperlink and
                        ' Collection, and the exception that follows is swallowed, leaving ddTypes
                        ' cleared.
                        Try
                                ddTypes.ClearSelection()
                                ddTypes.Items.FindByValue(thisAddon).Selected = True
                        Catch ex As Exception

                        End Try
                        txtType.Text = thisType
                        txtExtensions.Text = .Custom
                        txtMimeType.Text = .MimeType
                        optView.Checked = .ViewByDefault
                        optDownload.Checked = Not .ViewByDefault
                        txtIcon16.Text = .Icon16
                        txtIcon32.Text = .Icon32
                        ' First throws when ControlToLoad matches no item; the Catch leaves
                        ' ddControls with no selection instead of failing the edit.
                        Try
                                ddControls.ClearSelection()
                                ' Matched regardless of case against the values from
                                ' BindControlList and the two placeholder values.
                                ddControls.Items.Cast(Of ListItem).First(Function(i) String.Equals(i.Value, .ControlToLoad, StringComparison.OrdinalIgnoreCase)).Selected = True

                        Catch ex As Exception

                        End Try
                        txtDownloadUrl.Text = .DownloadUrl
                End With

                pnlEdit.Visible = True
                pnlList.Visible = False
                ' Delete is shown only when an existing record is loaded, and never after cmdAdd.
                cmdDelete.Visible = True

        End Sub

        Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAdd.Click

                ' An empty hidId makes cmdUpdate create a new record and makes cmdDelete return
                ' without doing anything.
                hidId.Value = ""
                txtResourceFile.Text = ""
                txtType.Text = ""
                txtExtensions.Text = ""
                txtMimeType.Text = ""
                optView.Checked = True
                optDownload.Checked = False
                txtIcon16.Text = ""
                txtIcon32.Text = ""
                Try
                        ddTypes.ClearSelection()
                        ddTypes.Items.FindByValue("File").Selected = True
                        ddControls.ClearSelection()
                        ddControls.Items.FindByValue("{defaultview}").Selected = True

                Catch ex As Exception

                End Try

                txtDownloadUrl.Text = ""

                pnlEdit.Visible = True
                pnlList.Visible = False
                cmdDelete.Visible = False

        End Sub

        Private Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUpdate.Click

                Dim args As String = hidId.Value
                Dim objExt As ExtensionInfo
                If args = "" Then
                        objExt = New ExtensionInfo
                Else
                        ' For an existing record, the update deletes the old key and then adds a
                        ' rebuilt record, so changing the type or name replaces the entry instead
                        ' of copying it.
                        Dim ext As String = Left(args, InStr(args, ":") - 1)
                        Dim key As String = Mid(args, InStr(args, ":") + 1)

                        ' Create new ExtensionInfo
                        ExtensionController.DeleteExtension(key, PortalId)
                        objExt = New ExtensionInfo
                End If


                ' These fields are fixed and not taken from the form. IsPrivate False keeps the
                ' record inside BindGrid's IsPrivate=0 filter.
                objExt.AccessRights = "-1;"
                objExt.Addon = "Core"
                objExt.ControlToLoad = ddControls.SelectedValue
                objExt.Custom = txtExtensions.Text
                objExt.EntryTypes = Nothing
                ' The key is rebuilt from the form, so the type "Hyperlink" with the name "video"
                ' is stored as "Hyperlink.video".
                objExt.ExtensionKey = ddTypes.SelectedValue & "." & txtType.Text
                objExt.Icon16 = txtIcon16.Text
                objExt.Icon32 = txtIcon32.Text
                objExt.IsPrivate = False
                objExt.MimeType = txtMimeType.Text
                objExt.ResourceFile = txtResourceFile.Text
                objExt.PortalId = PortalId
                objExt.ViewByDefault = optView.Checked
                objExt.DownloadUrl = txtDownloadUrl.Text

                ExtensionController.AddExtension(objExt)

                pnlEdit.Visible = False
                pnlList.Visible = True

                Common.Configuration.Touch()

        End Sub

        Private Sub cmdReparse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdReparse.Click

                ' The key comes from the current form values, not from hidId, so unsaved edits to
                ' the type or name are used.
                Dim extensionKey As String = ddTypes.SelectedValue & "." & txtType.Text
                ' Each semicolon-separated extension gets its own call, so "jpg;jpeg" makes two
                ' calls, and a trailing semicolon adds one with an empty string.
                For Each ext As String In txtExtensions.Text.Trim.Split(";"c)
                        DataProvider.Instance().ReparseDMXFileTypes(PortalId, extensionKey, ext)
                Next

        End Sub

        Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click

                pnlEdit.Visible = False
                pnlList.Visible = True

        End Sub

        Private Sub cmdReturn_Click(ByVal sender As Object, ByVal e As EventArgs)

                ' Passing True ends the response, so nothing after the redirect runs for this
                ' request.
                Response.Redirect(NavigateURL(), True)

        End Sub

        Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDelete.Click

                Dim args As String = hidId.Value
                If args = "" Then Return
                Dim ext As String = Left(args, InStr(args, ":") - 1)
                Dim key As String = Mid(args, InStr(args, ":") + 1)

                Try

                        ExtensionController.DeleteExtension(key, PortalId)

                Catch ex As Exception

                        ' Any failure from the delete is raised again as a plain Exception with
                        ' only the original message, and the panels stay as they were.
                        Throw New Exception(ex.Message)

                End Try

                pnlEdit.Visible = False
                pnlList.Visible = True

        End Sub

        Private Sub BindGrid()

                ' Every extension in the portal is loaded, and the sorting and filtering then
                ' happen in memory on the DataView.
                Dim dv As DataView = New DataView(DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetExtensionsByPortal(PortalId)))
                dv.Sort = "Addon, ExtensionKey"
                ' LIKE 'File*' matches any key starting with "File", such as "File.pdf".
                dv.RowFilter = "IsPrivate=0 AND (ExtensionKey LIKE 'Collection*' OR ExtensionKey LIKE 'File*' OR ExtensionKey LIKE 'Hyperlink*')"

                With dgExtensions
                        .DataSource = dv
                        .DataBind()
                End With

        End Sub

        Private Sub BindControlList(ByVal strRoot As String, Optional ByVal blnRecurse As Boolean = True)

                ' If the root folder is missing, nothing is added.
                If System.IO.Directory.Exists(Request.MapPath(ApplicationPath & "/" & strRoot)) = False Then
                        Exit Sub
                End If

                Dim strDir As String
                For Each strDir In IO.Directory.GetDirectories(Request.MapPath(ApplicationPath & "/" & strRoot))
                        If blnRecurse = True Then
                                Try
                                        ' The subfolder path is made relative to the application
                                        ' root, so "C:\site\DesktopModules\DMX" with the root
                                        ' "C:\site" becomes "DesktopModules/DMX". Errors in a
                                        ' subtree are swallowed so the other folders still load.
                                        BindControlList(strDir.Substring(Request.MapPath(ApplicationPath).TrimEnd("/"c, "\"c).Length + 1).Replace("\"c, "/"c), blnRecurse)
                                Catch ex As Exception

                                End Try
                        End If
                Next

                Dim strFile As String

                ' Subfolders are handled before the files in this folder, so deeper controls
                ' appear in the list before those of their parent folder.
                For Each strFile In IO.Directory.GetFiles(Request.MapPath(ApplicationPath & "/" & strRoot), "*.ascx")
                        strFile = strRoot.Replace("\"c, "/"c) & "/" & Path.GetFileName(strFile)
                        Dim controlPath As String = strFile
                        ' Drops the 15-character "desktopmodules/" prefix, so
                        ' "DesktopModules/DMX/View.ascx" gets the value "DMX/View.ascx".
                        If controlPath.ToLower.StartsWith("desktopmodules/") Then controlPath = Mid(controlPath, 16)
                        ddControls.Items.Add(New ListItem(strFile, controlPath))
                Next

        End Sub

End Class
End Namespace
