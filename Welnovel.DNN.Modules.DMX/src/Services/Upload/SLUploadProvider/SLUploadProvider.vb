Imports Welnovel.DNN.Modules.DMX.Services.Upload

Namespace Services.Upload.SLUploadProvider
    ''' <summary>
    ''' Each member overrides the UploadProvider base with a constant, so every instance reports the
    ''' same control path, settings value, multi-file support and name, and no state is kept between
    ''' calls.
    ''' </summary>
    Public Class SLUploadProvider
        Inherits UploadProvider

        Public Overrides ReadOnly Property UploadControl() As String
            Get
                ' The tilde resolves against the application root.
                Return "~/DesktopModules/Welnovel/DMX/Providers/UploadProviders/SLUploadProvider/Upload.ascx"
            End Get
        End Property

        Public Overrides ReadOnly Property SettingsControl() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property SupportsMultipleFileUpload() As Boolean
            Get
                ' True tells callers this provider accepts several files in one upload.
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property ProviderName() As String
            Get
                ' The name is a fixed literal and is not the class name SLUploadProvider, so it
                ' does not change if the class is renamed.
                Return "SilverlightUploadProvider"
            End Get
        End Property

    End Class
End Namespace
