Namespace UI
    ''' <summary>
    ''' PageBase exposes the current DMX user to every .aspx page in the module.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PageBase
        Inherits DotNetNuke.Framework.PageBase


        Private _user As Security.DMXUser = Nothing
        Public Property User As Security.DMXUser
            Get
                ' Fetched once per page instance and reused. Setting Nothing makes the next read
                ' fetch the current user again.
                If _user Is Nothing Then _user = Security.DMXUser.GetCurrentUser
                Return _user
            End Get
            Set(value As Security.DMXUser)
                _user = value
            End Set
        End Property

    End Class
End Namespace
