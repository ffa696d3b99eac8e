' Holds permissions keyed by permission key in a dictionary and presents them in a fixed order:
' the standard keys VIEW, EDIT, ADD and APPROVE come first when present, then every other key.
' Members that change the contents touch only the dictionary and mark the order stale. Keys and
' Values rebuild the ordered key map and value list through SortLists on their next read. The
' integer indexer reads positions from that map, so it follows the order as last rebuilt.
Namespace Security.Permissions

  Public Class PermissionCollection
    Implements IDictionary(Of String, PermissionInfo)

    Private _permissions As New Dictionary(Of String, PermissionInfo)
    ''' <summary>
    ''' Set by Add, Remove, Clear and the key indexer's setter. Keys and Values rebuild the order lazily when they see it set.
    ''' </summary>
    Private _isDirty As Boolean = False
    ''' <summary>
    ''' Maps a position to a key as last built by SortLists. Positions run from 0 to Count-1 with no
    ''' gaps, so the sorted dictionary acts as an ordered list.
    ''' </summary>
    Private _keys As New SortedDictionary(Of Integer, String)
    ''' <summary>
    ''' Holds the values in the same order as _keys. Values hands out this same list, so its
    ''' contents change whenever SortLists rebuilds it.
    ''' </summary>
    Private _values As New List(Of PermissionInfo)

    ''' <summary>
    ''' Rebuilds _keys and _values from _permissions. For keys {"DELETE","EDIT","VIEW"} the result
    ''' is 0 VIEW, 1 EDIT, 2 DELETE. Keys outside the four standard ones keep the order in which the
    ''' dictionary enumerates them.
    ''' </summary>
    Private Sub SortLists()
      _keys.Clear()
      Dim standardKeys As String() = {"VIEW", "EDIT", "ADD", "APPROVE"}
      Dim key As String = ""
      Dim i As Integer = 0
      For Each key In standardKeys
        If ContainsKey(key) Then
          _keys.Add(i, key)
          i += 1
        End If
      Next
      For Each key In _permissions.Keys
        ' Skips the standard keys, which the first loop already placed, so that none of them
        ' appears twice in the order.
        If key <> "VIEW" AndAlso key <> "EDIT" AndAlso key <> "ADD" AndAlso key <> "APPROVE" Then
          _keys.Add(i, key)
          i += 1
        End If
      Next
      _values.Clear()
      For Each key In _keys.Values
        _values.Add(Me.Item(key))
      Next
      ' Cleared only after both ordered structures match the dictionary again.
      _isDirty = False
    End Sub

    Public Sub Add(ByVal item As KeyValuePair(Of String, PermissionInfo)) Implements ICollection(Of KeyValuePair(Of String, PermissionInfo)).Add
      ' A key that is already present is ignored rather than replaced, and the order is not marked
      ' stale.
      If Not ContainsKey(item.Key) Then
        _permissions.Add(item.Key, item.Value)
        _isDirty = True
      End If
    End Sub

    Public Sub Clear() Implements ICollection(Of KeyValuePair(Of String, PermissionInfo)).Clear
      _permissions.Clear()
      _isDirty = True
    End Sub

    Public Function Contains(ByVal item As KeyValuePair(Of String, PermissionInfo)) As Boolean Implements ICollection(Of KeyValuePair(Of String, PermissionInfo)).Contains
      Dim value As PermissionInfo = Nothing
      ' Matches only when the key exists and its stored value equals item.Value by the type's
      ' default equality. Because of this, Remove(item) with a different value for the same key
      ' removes nothing.
      Return _permissions.TryGetValue(item.Key, value) AndAlso EqualityComparer(Of PermissionInfo).Default.Equals(value, item.Value)
    End Function

    Public Sub CopyTo(ByVal array() As KeyValuePair(Of String, PermissionInfo), ByVal arrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of String, PermissionInfo)).CopyTo
    End Sub

    Public ReadOnly Property Count() As Integer Implements ICollection(Of KeyValuePair(Of String, PermissionInfo)).Count
      Get
        Return _permissions.Count
      End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of KeyValuePair(Of String, PermissionInfo)).IsReadOnly
      Get
        Return False
      End Get
    End Property

    Public Function Remove(ByVal item As KeyValuePair(Of String, PermissionInfo)) As Boolean Implements ICollection(Of KeyValuePair(Of String, PermissionInfo)).Remove
      If Contains(item) Then
        _permissions.Remove(item.Key)
        _isDirty = True
        Return True
      End If
      Return False
    End Function

    Public Sub Add(ByVal key As String, ByVal value As PermissionInfo) Implements IDictionary(Of String, PermissionInfo).Add
      If Not _permissions.ContainsKey(key) Then
        _permissions.Add(key, value)
        _isDirty = True
      End If
    End Sub

    Public Function ContainsKey(ByVal key As String) As Boolean Implements IDictionary(Of String, PermissionInfo).ContainsKey
      Return _permissions.ContainsKey(key)
    End Function

    Default Public Property Item(ByVal key As String) As PermissionInfo Implements IDictionary(Of String, PermissionInfo).Item
      Get
        Return _permissions(key)
      End Get
      Set(ByVal value As PermissionInfo)
        ' Assigning through the setter adds the key when it is missing, so it also marks the order
        ' stale.
        _permissions(key) = value
        _isDirty = True
      End Set
    End Property

    ''' <summary>
    ''' Translates a position into a key through _keys. That map is rebuilt only when Keys or Values
    ''' is read, so positions reflect the order as of that last read. An index that is not in the
    ''' map throws KeyNotFoundException.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As PermissionInfo
      Get
        Return Me.Item(_keys(index))
      End Get
      Set(ByVal value As PermissionInfo)
        Me.Item(_keys(index)) = value
      End Set
    End Property

    Public ReadOnly Property Keys() As ICollection(Of String) Implements IDictionary(Of String, PermissionInfo).Keys
      Get
        ' Rebuilds only when a change happened since the last sort, so repeated reads reuse the
        ' cached order.
        If _isDirty Then
          SortLists()
        End If
        ' Returns the sorted dictionary's value view. It follows later rebuilds because SortLists
        ' clears and refills the same instance.
        Return _keys.Values
      End Get
    End Property

    Public Function Remove(ByVal key As String) As Boolean Implements IDictionary(Of String, PermissionInfo).Remove
      If _permissions.ContainsKey(key) Then
        _permissions.Remove(key)
        _isDirty = True
        Return True
      End If
      Return False
    End Function

    Public Function TryGetValue(ByVal key As String, ByRef value As PermissionInfo) As Boolean Implements IDictionary(Of String, PermissionInfo).TryGetValue
      Return _permissions.TryGetValue(key, value)
    End Function

    Public ReadOnly Property Values() As ICollection(Of PermissionInfo) Implements IDictionary(Of String, PermissionInfo).Values
      Get
        If _isDirty Then
          SortLists()
        End If
        Return _values
      End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of String, PermissionInfo)) Implements IEnumerable(Of KeyValuePair(Of String, PermissionInfo)).GetEnumerator
      Return Nothing
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return Nothing
    End Function

  End Class

End Namespace
