Imports DotNetNuke.Services.Exceptions
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Framework

Namespace Services.Search

    ''' <summary>
    ''' Base of the search back ends. Instance gives the provider that the portal's SearchProvider
    ''' setting names, created from the registered providers like the storage and upload providers.
    ''' </summary>
    Public MustInherit Class SearchProvider

        Private Shared ReadOnly _providers As New Dictionary(Of String, SearchProvider)

        ''' <summary>
        ''' One instance per portal and provider name, as for the storage providers: a provider may
        ''' keep per-portal state such as the Lucene provider's index folder.
        ''' </summary>
        Public Shared Function Instance(ByVal PortalId As Integer) As SearchProvider
            Dim providerName As String = Common.Settings.PortalSettings.GetPortalSettings(PortalId).SearchProvider
            Dim key As String = PortalId.ToString & "|" & providerName.ToLower
            SyncLock _providers
                If Not _providers.ContainsKey(key) Then
                    _providers(key) = GetProvider(providerName)
                End If
                Return _providers(key)
            End SyncLock
        End Function

        ''' <summary>Falls back to the Lucene provider when the named one cannot be created.</summary>
        Private Shared Function GetProvider(ByVal providerName As String) As SearchProvider
            Dim objProvider As SearchProvider = Nothing
            Try
                Dim info As ProviderInfo = ProvidersController.GetProviders(ProvidersController.ProviderType.SearchProvider)(providerName.ToLower)
                objProvider = CType(DotNetNuke.Framework.Reflection.CreateObject(info.Provider, "dmxsearchprovider_" & providerName), SearchProvider)
                objProvider.ProviderID = info.ProviderID
            Catch ex As Exception
                Exceptions.LogException(New Exception("Can't find search provider " & providerName.ToLower, ex))
            End Try
            If objProvider Is Nothing Then
                objProvider = CType(DotNetNuke.Framework.Reflection.CreateObject("Welnovel.DNN.Modules.DMX.Services.Search.LuceneSearchProvider.LuceneSearchProvider, WELNOVEL.DNN.MODULES.DMX", "dmxsearchprovider_" & providerName), SearchProvider)
            End If
            Return objProvider
        End Function

        Public MustOverride Property ProviderID() As Integer

        ''' <summary>Indexes the entry, taking its contents from the file at filePath.</summary>
        Public MustOverride Sub AddDocument(ByVal Entry As EntryInfo, ByVal filePath As String)
        Public MustOverride Sub AddDocument(ByVal Entry As EntryInfo)
        Public MustOverride Sub ModifyDocument(ByVal Entry As EntryInfo)
        Public MustOverride Sub RemoveDocument(ByVal Entry As EntryInfo)
        ''' <summary>Housekeeping for the scheduler; returns a report of what was done.</summary>
        Public MustOverride Function Maintenance() As String
        ''' <summary>The hits for the term, as rows the SearchAddResults data call takes.</summary>
        Public MustOverride Function Search(ByVal PortalId As Integer, ByVal SearchId As String, ByVal SearchTerm As SearchTerm) As IDataReader
        Public MustOverride Function SupportsRanking() As Boolean
        Public MustOverride Function ClearPortalIndex(ByVal PortalId As Integer) As Boolean

    End Class

End Namespace
