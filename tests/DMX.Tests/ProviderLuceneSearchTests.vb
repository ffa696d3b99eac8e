Imports System.IO
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Xunit
Imports PortalSettings = Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings

''' <summary>The Lucene provider as the portal's search provider: full-text index and search.</summary>
Public Class ProviderLuceneSearchTests

    <Fact>
    Public Sub IndexesTwoEntriesAndFindsTheOneWhoseContentsHoldTheWord()
        ' PortalIdOf finds the portal by name or adds it once, so every run reuses the same portal
        ' and whatever its index already holds.
        Dim portalId As Integer = PortalIdOf("Provider Tests Lucene")
        Dim portal As PortalSettings = PortalSettings.GetPortalSettings(portalId)
        portal.SearchProvider = "LuceneSearchProvider"
        portal.UpdateSettings()
        ' The setting is saved before Instance is asked for, so the type assertion below checks
        ' that the saved name selects the Lucene class.
        Dim provider As SearchProvider = SearchProvider.Instance(portalId)
        Assert.IsType(Of Welnovel.DNN.Modules.DMX.Services.Search.LuceneSearchProvider.LuceneSearchProvider)(provider)
        ' Cleared first because the reused portal's index may still hold entries 700 and 701 from
        ' an earlier run, which would add hits.
        provider.ClearPortalIndex(portalId)

        ' A GUID in N format keeps each run's folder apart.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "dmx-lucene-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim texts() As String = {"The budget for the harbour project", "Minutes of the zebra crossing meeting"}
            For i As Integer = 0 To 1
                Dim file As String = Path.Combine(folder, "doc" & i & ".txt")
                IO.File.WriteAllText(file, texts(i))
                ' Entries get ids 700 and 701; only the second text contains zebra, so each search
                ' must give just 701.
                provider.AddDocument(New EntryInfo With {.PortalId = portalId, .EntryId = 700 + i, .EntryType = "File", .FileSize = texts(i).Length,
                                                         .OriginalFileName = "doc" & i & ".txt"}, file)
            Next

            ' A question mark typed after a word is part of the question, not a wildcard.
            For Each words In {"zebra", "zebra crossing?"}
                Dim found As New List(Of Integer)
                Using hits As IDataReader = provider.Search(portalId, "s1", New SearchTerm With {.SearchString = words, .Inclusion = IncludeType.Must})
                    While hits.Read()
                        found.Add(CInt(hits("EntryId")))
                    End While
                End Using
                ' Comparing whole arrays also fails on a duplicate hit or on any hit for 700.
                Assert.Equal(New Integer() {701}, found.ToArray())
            Next
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
