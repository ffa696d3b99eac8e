Imports Welnovel.DNN.Modules.DMX.Services.Upload.SLUploadProvider

Namespace Services.Upload.CAUploadProvider
    ''' <summary>
    ''' Upload provider whose members all return fixed values: the virtual path of its upload
    ''' control, an empty settings-control path, multi-file support and its provider name.
    ''' </summary>
    Public Class CAUploadProvider
        Inherits UploadProvider


#Region "Constructor"
        Public Sub New()

        End Sub
#End Region


        ''' <summary>
        ''' Gets the path to the Upload Control.
        ''' </summary>
        Public Overrides ReadOnly Property UploadControl() As String
            Get
                ' App-relative virtual path; ASP.NET resolves the leading "~" against the
                ' application root.
                Return "~/DesktopModules/Welnovel/DMX/Providers/UploadProviders/CAUploadProvider/Upload.ascx"
            End Get
        End Property

        ''' <summary>
        ''' Gets the path to the Settings Control
        ''' </summary>
        Public Overrides ReadOnly Property SettingsControl() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property SupportsMultipleFileUpload() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property ProviderName As String
            Get
                ' Fixed identifier string that matches the class name.
                Return "CAUploadProvider"
            End Get
        End Property


    End Class

End Namespace
