' Moves application permissions between the database, reached through DataProvider.Instance(), and
' ApplicationPermissionInfo objects. It lists a user's permission keys, loads a portal's grants
' into a collection, stores one grant, and replaces a portal's grants with a collection's allowed
' entries.
Imports System
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Search
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Services.Exceptions
Imports Welnovel.DNN.Modules.DMX.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports System.Collections.Generic
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Namespace Security.ApplicationPermissions
    Public Class ApplicationPermissionsController
        ''' <summary>
        ''' Keys are upper-cased, so "edit" becomes "EDIT" and callers must compare against
        ''' upper-case keys; repeated rows give repeated keys.
        ''' </summary>
        Public Shared Function GetApplicationPermissionsForUser(portalId As Integer, userId As Integer) As List(Of String)
            Dim lst = New List(Of String)
            Using dr = DataProvider.Instance().GetApplicationPermissionsForUser(portalId, userId)
                While dr.Read()
                    lst.Add(CStr(dr("PermissionKey")).ToUpper())
                End While
            End Using

            Return lst
        End Function
        ''' <summary>
        ''' Each row goes through Fill, which does not set PermissionKey, so the collection's
        ''' methods fetch it on demand. No rows give an empty collection.
        ''' </summary>
        Public Shared Function GetApplicationPermissions(portalId As Integer) As ApplicationPermissionCollection
            Dim pc = New ApplicationPermissionCollection()
            Using dr = DataProvider.Instance().GetApplicationPermissions(portalId)
                While dr.Read()
                    Dim applicationPermission = New ApplicationPermissionInfo()
                    applicationPermission.Fill(dr)
                    pc.Add(applicationPermission)
                End While
            End Using
            Return pc
        End Function
        ''' <summary>
        ''' Stores only the six stored fields; key, names and add-on are not passed.
        ''' </summary>
        Public Shared Sub SetApplicationPermission(objApplicationPermission As ApplicationPermissionInfo)
            DataProvider.Instance().SetApplicationPermission(objApplicationPermission.PortalId, _
                                                   objApplicationPermission.AllowAccess, objApplicationPermission.Expires, _
                                                   objApplicationPermission.PermissionId, _
                                                   objApplicationPermission.RoleId, _
                                                   objApplicationPermission.UserId)
        End Sub
        ''' <summary>
        ''' Takes the portal from the first entry, deletes all its stored rows, then writes back
        ''' only entries with AllowAccess set, so denied entries are dropped. For three entries in
        ''' portal 0 with one denied, portal 0 is cleared and two rows are inserted; an empty
        ''' collection deletes nothing.
        ''' </summary>
        Public Shared Sub SetApplicationPermissions(permissions As ApplicationPermissionCollection)
            If permissions.Count > 0 Then
                DataProvider.Instance().DeleteApplicationPermissions(permissions(0).PortalId)
            End If
            For Each p As ApplicationPermissionInfo In permissions
                If p.AllowAccess Then
                    ApplicationPermissionsController.SetApplicationPermission(p)
                End If
            Next
        End Sub
    End Class
End Namespace
