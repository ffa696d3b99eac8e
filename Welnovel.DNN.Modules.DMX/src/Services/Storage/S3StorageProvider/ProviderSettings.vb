' Holds the per-portal settings for the S3 storage provider, kept in the DMX settings table under
' the "S3StorageProvider_" prefix. The constructor reads each stored value into the property
' backing fields. GetProviderSettings keeps one instance per portal in the DNN data cache.
' UpdateSettings writes every value, saves the table and puts the same instance back in the cache,
' so later callers see the new values.
Imports Amazon
Imports Welnovel.DNN.Modules.DMX.Common

Namespace Services.Storage.S3StorageProvider

    <Serializable>
    Public Class ProviderSettings
        Inherits Common.Settings.DMXSettingsTable

        ''' <summary>
        ''' Allowed values for RedirectionMechanism, whose default is SECURE.
        ''' </summary>
        Public Class Redirection
            Public Const NONE As String = "NONE"

            Public Const SECURE As String = "SECURE"

        End Class

        ''' <summary>
        ''' Deserialization constructor required by the Serializable attribute; it passes state to
        ''' the base table.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        Public Sub New(ByVal PortalId As Integer)
            MyBase.New(PortalId)

            ' The property initializers have already assigned the defaults when these reads run.
            Me.ReadValue(SettingPrefix & "AccessKeyId", _AccessKeyId)
            Me.ReadValue(SettingPrefix & "SecretAccessKey", _SecretAccessKey)
            Me.ReadValue(SettingPrefix & "BucketName", _BucketName)
            Me.ReadValue(SettingPrefix & "RedirectionMechanism", _RedirectionMechanism)
            Me.ReadValue(SettingPrefix & "RedirectTimeout", _RedirectTimeout)
            Me.ReadValue(SettingPrefix & "Timeout", _Timeout)
            Me.ReadValue(SettingPrefix & "SSE", _SSE)
            Me.ReadValue(SettingPrefix & "UseAmazon", _UseAmazon)
            Me.ReadValue(SettingPrefix & "ServiceUrl", _ServiceUrl)
            Me.ReadValue(SettingPrefix & "CustomRegion", _CustomRegion)
            Me.ReadValue(SettingPrefix & "ForcePathStyle", _ForcePathStyle)
            Me.ReadValue(SettingPrefix & "UseChunkEncoding", _UseChunkEncoding)
            ' Region is stored as its system name string, so it is read into a temporary value and
            ' resolved to an endpoint below.
            Dim tempValue As String = ""

            Me.ReadValue(SettingPrefix & "Region", tempValue)
            ' An empty stored value keeps the USEast1 default. A name that matches no known
            ' endpoint also keeps the default.
            If tempValue <> "" Then
                Region = If(Amazon.RegionEndpoint.EnumerableAllRegions.FirstOrDefault(Function(r) r.SystemName = tempValue), Region)
            End If

        End Sub

        Public Shared Function GetProviderSettings(ByVal PortalId As Integer) As ProviderSettings
            ' A cache miss builds the settings from storage and caches them under the portal's
            ' key.
            Dim settings As ProviderSettings = DotNetNuke.Common.Utilities.DataCache.GetCache(CacheKey(PortalId))
            If settings Is Nothing Then
                settings = New ProviderSettings(PortalId)
                DotNetNuke.Common.Utilities.DataCache.SetCache(CacheKey(PortalId), settings)
            End If
            Return settings
        End Function

        Public Shared Function CacheKey(ByVal PortalId As Integer) As String
            ' For example portal 0 gives "S3StorageProvider_Settings_0".
            Return "S3StorageProvider_Settings_" & PortalId.ToString
        End Function

        Public Overrides ReadOnly Property SettingPrefix() As String
            Get
                Return "S3StorageProvider_"
            End Get
        End Property

        ''' <summary>
        ''' Lists the same thirteen unprefixed keys that UpdateSettings writes.
        ''' </summary>
        Public Overrides ReadOnly Property ManagedKeys() As String()
            Get
                Return New String() _
                {"AccessKeyId",
                "SecretAccessKey",
                "Region",
                "BucketName",
                "RedirectionMechanism",
                "RedirectTimeout",
                "Timeout",
                 "SSE",
                 "UseAmazon",
                 "ServiceUrl",
                 "CustomRegion",
                 "ForcePathStyle",
                 "UseChunkEncoding"}
            End Get
        End Property

        Public Overrides Sub UpdateSettings()
            SetSetting("AccessKeyId", AccessKeyId)
            SetSetting("SecretAccessKey", SecretAccessKey)
            ' The region is saved by system name, which the constructor matches back against the
            ' known endpoints.
            SetSetting("Region", Region.SystemName)
            SetSetting("BucketName", BucketName)
            SetSetting("RedirectionMechanism", RedirectionMechanism)
            SetSetting("RedirectTimeout", RedirectTimeout.ToString)
            SetSetting("Timeout", Timeout.ToString)
            ' Booleans and integers are saved as their ToString text.
            SetSetting("SSE", SSE.ToString)
            SetSetting("UseAmazon", UseAmazon.ToString)
            SetSetting("ServiceUrl", ServiceUrl)
            SetSetting("CustomRegion", CustomRegion)
            SetSetting("ForcePathStyle", ForcePathStyle.ToString)
            SetSetting("UseChunkEncoding", UseChunkEncoding.ToString)

            SaveSettings()
            ' Replaces the cached instance with this one after saving, so GetProviderSettings
            ' returns the updated values without reloading.
            DotNetNuke.Common.Utilities.DataCache.SetCache(CacheKey(PortalId), Me)
        End Sub

#Region "Properties"

        Public Property AccessKeyId As String = ""

        Public Property SecretAccessKey As String = ""

        ''' <summary>
        ''' Default endpoint, kept when no region is stored or the stored name matches no endpoint.
        ''' </summary>
        Public Property Region As RegionEndpoint = RegionEndpoint.USEast1

        Public Property BucketName As String = "DocumentExchange"

        Public Property RedirectionMechanism As String = "SECURE"

        Public Property RedirectTimeout As Integer = 60

        Public Property Timeout As Integer = 300

        Public Property SSE As Boolean = False

        Public Property UseAmazon As Boolean = True

        Public Property ServiceUrl As String = ""

        Public Property CustomRegion As String = ""

        Public Property ForcePathStyle As Boolean = False

        Public Property UseChunkEncoding As Boolean = True

#End Region

    End Class

End Namespace
