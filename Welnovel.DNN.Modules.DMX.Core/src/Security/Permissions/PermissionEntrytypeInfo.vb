' Plain data holder that pairs a permission id with an entry type name; the two-argument
' constructor just sets both properties.
Namespace Security.Permissions

  Public Class PermissionEntrytypeInfo

    Private _PermissionId As Integer
    Private _EntryType As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal PermissionId As Integer, ByVal EntryType As String)
      Me.EntryType = EntryType
      Me.PermissionId = PermissionId
    End Sub

    Public Property PermissionId() As Integer
      Get
        Return _PermissionId
      End Get
      Set(ByVal Value As Integer)
        _PermissionId = Value
      End Set
    End Property

    Public Property EntryType() As String
      Get
        Return _EntryType
      End Get
      Set(ByVal Value As String)
        _EntryType = Value
      End Set
    End Property

  End Class

End Namespace
