Imports System.IO
Imports System.Web.UI.WebControls
Imports Welnovel.DNN.Modules.DMX.Common

Namespace Views

    ''' <summary>
    ''' The settings of the two- and three-panel views: which root nodes the tree shows (folders,
    ''' categories, search results) and which menus (the menu files of the module and the portal).
    ''' </summary>
    Public Class AjaxSettings
        Inherits UI.ViewSettingsBase

        Protected WithEvents chkShowCollections As CheckBox
        Protected WithEvents chkShowCategories As CheckBox
        Protected WithEvents chkShowSearch As CheckBox
        Protected WithEvents ddMenu As DropDownList
        Protected WithEvents ddAdminMenu As DropDownList

        ''' <summary>The settings screen gives this control the ID "ViewSettings": its texts are in AjaxSettings.ascx.resx.</summary>
        Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
            LocalResourceFile = TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/AjaxSettings"
        End Sub

        Public Overrides Sub LoadSettings(settings As Common.Settings.ModuleSettings)
            chkShowCollections.Checked = settings.ShowCollectionsButton
            chkShowCategories.Checked = settings.ShowCategoriesButton
            chkShowSearch.Checked = settings.ShowSearchButton
            For Each list As DropDownList In New DropDownList() {ddMenu, ddAdminMenu}
                list.Items.Clear()
                For Each menu As String In MenuNames()
                    list.Items.Add(menu)
                Next
            Next
            SelectMenu(ddMenu, settings.Menu)
            SelectMenu(ddAdminMenu, settings.AdminMenu)
        End Sub

        Public Overrides Sub WriteSettings(ByRef settings As Common.Settings.ModuleSettings)
            settings.ShowCollectionsButton = chkShowCollections.Checked
            settings.ShowCategoriesButton = chkShowCategories.Checked
            settings.ShowSearchButton = chkShowSearch.Checked
            settings.Menu = ddMenu.SelectedValue
            settings.AdminMenu = ddAdminMenu.SelectedValue
        End Sub

        ''' <summary>The menus: the module's stock menus and the portal's own (its Menu folder), by name.</summary>
        Private Function MenuNames() As List(Of String)
            Dim names As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each folder As String In New String() {Paths.GetModuleMapPath() & "/Resources/DefaultMenus", Paths.GetMappedPath(Paths.PathTypes.Menu, PortalId)}
                If Directory.Exists(folder) Then
                    For Each file As String In Directory.GetFiles(folder, "*.resources")
                        names.Add(Path.GetFileNameWithoutExtension(file))
                    Next
                End If
            Next
            Return names.ToList()
        End Function

        Private Shared Sub SelectMenu(list As DropDownList, menu As String)
            If list.Items.FindByValue(menu) Is Nothing Then list.Items.Add(menu)
            list.SelectedValue = menu
        End Sub

    End Class

End Namespace
