Imports System.Web.UI.WebControls
Imports Welnovel.DNN.Modules.DMX.Services.Logging

Namespace Controls

    ''' <summary>
    ''' The log of the entry in the details pane: when, what (the log type's localized name) and
    ''' who, newest first. Headings come from EntryLog.ascx.resx beside the details control.
    ''' </summary>
    Public Class EntryLog
        Inherits UI.DetailsBase

        ''' <summary>
        ''' The grid is built in code, and its columns are added in CreateChildControls.
        ''' </summary>
        Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .CssClass = "dmxGrid", .GridLines = GridLines.None}

        Protected Overrides Sub CreateChildControls()
            _grid.HeaderStyle.CssClass = "NormalBold"
            _grid.ItemStyle.CssClass = "Normal"
            ' HeaderText holds the resource key that LocalizeDataGrid replaces with the localized
            ' heading.
            _grid.Columns.Add(New BoundColumn With {.DataField = "Datime", .HeaderText = "Datime"})
            _grid.Columns.Add(New BoundColumn With {.DataField = "Action", .HeaderText = "Action"})
            _grid.Columns.Add(New BoundColumn With {.DataField = "DisplayName", .HeaderText = "DisplayName"})
            Controls.Add(_grid)
        End Sub

        Public Overrides Sub DataBind()
            ' Ensures the columns exist before they are localized and bound, even if DataBind
            ' comes before the control's own child creation.
            EnsureChildControls()
            ' A server control in the details control's markup: its folder (resources, ResolveUrl) is that control's.
            If NamingContainer IsNot Nothing Then AppRelativeTemplateSourceDirectory = NamingContainer.AppRelativeTemplateSourceDirectory
            ' Resources are read from the local resource folder beside the details control's
            ' markup, in the file named EntryLog.
            LocalResourceFile = TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/EntryLog"
            DotNetNuke.Services.Localization.Localization.LocalizeDataGrid(_grid, LocalResourceFile)
            ' The control is hidden when there is no entry (an id below 1), after the headings are
            ' already localized.
            If EntryId < 1 Then
                Visible = False
                Exit Sub
            End If
            Dim logTypes As DataTable = LoggingController.LogDataset(PortalId, Locale).Tables("LogTypes")
            Dim log As New DataTable
            log.Columns.Add("Datime", GetType(Date))
            log.Columns.Add("Action", GetType(String))
            log.Columns.Add("DisplayName", GetType(String))
            Using dr As IDataReader = Data.DataProvider.Instance().GetLogsByEntry(EntryId, 0)
                While dr.Read
                    Dim action As String = CStr(dr("Action"))
                    ' Single quotes are doubled so the filter expression stays valid. The action
                    ' O'X becomes 'O''X'.
                    Dim logType() As DataRow = logTypes.Select("LogTypeKey = '" & action.Replace("'", "''") & "'")
                    ' The raw action key is kept when no log type matches or its name is empty.
                    If logType.Length > 0 AndAlso CStr(logType(0)("LogtypeName")) <> "" Then action = CStr(logType(0)("LogtypeName"))
                    log.Rows.Add(dr("Datime"), action, Common.Globals.GetAString(dr("DisplayName")))
                End While
            End Using
            ' The column is typed as Date, so sorting is by time rather than by text, newest
            ' first.
            log.DefaultView.Sort = "Datime DESC"
            _grid.DataSource = log.DefaultView
            _grid.DataBind()
        End Sub

    End Class

End Namespace
