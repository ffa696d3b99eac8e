Imports System.Web

Namespace Services.Upload.SLUploadProvider

    ''' <summary>
    ''' Interface for userControl classes that processes the uploaded file.
    ''' </summary>
    Public Interface IUploadedFileProcessor
        ''' <summary>
        ''' Implementations get the current HttpContext, so they can read the request and write the
        ''' response.
        ''' </summary>
        Sub ProcessFile(ByVal Context As HttpContext, _
                 ByVal FileGuid As String, _
                 ByVal FileName As String, _
                 ByVal ContextParam As String)

    End Interface
End Namespace
