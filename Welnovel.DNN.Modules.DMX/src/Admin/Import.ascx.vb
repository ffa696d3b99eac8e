' Administrator-only panel that picks a server directory to import into the collection entry named
' by the CollectionId request value. The first load disables the import button and shows the
' target entry's title, or an error text when no such entry exists in this portal. The test button
' checks that the typed directory exists and can be listed, and only a successful test turns the
' import button on. The import itself does not run here: the click redirects to ImportExecute.aspx
' with the portal, tab, module, collection and directory in the query string.
Imports System.IO
Imports System.Text
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Mail
Imports DotNetNuke.UI.Utilities
Imports System.Web
Imports System.Web.UI.WebControls
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Modules.Actions
Imports DotNetNuke.Security
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports DotNetNuke.Web.Client

Namespace Admin
    Partial Public Class Import
        Inherits Framework.AdminPanel

        Private dt As New DataTable("Files")
        Private UploadPath As String
        Private ViewPermissions As String
        Private EditPermissions As String

        Public Overrides ReadOnly Property RequiredPermission As String
            Get
                Return "ADMIN"
            End Get
        End Property

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Try
                If Not IsPostBack Then

                    cmdImport.Enabled = False
                    cmdCancel.Text = Localization.GetString("Cancel", LocalResourceFile)

                    ' Parse throws when CollectionId is missing or not numeric, and the catch
                    ' below passes that to the module load error handler.
                    Dim CollectionId As Integer = Integer.Parse(Me.Request.Params("CollectionId"))
                    Dim parentInfo As EntryInfo = EntriesController.GetEntry(PortalId, CollectionId)

                    ' An id with no entry in this portal stops here and leaves the import button
                    ' disabled.
                    If parentInfo Is Nothing Then
                        lblImport.Text = Localization.GetString("IllegalImport", LocalResourceFile)
                        Exit Sub
                    End If

                    lblImport.Text = String.Format(Localization.GetString("ImportTo", LocalResourceFile), parentInfo.Title)
                End If
            Catch ex As Exception
                Exceptions.ProcessModuleLoadException(Me, ex)
            End Try
        End Sub

        Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImport.Click
            'Redirect to Execute Import Page
            Dim url As String = ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/ImportExecute.aspx")
            url &= "?portalid=" & PortalId.ToString()
            url &= "&tabid=" & TabId.ToString()
            url &= "&mid=" & ModuleId.ToString()
            ' The collection value is passed on as the raw request text, not as the parsed
            ' integer.
            url &= "&c=" & Me.Request.Params("CollectionId")
            ' Encoding keeps path characters such as backslashes and spaces together as one query
            ' value.
            url &= "&d=" & Me.Context.Server.UrlEncode(txtDirectory.Text)

            Response.Redirect(url)
        End Sub

        Private Sub cmdTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTest.Click
            Dim accessGranted As Boolean = False
            Dim message As String = ""

            Try
                'Test for read permissions
                Dim importFolder As New DirectoryInfo(txtDirectory.Text)
                If importFolder.Exists Then
                    message = String.Format(Localization.GetString("CanRead", LocalResourceFile), txtDirectory.Text) & "<br />"
                    accessGranted = True

                    ' An empty folder still counts as readable, and only a notice is added to the
                    ' message.
                    If importFolder.GetFiles().Length = 0 AndAlso importFolder.GetDirectories().Length = 0 Then
                        message &= Localization.GetString("NoFiles", LocalResourceFile)
                    End If
                End If
            Catch exc As Exception
            End Try

            ' accessGranted is False when the folder is missing or when any step above threw, for
            ' example on an invalid path or a denied listing.
            If accessGranted Then
                lblImport.Text = message
                cmdImport.Enabled = True
            Else
                lblImport.Text = String.Format(Localization.GetString("NoAccess", LocalResourceFile), txtDirectory.Text)
                cmdImport.Enabled = False
            End If
        End Sub

        Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
            ' Passing False lets the page finish instead of ending the response at once.
            Response.Redirect(Globals.NavigateURL(), False)
        End Sub

    End Class

End Namespace
