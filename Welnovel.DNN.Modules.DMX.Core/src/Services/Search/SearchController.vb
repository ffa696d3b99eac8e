' Runs entry searches and serves their stored results, and rebuilds the full-text index in pages.
' Search clears the rows stored for a search id. It splits quoted phrases joined by "and" or "or"
' into recursive child searches. Terms on the "contents" field go to the full-text SearchProvider
' and the other terms go to the database provider. LimitSearch then filters the stored hits.
' GetSearchResults and the grid read those rows back by the same id, which SearchId builds from
' the date and the session. RunCode reindexes one page of entries per request and writes a page
' refresh that requests the next page or portal.
#Region " Namespaces "

Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Threading
Imports System.Web
Imports System.Web.UI.WebControls

Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Search.IFilter

Imports ComponentArt.Web.UI

Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization

#End Region

Namespace Services.Search

    Public Class SearchController
        Implements Welnovel.DNN.Modules.DMX.UI.IContentProvider
        Implements Welnovel.DNN.Modules.DMX.Services.Scripts.IRunScript

#Region " Public Methods "

        ''' <summary>
        ''' Uses collection 0 and turns on all three filters: last version only, hide deleted,
        ''' approved only.
        ''' </summary>
        Public Shared Sub Search(ByVal PortalId As Integer, ByVal Locale As String, ByVal SearchId As String, ByVal SearchTerms As List(Of SearchTerm), _
            ByVal InclusiveJoin As Boolean)
            SearchController.Search(PortalId, Locale, SearchId, SearchTerms, InclusiveJoin, 0, True, True, True)
        End Sub


        ''' <summary>
        ''' Takes the locale from the current thread's culture name. It then goes through the same
        ''' defaults as the next overload: CategoryId -1 and MaxSearchResults from the portal's
        ''' settings.
        ''' </summary>
        Public Shared Sub Search(ByVal PortalId As Integer, ByVal SearchId As String, ByVal SearchTerms As List(Of SearchTerm), _
       ByVal InclusiveJoin As Boolean, ByVal CollectionId As Integer, ByVal OnlyLastVersion As Boolean, ByVal HideDeleted As Boolean, ByVal OnlyApproved As Boolean)
            SearchController.Search(PortalId, System.Threading.Thread.CurrentThread.CurrentCulture.Name, SearchId, SearchTerms, InclusiveJoin, CollectionId, -1, OnlyLastVersion, HideDeleted, OnlyApproved, Common.Settings.PortalSettings.GetPortalSettings(PortalId).MaxSearchResults)
        End Sub

        ''' <summary>
        ''' Fills in CategoryId as -1 and takes MaxSearchResults from the portal's settings. Phrase
        ''' splitting in the full overload calls back into this one.
        ''' </summary>
        Public Shared Sub Search(ByVal PortalId As Integer, ByVal Locale As String, ByVal SearchId As String, ByVal SearchTerms As List(Of SearchTerm), _
            ByVal InclusiveJoin As Boolean, ByVal CollectionId As Integer, ByVal OnlyLastVersion As Boolean, ByVal HideDeleted As Boolean, ByVal OnlyApproved As Boolean)
            SearchController.Search(PortalId, Locale, SearchId, SearchTerms, InclusiveJoin, CollectionId, -1, OnlyLastVersion, HideDeleted, OnlyApproved, Common.Settings.PortalSettings.GetPortalSettings(PortalId).MaxSearchResults)
        End Sub


        ''' <summary>
        ''' Results build up in the data store under SearchId rather than being returned. Terms go
        ''' through four stages: cleaning, phrase splitting, routing by field, and a final limit by
        ''' hit count and filters.
        ''' </summary>
        Public Shared Sub Search(ByVal PortalId As Integer, ByVal Locale As String, ByVal SearchId As String, ByVal SearchTerms As List(Of SearchTerm), _
             ByVal InclusiveJoin As Boolean, ByVal CollectionId As Integer, ByVal CategoryId As Integer, ByVal OnlyLastVersion As Boolean, ByVal HideDeleted As Boolean, ByVal OnlyApproved As Boolean, ByVal MaxSearchResults As Integer)

            ' Clears the stored results for this id first, so rows from an earlier run do not mix
            ' into this one.
            Data.DataProvider.Instance().ClearOldSearchResults(SearchId)
            Dim sterms As New List(Of SearchTerm)
            Dim i As Integer = 0
            ' Alternation for the regex operator group. The English words are always present, so
            ' "and" and "or" work in every locale.
            Dim operators As String = "and|or"
            Dim andString As String = ""
            Dim orString As String = ""

            ' For other locales, the localized And and Or words are lowercased and appended. A
            ' word is skipped when empty or equal to the English one, which would duplicate it.
            ' For example, a resource value "x" for And gives "and|or|x".
            If Locale <> "en-US" Then
                andString = DotNetNuke.Services.Localization.Localization.GetString("And", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources").ToLower
                orString = DotNetNuke.Services.Localization.Localization.GetString("Or", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources").ToLower


                If andString <> "" AndAlso andString <> "and" Then
                    operators &= "|" & andString
                End If

                If orString <> "" AndAlso orString <> "or" Then
                    operators &= "|" & orString
                End If
            End If

            ' The (?i) prefix makes operators match in any case. The operator needs whitespace on
            ' both sides, so "brand" or "order" do not split. Each side is either a quoted string
            ' or a run without quotes. The first group is greedy, so 'a and b or c' splits at the
            ' last operator: first "a and b", operator "or", second "c". For '"annual report" or
            ' budget' the first group is '"annual report"' and the second is 'budget'.
            Dim pattern As String = "(?i)(?<first>[^""]*|""[^""]*"")\s+(?<operator>" & operators & ")\s+(?<second>""[^""]*""|[^""]*)(?-i)"

            For Each st As SearchTerm In SearchTerms
                i += 1
                ' The cleaned, trimmed text is written back into the caller's SearchTerm object.
                ' Terms that end up empty are skipped entirely and do not count toward minHits.
                st.SearchString = Common.Globals.FormatRemoveSQL(st.SearchString).Trim()
                If Not String.IsNullOrEmpty(st.SearchString) Then
                    ' Only Phrase terms are checked for an operator. Other inclusion types go
                    ' straight to the search list.
                    If st.Inclusion = IncludeType.Phrase Then
                        Dim match As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(st.SearchString, pattern)
                        If match.Success Then
                            ' The child search stores its results under the caller's SearchId.
                            Dim newSearchId As String = SearchId
                            Dim childSearchTerms As List(Of SearchTerm) = New List(Of SearchTerm)
                            Dim childInclusive As Boolean = True
                            ' An "or" operator, in English or the localized word, makes the child
                            ' search match any half. "and" and every other operator make it
                            ' require both halves.
                            If match.Groups("operator").Value.ToLower = "or" Or match.Groups("operator").Value.ToLower = orString Then
                                childInclusive = False
                            End If
                            ' Trim removes the surrounding quotes, so a quoted half is searched as
                            ' plain text. Both halves are clones of the original term, produced by
                            ' its Clone method from each half's text.
                            childSearchTerms.Add(st.Clone(match.Groups("first").Value.Trim(""""c)))
                            childSearchTerms.Add(st.Clone(match.Groups("second").Value.Trim(""""c)))
                            ' This goes through the overload that takes CategoryId as -1 and reads
                            ' MaxSearchResults from portal settings, so the caller's CategoryId
                            ' and MaxSearchResults are not passed to the child search. The child's
                            ' results, stored under SearchId, are kept by the LimitSearch below.
                            Search(PortalId, Locale, newSearchId, childSearchTerms, childInclusive, CollectionId, OnlyLastVersion, HideDeleted, OnlyApproved)
                        Else
                            ' A phrase with no operator is searched as an exact match of the whole
                            ' string.
                            st.Inclusion = IncludeType.Exact
                            sterms.Add(st)
                        End If
                    Else
                        sterms.Add(st)
                    End If
                End If
            Next

            Dim databaseTerms As New List(Of SearchTerm)

            ' Routing is by field name. "contents", the value SearchTerms offers for file
            ' contents, goes to the full-text provider for this portal. Every other field,
            ' including attribute keys, is searched in the database.
            For Each st As SearchTerm In sterms
                If st.Field = "contents" Then
                    ' The full-text provider searches one term at a time, and each term's results
                    ' are added under SearchId straight away.
                    Data.DataProvider.Instance().SearchAddResults(PortalId, SearchId, SearchProvider.Instance(PortalId).Search(PortalId, SearchId, st))
                Else
                    databaseTerms.Add(st)
                End If
            Next

            ' SearchResultsClean runs after the full-text stage and again after the database
            ' stage, so each batch of added rows is processed before the next step.
            Data.DataProvider.Instance().SearchResultsClean(SearchId)

            ' The database search is skipped when every term was a contents term. InclusiveJoin is
            ' passed through so the provider can combine the terms.
            If databaseTerms.Count > 0 Then
                Data.DataProvider.Instance().Search(PortalId, Locale, SearchId, databaseTerms, InclusiveJoin)
                Data.DataProvider.Instance().SearchResultsClean(SearchId)
            End If

            'remove all results that did not get selected for all search terms in case we want them to match all search criteria
            Dim minHits As Integer = 1
            ' This count covers only the terms searched here, leaving out empty ones and phrases
            ' handed to a child search.
            If InclusiveJoin AndAlso sterms.Count > 0 Then minHits = sterms.Count
            ' Worked example: an inclusive search with a title term and a contents term gives
            ' minHits 2. Only entries found by both terms survive. With InclusiveJoin False, one
            ' hit is enough. Collection, category, version, deletion and approval filters, and the
            ' result cap, are all applied in this same call.
            Data.DataProvider.Instance().LimitSearch(PortalId, SearchId, CollectionId, CategoryId, OnlyLastVersion, HideDeleted, OnlyApproved, minHits, MaxSearchResults)
        End Sub


        ''' <summary>
        ''' Builds the field choices for a search form. Each item's text is a label in the given
        ''' locale and its value is the field key that becomes SearchTerm.Field. Six built-in fields
        ''' come first, including "contents" for full-text search. Then each attribute defined for
        ''' the portal is added.
        ''' </summary>
        Public Shared Function SearchTerms(ByVal PortalId As Integer, ByVal Locale As String) As ListItemCollection
            Dim configure As New ListItemCollection
            configure.Add(New ListItem(DotNetNuke.Services.Localization.Localization.GetString("title.Searchterm", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources", Locale), "title"))
            configure.Add(New ListItem(DotNetNuke.Services.Localization.Localization.GetString("contents.Searchterm", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources", Locale), "contents"))
            configure.Add(New ListItem(DotNetNuke.Services.Localization.Localization.GetString("author.Searchterm", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources", Locale), "author"))
            configure.Add(New ListItem(DotNetNuke.Services.Localization.Localization.GetString("keywords.Searchterm", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources", Locale), "keywords"))
            configure.Add(New ListItem(DotNetNuke.Services.Localization.Localization.GetString("remarks.Searchterm", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources", Locale), "remarks"))
            configure.Add(New ListItem(DotNetNuke.Services.Localization.Localization.GetString("originalfilename.Searchterm", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources", Locale), "originalfilename"))
            Using dr As IDataReader = DataProvider.Instance.GetAttributesByPortal(PortalId, Locale)
                If dr IsNot Nothing Then
                    Do While dr.Read
                        Try
                            ' A row that fails to convert or look up is skipped by the empty
                            ' Catch. The remaining attributes are still listed.
                            Dim AttributeId As Integer = CInt(dr("AttributeId"))
                            Dim AttributeKey As String = Entities.Attributes.AttributesController.GetAttributeKey(dr)
                            Dim Name As String = CStr(dr("AttributeName"))
                            Dim ResourceKey As String = Common.Globals.GetAString(dr("ResourceFile"))
                            ' With no resource file, the stored AttributeName is shown as is.
                            ' Otherwise the label is looked up by the attribute key in that
                            ' resource file.
                            If ResourceKey <> "" Then
                                Name = DotNetNuke.Services.Localization.Localization.GetString(AttributeKey, ResourceKey, Locale)
                            End If
                            configure.Add(New ListItem(Name, AttributeKey))
                        Catch ex As Exception
                        End Try
                    Loop
                End If
            End Using
            Return configure
        End Function




        ''' <summary>
        ''' Returns only the entry ids, in the order the provider's reader returns them for the
        ''' given Sort. Filtering by user, permission key, locale and category happens in the
        ''' provider.
        ''' </summary>
        Public Shared Function GetSearchResultsEntryIdList(ByVal PortalId As Integer, ByVal User As DMXUser, _
                                             ByVal PermissionKey As String, ByVal SearchId As String, ByVal Locale As String, _
                                             ByVal CategoryId As Integer, ByVal Sort As String) As List(Of Integer)
            Dim entryIdList As New List(Of Integer)
            Using dr As IDataReader = DataProvider.Instance.GetSearchResults(PortalId, User, PermissionKey, SearchId, Locale, CategoryId, Sort)
                Do While dr.Read
                    entryIdList.Add(CInt(dr("EntryId")))
                Loop
            End Using
            Return entryIdList
        End Function

        ''' <summary>
        ''' Builds full result objects with permissions and custom attributes for each row. The loop
        ''' has already called Read, so the fill must not read again or close the reader. The Using
        ''' block closes it.
        ''' </summary>
        Public Shared Function GetSearchResults(ByVal PortalId As Integer, ByVal User As DMXUser, _
                                             ByVal PermissionKey As String, ByVal SearchId As String, ByVal Locale As String, _
                                             ByVal CategoryId As Integer, ByVal Sort As String) As List(Of SearchResultEntryInfo)
            Dim results As New List(Of SearchResultEntryInfo)
            Using dr As IDataReader = DataProvider.Instance.GetSearchResults(PortalId, User, PermissionKey, SearchId, Locale, CategoryId, Sort)
                Do While dr.Read
                    results.Add(FillSearchResultEntryInfo(dr, True, True, False, False))
                Loop
            End Using
            Return results
        End Function

        ''' <summary>
        ''' Paged form. StartRowIndex and MaximumRows go to the provider, which sets TotalRecs
        ''' through ByRef so callers can build a pager.
        ''' </summary>
        Public Shared Function GetSearchResults(ByVal PortalId As Integer, ByVal User As DMXUser, _
                                      ByVal PermissionKey As String, ByVal SearchId As String, ByVal Locale As String, _
                                      ByVal CategoryId As Integer, ByVal Sort As String, _
                                      ByVal StartRowIndex As Integer, ByVal MaximumRows As Integer, ByRef TotalRecs As Integer) As List(Of SearchResultEntryInfo)
            Dim results As New List(Of SearchResultEntryInfo)
            Using dr As IDataReader = DataProvider.Instance.GetSearchResults(PortalId, User, PermissionKey, SearchId, Locale, CategoryId, Sort, StartRowIndex, MaximumRows, TotalRecs)
                Do While dr.Read
                    results.Add(FillSearchResultEntryInfo(dr, True, True, False, False))
                Loop
            End Using
            Return results
        End Function


        ''' <summary>
        ''' The id is the date in yyyyMMdd form followed by the session id. Every search in one
        ''' session on one day shares an id, so a new search replaces the previous results. A
        ''' session that spans midnight gets a new id. It needs a current HTTP request with session
        ''' state.
        ''' </summary>
        Public Shared Function SearchId() As String
            Return (System.DateTime.Now.ToString("yyyyMMdd") & HttpContext.Current.Session.SessionID)
        End Function

        ''' <summary>
        ''' Returns True when IFilter succeeds. Otherwise, for files whose original name ends in
        ''' .pdf, it tries SyncFusion and then iTextSharp. It returns False with a message only when
        ''' no text was obtained. If IFilter reports failure but leaves text in returnedContents,
        ''' the result is still True.
        ''' </summary>
        Public Shared Function TryGetContents(ByVal entry As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo, ByVal filePath As String, ByRef returnedContents As String, ByRef errorMessage As String) As Boolean
            If (IFilterController.TryGetContents(entry, filePath, returnedContents, errorMessage)) Then
                Return True
            Else
                '' special handling for pdf files when not able to read them with ifilter
                If System.IO.Path.GetExtension(entry.OriginalFileName).ToLower = ".pdf" Then

                    ''Try using syncfusion library
                    Try
                        ' Any exception from SyncFusion is ignored so that the iTextSharp attempt
                        ' can still run.
                        returnedContents = SyncFusionController.GetText(filePath)
                    Catch ex As Exception
                    End Try
                    ''Try using itextsharp library if available
                    If String.IsNullOrEmpty(returnedContents) AndAlso System.IO.File.Exists(DotNetNuke.Common.Globals.ApplicationMapPath & "/bin/itextsharp.dll") Then
                        ' This is tried only when SyncFusion produced no text and the iTextSharp
                        ' assembly file exists in the application's bin folder.
                        returnedContents = ITextSharpController.GetText(filePath)
                    End If
                End If
                If String.IsNullOrEmpty(returnedContents) Then
                    ' Replaces any message left by IFilter.
                    errorMessage = "Could not parse any text out of " & entry.OriginalFileName
                    Return (False)
                End If
            End If
            Return (True)
        End Function

        ''' <summary>
        ''' The search results node gets no child nodes from this provider, so the method adds
        ''' nothing to the tree.
        ''' </summary>
        Public Sub AddContentsToTreeNode(ByRef Portal As PortalSettings, ByVal TabId As Integer, ByVal ModuleId As Integer, ByRef ModuleSettings As Common.Settings.ModuleSettings, ByVal User As Security.DMXUser, ByVal UserIsAdmin As Boolean, ByVal ParentId As String, ByRef parentTree As ComponentArt.Web.UI.TreeView, ByRef parentNode As ComponentArt.Web.UI.TreeViewNode, ByRef selectedNodeChain As System.Collections.Hashtable) Implements UI.IContentProvider.AddContentsToTreeNode

        End Sub

        ''' <summary>
        ''' Reads the current session's results with VIEW permission, in the thread's culture, for
        ''' all categories (-1). The provider sorts by hits, rank and title, and the DataView then
        ''' re-sorts by Rank descending. Any exception is logged and the grid gets Nothing.
        ''' </summary>
        Public Function GetGridContents(ByRef Portal As PortalSettings, ByVal TabId As Integer, ByVal ModuleId As Integer, ByRef ModuleSettings As Common.Settings.ModuleSettings, ByVal User As Security.DMXUser, ByVal UserIsAdmin As Boolean, ByVal NodeId As String) As Object Implements UI.IContentProvider.GetGridContents
            Try
                Return New DataView(DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(Data.DataProvider.Instance().GetSearchResults(Portal.PortalId, User, DefaultPermissionTypes.VIEW, SearchController.SearchId(), Thread.CurrentThread.CurrentCulture.Name, -1, "sr.Hits DESC, sr.Rank DESC, e.Title")), "", "Rank DESC", DataViewRowState.CurrentRows)
            Catch ex As Exception
                Exceptions.LogException(ex)
                Return (Nothing)
            End Try
        End Function

        ''' <summary>
        ''' Returns an empty list unless the module shows the search button. The single root node is
        ''' disabled and cannot be dragged or dropped onto. Its ID "searchresults" identifies it as
        ''' this provider's node.
        ''' </summary>
        Public Function GetRootNodes(ByRef Portal As PortalSettings, ByVal TabId As Integer, ByVal ModuleId As Integer, ByVal RootId As Integer, ByRef ModuleSettings As Common.Settings.ModuleSettings, ByVal User As Security.DMXUser, ByVal UserIsAdmin As Boolean) As System.Collections.Generic.List(Of ComponentArt.Web.UI.TreeViewNode) Implements UI.IContentProvider.GetRootNodes
            Dim rootnodes As New List(Of TreeViewNode)
            If ModuleSettings.ShowSearchButton Then
                Dim RootNode As New TreeViewNode
                RootNode.Text = DotNetNuke.Services.Localization.Localization.GetString("SearchResults", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                RootNode.ImageUrl = "spacer.gif"
                RootNode.RowCssClass = "TreeNode " & "" & "dmxicon-is-zoom_16-png"
                RootNode.Expanded = True
                RootNode.Enabled = False
                RootNode.ID = "searchresults"
                RootNode.DraggingEnabled = False
                RootNode.DroppingEnabled = False
                rootnodes.Add(RootNode)
            End If
            Return (rootnodes)
        End Function

        ''' <summary>
        ''' Handles "reindexportal" for the given portal and "reindexinstallation" for every portal,
        ''' one page of entries per request. Each request writes progress and, when more work
        ''' remains, a script that loads the next page's URL. Other commands do nothing.
        ''' </summary>
        Public Sub RunCode(ByRef portalSettings As PortalSettings, ByRef output As HttpResponse, _
                               ByVal parameters As System.Collections.Specialized.NameValueCollection) Implements Scripts.IRunScript.RunCode
            Dim command As String = parameters("Command").ToLower
            Select Case command
                Case "reindexportal", "reindexinstallation"
                    If command = "reindexportal" Then
                        ' StartRec starts at 1 and PageSize at 25, and ReadValue may replace
                        ' either from the parameters.
                        Dim startRec As Integer = 1
                        parameters.ReadValue("StartRec", startRec)
                        UI.Utilities.WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Start Record: {0}", startRec)

                        Dim pageSize As Integer = 25
                        parameters.ReadValue("PageSize", pageSize)
                        UI.Utilities.WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Page Size: {0}", pageSize)

                        UI.Utilities.WriteFeedbackLine(output, 2, "Reindexing Portal " & portalSettings.PortalName)
                        Dim provider As SearchProvider = SearchProvider.Instance(portalSettings.PortalId)
                        'only clear first big index of page
                        If startRec = 1 Then
                            ' The portal's index is wiped only on the first page. Later pages add
                            ' to what earlier requests indexed.
                            provider.ClearPortalIndex(portalSettings.PortalId)
                        End If

                        Dim entries As List(Of EntryInfo) = EntriesController.GetEntriesByPortal(portalSettings.PortalId, True, pageSize, startRec)
                        For Each entry As EntryInfo In entries
                            UI.Utilities.WriteFeedback(output, 3, "Reindex " & entry.Title & " (EntryId " & entry.EntryId & ")")
                            Try
                                ' A failure on one entry is reported and the rest of the page is
                                ' still indexed.
                                provider.AddDocument(entry)
                                UI.Utilities.WriteSuccessError(output, True)
                            Catch ex As Exception
                                UI.Utilities.WriteSuccessError(output, False)
                            End Try
                        Next
                        ' A full page means more entries may follow, so the next request starts
                        ' one page later. For example, StartRec 26 with PageSize 25 gives 51. If
                        ' the last page is exactly full, one more request finds no entries and the
                        ' chain stops.
                        If Not output Is Nothing AndAlso entries.Count = pageSize Then
                            Dim sUrl As String = DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/RunScriptExecute.aspx") & _
                                String.Format("?StartRec={0}", startRec + pageSize)

                            ' Every other query-string key, such as the command and page size, is
                            ' URL-encoded and carried to the next request. StartRec is left out
                            ' because the new value was already added.
                            For Each key As String In HttpContext.Current.Request.QueryString.AllKeys
                                Select Case key.ToLower()
                                    Case "startrec"
                                        'Do Nothing
                                    Case Else
                                        sUrl &= "&" & HttpUtility.UrlEncode(key) & "=" & HttpUtility.UrlEncode(HttpContext.Current.Request.QueryString(key))
                                End Select
                            Next
                            UI.Utilities.WriteFeedbackLine(output, 2, "<b>This page will refresh. Please dont't close the browser</b>")
                            UI.Utilities.WriteJSRefreshPage(output, 500, sUrl)
                        End If
                    Else
                        ' Works through portals one at a time. The first request has no StartRec
                        ' and starts at record 1 of the first portal. Later requests carry
                        ' PortalId and StartRec in the URL built below.
                        UI.Utilities.WriteFeedbackLine(output, 2, "Reindexing All Portals")
                        Dim portalId As Integer = -1
                        Dim startRec As Integer = -1
                        parameters.ReadValue("StartRec", startRec)
                        If startRec = -1 Then
                            startRec = 1
                            portalId = CType(New PortalController().GetPortals()(0), PortalInfo).PortalID
                        Else
                            parameters.ReadValue("PortalId", portalId)
                        End If
                        UI.Utilities.WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Start Record: {0}", startRec)

                        Dim pageSize As Integer = 25
                        parameters.ReadValue("PageSize", pageSize)
                        UI.Utilities.WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Page Size: {0}", pageSize)

                        UI.Utilities.WriteFeedbackLine(output, 2, "Reindexing Portal " & portalId.ToString)
                        Dim provider As SearchProvider = SearchProvider.Instance(portalId)
                        'only clear first big index of page
                        If startRec = 1 Then
                            ' Each portal's index is cleared on its first page, including portals
                            ' reached by moving to the next one, which start at StartRec 1.
                            provider.ClearPortalIndex(portalId)
                        End If

                        Dim entries As List(Of EntryInfo) = EntriesController.GetEntriesByPortal(portalId, True, pageSize, startRec)
                        For Each entry As EntryInfo In entries
                            UI.Utilities.WriteFeedback(output, 3, "Reindex " & entry.Title & " (EntryId " & entry.EntryId & ")")
                            Try
                                provider.AddDocument(entry)
                                UI.Utilities.WriteSuccessError(output, True)
                            Catch ex As Exception
                                UI.Utilities.WriteSuccessError(output, False)
                            End Try
                        Next
                        If Not output Is Nothing Then
                            ' A full page continues the same portal. A short page finishes it and
                            ' moves on to the next portal.
                            If entries.Count = pageSize Then
                                Dim sUrl As String = DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/RunScriptExecute.aspx") & _
                                    String.Format("?PortalId={0}&StartRec={1}", portalId, startRec + pageSize)

                                For Each key As String In HttpContext.Current.Request.QueryString.AllKeys
                                    Select Case key.ToLower()
                                        Case "startrec", "portalid"
                                            'Do Nothing
                                        Case Else
                                            sUrl &= "&" & HttpUtility.UrlEncode(key) & "=" & HttpUtility.UrlEncode(HttpContext.Current.Request.QueryString(key))
                                    End Select
                                Next
                                UI.Utilities.WriteFeedbackLine(output, 2, "<b>This page will refresh. Please dont't close the browser</b>")
                                UI.Utilities.WriteJSRefreshPage(output, 500, sUrl)
                            Else

                                'now go to the next portId if found
                                Dim nextPortalId As Integer = -1
                                ' Finds the portal listed right after the current one in
                                ' GetPortals order. When the current portal is last or not found,
                                ' nextPortalId stays -1 and no refresh is written, which ends the
                                ' run.
                                Dim pc As New PortalController
                                Dim found As Boolean = False
                                For Each pi As PortalInfo In pc.GetPortals
                                    If found Then
                                        nextPortalId = pi.PortalID
                                        Exit For
                                    End If
                                    If pi.PortalID = portalId Then found = True
                                Next
                                If nextPortalId > -1 Then
                                    Dim sUrl As String = DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/RunScriptExecute.aspx") & _
                                        String.Format("?PortalId={0}&StartRec=1", nextPortalId)

                                    For Each key As String In HttpContext.Current.Request.QueryString.AllKeys
                                        Select Case key.ToLower()
                                            Case "startrec", "portalid"
                                                'Do Nothing
                                            Case Else
                                                sUrl &= "&" & HttpUtility.UrlEncode(key) & "=" & HttpUtility.UrlEncode(HttpContext.Current.Request.QueryString(key))
                                        End Select
                                    Next
                                    UI.Utilities.WriteFeedbackLine(output, 2, "<b>This page will refresh. Please dont't close the browser</b>")
                                    UI.Utilities.WriteJSRefreshPage(output, 500, sUrl)
                                End If
                            End If
                        End If
                    End If
            End Select
        End Sub

#End Region


#Region " Private Members "

        ''' <summary>
        ''' Reads one row itself, fills everything, and closes the reader. It suits a reader holding
        ''' a single entry.
        ''' </summary>
        Private Shared Function FillSearchResultEntryInfo(ByVal dr As IDataReader) As SearchResultEntryInfo
            Return (FillSearchResultEntryInfo(dr, True, True, True, True))
        End Function

        ''' <summary>
        ''' With CheckForOpenDataReader True, the method calls Read and returns Nothing when there
        ''' is no row. With False, the caller must already have positioned the reader on a row.
        ''' CloseReader closes the reader afterwards, so callers looping over rows pass False.
        ''' </summary>
        Private Shared Function FillSearchResultEntryInfo(ByVal dr As IDataReader, ByVal IncludePermissions As Boolean, ByVal IncludeAttributes As Boolean, ByVal CheckForOpenDataReader As Boolean, ByVal CloseReader As Boolean) As SearchResultEntryInfo
            Dim content As SearchResultEntryInfo = New SearchResultEntryInfo
            Dim pc As New EntryPermissionController


            Dim doFill As Boolean = True
            'entry info has to be filled from a datareader that was already open and read.
            If CheckForOpenDataReader Then
                doFill = False
                If dr.Read Then
                    doFill = True
                End If
            End If
            If doFill Then
                content.Fill(dr)
                If IncludePermissions AndAlso Not content Is Nothing Then
                    ' Permissions are loaded by the filled entry's PortalId and EntryId, which
                    ' costs one extra lookup per result row.
                    content.Permissions = EntryPermissionController.GetEntryPermissionsCollection(content.PortalId, content.EntryId)
                End If
                If IncludeAttributes AndAlso Not content Is Nothing Then
                    ' Attributes use the current thread's culture, not the locale the search
                    ' results were requested in.
                    content.CustomAttributes = Entities.Attributes.EntryAttributesController.GetEntryAttributesByEntry(content.EntryId, System.Threading.Thread.CurrentThread.CurrentCulture.Name)
                End If

            Else
                content = Nothing
            End If
            If CloseReader Then
                dr.Close()
            End If
            Return content
        End Function
#End Region

    End Class

End Namespace
