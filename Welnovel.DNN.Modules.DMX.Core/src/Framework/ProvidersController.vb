' Static access to provider records through the data provider. GetProviders caches one dictionary
' per provider type, keyed by lowercased provider name. Enum values are the numbers stored in
' ProviderInfo.ProviderType.
Imports Welnovel.DNN.Modules.DMX.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Cache

Namespace Framework
Public Class ProvidersController

#Region "Enums"

    Public Enum ProviderType
        StorageProvider = 1
        SearchProvider = 2
        UploadProvider = 3
    End Enum

#End Region

#Region "Public Shared Methods"

    ''' <summary>
    ''' The cache key uses the enum name, for example "DMXProvidersStorageProvider". Dictionary.Add
    ''' throws if two names of one type differ only in case, and lookups must use lowercased names.
    ''' </summary>
    Public Shared Function GetProviders( _
            ByVal providerType As ProviderType _
            ) As Generic.Dictionary(Of String, ProviderInfo)

        Dim intProviderType As Integer = providerType
        Dim key As String = "DMXProviders" & providerType.ToString

        Dim dic As Generic.Dictionary(Of String, ProviderInfo) = CType(DataCache.GetCache(key), Generic.Dictionary(Of String, ProviderInfo))

        If dic Is Nothing Then
            'cache is empty and we need to load it from database
            dic = New Generic.Dictionary(Of String, ProviderInfo)
            Using dr As IDataReader = Data.DataProvider.Instance().GetProvidersByType(intProviderType)
                While dr.Read()
                    Dim p As New ProviderInfo
                    p.Fill(dr)
                    dic.Add(p.ProviderName.ToLower, p)
                End While
            End Using
            DataCache.SetCache(key, dic)
        End If

        Return dic

    End Function

    Public Shared Function ListProviders() As ArrayList

        Return CBO.FillCollection(Data.DataProvider.Instance().ListProviders(), GetType(ProviderInfo))

    End Function

    Public Shared Function GetProvider(ByVal ProviderID As Integer) As ProviderInfo

        Return CBO.FillObject(Of ProviderInfo)(Data.DataProvider.Instance().GetProvider(ProviderID))

    End Function

    ''' <summary>
    ''' No ProviderID is passed; the integer returned by the data provider is handed back to the
    ''' caller.
    ''' </summary>
    Public Shared Function AddProvider(ByVal objProvider As ProviderInfo) As Integer

        Return Data.DataProvider.Instance().AddProvider(objProvider.Provider, objProvider.ProviderName, objProvider.ProviderType)

    End Function

    Public Shared Sub UpdateProvider(ByVal objProvider As ProviderInfo)

        Data.DataProvider.Instance().UpdateProvider(objProvider.Provider, objProvider.ProviderID, objProvider.ProviderName, objProvider.ProviderType)

    End Sub

    Public Shared Sub DeleteProvider(ByVal ProviderID As Integer)

        Data.DataProvider.Instance().DeleteProvider(ProviderID)

    End Sub

#End Region

End Class

End Namespace
