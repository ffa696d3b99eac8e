' A web user control that receives files through DNN's async upload control and saves each one to
' the module's temp folder under a generated name. It adds each file to the base control's Uploads
' list as an Upload and sets the entry type. On the first load it points the progress manager at
' the portal's RadUploadProgressHandler, chooses the progress figures to show and localizes the
' controls. On postback it processes the files that arrived.
Imports System.IO
Imports System.Web.UI
Imports Welnovel.DNN.Modules.DMX.Common
Imports DotNetNuke.Entities
Imports DotNetNuke.Security
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.UI.Modules
Imports Telerik.Web.UI

Namespace Services.Upload.RadUploadProvider
    Public Class Upload
        Inherits UploadControl

        Protected WithEvents ctlProgressManager As Global.DotNetNuke.Web.UI.WebControls.DnnProgressManager
        Protected WithEvents ctlUpload As Global.DotNetNuke.Web.UI.WebControls.DnnAsyncUpload
        Protected WithEvents ctlProgress As Global.DotNetNuke.Web.UI.WebControls.DnnProgressArea

#Region "Event Handlers"

        ''' <summary>
        ''' Page_Init runs when the control is initialised
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
            ' Set in Init so the resource file is in place before Page_Load localizes the
            ' controls.
            MyBase.LocalResourceFile = TemplateSourceDirectory & "/" & Global.DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/Upload"
        End Sub
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Page_Load runs when the control is loaded
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' -----------------------------------------------------------------------------
        Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            With ctlUpload
                ' Partial uploads go to the upload temp folder, while finished files are saved
                ' into the general temp folder.
                .TemporaryFolder = Paths.GetMappedPath(Paths.PathTypes.UploadTemp)
                .TargetFolder = Paths.GetMappedPath(Paths.PathTypes.Temp)
                ' Offers 10 file inputs when AllowMultiple is set and 1 otherwise. IIf returns an
                ' Object, so the result needs CInt.
                .MaxFileInputsCount = CInt(IIf(MyBase.AllowMultiple, 10, 1))
            End With
            Try

                If Not IsPostBack Then
                    ' customize the progress manager
                    ctlProgressManager.AjaxUrl = Global.DotNetNuke.Common.Globals.AddHTTP(MyBase.PortalSettings.PortalAlias.HTTPAlias & "/Telerik.RadUploadProgressHandler.ashx")

                    ' customize the progress display
                    ctlProgress.ProgressIndicators = Global.Telerik.Web.UI.Upload.ProgressIndicators.TotalProgressBar Or Global.Telerik.Web.UI.Upload.ProgressIndicators.TotalProgress Or Global.Telerik.Web.UI.Upload.ProgressIndicators.TotalProgressPercent Or Global.Telerik.Web.UI.Upload.ProgressIndicators.RequestSize Or Global.Telerik.Web.UI.Upload.ProgressIndicators.TimeElapsed Or Global.Telerik.Web.UI.Upload.ProgressIndicators.TimeEstimated Or Global.Telerik.Web.UI.Upload.ProgressIndicators.TransferSpeed

                    'localisation
                    Services.Localization.Localization.LocalizeControl(ctlProgress, MyBase.LocalResourceFile)
                    Services.Localization.Localization.LocalizeControl(ctlUpload, MyBase.LocalResourceFile)
                Else

                    If ctlUpload.UploadedFiles.Count > 0 Then
                        For Each file As UploadedFile In ctlUpload.UploadedFiles
                            ' A generated name keeps files with the same user filename apart; the
                            ' original name is kept in OriginalFilename.
                            Dim strFilePath As String = Paths.GetMappedPath(Paths.PathTypes.Temp) & Common.Globals.GetTempFilename()

                            file.SaveAs(strFilePath)

                            Dim newupload As New DNN.Modules.DMX.Services.Upload.Upload
                            newupload.OriginalFilename = file.FileName
                            newupload.UploadedFile = strFilePath
                            MyBase.Uploads.Add(newupload)
                        Next
                        ' Several files get the generic "File" type. A single file gets its type
                        ' from its extension; for example, "report.pdf" passes ".pdf" to
                        ' GetFileType.
                        If ctlUpload.UploadedFiles.Count > 1 Then
                            MyBase.EntryType = "File"
                        Else
                            MyBase.EntryType = Common.Globals.GetFileType(MyBase.PortalId, Path.GetExtension(MyBase.Uploads(0).OriginalFilename))
                        End If
                    End If
                End If
                ' Checked after both branches, so the upload control is hidden whenever any upload
                ' has been recorded.
                If MyBase.Uploads.Count > 0 Then
                    ctlUpload.Visible = False
                End If

            Catch exc As Exception
                ' Errors are passed to DNN's module load exception handling instead of failing the
                ' page.
                Global.DotNetNuke.Services.Exceptions.Exceptions.ProcessModuleLoadException(Me, exc)
            End Try

        End Sub

        ''' <summary>
        ''' Files are read from UploadedFiles in Page_Load, not in this handler.
        ''' </summary>
        Private Sub ctlUpload_FileUploaded(ByVal sender As Object, ByVal e As FileUploadedEventArgs) Handles ctlUpload.FileUploaded

        End Sub

#End Region

    End Class
End Namespace
