' Edits a module's stored settings in an admin settings page. ModuleSettings is created on first
' use for the current ModuleId and shared by LoadSettings and UpdateSettings. LoadSettings fills
' the selectors, check boxes and path lists from it, and UpdateSettings copies the controls back
' and saves. The chosen view pane decides an extra settings control: LoadSettingsControl loads the
' view to read its SettingsControl path, then places that control in pnlViewSettings as
' objSettings. Page_Load rebuilds that control on every postback so it exists when UpdateSettings
' or the drop-down events run.
Imports System.Web.UI.WebControls
Imports DotNetNuke.Entities.Modules


Namespace Controls.Admin

    Partial Class Settings
        Inherits ModuleSettingsBase

#Region "Private Members"

        ''' <summary>
        ''' Backing field for ModuleSettings; it stays Nothing until the property is first read, and
        ''' the setter can replace it.
        ''' </summary>
        Private _moduleSettings As Common.Settings.ModuleSettings

        Private Property ModuleSettings As Common.Settings.ModuleSettings
            Get
                ' Created lazily from ModuleId, so every read in one request shares one instance,
                ' and edits made in UpdateSettings reach its save.
                If _moduleSettings Is Nothing Then
                    _moduleSettings = New Common.Settings.ModuleSettings(ModuleId)
                End If
                Return _moduleSettings
            End Get
            Set(value As Common.Settings.ModuleSettings)
                _moduleSettings = value
            End Set
        End Property
