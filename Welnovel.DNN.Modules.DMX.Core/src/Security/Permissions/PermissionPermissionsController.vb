' Loads and saves a portal's permission records through the module's DataProvider. Reading builds
' one PermissionPermissionInfo per row, filled by its Fill method. Saving a collection replaces
' the portal's stored set: it deletes first, then inserts each item in turn.
Imports System.Data
Imports DotNetNuke
Imports Welnovel.DNN.Modules.DMX.Data

Namespace Security.Permissions
    Public Class PermissionPermissionsController
        Public Shared Function GetPermissionPermissions(ByVal portalId As Integer) As PermissionPermissionCollection

            Dim collPermissions As New PermissionPermissionCollection

            ' Using disposes the reader even if Fill throws. A portal with no rows yields an empty
            ' collection.
            Using dr As IDataReader = DataProvider.Instance().GetPermissionPermissions(portalId)
                ' Fill collection
                While dr.Read
                    Dim p As New PermissionPermissionInfo()
                    p.Fill(dr)
                    collPermissions.Add(p)
                End While
            End Using

            Return collPermissions

        End Function

        Public Shared Sub SetPermissionPermission(ByVal objPermissionPermission As PermissionPermissionInfo)

            ' Only these six values are stored. Names, PermissionKey and Addon are not persisted
            ' by this call.
            DataProvider.Instance().SetPermissionPermission(objPermissionPermission.PortalId, _
                                                           objPermissionPermission.AllowAccess, _
                                                           objPermissionPermission.Expires, _
                                                           objPermissionPermission.PermissionId, _
                                                           objPermissionPermission.RoleId, _
                                                           objPermissionPermission.UserId)

        End Sub

        Public Shared Sub SetPermissionPermissions(ByVal permissions As PermissionPermissionCollection)

            'Delete all previous permissions
            If permissions.Count > 0 Then

                ' The portal to clear comes from the first item, so every item is expected to
                ' share that portal. An empty collection deletes nothing and inserts nothing.
                DataProvider.Instance().DeletePermissionPermissions(permissions(0).PortalId)

            End If

            'Add New Permissions
            For Each objPermission As PermissionPermissionInfo In permissions
                SetPermissionPermission(objPermission)
            Next

        End Sub
    End Class 'PermissionPermissionController
End Namespace
