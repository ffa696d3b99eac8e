' Describes a JavaScript-based upload provider. It names the user control that renders the upload
' page, reports that it has no settings control, and declares support for uploading several files
' at once.
Imports System
Imports Welnovel.DNN.Modules.DMX.Services.Storage

Namespace Services.Upload.JsUploadProvider
	Public Class JsUploadProvider
		Inherits Services.Upload.UploadProvider

		Public Overrides ReadOnly Property UploadControl() As String
			Get
				' Application-relative path of the control that renders the upload interface.
				Return "~/DesktopModules/Welnovel/DMX/Providers/UploadProviders/JsUploadProvider/Upload.ascx"
			End Get
		End Property

		Public Overrides ReadOnly Property SettingsControl() As String
			Get
				' An empty path means this provider offers no settings control.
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
                Return "JsUploadProvider"
            End Get
        End Property

    End Class
End Namespace
