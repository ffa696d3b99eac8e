' Builds DotNetNuke token replacers preloaded with named property sources for a notification.
' These cover the entry, its log row and log type, the user who wrote the log, a portal admin, the
' recipient and the module's portal settings. One constructor also adds caller-supplied sources.
' Both constructors pass the recipient as the base access user and register a source only when its
' input is present. Callers then run text through ReplaceAllTokens.
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Tokens

Namespace Services.Notification
    Public Class DMXTokenReplace
        Inherits DotNetNuke.Services.Tokens.TokenReplace

        ''' <summary>
        ''' Registers the same sources as the other constructor, then adds each entry of
        ''' customPropertySources last, so a custom key such as entry replaces the built-in one.
        ''' customPropertySources must not be Nothing. When logtype is Nothing, log must be
        ''' supplied, because its LogType is read.
        ''' </summary>
        Public Sub New(ByVal PortalId As Integer, entry As EntryInfo, log As LogInfo, logtype As LogTypeInfo, dnnadmin As UserInfo, recipient As UserInfo, customPropertySources As Dictionary(Of String, IPropertyAccess))
            MyBase.New(DotNetNuke.Services.Tokens.Scope.DefaultSettings, "", DotNetNuke.Entities.Portals.PortalController.Instance.GetPortal(PortalId), recipient)
            UseObjectLessExpression = True
            If Not entry Is Nothing Then PropertySource("entry") = entry
            If Not log Is Nothing Then PropertySource("log") = log
            If Not logtype Is Nothing Then
                PropertySource("logtype") = logtype
            Else
                PropertySource("logtype") = log.LogType
            End If
            If Not log Is Nothing Then
                ' The editor is the user whose id is stored on the log row; if that user cannot be
                ' found, neither editor source is registered.
                Dim editor = DotNetNuke.Entities.Users.UserController.Instance.GetUserById(PortalId, log.UserId)
                If editor IsNot Nothing Then
                    PropertySource("editor") = editor
                    PropertySource("editorprofile") = New ProfilePropertyAccess(editor)
                End If
            End If
            If dnnadmin IsNot Nothing Then
                PropertySource("dnnadmin") = dnnadmin
                PropertySource("dnnadminprofile") = New ProfilePropertyAccess(dnnadmin)
            End If
            If recipient IsNot Nothing Then
                PropertySource("recipient") = recipient
                PropertySource("recipientprofile") = New ProfilePropertyAccess(recipient)
            End If
            ' A portal id of -1 leaves the dmx source out.
            If Not PortalId = -1 Then PropertySource("dmx") = Common.Settings.PortalSettings.GetPortalSettings(PortalId)
            For Each k In customPropertySources.Keys
                PropertySource(k) = customPropertySources(k)
            Next
        End Sub
        ''' <summary>
        ''' Requires at least one of log and logtype; if both are missing, it throws before any user
        ''' lookup.
        ''' </summary>
        Public Sub New(ByVal PortalId As Integer, entry As EntryInfo, log As LogInfo, logtype As LogTypeInfo, dnnadmin As UserInfo, recipient As UserInfo)
            MyBase.New(DotNetNuke.Services.Tokens.Scope.DefaultSettings, "", DotNetNuke.Entities.Portals.PortalController.Instance.GetPortal(PortalId), recipient)
            UseObjectLessExpression = True
            If Not entry Is Nothing Then PropertySource("entry") = entry
            If Not log Is Nothing Then PropertySource("log") = log
            If Not logtype Is Nothing Then
                PropertySource("logtype") = logtype
            ElseIf Not log Is Nothing Then
                PropertySource("logtype") = log.LogType
            Else
                Throw New Exception("Log and Logtype cannot both be null")
            End If
            If Not log Is Nothing Then
                Dim editor = DotNetNuke.Entities.Users.UserController.Instance.GetUserById(PortalId, log.UserId)
                If editor IsNot Nothing Then
                    PropertySource("editor") = editor
                    PropertySource("editorprofile") = New ProfilePropertyAccess(editor)
                End If
            End If
            If dnnadmin IsNot Nothing Then
                PropertySource("dnnadmin") = dnnadmin
                PropertySource("dnnadminprofile") = New ProfilePropertyAccess(dnnadmin)
            End If
            If recipient IsNot Nothing Then
                PropertySource("recipient") = recipient
                PropertySource("recipientprofile") = New ProfilePropertyAccess(recipient)
            End If
            If Not PortalId = -1 Then PropertySource("dmx") = Common.Settings.PortalSettings.GetPortalSettings(PortalId)
        End Sub

        ''' <summary>
        ''' Resolves each token exactly as the base class does.
        ''' </summary>
        Protected Overrides Function replacedTokenValue(ByVal strObjectName As String, ByVal strPropertyName As String, ByVal strFormat As String) As String
            Return MyBase.replacedTokenValue(strObjectName, strPropertyName, strFormat)
        End Function
        ''' <summary>
        ''' Runs the text through the base ReplaceTokens, so tokens from every source registered in
        ''' the constructors are resolved.
        ''' </summary>
        Public Function ReplaceAllTokens(strSourceText As String) As String
            Return MyBase.ReplaceTokens(strSourceText)
        End Function
    End Class
End Namespace
