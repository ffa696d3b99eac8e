' Holds the shared string keys for the four standard permission kinds: view, edit, add and
' approve.
Namespace Security
    Public Class DefaultPermissionTypes

        Public Shared VIEW As String = "VIEW"
        Public Shared EDIT As String = "EDIT"
        Public Shared ADD As String = "ADD"
        Public Shared APPROVE As String = "APPROVE"

    End Class
End Namespace
