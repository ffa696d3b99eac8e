Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.FileSystem
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI.Modules

Namespace Integration.FolderProvider
    ''' <summary>
    ''' This folder provider has no settings of its own. Nothing is shown or stored for a folder
    ''' mapping from this panel.
    ''' </summary>
    Public Class Settings : Inherits FolderMappingSettingsControlBase

        ''' <summary>
        ''' Loads the settings.
        ''' </summary>
        ''' <param name="folderMappingSettings">The folder mapping settings.</param>
        Public Overrides Sub LoadSettings(folderMappingSettings As System.Collections.Hashtable)
            ' Nothing to show
        End Sub

        ''' <summary>
        ''' Updates the settings.
        ''' </summary>
        ''' <param name="folderMappingID">The folder mapping ID.</param>
        Public Overrides Sub UpdateSettings(ByVal folderMappingID As Integer)
            ' No settings to update.
        End Sub

    End Class
End Namespace
