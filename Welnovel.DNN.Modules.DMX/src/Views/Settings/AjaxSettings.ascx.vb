Imports System.Web.UI.WebControls

Namespace Views

    ''' <summary>
    ''' The settings of the two- and three-panel views: which root nodes the tree shows (folders,
    ''' categories, search results) and which menus (the portal's menu files).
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
            ' The portal's menus (its Menu folder), the stock menus copied in first as the views do.
            UI.MenuController.CopyNewMenus(PortalId)
            For Each list As DropDownList In New DropDownList() {ddMenu, ddAdminMenu}
                list.Items.Clear()
                For Each menu As String In UI.MenuController.AvailableMenus(PortalId)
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

        Private Shared Sub SelectMenu(list As DropDownList, menu As String)
            If list.Items.FindByValue(menu) Is Nothing Then list.Items.Add(menu)
            list.SelectedValue = menu
        End Sub

    End Class

End Namespace
