Imports System.Web.UI.WebControls
Imports Welnovel.DNN.Modules.DMX.Entities.Entries

Namespace Controls

    ''' <summary>
    ''' The versions of the entry in the details pane (a file's earlier versions included), newest
    ''' first, each with a link to download it. Hidden for an entry that has no versions of its own.
    ''' Headings come from VersionList.ascx.resx beside the details control ("Version.Header", …).
    ''' </summary>
    Public Class VersionList
        Inherits UI.DetailsBase

        Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .CssClass = "dmxGrid", .GridLines = GridLines.None}

        Protected Overrides Sub CreateChildControls()
            _grid.HeaderStyle.CssClass = "NormalBold"
            _grid.ItemStyle.CssClass = "Normal"
            _grid.Columns.Add(New BoundColumn With {.DataField = "Version", .HeaderText = "Version"})
            _grid.Columns.Add(New BoundColumn With {.DataField = "LastModified", .HeaderText = "LastModified"})
            _grid.Columns.Add(New BoundColumn With {.DataField = "FileSize", .HeaderText = "FileSize"})
            _grid.Columns.Add(New HyperLinkColumn With {.DataNavigateUrlField = "Url", .DataTextField = "OriginalFileName", .HeaderText = "Download"})
            Controls.Add(_grid)
        End Sub

        Public Overrides Sub DataBind()
            EnsureChildControls()
            ' A server control in the details control's markup: its folder (resources, ResolveUrl) is that control's.
            If NamingContainer IsNot Nothing Then AppRelativeTemplateSourceDirectory = NamingContainer.AppRelativeTemplateSourceDirectory
            LocalResourceFile = TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/VersionList"
            DotNetNuke.Services.Localization.Localization.LocalizeDataGrid(_grid, LocalResourceFile)
            If Entry Is Nothing OrElse Not Entry.IsFile Then
                Visible = False
                Exit Sub
            End If
            Dim versions As New DataTable
            versions.Columns.Add("Version", GetType(Integer))
            versions.Columns.Add("LastModified", GetType(Date))
            versions.Columns.Add("FileSize", GetType(Long))
            versions.Columns.Add("OriginalFileName", GetType(String))
            versions.Columns.Add("Url", GetType(String))
            For Each version As EntryInfo In EntriesController.GetVersionList(PortalId, Entry.LastVersionId, UserId, Locale).OrderByDescending(Function(v) v.Version)
                versions.Rows.Add(version.Version, version.LastModified, version.FileSize, version.OriginalFileName, DownloadUrl(version.EntryId))
            Next
            _grid.DataSource = versions
            _grid.DataBind()
        End Sub

    End Class

End Namespace
