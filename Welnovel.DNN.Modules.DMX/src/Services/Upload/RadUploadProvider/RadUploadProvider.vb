' Registers a Telerik-based upload provider by overriding the UploadProvider base properties. It
' points the host at this provider's Upload.ascx control, supplies no settings control, allows
' several files per upload and identifies itself as "RadUploadProvider".
Imports Welnovel.DNN.Modules.DMX.Services.Upload

Namespace Services.Upload.RadUploadProvider
#Region "RadUploadProvider Provider Class"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The RadUploadProvider Class provides the upload functionality
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class RadUploadProvider
        Inherits UploadProvider

#Region "Properties"

        Public Overrides ReadOnly Property UploadControl() As String
            Get
                ' An application-relative path to the user control that performs the upload.
                Return "~/DesktopModules/Welnovel/DMX/Providers/UploadProviders/RadUploadProvider/Upload.ascx"
            End Get
        End Property

        Public Overrides ReadOnly Property SettingsControl() As String
            Get
                ' An empty path; this provider has no settings control of its own.
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property SupportsMultipleFileUpload() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property ProviderName() As String
            Get
                Return "RadUploadProvider"
            End Get
        End Property

#End Region

    End Class

#End Region

End Namespace
