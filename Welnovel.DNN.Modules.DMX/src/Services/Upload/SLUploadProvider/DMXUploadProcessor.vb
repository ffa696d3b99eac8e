' Supplies an IUploadedFileProcessor for the upload service; ProcessFile receives the context,
' file id, name and parameter and takes no action.
Imports Welnovel.DNN.Modules.DMX.Services.Upload

Imports System.Web

Namespace Services.Upload.SLUploadProvider
    Public Class DMXUploadProcessor
        Implements IUploadedFileProcessor

        Public Sub ProcessFile(ByVal Context As System.Web.HttpContext, ByVal FileGuid As String, ByVal FileName As String, ByVal ContextParam As String) Implements IUploadedFileProcessor.ProcessFile

        End Sub


    End Class

End Namespace
