' Loads and saves permission records through the shared DataProvider instance and turns reader
' rows into PermissionInfo objects. Single-record lookups hand the reader to FillPermissionInfo,
' which advances and closes it itself. List lookups loop over the reader and fill each row without
' reading ahead or closing, and Using then disposes the reader. Each list result is a
' PermissionCollection keyed by PermissionKey. The overloads that take a user id also read
' IsAllowedToEdit and report through a ByRef flag whether any row grants it.
Imports DotNetNuke.Common.Utilities
Imports Welnovel.DNN.Modules.DMX.Data

Namespace Security.Permissions


  Public Class PermissionsController

    #Region " Public Methods "

    ''' <summary>
    ''' Returns Nothing when the provider's reader has no row.
    ''' </summary>
    Public Shared Function GetPermission(ByVal PermissionId As Integer) As PermissionInfo
      Return FillPermissionInfo(DataProvider.Instance().GetPermission(PermissionId), False)
    End Function

    Public Shared Function AddPermission(ByVal objPermission As PermissionInfo) As Integer
      ' Passes every field except PermissionId and returns the provider's integer result
      ' unchanged.
      Return DataProvider.Instance().AddPermission(objPermission.PortalId, objPermission.Addon, objPermission.PermissionKey, objPermission.ResourceFile)
    End Function

    Public Shared Sub UpdatePermission(ByVal objPermission As PermissionInfo)
      DataProvider.Instance().UpdatePermission(objPermission.PortalID, objPermission.Addon, objPermission.PermissionId, objPermission.PermissionKey, objPermission.ResourceFile)
    End Sub

    Public Shared Sub DeletePermission(ByVal PermissionId As Integer)
      DataProvider.Instance().DeletePermission(PermissionId)
    End Sub

    Public Shared Function GetPermission(ByVal PermissionKey As String, ByVal PortalId As Integer) As PermissionInfo
      Return FillPermissionInfo(DataProvider.Instance().GetPermission(PermissionKey, PortalId), False)
    End Function

    Public Shared Function GetEntryPermissionsForUser(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal UserId As Integer) As PermissionCollection
      Dim objPermissions As New PermissionCollection
      Using dr As IDataReader = DataProvider.Instance().GetEntryPermissionsForUser(PortalId, EntryId, UserId)
        Dim objPermission As PermissionInfo
        While (dr.Read())
          objPermission = FillPermissionInfo(dr, False, False, False)
          ' A row whose PermissionKey was already added is dropped, because the collection's Add
          ' keeps the first value.
          objPermissions.Add(objPermission.PermissionKey, objPermission)
        End While
      End Using
      Return objPermissions
    End Function
    Public Shared Function GetPermissionsByPortal(ByVal PortalID As Integer) As PermissionCollection
      Dim objPermissions As New PermissionCollection
      Using dr As IDataReader = DataProvider.Instance().GetPermissionsByPortal(PortalID)
        Dim objPermission As PermissionInfo
        While (dr.Read())
          ' IsAllowedToEdit is not read here, so each entry keeps that property's default.
          objPermission = FillPermissionInfo(dr, False, False, False)
          objPermissions.Add(objPermission.PermissionKey, objPermission)
        End While
      End Using
      Return objPermissions
    End Function

    Public Shared Function GetPermissionsByPortal(ByVal PortalID As Integer, _
                ByVal UserId As Integer, _
                ByRef hasEnabledPermissions As Boolean) As PermissionCollection
      ' Reset first so the ByRef flag is False when the reader returns no rows.
      hasEnabledPermissions = False
      Dim objPermissions As New PermissionCollection
      Using dr As IDataReader = DataProvider.Instance().GetPermissionsByPortal(PortalID, UserId)
        Dim objPermission As PermissionInfo
        While (dr.Read())
          objPermission = FillPermissionInfo(dr, True, False, False)
          objPermissions.Add(objPermission.PermissionKey, objPermission)
          ' Turns True once any row grants edit and then stays True; for example, rows False,
          ' True, False leave it True.
          hasEnabledPermissions = hasEnabledPermissions Or objPermission.IsAllowedToEdit
        End While
      End Using
      Return objPermissions
    End Function

    Public Shared Function GetPermissionsForEntrytype(ByVal PortalID As Integer, _
                ByVal UserId As Integer, _
                ByVal EntryType As String, _
                ByRef hasEnabledPermissions As Boolean) As PermissionCollection
      hasEnabledPermissions = False
      Dim objPermissions As New PermissionCollection
      ' The provider takes the entry type before the user id, unlike this method's parameter
      ' order.
      Using dr As IDataReader = DataProvider.Instance().GetPermissionsForEntrytype(PortalID, EntryType, UserId)
        Dim objPermission As PermissionInfo
        While (dr.Read())
          objPermission = FillPermissionInfo(dr, True, False, False)
          objPermissions.Add(objPermission.PermissionKey, objPermission)
          hasEnabledPermissions = hasEnabledPermissions Or objPermission.IsAllowedToEdit
        End While
      End Using
      Return objPermissions
    End Function

    Public Shared Function GetPermissionsForEntrytype(ByVal PortalID As Integer, ByVal EntryType As String _
                ) As PermissionCollection
      Dim objPermissions As New PermissionCollection
      Using dr As IDataReader = DataProvider.Instance().GetPermissionsForEntrytype(PortalID, EntryType)
        Dim objPermission As PermissionInfo
        While (dr.Read())
          objPermission = FillPermissionInfo(dr, False, False, False)
          objPermissions.Add(objPermission.PermissionKey, objPermission)
        End While
      End Using
      Return objPermissions
    End Function

    #End Region

    #Region " Private Methods "

    ''' <summary>
    ''' Single-row form: it reads the first row itself and closes the reader, so callers must pass a
    ''' reader they have not advanced or closed.
    ''' </summary>
    Private Shared Function FillPermissionInfo(ByVal dr As IDataReader, _
                    ByVal IncludeEditPermission As Boolean _
                  ) As PermissionInfo
      Return FillPermissionInfo(dr, IncludeEditPermission, True, True)
    End Function
    Private Shared Function FillPermissionInfo(ByVal dr As IDataReader, _
                    ByVal IncludeEditPermission As Boolean, _
                    ByVal CheckForOpenDataReader As Boolean, _
                    ByVal CloseReader As Boolean _
                  ) As PermissionInfo

      Dim fillObject As New PermissionInfo
      Dim objPermissionsController As New PermissionsController
      Dim canContinue As Boolean = True
      ' When this method is asked to read, a reader with no row yields Nothing instead of a
      ' half-filled object.
      If CheckForOpenDataReader Then
        canContinue = False
        If dr.Read() Then
          canContinue = True
        End If
      End If
      If canContinue Then
        With fillObject
          ' Null.SetNull replaces a database null with DotNetNuke's null value for the target's
          ' type, and the current property value is what picks that type.
          .Addon = Convert.ToString(DotNetNuke.Common.Utilities.Null.SetNull(dr("Addon"), .Addon))
          .PermissionId = Convert.ToInt32(DotNetNuke.Common.Utilities.Null.SetNull(dr("PermissionId"), .PermissionId))
          .PermissionKey = Convert.ToString(DotNetNuke.Common.Utilities.Null.SetNull(dr("PermissionKey"), .PermissionKey))
          .PortalId = Convert.ToInt32(DotNetNuke.Common.Utilities.Null.SetNull(dr("PortalID"), .PortalId))
          .ResourceFile = Convert.ToString(DotNetNuke.Common.Utilities.Null.SetNull(dr("ResourceFile"), .ResourceFile))
          ' Only the user-specific callers ask for this column.
          If IncludeEditPermission Then
            .IsAllowedToEdit = Convert.ToBoolean(DotNetNuke.Common.Utilities.Null.SetNull(dr("IsAllowedToEdit"), .IsAllowedToEdit))
          End If
        End With
      Else
        fillObject = Nothing
      End If
      ' Closing here suits the single-row path. List callers pass False because they keep reading
      ' the same reader.
      If CloseReader Then
        dr.Close()
      End If
      Return fillObject

    End Function

    ''' <summary>
    ''' Delegates straight to the provider.
    ''' </summary>
    Public Shared Function IsSuperUser(ByVal UserId As Integer) As Boolean
      Return DataProvider.Instance().IsSuperUser(UserId)
    End Function

    #End Region

  End Class

End Namespace
