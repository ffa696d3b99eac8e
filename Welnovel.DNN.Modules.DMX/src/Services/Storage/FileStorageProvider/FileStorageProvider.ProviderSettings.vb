' Holds the per-portal settings of the file storage provider: the root folder, the date-based
' subfolder format and whether stored files get a fixed extension. Instances are loaded from the
' portal settings table and kept in the DNN data cache under a per-portal key. UpdateSettings
' saves them and puts the edited object back in the cache, so later GetProviderSettings calls see
' the new values.
Imports Welnovel.DNN.Modules.DMX.Common
Imports DotNetNuke.Common.Utilities
Imports System.Web.UI

Namespace Services.Storage.FileStorageProvider

<Serializable()> _
Public Class ProviderSettings
    Inherits Common.Settings.DMXSettingsTable

    ''' <summary>
    ''' Each value is read under its prefixed name, e.g. "FileStorageProvider_FileDirectory". VB
    ''' runs the field initializers below after MyBase.New and before these reads, so they supply
    ''' the starting values.
    ''' </summary>
    Sub New(ByVal PortalId As Integer)
        MyBase.New(PortalId)
        ReadValue(SettingPrefix & "FileDirectory", _FileDirectory)
        ReadValue(SettingPrefix & "SubDirString", _SubDirString)
        ReadValue(SettingPrefix & "ChangeFileExtensions", _changeFileExtensions)
    End Sub

    ''' <summary>
    ''' Returns the cached instance when there is one, so callers share one object per portal. On a
    ''' miss it builds one from the settings table and caches it under CacheKey.
    ''' </summary>
    Public Shared Function GetProviderSettings(ByVal PortalId As Integer) As ProviderSettings
        Dim settings As ProviderSettings = DataCache.GetCache(CacheKey(PortalId))
        If settings Is Nothing Then
            settings = New ProviderSettings(PortalId)
            DataCache.SetCache(CacheKey(PortalId), settings)
        End If
        Return settings
    End Function

    Public Shared Function CacheKey(ByVal PortalId As Integer) As String
        Return "FileStorageProvider_Settings_" & PortalId.ToString
    End Function

    ''' <summary>
    ''' Deserialization constructor for the Serializable type; it passes the serialized data to the
    ''' base table's constructor.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property SettingPrefix() As String
        Get
            Return "FileStorageProvider_"
        End Get
    End Property

    ''' <summary>
    ''' Key names without the prefix; the constructor prepends SettingPrefix when reading them.
    ''' </summary>
    Public Overrides ReadOnly Property ManagedKeys() As String()
        Get
            Return {"FileDirectory", "SubDirString", "ChangeFileExtensions"}
        End Get
    End Property

    ''' <summary>
    ''' Writes the three values, persists them, then re-caches this instance so cached readers get
    ''' the new values without a reload.
    ''' </summary>
    Public Overloads Overrides Sub UpdateSettings()

        SetSetting("FileDirectory", FileDirectory)
        SetSetting("SubDirString", SubDirString.ToString)
        SetSetting("ChangeFileExtensions", ChangeFileExtensions.ToString)

        SaveSettings()
        DataCache.SetCache(CacheKey(PortalId), Me)

    End Sub

    ''' <summary>
    ''' Empty means the default pattern "[HOMEDIRECTORY]/DMX/" is used.
    ''' </summary>
    Private _FileDirectory As String = ""

    Public Property FileDirectory() As String
        Get
            Return _FileDirectory
        End Get
        Set(ByVal Value As String)
            _FileDirectory = Value
        End Set
    End Property

    ''' <summary>
    ''' A .NET date format. StoreFile turns its backslashes into folder separators, so the default
    ''' gives a year folder with a month folder inside.
    ''' </summary>
    Private _SubDirString As String = "yyyy\MM\"
    Public Property SubDirString() As String
        Get
            Return _SubDirString
        End Get
        Set(ByVal Value As String)
            _SubDirString = Value
        End Set
    End Property
    ''' <summary>
    ''' True makes StoreFile save files with the provider's fixed extension instead of the original
    ''' one.
    ''' </summary>
    Private _changeFileExtensions As Boolean = True
    Public Property ChangeFileExtensions() As Boolean
        Get
            Return _changeFileExtensions
        End Get
        Set(ByVal Value As Boolean)
            _changeFileExtensions = Value
        End Set
    End Property


End Class

End Namespace
