Namespace Services.Web

    ''' <summary>
    ''' An object of the module's JSON path service: it answers a request for itself (empty
    ''' requestPath) or hands the rest of the path on to the child the first segment names.
    ''' </summary>
    Public Interface IRequestHandler
        Sub HandleServiceRequest(ByRef context As HttpContext, ByVal settings As Common.Settings.Settings, ByVal requestPath As String)
    End Interface

    ''' <summary>An HTTP status code with its description.</summary>
    Public Class HttpResponseCode
        Public ReadOnly code As Integer
        Public ReadOnly description As String

        Public Sub New(ByVal code As Integer, ByVal description As String)
            Me.code = code
            Me.description = description
        End Sub

        Public Shared ReadOnly OK As New HttpResponseCode(200, "OK")
        Public Shared ReadOnly Unauthorized As New HttpResponseCode(401, "Unauthorized")
        Public Shared ReadOnly NotFound As New HttpResponseCode(404, "Not Found")
    End Class

    ''' <summary>Ends a service request, with the description of an HTTP status as its message.</summary>
    Public Class ServiceException
        Inherits Exception

        Public Sub New(ByVal responseCode As HttpResponseCode)
            MyBase.New(responseCode.description)
        End Sub

        Public Shared ReadOnly Property NotFound As ServiceException
            Get
                Return New ServiceException(HttpResponseCode.NotFound)
            End Get
        End Property

        Public Shared ReadOnly Property Unauthorized As ServiceException
            Get
                Return New ServiceException(HttpResponseCode.Unauthorized)
            End Get
        End Property
    End Class

End Namespace
