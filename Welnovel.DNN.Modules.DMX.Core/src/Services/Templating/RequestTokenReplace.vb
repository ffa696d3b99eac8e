Imports System.Globalization
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Tokens

Namespace Services.Templating

    ''' <summary>
    ''' Token replacement for the module's root pattern: besides the DNN tokens ([user:userid] …)
    ''' it knows [query:name] (a value of the request) and [group:groupid] / [group:groupname]
    ''' (the social group, i.e. role, that the request's "groupid" names). GroupId is that role's
    ''' id, or -1 when the request names none.
    ''' </summary>
    Public Class RequestTokenReplace
        Inherits TokenReplace

        ''' <summary>
        ''' The value stays -1 when groupid is missing, is not an integer, is negative, or names no
        ''' role in the current portal.
        ''' </summary>
        Private ReadOnly _groupId As Integer = -1

        Public Sub New(ByVal request As HttpRequest)
            MyBase.New()
            ' The "query" source is always registered. It reads HttpRequest.Params, which merges
            ' the query string, form, cookies and server variables.
            PropertySource("query") = New RequestPropertyAccess(request)
            Dim groupId As Integer
            ' A groupid of "abc" or "-5" registers no "group" source, so [group:...] tokens are
            ' then handled as unknown.
            If Integer.TryParse(request.Params("groupid"), groupId) AndAlso groupId > -1 Then
                ' The role is looked up only in the current portal, so an id from another portal
                ' finds nothing.
                Dim portalId As Integer = DotNetNuke.Entities.Portals.PortalController.Instance.GetCurrentSettings.PortalId
                Dim role As DotNetNuke.Security.Roles.RoleInfo = New DotNetNuke.Security.Roles.RoleController().GetRoleById(portalId, groupId)
                If role IsNot Nothing Then
                    _groupId = role.RoleID
                    PropertySource("group") = New GroupPropertyAccess(role)
                End If
            End If
        End Sub

        Public ReadOnly Property GroupId As Integer
            Get
                Return _groupId
            End Get
        End Property

        Private Class RequestPropertyAccess
            Implements IPropertyAccess
            Private ReadOnly _request As HttpRequest
            Public Sub New(ByVal request As HttpRequest)
                _request = request
            End Sub
            Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As CultureInfo, ByVal AccessingUser As UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
                ' An absent name returns null and is reported as not found. A name that is present
                ' with an empty value is formatted as an empty string.
                Dim value As String = _request.Params(strPropertyName)
                If value Is Nothing Then
                    PropertyNotFound = True
                    Return ""
                End If
                Return PropertyAccess.FormatString(value, strFormat)
            End Function
            Public ReadOnly Property Cacheability As CacheLevel Implements IPropertyAccess.Cacheability
                Get
                    ' The values depend on each request, so token results must not be cached.
                    Return CacheLevel.notCacheable
                End Get
            End Property
        End Class

        Private Class GroupPropertyAccess
            Implements IPropertyAccess
            Private ReadOnly _role As DotNetNuke.Security.Roles.RoleInfo
            Public Sub New(ByVal role As DotNetNuke.Security.Roles.RoleInfo)
                _role = role
            End Sub
            Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As CultureInfo, ByVal AccessingUser As UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
                ' Property names are matched ignoring case. groupid is formatted with
                ' formatProvider and ignores strFormat, while groupname applies strFormat.
                Select Case strPropertyName.ToLower
                    Case "groupid" : Return _role.RoleID.ToString(formatProvider)
                    Case "groupname" : Return PropertyAccess.FormatString(_role.RoleName, strFormat)
                    Case Else
                        PropertyNotFound = True
                        Return ""
                End Select
            End Function
            Public ReadOnly Property Cacheability As CacheLevel Implements IPropertyAccess.Cacheability
                Get
                    ' The role is fixed per request, which is why the group result is not cached
                    ' either.
                    Return CacheLevel.notCacheable
                End Get
            End Property
        End Class

    End Class

End Namespace
