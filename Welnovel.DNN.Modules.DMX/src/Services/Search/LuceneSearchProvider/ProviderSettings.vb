' Holds the per-portal settings of the Lucene search provider: whether results are sorted
' descending and the most content results to return. Instances are built from stored portal
' settings, kept in the DNN data cache under a per-portal key, and handed out by
' GetProviderSettings. UpdateSettings writes both values back, saves them, and replaces the cached
' copy with the current instance so later lookups see the change.
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports DotNetNuke.Common
Namespace Services.Search.LuceneSearchProvider

    <Serializable()>
    Public Class ProviderSettings
        Inherits DMXSettingsTable

        ''' <summary>
        ''' Deserialization path that skips the ReadValue calls made by the portal constructor.
        ''' </summary>
        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
        Public Sub New(PortalId As Integer)
            MyBase.New(PortalId)
            Me.ReadValue(SettingPrefix & "SearchDescending", SearchDescending)
            Me.ReadValue(SettingPrefix & "MaxContentsSearchResults", MaxContentsSearchResults)
        End Sub
        Public Shared Function GetProviderSettings(PortalId As Integer) As ProviderSettings
            ' On a cache miss the settings are built from storage once and then cached; for
            ' example, portal 3 uses key "LuceneService_Settings_3".
            Dim _Settings As ProviderSettings = CType(DotNetNuke.Common.Utilities.DataCache.GetCache(CacheKey(PortalId)), ProviderSettings)
            If _Settings Is Nothing Then
                _Settings = New ProviderSettings(PortalId)
                DotNetNuke.Common.Utilities.DataCache.SetCache(CacheKey(PortalId), _Settings)
            End If
            Return _Settings
        End Function
        Public Shared Function CacheKey(PortalId As Integer) As String
            Return "LuceneService_Settings_" & PortalId.ToString
        End Function
        Public Overrides ReadOnly Property SettingPrefix As String
            Get
                Return "LuceneService_"
            End Get
        End Property
        Public Overrides ReadOnly Property ManagedKeys() As String()
            Get
                Return New String() {"SearchDescending", "MaxContentsSearchResults"}
            End Get
        End Property

        Public Overrides Sub UpdateSettings()
            SetSetting("SearchDescending", SearchDescending.ToString)
            SetSetting("MaxContentsSearchResults", MaxContentsSearchResults.ToString)
            SaveSettings()
            ' Re-caching this instance keeps GetProviderSettings in step with what was just saved.
            DotNetNuke.Common.Utilities.DataCache.SetCache(CacheKey(PortalId), Me)
        End Sub

        Public Property SearchDescending As Boolean = True
        Public Property MaxContentsSearchResults As Integer = 200
    End Class
End Namespace
