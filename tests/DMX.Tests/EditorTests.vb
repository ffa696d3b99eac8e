Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Xunit

''' <summary>
''' The in-browser editor: editcontent.ascx with the text editor its extension rows name, opened as the
''' administrator through the host page (Command=Core_EditContent).
''' </summary>
Public Class EditorTests
    Implements IClassFixture(Of ServicePortal)

    Private ReadOnly _portal As ServicePortal

    Public Sub New(portal As ServicePortal)
        _portal = portal
    End Sub

    ' Opens the editor, types the text (and the file name of a new entry) and saves.
    Private Function Save(url As String, text As String, Optional fileName As String = Nothing) As SiteReply
        Dim page = _portal.Send("GET", url, _portal.Cookie())
        Assert.True(page.Status = 200 AndAlso page.Text.Contains("Dispatch$editcontent$TextEditor$txtContent"), page.Text)
        Dim fields As New Dictionary(Of String, String) From {{"Dispatch$editcontent$TextEditor$txtContent", text}}
        If fileName IsNot Nothing Then fields("Dispatch$editcontent$txtFilename") = fileName
        Return _portal.PostBack(url, page.Text, "Dispatch$editcontent$cmdSave", fields)
    End Function

    ' A new text entry is stored as typed, in UTF-8, under the name typed with .txt; saving it again
    ' stores the new text and keeps the first as version 1.
    <Fact>
    Public Sub TheEditorStoresTypedTextAsANewEntryThenAsItsNextVersion()
        Dim saved = Save("Default.aspx?Command=Core_EditContent&CollectionId=" & _portal.InboxId & "&Type=File.Txt", "Grüße" & vbCrLf & "zwei", "Notizen")
        Assert.True(saved.Status = 302, saved.Text)
        Dim entry = EntriesController.GetCollectionContents(_portal.PortalId, _portal.InboxId, -1, True, "", False, False, False, False, "").Single(Function(e) e.Title = "Notizen")
        Assert.Equal({"File.Txt", "Notizen.txt"}, {entry.EntryType, entry.OriginalFileName})
        Dim typed = Encoding.UTF8.GetBytes("Grüße" & vbCrLf & "zwei")
        Assert.Equal(typed, _portal.Download(entry.EntryId, _portal.Admin).Body)

        Assert.Equal(302, Save("Default.aspx?Command=Core_EditContent&EntryId=" & entry.EntryId, "drei").Status)
        Assert.Equal(Encoding.UTF8.GetBytes("drei"), _portal.Download(entry.EntryId, _portal.Admin).Body)
        Dim first = DatabaseFixture.Scalar("SELECT EntryId FROM dbo.DMX_Entries WHERE LastVersionId = @p0 AND Version = 1 AND EntryId <> @p0", entry.EntryId)
        Assert.Equal(typed, _portal.Download(first, _portal.Admin).Body)
    End Sub

End Class
