' Reads, adds and deletes links between entry types and permission ids through the module's data
' provider. DotNetNuke's CBO maps the returned rows into PermissionEntrytypeInfo objects.
Imports DotNetNuke.Common.Utilities
Imports Welnovel.DNN.Modules.DMX.Data

Namespace Security.Permissions

    Public Class PermissionEntrytypesController
        Public Shared Function GetPermissionEntrytype(EntryType As String, PermissionId As Integer) As PermissionEntrytypeInfo
            ' CBO.FillObject gives Nothing when no row exists for this entry type and permission
            ' pair.
            Return CBO.FillObject(Of PermissionEntrytypeInfo)(DataProvider.Instance.GetPermissionEntrytype(EntryType, PermissionId))
        End Function
        Public Shared Sub AddPermissionEntrytype(objPermissionEntrytype As PermissionEntrytypeInfo)
            Welnovel.DNN.Modules.DMX.Data.DataProvider.Instance().AddPermissionEntrytype(objPermissionEntrytype.EntryType, objPermissionEntrytype.PermissionId)
        End Sub
        Public Shared Sub DeletePermissionEntrytype(EntryType As String, PermissionId As Integer)
            Welnovel.DNN.Modules.DMX.Data.DataProvider.Instance().DeletePermissionEntrytype(EntryType, PermissionId)
        End Sub
        ''' <summary>
        ''' An instance method, unlike the other members, so it needs a controller object; it
        ''' returns an untyped ArrayList.
        ''' </summary>
        Public Function GetPermissionEntrytypesByPermission(PermissionId As Integer) As ArrayList
            Return CBO.FillCollection(DataProvider.Instance().GetPermissionEntrytypesByPermission(PermissionId), _
                                      GetType(PermissionEntrytypeInfo))
        End Function
    End Class


End Namespace
