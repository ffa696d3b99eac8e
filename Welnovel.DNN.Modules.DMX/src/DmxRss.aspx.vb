' Serves an RSS 2.0 feed of document entries for one module instance. Init reads the portal, tab,
' module and locale from request parameters. Render replaces normal page output with XML and
' writes channel content only when all three ids are supplied and the module's settings enable
' RSS. It then sets the link prefix, base URL, portal and attribute map in fields, and streams
' matching entries through WriteItem, which reads those fields and so must run after they are set.
' Errors while reading entries are logged and swallowed, so the closing elements are still
' written.
#Region " Namespaces "

Imports System.Web.UI
Imports System.Xml

Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Services.Thumbnails
Imports Welnovel.DNN.Modules.DMX.UI

Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization

#End Region

Public Class DmxRss
    Inherits PageBase

#Region " Private Members "

    ''' <summary>
    ''' -1 marks an id that was not supplied; Render checks all three ids against -1 before writing
    ''' any channel content.
    ''' </summary>
    Private _portalId As Integer = -1
    Private _tabId As Integer = -1
    Private _moduleId As Integer = -1
    ''' <summary>
    ''' Defaults to the current thread culture unless a Locale parameter replaces it.
    ''' </summary>
    Private _locale As String = System.Threading.Thread.CurrentThread.CurrentCulture.Name
    Private _defaultDMXUrl As String = ""
    Private _baseUrl As String = ""
    Private _psettings As Common.Settings.PortalSettings
    Private _portal As PortalInfo
    ''' <summary>
    ''' The prefix and namespace for the feed's custom elements, declared on the channel element in
    ''' Render.
    ''' </summary>
    Const nsPre As String = "dmx"
    Const nsFull As String = "http://www.docfeeds.example/dmx"

    ''' <summary>
    ''' Maps each attribute key, used as a column name in the entry reader, to its display name;
    ''' filled in Render and read in WriteItem.
    ''' </summary>
    Private _attributeKeys As Dictionary(Of String, String)

#End Region

#Region " Event Handlers "

    Private Sub Rss_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init

        ' Read during Init so the ids are ready before Render runs.
        Request.Params.ReadValue("PortalId", _portalId)
        Request.Params.ReadValue("TabId", _tabId)
        Request.Params.ReadValue("ModuleId", _moduleId)
        Request.Params.ReadValue("Locale", _locale)

    End Sub

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)

        ' Wrapping the page's writer sends the XML straight to the response in place of normal
        ' page markup.
        Dim w = New XmlTextWriter(writer)

        w.Formatting = Formatting.Indented
        w.WriteStartDocument()
        w.WriteStartElement("rss")
        w.WriteAttributeString("version", "2.0")
        w.WriteStartElement("channel")
        w.WriteAttributeString("xmlns", nsPre, Nothing, nsFull)

        ' When any id is missing, the output is an empty rss and channel pair.
        If (_moduleId <> -1) And (_tabId <> -1) And (_portalId <> -1) Then

            Dim mSettings = ModuleSettings.GetModuleSettings(_moduleId)

            _psettings = Common.Settings.PortalSettings.GetPortalSettings(_portalId)
            _portal = New PortalController().GetPortal(_portalId)

            If mSettings.RssEnabled = True Then

                _defaultDMXUrl = Urls.ResolveServerUrl(DotNetNuke.Common.Globals.NavigateURL(_psettings.DefaultDMXTabId))
                _baseUrl = Urls.ResolveServerUrl("~/foo.bar")

                _baseUrl = Left(_baseUrl, _baseUrl.LastIndexOf("/") + 1)

                Dim moduleInfo = New ModuleController().GetModule(_moduleId, _tabId)


                Dim title = ""

                If (moduleInfo IsNot Nothing) Then

                    title = moduleInfo.ModuleTitle

                End If

                w.WriteElementString("title", title)
                w.WriteElementString("copyright", _portal.FooterText)
                w.WriteElementString("link", _defaultDMXUrl)
                w.WriteElementString("language", _locale)
                w.WriteElementString("description", "Document Exchange Feed")

                If _defaultDMXUrl.IndexOf("?") > 0 Then
                    _defaultDMXUrl &= "&"
                Else
                    _defaultDMXUrl &= "?"
                End If

                If mSettings.RssDownloadLinks Then
                    _defaultDMXUrl &= "Command=Core_Download&"
                End If

                ' The prefix now ends in "EntryId=", so WriteItem only appends the id, e.g.
                ' "...?Command=Core_Download&EntryId=42".
                _defaultDMXUrl &= "EntryId="

                _attributeKeys = New Dictionary(Of String, String)

                Using ir = DataProvider.Instance().GetAttributesByPortal(_portalId, _locale)

                    While ir.Read()

                        ' A duplicate key makes Add throw, and this loop sits outside the Try
                        ' below, so such an error is not logged here.
                        _attributeKeys.Add(AttributesController.GetAttributeKey(ir), Globals.GetAString(ir("AttributeName")))

                    End While

                End Using

                Dim count As Integer = 0
                ' With RssMaxAge 7, only entries modified in the last seven days are written; with
                ' 0 the cutoff is the current time.
                Dim cutOffDate As Date = Now.AddDays(-1 * mSettings.RssMaxAge)

                Try

                    ' -1 means all entries under the root; otherwise entries of one category are
                    ' read. Only the portal-wide query gets "WHERE " prepended to the row filter.
                    If mSettings.RssCategoryId = -1 Then

                        Using ir = DataProvider.Instance().GetEntriesByPortal(_portalId, User.UserID, False, mSettings.RootId, False, True, True, True, True, False, _locale, "WHERE " & mSettings.RssRowFilter, mSettings.RssSortOrder)
                            While ir.Read()

                                ' The age test runs per row, and count rises only for written
                                ' items, so RssNumberOfItems of 10 stops the loop after the tenth
                                ' written item.
                                If CType(ir("LastModified"), Date) > cutOffDate Then
                                    count += 1
                                    WriteItem(w, ir)
                                    If count >= mSettings.RssNumberOfItems Then
                                        Exit While
                                    End If
                                End If
                            End While
                        End Using

                    Else

                        Using ir = DataProvider.Instance().GetEntriesByPortalAndCategory(_portalId, mSettings.RssCategoryId, User.UserID, False, mSettings.RootId, False, True, True, True, True, False, _locale, mSettings.RssRowFilter, mSettings.RssSortOrder)
                            While ir.Read()
                                If CType(ir("LastModified"), Date) > cutOffDate Then
                                    count += 1
                                    WriteItem(w, ir)
                                    If count >= mSettings.RssNumberOfItems Then
                                        Exit While
                                    End If
                                End If

                            End While
                        End Using

                    End If

                Catch ex As Exception
                    ' Items already written remain in the output, and execution continues to the
                    ' closing elements.
                    Exceptions.LogException(ex)
                End Try

            End If
        End If
        ' Closes channel, then rss.
        w.WriteEndElement()
        w.WriteEndElement()

        w.Flush()
        w.Close()

    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Writes the reader's current row as one item: standard RSS elements first, then categories
    ''' from a query per entry, then dmx elements, then one element for each attribute with a
    ''' non-empty value.
    ''' </summary>
    Private Sub WriteItem(ByRef writer As XmlTextWriter, ByVal ir As IDataReader)

        Dim entryId As Integer = CType(ir("EntryId"), Integer)
        Dim etype As String = CType(ir("EntryType"), String)

        writer.WriteStartElement("item")
        writer.WriteElementString("title", Globals.GetAString(ir("Title")))
        writer.WriteElementString("description", Globals.GetAString(ir("Remarks")))
        ' The link and the guid both use the same entry URL.
        writer.WriteElementString("link", _defaultDMXUrl & entryId.ToString())
        writer.WriteElementString("author", _portal.Email)
        writer.WriteElementString("guid", _defaultDMXUrl & entryId.ToString())
        ' Converted to UTC and formatted with "r", the RFC 1123 pattern RSS expects.
        writer.WriteElementString("pubDate", Globals.GetADate(ir("LastModified")).ToUniversalTime().ToString("r"))

        Using irc = DataProvider.Instance().GetCategoriesByEntry(PortalSettings.PortalId, entryId, "")

            While irc.Read()
                writer.WriteElementString("category", Globals.GetAString(irc("CategoryName")))
            End While

        End Using

        writer.WriteElementString(nsPre, "Author", Nothing, Globals.GetAString(ir("Author")))
        writer.WriteElementString(nsPre, "CollectionId", Nothing, CType(ir("CollectionId"), String))
        ' The "u" format is sortable but applied here without a UTC conversion.
        writer.WriteElementString(nsPre, "Created", Nothing, Globals.GetADate(ir("Created")).ToString("u"))
        writer.WriteElementString(nsPre, "LastModified", Nothing, Globals.GetADate(ir("LastModified")).ToString("u"))

        ' The Entry column is written only for entry types starting with "Hyperlink".
        If etype.StartsWith("Hyperlink") Then

            writer.WriteElementString(nsPre, "Entry", Nothing, CType(ir("Entry"), String))

        End If

        writer.WriteElementString(nsPre, "EntryId", Nothing, entryId.ToString())
        writer.WriteElementString(nsPre, "EntryType", Nothing, etype)

        writer.WriteElementString(nsPre, "FileSize", Nothing, Globals.GetAnInteger(ir("FileSize")).ToString())
        writer.WriteElementString(nsPre, "Keywords", Nothing, Globals.GetAString(ir("Keywords")))
        writer.WriteElementString(nsPre, "OriginalFileName", Nothing, Globals.GetAString(ir("OriginalFileName")))
        writer.WriteElementString(nsPre, "Version", Nothing, Globals.GetAString(ir("Version")))
        writer.WriteElementString(nsPre, "FolderTitle", Nothing, Globals.GetAString(ir("FolderTitle")))

        writer.WriteElementString(nsPre, "Icon16", Nothing, _baseUrl & Globals.GetAString(ir("Icon16")))
        writer.WriteElementString(nsPre, "Thumbnail", Nothing, ThumbnailController.GetThumbnailUrl(Globals.GetAnInteger(ir("PortalId")), Globals.GetAString(ir("Thumbnail"))))

        For Each attributeKey In _attributeKeys.Keys

            Try
                ' If the entry reader has no column for this key, the read throws, and the empty
                ' Catch skips to the next attribute.
                Dim attribValue = Globals.GetAString(ir(attributeKey))

                If attribValue <> "" Then

                    ' Each element is named by the attribute key in the dmx namespace, with a
                    ' dmx:name attribute holding the display name.
                    writer.WriteStartElement(nsPre, attributeKey, Nothing)
                    writer.WriteAttributeString(nsPre, "name", Nothing, _attributeKeys(attributeKey))
                    writer.WriteValue(attribValue)
                    writer.WriteEndElement()

                End If

            Catch ex As Exception
            End Try
        Next

        writer.WriteEndElement()

    End Sub

#End Region

End Class
