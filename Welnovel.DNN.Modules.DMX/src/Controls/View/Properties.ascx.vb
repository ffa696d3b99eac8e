Imports System.Web
Imports System.Web.UI.WebControls
Imports DotNetNuke.Entities.Users
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes

Namespace Controls

    ''' <summary>
    ''' The properties of an entry, shown in the views' dialog ("properties" mode): its core fields
    ''' (names from Properties.ascx.resx beside it, e.g. "Author.Text", else the field's name) and
    ''' its custom attributes, as name and HTML-encoded value.
    ''' </summary>
    Public Class Properties
        Inherits UI.ViewerBase

        Protected WithEvents rpProperties As Repeater

        Public Overrides ReadOnly Property PreferredWidth As Integer
            Get
                Return 500
            End Get
        End Property

        Public Overrides ReadOnly Property PreferredHeight As Integer
            Get
                Return 400
            End Get
        End Property

        Public Overrides Sub LoadMe()
            ' Labels are looked up in the Properties resource file in the local resource folder
            ' beside this control, and the add helper below reads from it.
            LocalResourceFile = TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/Properties"
            Const sharedResources As String = "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"
            Dim rows As New List(Of KeyValuePair(Of String, String))
            ' Looks up a label by name and falls back to the name itself when the lookup returns
            ' empty, so a missing "Author" key shows "Author". Both the label and the value are
            ' HTML-encoded.
            Dim add = Sub(name As String, value As String)
                          Dim label As String = DotNetNuke.Services.Localization.Localization.GetString(name, LocalResourceFile)
                          rows.Add(New KeyValuePair(Of String, String)(HttpUtility.HtmlEncode(If(label = "", name, label)), HttpUtility.HtmlEncode(value)))
                      End Sub
            ' Without an entry, rows stays empty and the repeater is still bound, so it shows no
            ' items.
            If Entry IsNot Nothing Then
                ' Entry type names come from the shared resource file, and the raw type is used
                ' below when no name is found.
                Dim entryType As String = DotNetNuke.Services.Localization.Localization.GetString(Entry.EntryType, sharedResources)
                Dim owner As UserInfo = UserController.GetUserById(PortalId, Entry.Owner)
                add("Title", Entry.Title)
                add("EntryType", If(entryType = "", Entry.EntryType, entryType))
                ' Only files add the name, size and version, and only hyperlinks add the Url;
                ' other entry types get neither.
                If Entry.IsFile Then
                    add("OriginalFileName", Entry.OriginalFileName)
                    ' N0 gives group separators and no decimals, so 1234567 becomes "1,234,567"
                    ' under en-US.
                    add("FileSize", Entry.FileSize.ToString("N0"))
                    add("Version", Entry.Version.ToString)
                ElseIf Entry.IsHyperlink Then
                    add("Url", Entry.Entry)
                End If
                add("Author", Entry.Author)
                add("Keywords", Entry.Keywords)
                ' A user id that finds no user gives an empty Owner value.
                add("Owner", If(owner Is Nothing, "", owner.DisplayName))
                add("Created", Entry.Created.ToString("g"))
                add("LastModified", Entry.LastModified.ToString("g"))
                add("Remarks", Entry.Remarks)
                ' Attribute names are shown as stored, without localization.
                If Entry.CustomAttributes IsNot Nothing Then
                    For Each attribute As EntryAttributeInfo In Entry.CustomAttributes
                        rows.Add(New KeyValuePair(Of String, String)(HttpUtility.HtmlEncode(attribute.Attribute.AttributeName), HttpUtility.HtmlEncode(attribute.Value)))
                    Next
                End If
            End If
            ' Rows bind in the order they were added: core fields first, then custom attributes.
            rpProperties.DataSource = rows
            rpProperties.DataBind()
        End Sub

    End Class

End Namespace
