Imports System.IO
Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Services.Storage

Namespace Controls.Editors

    ''' <summary>
    ''' The editor of plain-text entries that editcontent loads by the extension's EditControl: a
    ''' multi-line text box holding the entry's text. Saved text keeps the entry's encoding and byte
    ''' order mark (read from the mark, else UTF-8); a new entry is UTF-8 without a mark.
    ''' </summary>
    Public Class TextEditor
        Inherits UI.EditorBase

        Protected WithEvents txtContent As Global.System.Web.UI.WebControls.TextBox

        ' The file name extensions served, with the dot, as editcontent passes them; the first is the default.
        Private Shared ReadOnly TextExtensions As String() = {".txt"}

        Public Overrides Sub LoadEntry()
            If Entry Is Nothing Then Exit Sub
            Using reader As New StreamReader(StorageProvider.Instance(Entry.PortalId).RetrieveFile(Entry), New UTF8Encoding(False), True)
                txtContent.Text = reader.ReadToEnd()
                ' Kept for the postback that saves.
                ViewState("CodePage") = reader.CurrentEncoding.CodePage
                ViewState("Preamble") = reader.CurrentEncoding.GetPreamble()
            End Using
        End Sub

        Public Overrides Function GetContent() As Stream
            Dim encoding As Encoding = New UTF8Encoding(False)
            If ViewState("CodePage") IsNot Nothing Then encoding = Encoding.GetEncoding(CInt(ViewState("CodePage")))
            Dim content As New MemoryStream
            Dim preamble As Byte() = CType(ViewState("Preamble"), Byte())
            If preamble IsNot Nothing Then content.Write(preamble, 0, preamble.Length)
            Dim text As Byte() = encoding.GetBytes(txtContent.Text)
            content.Write(text, 0, text.Length)
            content.Seek(0, SeekOrigin.Begin)
            Return content
        End Function

        Public Overrides Function IsExtensionValid(extension As String) As Boolean
            Return Array.IndexOf(TextExtensions, extension.ToLower()) > -1
        End Function

        Public Overrides Function DefaultExtension() As String
            Return TextExtensions(0)
        End Function

    End Class

End Namespace
