' Provides the admin settings control for the file storage provider. It lets the user choose the
' default location or an external directory, picks a date-based subfolder pattern and sets the
' file-extension option. The external directory is checked by writing and then deleting a
' temporary file. Page_Init creates the portal's ProviderSettings before LoadSettings fills the
' form from it or UpdateSettings writes the form back.
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports System.IO
Imports System.Web.UI.WebControls
Imports Welnovel.DNN.Modules.DMX.Services.Storage.FileStorageProvider

Namespace Services.Storage.FileStorageProvider
Public Class Settings
    Inherits ModuleSettingsBase

    ''' <summary>
    ''' Settings for the current portal, built in Page_Init; LoadSettings and UpdateSettings both
    ''' read or write this instance, so it must exist before either runs.
    ''' </summary>
    Private _settings As ProviderSettings

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        _settings = New ProviderSettings(PortalId)
        ' Points localization at this control's own Settings resource file, which the validator's
        ' error messages are looked up in.
        LocalResourceFile = Me.TemplateSourceDirectory + "/" + DotNetNuke.Services.Localization.Localization.LocalResourceDirectory + "/Settings"
    End Sub

    Private Sub optRepositoryCheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDMXDefault.CheckedChanged, optDMXExternal.CheckedChanged
        ' The text box can be edited only while the external option is selected.
        txtDMXExternal.Enabled = optDMXExternal.Checked
    End Sub

    ''' <summary>
    ''' Checks that the external directory can be written by actually creating a file there; when
    ''' the default option is selected the check is skipped and always passes.
    ''' </summary>
    Private Sub valDMXExternal_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles valDMXExternal.ServerValidate
        If optDMXDefault.Checked Then
            args.IsValid = True
            Return
        End If

        Dim d As String = args.Value
        ' A random suffix of 15 to 20 characters makes it unlikely that the probe file clashes
        ' with an existing file.
        Dim tempFileName As String = "test" + Common.Globals.RandomString(15, 20)

        ' Valid unless one of the catch blocks below runs.
        args.IsValid = True
        Try
            If d.Contains("[HOMEDIRECTORY]") Then
                Dim mypc As New DotNetNuke.Entities.Portals.PortalController
                Dim myportal As DotNetNuke.Entities.Portals.PortalInfo = mypc.GetPortal(PortalId)
                ' The [HOMEDIRECTORY] token becomes the portal's home directory, and only the
                ' first Replace call per token is needed because Replace handles every occurrence.
                d = d.Replace("[HOMEDIRECTORY]", myportal.HomeDirectory)
            End If
            ' Tokens are replaced before the slashes are converted. For example,
            ' "Portals/[PORTALID]/Docs" with PortalId 3 becomes "Portals/3/Docs/" under
            ' ApplicationMapPath.
            d = d.Replace("[PORTALID]", PortalId.ToString())
            d = d.Replace("\", "/")
            ' A path that is not rooted is taken as relative to the application root.
            If Not Path.IsPathRooted(d) Then d = Path.Combine(DotNetNuke.Common.Globals.ApplicationMapPath, d)
            ' A trailing slash makes the probe file name land inside the directory instead of
            ' being joined onto its last segment.
            If Not d.EndsWith("/") Then d = d & "/"

            ' Creating the file is the real test: a missing directory or denied access raises an
            ' exception that marks the input invalid.
            Dim stream As New StreamWriter(d + tempFileName)
            stream.Write(" ")
            stream.Close()
            stream.Dispose()
        Catch sex As System.Security.SecurityException
            ' A security exception gets its own message, separate from ordinary access failures.
            args.IsValid = False
            valDMXExternal.ErrorMessage = DotNetNuke.Services.Localization.Localization.GetString("ExternalLocationTrust.Errormessage", LocalResourceFile)
        Catch ex As Exception
            args.IsValid = False
            valDMXExternal.ErrorMessage = DotNetNuke.Services.Localization.Localization.GetString("ExternalLocationAccess.Errormessage", LocalResourceFile)
        End Try

        Try
            File.Delete(d + tempFileName) 'just try to delete it, but we really don't care if this fails or not because we've already created the file.
        Catch ex As Exception
        End Try

    End Sub

    Public Overrides Sub LoadSettings()
        ' An empty FileDirectory means the default location is in use.
        If _settings.FileDirectory = "" Then
            optDMXDefault.Checked = True
            txtDMXExternal.Enabled = False
        Else
            optDMXExternal.Checked = True
            txtDMXExternal.Text = _settings.FileDirectory
        End If

        Try
            ' Maps the stored pattern back to a dropdown item, for example "yyyy\MM\" selects
            ' Monthly, and any other value selects None; the Try hides the error raised if
            ' FindByValue finds no item.
            Select Case _settings.SubDirString
                Case "yyyy\"
                    cboSubDir.Items.FindByValue("Yearly").Selected = True
                Case "yyyy\MM\"
                    cboSubDir.Items.FindByValue("Monthly").Selected = True
                Case "yyyy\MM\dd\"
                    cboSubDir.Items.FindByValue("Daily").Selected = True
                Case Else
                    cboSubDir.Items.FindByValue("None").Selected = True
            End Select
        Catch ex As Exception
        End Try

        chkChangeFileExtensions.Checked = _settings.ChangeFileExtensions


    End Sub

    ''' <summary>
    ''' Copies the form into _settings and saves it.
    ''' </summary>
    Public Overrides Sub UpdateSettings()
        If optDMXDefault.Checked Then
            Dim homedir As String = Me.Request.ApplicationPath
            'just make sure it exists
            homedir = Path.Combine(PortalSettings.HomeDirectoryMapPath, "DMX")
            ' For the default option, a DMX folder under the portal's home directory is created if
            ' it is absent.
            If Not Directory.Exists(homedir) Then
                Directory.CreateDirectory(homedir)
            End If
        Else
            'make sure string ends with backslash
            If Not Right(txtDMXExternal.Text, 1) = "\" Then
                ' For example "D:\Files" is saved as "D:\Files\".
                txtDMXExternal.Text &= "\"
            End If
        End If

        With _settings
            If optDMXExternal.Checked Then
                .FileDirectory = txtDMXExternal.Text
            Else
                .FileDirectory = ""
            End If

            ' Inverse of the mapping in LoadSettings; each stored pattern ends with a backslash,
            ' and None stores an empty string.
            Select Case cboSubDir.SelectedValue
                Case "Yearly"
                    .SubDirString = "yyyy\"
                Case "Monthly"
                    .SubDirString = "yyyy\MM\"
                Case "Daily"
                    .SubDirString = "yyyy\MM\dd\"
                Case Else
                    .SubDirString = ""
            End Select

            .ChangeFileExtensions = chkChangeFileExtensions.Checked
        End With
        _settings.UpdateSettings()
    End Sub

End Class
End Namespace
