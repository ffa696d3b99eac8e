' Builds role-based access data for a DNN portal: a SQL filter fragment that tests a ';'-delimited
' role-id column against a user's roles, plus role lists for display and for name-to-id lookup.
' The filter and the lookup dictionary are both kept in DataCache, keyed by portal (and by user
' for the filter), and a failed cache read is treated as a miss. The pseudo-roles All Users (-1)
' and Unauthenticated Users (-3) are added alongside the portal's real roles.
Imports System.Web
Imports System.Web.UI.WebControls

Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Security.Roles
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Search

Namespace Security
    Public Class SecurityController

#Region "Public Shared Methods"

        Public Shared Function GetRoleFilter(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal RoleField As String) As String
            ' Fills the [%ROLEFIELD%] placeholder with the caller's column expression, e.g.
            ' RoleField "Roles" turns "';'+[%ROLEFIELD%] LIKE '%;-1;%'" into "';'+Roles LIKE
            ' '%;-1;%'".
            Return SecurityController.GetBaseRoleFilter(PortalId, UserId).Replace("[%ROLEFIELD%]", RoleField)
        End Function

        Public Shared Function GetBaseRoleFilter(ByVal PortalId As Integer, ByVal UserId As Integer) As String
            'Try to get the base Role filter from cache
            Dim _CacheKey As String = "BaseRoleFilter" & PortalId.ToString() & "_" & UserId.ToString()
            Dim _Ret As String = Nothing
            Try
                _Ret = CStr(DataCache.GetCache(_CacheKey))
            Catch ex As Exception
                'Object wasn't in cache
            End Try

            'Get the Base Role Filter
            If _Ret Is Nothing Then
                If UserId <> -1 Then
                    Dim _objUser As UserInfo = UserController.GetUserById(PortalId, UserId)
                    If _objUser IsNot Nothing Then
                        ' Super users get the literal TRUE in place of any LIKE test.
                        If _objUser.IsSuperUser Then
                            _Ret = "TRUE"
                        Else
                            ' Prefixing the column with ';' lets the first id match too: a value
                            ' "5;-1;" becomes ";5;-1;", which matches '%;5;%' and '%;-1;%'. Role
                            ' ids are added as OR clauses only when the user has fewer than 30
                            ' roles; with 30 or more, only the All Users test remains.
                            _Ret = "';'+[%ROLEFIELD%] LIKE '%;-1;%'"
                            Dim _UserRoles As IList(Of UserRoleInfo) = RoleProvider.Instance.GetUserRoles(_objUser, True)
                            If _UserRoles.Count < 30 Then
                                For Each _UserRole As UserRoleInfo In _UserRoles
                                    _Ret = _Ret & " OR ';'+[%ROLEFIELD%] LIKE '%;" & _
                                        _UserRole.RoleID.ToString() & ";%'"
                                Next
                            End If
                        End If
                    End If
                End If

                ' Unknown users get only the All Users clause; anonymous users also get Unauthenticated Users.
                If _Ret Is Nothing Then
                    _Ret = "';'+[%ROLEFIELD%] LIKE '%;-1;%'"
                    If UserId = -1 Then
                        _Ret = _Ret & " OR ';'+[%ROLEFIELD%] LIKE '%;-3;%'"
                    End If
                End If

                'Save the filter to the cache
                DataCache.SetCache(_CacheKey, _Ret)
            End If

            Return _Ret
        End Function

        ''' <summary>
        ''' Returns ListItems whose text is the display name and whose value is the role id as a
        ''' string. All Users (-1) and Unauthenticated Users (-3) come first, then the portal roles
        ''' in provider order; names are localized only when an HttpContext exists, and English
        ''' literals are used otherwise.
        ''' </summary>
        Public Shared Function PortalRoles(ByVal PortalId As Integer) As ArrayList
            'Get the portal roles
            Dim _PortalRoles As ArrayList = RoleProvider.Instance.GetRoles(PortalId)

            Dim _RolesList As New ArrayList()

            'Add All Users Role
            If System.Web.HttpContext.Current IsNot Nothing Then
                _RolesList.Add(New System.Web.UI.WebControls.ListItem(Localization.GetString("AllUsers", Localization.SharedResourceFile), "-1"))
                _RolesList.Add(New System.Web.UI.WebControls.ListItem(Localization.GetString("UnauthenticatedUsers", Localization.SharedResourceFile), "-3"))
            Else
                _RolesList.Add(New System.Web.UI.WebControls.ListItem("All Users", "-1"))
                _RolesList.Add(New System.Web.UI.WebControls.ListItem("Unauthenticated Users", "-3"))
            End If

            For Each _PortalRole As RoleInfo In _PortalRoles
                _RolesList.Add(New System.Web.UI.WebControls.ListItem(_PortalRole.RoleName, _PortalRole.RoleID.ToString()))
            Next
            Return _RolesList
        End Function

        Public Shared Function PortalRolesLookupDictionary(ByVal portalId As Integer) As Dictionary(Of String, Integer)
            ' The cache key holds only the portal, so the pseudo-role names cached are those of
            ' whichever context first builds the dictionary.
            Dim _cacheKey As String = String.Format("PortalRolesLookupDictionary{0}", portalId)
            Dim _lookupDictionary As Dictionary(Of String, Integer) = Nothing

            Try
                _lookupDictionary = CType(DataCache.GetCache(_cacheKey), Dictionary(Of String, Integer))
            Catch ex As Exception
                'this can throw but is not critical- we will just re-fetch the object
            End Try

            If _lookupDictionary Is Nothing Then
                _lookupDictionary = New Dictionary(Of String, Integer)()
                Dim _rolesList As ArrayList = RoleProvider.Instance.GetRoles(portalId)
                For Each _role As RoleInfo In _rolesList
                    ' Dictionary.Add throws ArgumentException on a repeated name, e.g. two roles
                    ' with the same name, or a role named like the All Users text.
                    _lookupDictionary.Add(_role.RoleName, _role.RoleID)
                Next

                'Add All Users Role
                If System.Web.HttpContext.Current IsNot Nothing Then
                    _lookupDictionary.Add(Localization.GetString("AllUsers", Localization.SharedResourceFile), -1)
                    _lookupDictionary.Add(Localization.GetString("UnauthenticatedUsers", Localization.SharedResourceFile), -3)
                Else
                    _lookupDictionary.Add("All Users", -1)
                    _lookupDictionary.Add("Unauthenticated Users", -3)
                End If

                'save in the cache
                DataCache.SetCache(_cacheKey, _lookupDictionary)
            End If

            Return _lookupDictionary
        End Function

#End Region

    End Class
End Namespace
