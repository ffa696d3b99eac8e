Imports DotNetNuke.ComponentModel
Imports DotNetNuke.Services.FileSystem
Imports Welnovel.DNN.Modules.DMX.Integration.FolderProvider

Namespace Admin
    ''' <summary>
    ''' Adds a repository folder to DNN's file system: a folder mapping of the module's folder provider
    ''' (DMXFolderProvider) whose root is the picked folder (setting EntryId), and the DNN folder of the
    ''' given name on that mapping, which then shows the folder's files and takes new ones.
    ''' </summary>
    Public Class AddToDnn
        Inherits Welnovel.DNN.Modules.DMX.Framework.AdminPanel

        Protected WithEvents ddFolder As FileDropDownSelect
        Protected WithEvents txtFolderName As TextBox
        Protected WithEvents lblMessage As Label
        Protected WithEvents cmdAdd As LinkButton
        Protected WithEvents cmdCancel As LinkButton

        Public Overrides ReadOnly Property RequiredPermission As String
            Get
                Return "DOCADMIN"
            End Get
        End Property

        ''' <summary>
        ''' The dropdown needs the module configuration before it binds in Page_Load, and Init runs
        ''' before Load.
        ''' </summary>
        Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
            ddFolder.ModuleConfiguration = Me.ModuleConfiguration
            ddFolder.ModuleContext.Configuration = Me.ModuleConfiguration
        End Sub

        Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
            If Not Page.IsPostBack Then
                ' Only folders can be picked. The list binds on the first request only; on a
                ' postback its items come back from view state, so the posted choice still matches
                ' an item.
                ddFolder.EntryTypes = "Collection"
                ddFolder.DataBind()
            End If
        End Sub

        Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click
            If Not Page.IsValid Then Exit Sub
            Dim folderName = txtFolderName.Text.Trim()
            ' SelectedEntryId stays -1 when no entry was picked or the posted value is not a
            ' number.
            If ddFolder.SelectedEntryId < 0 Then
                lblMessage.Text = LocalizeString("NoFolder")
                Exit Sub
            End If
            ' The check runs before anything is stored, so a name already used by a portal folder
            ' leaves no mapping behind.
            If FolderManager.Instance.GetFolder(PortalId, folderName) IsNot Nothing Then
                lblMessage.Text = String.Format(LocalizeString("FolderExists"), folderName)
                Exit Sub
            End If

            ' The mapping is added first, then its settings, with the picked folder as EntryId,
            ' are saved on it. Only then is the DNN folder of the same name created on that
            ' mapping.
            Dim mapping As New FolderMappingInfo With {.PortalID = PortalId, .MappingName = folderName, .FolderProviderType = Common.Globals.glbDMXProviderName}
            ComponentBase(Of IFolderMappingController, FolderMappingController).Instance.AddFolderMapping(mapping)
            Dim settings As New DMXFolderSettings(mapping) With {.EntryId = ddFolder.SelectedEntryId}
            settings.Save()
            FolderManager.Instance.AddFolder(mapping, folderName)

            ' Passing False does not end the response at once, so no ThreadAbortException is
            ' raised inside the click handler.
            Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(TabId), False)
        End Sub

        Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
            Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(TabId), False)
        End Sub

    End Class
End Namespace
