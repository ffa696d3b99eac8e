Imports System.Web.UI.WebControls
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Framework

''' <summary>
''' A drop-down of the module's folder tree (indented titles, the root first) to pick an entry of
''' one of EntryTypes (";"-separated, e.g. "Collection"). Entries of other types than Collection are
''' listed below their folder; folders that are not of a wanted type show but cannot be picked.
''' </summary>
Public Class FileDropDownSelect
    Inherits UI.ModuleBase

    Private ReadOnly _list As New DropDownList With {.CssClass = "NormalTextBox"}
    Private _selectedEntryId As Integer = -1

    Public Property EntryTypes As String = "Collection"

    ''' <summary>The picked entry (the posted choice once the list is on the form); -1 for none.</summary>
    Public Property SelectedEntryId As Integer
        Get
            Dim posted As Integer
            If Integer.TryParse(_list.SelectedValue, posted) Then _selectedEntryId = posted
            Return _selectedEntryId
        End Get
        Set(value As Integer)
            _selectedEntryId = value
            If _list.Items.FindByValue(value.ToString) IsNot Nothing Then _list.SelectedValue = value.ToString
        End Set
    End Property

    Protected Overrides Sub CreateChildControls()
        Controls.Add(_list)
    End Sub

    Public Overrides Sub DataBind()
        EnsureChildControls()
        Dim types As List(Of String) = EntryTypes.Split(";"c).Select(Function(t) t.Trim).Where(Function(t) t <> "").ToList()
        _list.Items.Clear()
        For Each row As DataRow In EntriesController.GetStructuredCollectionList(PortalId, Locale, "."c).Rows
            Dim folder As New ListItem(CStr(row("IndentedTitle")), CStr(row("EntryId")))
            If Not types.Contains("Collection") Then folder.Attributes("disabled") = "disabled"
            _list.Items.Add(folder)
            If types.Any(Function(t) t <> "Collection") Then
                Dim indent As New String("."c, CInt(row("Level")) + 1)
                For Each entry As EntryInfo In EntriesController.GetCollectionContents(PortalId, CInt(row("EntryId")), UserId, User.IsDocAdmin, Locale)
                    If Not entry.IsCollection AndAlso (types.Contains(entry.EntryType) OrElse types.Contains(ExtensionController.GetBaseEntryType(entry.EntryType))) Then
                        _list.Items.Add(New ListItem(indent & entry.Title, entry.EntryId.ToString))
                    End If
                Next
            End If
        Next
        SelectedEntryId = _selectedEntryId
    End Sub

End Class
