' Groups the portal, module, user and host settings, plus the configuration, for one portal and
' module. Portal, module and user settings are loaded when the object is built. Host settings and
' configuration are fetched on first read and cached in this instance. Assigning Nothing to either
' cached property makes the next read fetch it again.
Namespace Common.Settings

Public Class Settings


    ''' <summary>
    ''' The user settings come from whoever is the current user when this object is built.
    ''' </summary>
    Public Sub New(PortalId As Integer, ModuleId As Integer)
        Me.PortalSettings = PortalSettings.GetPortalSettings(PortalId)
        Me.ModuleSettings = ModuleSettings.GetModuleSettings(ModuleId)
        Me.UserSettings = New UserSettings(PortalId, DotNetNuke.Entities.Users.UserController.Instance.GetCurrentUserInfo.UserID)
    End Sub
    ''' <summary>
    ''' Use this overload to load settings for a specific user instead of the current one.
    ''' </summary>
    Public Sub New(PortalId As Integer, ModuleId As Integer, UserId As Integer)
        Me.PortalSettings = PortalSettings.GetPortalSettings(PortalId)
        Me.ModuleSettings = ModuleSettings.GetModuleSettings(ModuleId)
        Me.UserSettings = New UserSettings(PortalId, UserId)
    End Sub

    Private _ModuleSettings As ModuleSettings
    Public Property ModuleSettings() As ModuleSettings
        Get
            Return _ModuleSettings
        End Get
        Set(ByVal value As ModuleSettings)
            _ModuleSettings = value
        End Set
    End Property

    ''' <summary>
    ''' This is an auto-property with no lazy loading. It stays as the constructor set it unless it
    ''' is assigned again.
    ''' </summary>
    Public Property PortalSettings() As PortalSettings


    Private _hostSettings As HostSettings
    Public Property HostSettings() As HostSettings
        Get
            If _hostSettings Is Nothing Then _hostSettings = HostSettings.GetHostSettings()
            Return _hostSettings
        End Get
        Set(ByVal value As HostSettings)
            _hostSettings = value
        End Set
    End Property

    Private _configuration As Configuration
    Public Property Configuration() As Configuration
        Get
            If _configuration Is Nothing Then _configuration = Configuration.GetConfiguration()
            Return _configuration
        End Get
        Set(ByVal value As Configuration)
            _configuration = value
        End Set
    End Property

    Private _UserSettings As UserSettings
    Public Property UserSettings() As UserSettings
        Get
            Return _UserSettings
        End Get
        Set(ByVal value As UserSettings)
            _UserSettings = value
        End Set
    End Property

End Class
End Namespace