#End Region


        ''' <summary>
        ''' Rebuilds pnlViewSettings for a view path relative to DesktopModules, and when
        ''' loadSettings is True fills the new control from ModuleSettings.
        ''' </summary>
        Private Sub LoadSettingsControl(viewCtrl As String, loadSettings As Boolean)
            pnlViewSettings.Controls.Clear()
            Dim dnnPath As String = DotNetNuke.Common.Globals.ApplicationPath & "/DesktopModules/"

            Dim settingsControlText As String = ""

            ' An empty path falls back to the AjaxTwoPanel view, and the "other" marker is
            ' replaced by the path typed in txtStartup, so both special drop-down values resolve
            ' to a real control path.
            If viewCtrl = "" Then viewCtrl = "Welnovel/DMX/Views/AjaxTwoPanel.ascx"
            If viewCtrl = "other" Then viewCtrl = txtStartup.Text
            ' The view is loaded only to read its SettingsControl path; any load or cast failure
            ' is swallowed and leaves the text empty, so no settings control is added.
            Try
                Dim objModule As UI.ModuleBaseViewUI = CType(LoadControl(dnnPath & viewCtrl), UI.ModuleBaseViewUI)
                If (objModule IsNot Nothing) Then settingsControlText = objModule.SettingsControl
            Catch ex As Exception

            End Try
            If settingsControlText <> "" Then
                Try
                    ' The settings path is also relative to DesktopModules, and failures here are
                    ' swallowed too. The fixed ID keeps the control's ID the same on each request,
                    ' so its posted values map back to it after a postback.
                    objSettings = CType(LoadControl(dnnPath & settingsControlText), UI.ViewSettingsBase)
                    objSettings.ID = "ViewSettings"
                    If objSettings IsNot Nothing Then
                        pnlViewSettings.Controls.Add(objSettings)
                    End If
                Catch ex As Exception

                End Try
            End If
            If loadSettings AndAlso objSettings IsNot Nothing Then
                objSettings.LoadSettings(ModuleSettings)
            End If

        End Sub
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' LoadSettings loads the settings from the Database and displays them
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Overrides Sub LoadSettings()
                ' A stored -1 means no root is stored, and then the selector is left with its own
                ' default selection.
                If ModuleSettings.BaseRootId > -1 Then ddRootSelect.SelectedEntryId = ModuleSettings.BaseRootId
                ddRootSelect.EntryTypes = "Collection"

                ddRootSelect.DataBind()

                txtRootPattern.Text = ModuleSettings.RootPattern
                chkAutoInheritPermission.Checked = ModuleSettings.AutoInheritPermission

                chkAutoAddAddPermission.Checked = ModuleSettings.AutoAddAddPermission
                chkAutoAddViewPermission.Checked = ModuleSettings.AutoAddViewPermission
                chkAutoAddSubscription.Checked = ModuleSettings.AutoAddSubscription
                chkAutoCreateRoot.Checked = ModuleSettings.AutoCreateRoot
                chkAutoUnifyChildren.Checked = ModuleSettings.AutoUnifyChildren
                chkShowDeletedInline.Checked = ModuleSettings.ShowDeletedInline
                chkServeBootstrap.Checked = ModuleSettings.ServeBootstrap
                If ModuleSettings.CategoryRootId > -1 Then
                    ddCatRootSelect.SelectedCategoryId = ModuleSettings.CategoryRootId
                End If
                ddCatRootSelect.DataBind()


                ddStartup.Items.Clear()
                ddDefaultEditPane.Items.Clear()
                Dim sPath As String = Common.Paths.GetModuleMapPath() & "/Views"
                Dim vDirInfo As New System.IO.DirectoryInfo(sPath)
                ' Each .ascx in the module's Views folder becomes a choice whose value is the path
                ' under DesktopModules that LoadSettingsControl expects.
                For Each file As System.IO.FileInfo In vDirInfo.GetFiles("*.ascx")
                    ' Values keep the file's case: the path is loaded from a case-sensitive file system.
                    ddStartup.Items.Add(New ListItem(Common.StringExtensions.CamelCaseToSeparated(file.Name), "Welnovel/DMX/Views/" & file.Name))
                Next
                sPath = Common.Paths.GetModuleMapPath() & "/Edits"
                Dim eDirInfo As New System.IO.DirectoryInfo(sPath)
                For Each file As System.IO.FileInfo In eDirInfo.GetFiles("*.ascx")
                    ' The name is lowercased only for the comparison. The two known edit controls
                    ' get localized labels and any other file shows its raw name, while every
                    ' value keeps the original file name.
                    Dim fn As String = file.Name.ToLower
                    If fn = "editentry.ascx" Then
                        ddDefaultEditPane.Items.Add(New ListItem(DotNetNuke.Services.Localization.Localization.GetString("scrEditEntry", Me.LocalResourceFile), "Welnovel/DMX/Edits/" & file.Name))
                    ElseIf fn = "editentrypb.ascx" Then
                        ddDefaultEditPane.Items.Add(New ListItem(DotNetNuke.Services.Localization.Localization.GetString("scrEditEntryPB", Me.LocalResourceFile), "Welnovel/DMX/Edits/" & file.Name))
                    Else
                        ddDefaultEditPane.Items.Add(New ListItem(file.Name, "Welnovel/DMX/Edits/" & file.Name))
                    End If
                Next

                With ddStartup
                    ' The empty "none" item goes first and "other" goes last, after the file
                    ' items; LoadSettingsControl treats "" as the default view and "other" as the
                    ' typed path.
                    .Items.Insert(0, New ListItem(DotNetNuke.Services.Localization.Localization.GetString("NoneSpecified", Me.LocalResourceFile), ""))
                    .Items.Add(New ListItem(DotNetNuke.Services.Localization.Localization.GetString("Other", Me.LocalResourceFile), "other"))
                    Try
                        ' First throws when the stored path is not listed. The catch then selects
                        ' "other" and shows the raw stored path. The stored path is matched regardless
                        ' of case. An empty stored value matches the "NoneSpecified" item.
                        .Items.Cast(Of ListItem).First(Function(i) String.Equals(i.Value, ModuleSettings.DefaultViewPane, StringComparison.OrdinalIgnoreCase)).Selected = True
                        txtStartup.Text = ""
                        txtStartup.Enabled = False
                    Catch ex As Exception
                        .Items.FindByValue("other").Selected = True
                        txtStartup.Text = ModuleSettings.DefaultViewPane
                        txtStartup.Enabled = True
                    End Try

                End With
            With ddDefaultEditPane
                .Items.Insert(0, New ListItem(DotNetNuke.Services.Localization.Localization.GetString("NoneSpecified", Me.LocalResourceFile), ""))
                .Items.Add(New ListItem(DotNetNuke.Services.Localization.Localization.GetString("Other", Me.LocalResourceFile), "other"))
                Try
                    ' This matches the same way as for ddStartup: a stored edit pane that is not
                    ' listed selects "other" and shows the stored text in the enabled text box.
                    ' FindByValue("other") cannot miss because that item was just added.
                    .Items.Cast(Of ListItem).First(Function(i) String.Equals(i.Value, ModuleSettings.DefaultEditPane, StringComparison.OrdinalIgnoreCase)).Selected = True
                    txtDefaultEditPane.Text = ""
                    txtDefaultEditPane.Enabled = False
                Catch ex As Exception
                    .Items.FindByValue("other").Selected = True
                    txtDefaultEditPane.Text = ModuleSettings.DefaultEditPane
                    txtDefaultEditPane.Enabled = True
                End Try

            End With
            txtDefaultSortOrder.Text = ModuleSettings.DefaultSortOrder

            ' Loads the settings control for the stored view, using the default view when nothing
            ' is stored.
            LoadSettingsControl(ModuleSettings.DefaultViewPane, True)
            If objSettings IsNot Nothing Then
                objSettings.LoadSettings(ModuleSettings)
            End If


            chkLimitCategoriesToCollection.Checked = ModuleSettings.LimitCategoriesToCollection
            End Sub

        ''' <summary>
        ''' Copies the controls back into the shared ModuleSettings and saves it with a single
        ''' UpdateSettings call at the end.
        ''' </summary>
        Public Overrides Sub UpdateSettings()
            With ModuleSettings
                .BaseRootId = ddRootSelect.SelectedEntryId
                ' Example: " a\b&c " is stored as "a/b_c": it is trimmed, backslashes become
                ' slashes and ampersands become underscores.
                .RootPattern = txtRootPattern.Text.Trim.Replace("\", "/").Replace("&", "_")
                .AutoInheritPermission = chkAutoInheritPermission.Checked
                .AutoAddAddPermission = chkAutoAddAddPermission.Checked
                .AutoAddViewPermission = chkAutoAddViewPermission.Checked
                .AutoAddSubscription = chkAutoAddSubscription.Checked
                .AutoCreateRoot = chkAutoCreateRoot.Checked
                .AutoUnifyChildren = chkAutoUnifyChildren.Checked
                .ShowDeletedInline = chkShowDeletedInline.Checked
                .ServeBootstrap = chkServeBootstrap.Checked
                .CategoryRootId = ddCatRootSelect.SelectedCategoryId
                ' A selected id of 0 is stored as -1, the value LoadSettings treats as unset, so
                ' it is not reselected next time.
                If .CategoryRootId = 0 Then .CategoryRootId = -1


                ' The "other" marker is replaced by the typed path before storing, while "" from
                ' the none item is stored as it is.
                .DefaultViewPane = ddStartup.SelectedValue
                If .DefaultViewPane = "other" Then
                    .DefaultViewPane = txtStartup.Text
                End If
                .DefaultEditPane = ddDefaultEditPane.SelectedValue
                If .DefaultEditPane = "other" Then
                    .DefaultEditPane = txtDefaultEditPane.Text
                End If
                .DefaultSortOrder = txtDefaultSortOrder.Text.Trim

                .LimitCategoriesToCollection = chkLimitCategoriesToCollection.Checked

                'Save custom user settings
                If objSettings IsNot Nothing Then
                    ' Runs before the save, so values the view settings control writes into
                    ' ModuleSettings are persisted together with the fields above.
                    objSettings.WriteSettings(ModuleSettings)
                End If
                .UpdateSettings()


            End With
            'Remove bootstrap from cache in case changed
            DotNetNuke.Common.Utilities.DataCache.ClearCache()


        End Sub

        ''' <summary>
        ''' Init runs before Load, so both selectors have the module configuration before
        ''' LoadSettings binds them.
        ''' </summary>
        Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
            ddRootSelect.ModuleConfiguration = Me.ModuleConfiguration
            ddRootSelect.ModuleContext.Configuration = Me.ModuleConfiguration
            ddCatRootSelect.ModuleConfiguration = Me.ModuleConfiguration
            ddCatRootSelect.ModuleContext.Configuration = Me.ModuleConfiguration
        End Sub


        ''' <summary>
        ''' Dynamically added controls are not kept across requests, so on postback the view
        ''' settings control is recreated from the posted view choice. Stored values are not loaded
        ''' here because they would overwrite the user's input.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            'If not first time is this
            If Page.IsPostBack Then LoadSettingsControl(ddStartup.SelectedValue, False)
        End Sub


        Private Sub ddStartup_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddStartup.SelectedIndexChanged
            Dim strSelected As String = ddStartup.SelectedValue
            ' Choosing "other" empties the panel, because the typed path is only used once it is
            ' saved and reloaded. Any other choice, including the empty one, loads that view's
            ' settings control with stored values.
            If strSelected = "other" Then
                txtStartup.Enabled = True
                pnlViewSettings.Controls.Clear()
            Else
                txtStartup.Enabled = False
                LoadSettingsControl(strSelected, True)
            End If
        End Sub

        Private Sub ddDefaultEditPane_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddDefaultEditPane.SelectedIndexChanged
            Dim strSelected As String = ddDefaultEditPane.SelectedValue
            ' Only the text box is toggled; no settings control is loaded for edit panes.
            If strSelected = "other" Then
                txtDefaultEditPane.Enabled = True
            Else
                txtDefaultEditPane.Enabled = False
            End If
        End Sub
    End Class
End Namespace
