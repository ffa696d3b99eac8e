' Admin panel for editing a module's RSS feed options. Init loads the module's settings into a
' shared field, so the object exists before Load and the click handlers run. On the first request,
' Load fills the category list and the controls from that object. Update copies the control values
' back into the same object, saves it, and returns to the module's page. Cancel returns without
' saving.
#Region " Namespaces "

Imports System
Imports System.Web
Imports System.Web.UI.WebControls

Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Security

#End Region

Namespace Controls.Admin

    Partial Public Class RssSettings
        Inherits Welnovel.DNN.Modules.DMX.Framework.AdminPanel

#Region " Members "

        ''' <summary>
        ''' Loaded per request in Page_Init. It is read by Page_Load and written by cmdUpdate_Click.
        ''' </summary>
        Private _settings As Common.Settings.ModuleSettings

#End Region

#Region " Properties "

        ''' <summary>
        ''' Only users holding this permission may open the panel.
        ''' </summary>
        Public Overrides ReadOnly Property RequiredPermission() As String
            Get
                Return "DOCADMIN"
            End Get
        End Property

#End Region

#Region " Event Handlers "

        Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init

            ' Initialize settings

            _settings = Common.Settings.ModuleSettings.GetModuleSettings(ModuleId)

        End Sub

        Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

            Try

                ' Get current RSS settings and populate form

                If Not Page.IsPostBack Then

                    ' Populate categories

                    Dim dvResults As New DataView(DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(Data.DataProvider.Instance().GetCategoriesByPortal(PortalId, Threading.Thread.CurrentThread.CurrentCulture.Name)))
                    ' Sorting on the bound column lists categories alphabetically by name.
                    dvResults.Sort = "CategoryName"
                    With ddCategory
                        .DataSource = dvResults
                        .DataBind()
                        ' Inserted after DataBind so that binding does not drop it. Choosing this
                        ' item stores -1 as the category id.
                        .Items.Insert(0, New ListItem(Localization.GetString("NoCategory", LocalResourceFile), "-1"))
                    End With

                    ' Populate controls from module settings

                    With _settings

                        chkEnabled.Checked = .RssEnabled
                        chkShowIcon.Checked = .RssShowIcon
                        chkOnlyAnon.Checked = .RssOnlyAnon
                        chkDownloadLinks.Checked = .RssDownloadLinks
                        txtNumberOfItems.Text = .RssNumberOfItems.ToString()
                        txtMaxAge.Text = .RssMaxAge.ToString()
                        txtRowFilter.Text = .RssRowFilter
                        txtSortOrder.Text = .RssSortOrder

                        ' Set selected category in combo box
                        Try
                            ' If the stored id, for example 7, has no matching item, FindByValue
                            ' returns Nothing. The exception is swallowed, so the first item stays
                            ' selected.
                            ddCategory.Items.FindByValue(.RssCategoryId.ToString).Selected = True
                        Catch ex As Exception
                        End Try

                    End With

                End If

            Catch exc As Exception

                ' Module failed to load
                DotNetNuke.Services.Exceptions.Exceptions.ProcessModuleLoadException(Me, exc)

            End Try

        End Sub

        Private Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUpdate.Click

            With _settings

                ' Update current RSS settings
                .RssEnabled = chkEnabled.Checked
                .RssShowIcon = chkShowIcon.Checked
                .RssOnlyAnon = chkOnlyAnon.Checked
                .RssDownloadLinks = chkDownloadLinks.Checked
                ' Integer.Parse throws on text that is not a whole number. No handler here catches
                ' it, so nothing is saved.
                .RssNumberOfItems = Integer.Parse(txtNumberOfItems.Text)
                .RssMaxAge = Integer.Parse(txtMaxAge.Text)
                ' Every item value is numeric text, so "-1" parses to -1, meaning no category.
                .RssCategoryId = Integer.Parse(ddCategory.SelectedValue)
                .RssRowFilter = txtRowFilter.Text
                .RssSortOrder = txtSortOrder.Text

                ' Update module settings
                .UpdateSettings()
            End With

            ' Redirect back to the module's page
            Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(TabId), False)

        End Sub

        ''' <summary>
        ''' The edited values are discarded. _settings is not saved, so the stored settings stay
        ''' unchanged.
        ''' </summary>
        Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click

            ' Redirect back to the module's page
            Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(TabId), False)

        End Sub

#End Region


    End Class

End Namespace
