Namespace Services.Upload

    ''' <summary>One uploaded file: where it lies on the server and, once stored, its storage key.</summary>
    <Serializable()>
    Public Class Upload
        Public Property UploadedFile As String = ""
        Public Property OriginalFilename As String = ""
        Public Property NewId As String = ""
        Public Property MD5Hash As String = ""
        Public Property FileSize As Long = 0
        Public Property StorageProviderID As Integer = -1
    End Class

End Namespace
