' Hosts a ComponentArt upload control as a step of the upload wizard and turns its files into
' entries of the inherited Uploads list. On first load it sets up the control: temp folder, file
' limit and browse images. On postback it copies each received file from the temp folder into the
' portal upload folder under a timestamped, collision-free name and records it. It then sets
' EntryType from the file count or extension and calls ClickNext to move the wizard on. The script
' and stylesheet are registered during Init, before Load runs.
Imports System.IO
Imports System.Web.UI.WebControls
Imports Welnovel.DNN.Modules.DMX.Common
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Framework
Imports DotNetNuke.UI.Modules

Namespace Services.Upload.CAUploadProvider
    Public Class Upload
        Inherits Welnovel.DNN.Modules.DMX.Services.Upload.UploadControl

        Protected WithEvents ctlUpload As ComponentArt.Web.UI.Upload
        Protected WithEvents FileInputTemplate As ComponentArt.Web.UI.ClientTemplate
        Protected WithEvents ProgressTemplate As ComponentArt.Web.UI.ClientTemplate
        Protected WithEvents CompletedTemplate As ComponentArt.Web.UI.ClientTemplate
        Protected WithEvents UploadDialog As ComponentArt.Web.UI.Dialog
        Protected WithEvents UploadContent As ComponentArt.Web.UI.ClientTemplate

        Private _canShowNext As Boolean = False
        Public Overrides ReadOnly Property CanShowNext() As Boolean
            Get
                Return _canShowNext
            End Get
        End Property

        Public ReadOnly Property NextButtonId As String
            Get
                Try
                    ' Climbs thirteen Parent levels to reach the control whose ClientID prefixes
                    ' the wizard's start Next button id. If the hierarchy is shallower, the
                    ' Nothing parent raises an exception and an empty string is returned.
                    Return Parent.Parent.Parent.Parent.Parent.Parent.Parent.Parent.Parent.Parent.Parent.Parent.Parent.ClientID & "_StartNavigationTemplateContainerID_StartNextButton"
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

            LocalResourceFile = TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/Upload"

            ' With composite files enabled the script URL has no query string. Otherwise the DMX
            ' version is appended, so a version change gives a different URL.
            If Settings.HostSettings.CrmEnableCompositeFiles Then
                Page.ClientScript.RegisterClientScriptInclude("dmx_caupload_js", ResolveUrl("~/DesktopModules/Welnovel/DMX/Providers/UploadProviders/CAUploadProvider/CAUpload.js"))
            Else
                Page.ClientScript.RegisterClientScriptInclude("dmx_caupload_js", ResolveUrl("~/DesktopModules/Welnovel/DMX/Providers/UploadProviders/CAUploadProvider/CAUpload.js?_=" & Settings.Configuration.DmxVersion))
            End If

            PageBase.RegisterStyleSheet(Page, ResolveUrl("~/DesktopModules/Welnovel/DMX/Providers/UploadProviders/CAUploadProvider/CAUpload.css"))

        End Sub

        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

            Dim appPath As String = Context.Request.ApplicationPath
            ' Ensures a trailing slash for the client-side appPath variable: "/site" becomes
            ' "/site/", while the root "/" stays unchanged.
            If (Not appPath.EndsWith("/")) Then
                appPath += "/"
            End If
            Page.ClientScript.RegisterClientScriptBlock(GetType(String), "CA_appPathScript", "<script>var appPath = '" + appPath + "';</script>")

            If Not IsPostBack Then

                _canShowNext = False

                With ctlUpload
                    .TempFileFolder = Paths.GetMappedPath(Paths.PathTypes.Temp)
                    ' Allows ten files when multiple uploads are enabled and one otherwise.
                    .MaximumFileCount = IIf(AllowMultiple, 10, 1)
                    .FileInputImageUrl = ResolveUrl("~/DesktopModules/Welnovel/DMX/Providers/UploadProviders/CAUploadProvider/images/_browse.png")
                    .FileInputHoverImageUrl = ResolveUrl("~/DesktopModules/Welnovel/DMX/Providers/UploadProviders/CAUploadProvider/images/_browse-h.png")
                End With

            Else
                Dim uploadedFiles As ComponentArt.Web.UI.UploadedFileInfoCollection = ctlUpload.GetUploadedFiles()

                If uploadedFiles.Count > 0 Then

                    'save file for file page
                    Dim u As Welnovel.DNN.Modules.DMX.Services.Upload.Upload
                    For Each file As ComponentArt.Web.UI.UploadedFileInfo In uploadedFiles
                        u = New Welnovel.DNN.Modules.DMX.Services.Upload.Upload()
                        u.OriginalFilename = IO.Path.GetFileName(file.FileName)
                        ' The stamp is fourteen digits plus an underscore and is taken per file.
                        ' Two files with the same name in the same second are separated by the
                        ' loop below.
                        Dim stamp As String = Now.ToString("yyyyMMddHHmmss_")
                        u.UploadedFile = Settings.PortalSettings.UploadMapPath & stamp & u.OriginalFilename
                        Dim copyNo As Integer = 1
                        ' Adds a counter until the name is free. For "report.pdf":
                        ' stamp+"report.pdf", then stamp+"report_1.pdf", then
                        ' stamp+"report_2.pdf".
                        While IO.File.Exists(u.UploadedFile)
                            u.UploadedFile = Settings.PortalSettings.UploadMapPath & stamp & IO.Path.GetFileNameWithoutExtension(u.OriginalFilename) & "_" & copyNo.ToString() & IO.Path.GetExtension(u.OriginalFilename)
                            copyNo += 1
                        End While
                        ' Copies the file into the portal upload folder, then deletes the temp
                        ' copy so it does not remain in TempFileFolder.
                        file.SaveAs(u.UploadedFile)
                        file.Delete()
                        Uploads.Add(u)
                    Next

                    ' Several files always become the generic "File" type. A single file takes the
                    ' portal's type for its extension.
                    If uploadedFiles.Count > 1 Then
                        'override entrytype to 'file' for multiple
                        EntryType = "File"
                    Else
                        EntryType = Common.Globals.GetFileType(PortalId, System.IO.Path.GetExtension(Uploads(0).OriginalFilename))
                    End If

                    ' Advances the wizard only after every file has been saved and EntryType has
                    ' been set.
                    ClickNext()

                End If
            End If

        End Sub

        Private Sub ctlUpload_Uploaded(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.UploadUploadedEventArgs) Handles ctlUpload.Uploaded

        End Sub
    End Class

End Namespace
