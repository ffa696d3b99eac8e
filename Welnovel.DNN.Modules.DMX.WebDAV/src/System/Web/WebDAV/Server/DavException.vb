' Pairs a numeric code with a description in an ApplicationException, both exposed as public
' fields.
Namespace System.Web.WebDAV.Server
    Class DavException
        Inherits ApplicationException

        Public code As Integer
        Public description As String

        Public Sub New(ByVal code As Integer, ByVal description As String)
            Me.code = code
            Me.description = description
        End Sub

    End Class
End Namespace
