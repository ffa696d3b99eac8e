' Models role-based permission entries for the module and checks them against the current user.
' SimplePermissionCollection is a typed list over CollectionBase, and CompareSimplePermissions
' orders its items by SimplePermissionID for CompareTo. SimplePermissionController builds
' collections from a semicolon-separated string of role ids. It grants access to each numeric role
' for the single built-in ALLOW permission from GetPermissions, and it tests membership by key and
' role name through PortalSecurity. SimplePermissionInfo extends PermissionInfo with role and
' access fields, and its equality covers access, role and permission id.
Imports System.Collections

Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Security
Imports DotNetNuke.Security.Permissions
Imports System.Xml.Serialization

Namespace Security.Permissions

  Public Class SimplePermissionCollection
    Inherits CollectionBase

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Casts each element, so an element of any other type throws InvalidCastException.
    ''' </summary>
    Public Sub New(ByVal SimplePermissions As ArrayList)
      Dim i As Integer
      For i = 0 To SimplePermissions.Count - 1
        Dim objSimplePermission As SimplePermissionInfo = CType(SimplePermissions(i), SimplePermissionInfo)
        Add(objSimplePermission)
      Next
    End Sub

    Default Public Property Item(ByVal index As Integer) As SimplePermissionInfo
      Get
        Return CType(List(index), SimplePermissionInfo)
      End Get
      Set(ByVal Value As SimplePermissionInfo)
        List(index) = Value
      End Set
    End Property

    Public Function Add(ByVal value As SimplePermissionInfo) As Integer
      Return List.Add(value)
    End Function

    Public Function IndexOf(ByVal value As SimplePermissionInfo) As Integer
      Return List.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As SimplePermissionInfo)
      List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As SimplePermissionInfo)
      List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As SimplePermissionInfo) As Boolean
      Return List.Contains(value)
    End Function

    ''' <summary>
    ''' Returns True when both collections have the same count and, after sorting by
    ''' SimplePermissionID, each position has the same id and AllowAccess. Both collections are
    ''' sorted in place, so calling this reorders the items of this collection and of the argument.
    ''' </summary>
    Public Function CompareTo(ByVal objSimplePermissionCollection As SimplePermissionCollection) As Boolean
      Dim i As Integer
      If objSimplePermissionCollection.Count <> Me.Count Then
        Return False
      Else
        InnerList.Sort(New CompareSimplePermissions)
        objSimplePermissionCollection.InnerList.Sort(New CompareSimplePermissions)
        Dim objSimplePermission As SimplePermissionInfo
        ' The loop variable is not used; i walks both lists in step from 0.
        For Each objSimplePermission In objSimplePermissionCollection
          If objSimplePermissionCollection(i).SimplePermissionID <> Me(i).SimplePermissionID Or objSimplePermissionCollection(i).AllowAccess <> Me(i).AllowAccess Then
            Return False
          End If
          i += 1
        Next
        Return True
      End If
    End Function

  End Class

  Public Class CompareSimplePermissions
    Implements IComparer

    ''' <summary>
    ''' Sorts ascending by SimplePermissionID; both arguments must be SimplePermissionInfo.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
      Return CType(x, SimplePermissionInfo).SimplePermissionID.CompareTo(CType(y, SimplePermissionInfo).SimplePermissionID)
    End Function

  End Class

  Public Class SimplePermissionInfo
    Inherits PermissionInfo


    Private _SimplePermissionID As Integer
    Private _roleID As Integer
    Private _AllowAccess As Boolean
    Private _RoleName As String

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Left out of XML serialization, as is RoleID; only RoleName and AllowAccess get named
    ''' elements here.
    ''' </summary>
    <XmlIgnore()> Public Property SimplePermissionID() As Integer
      Get
        Return _SimplePermissionID
      End Get
      Set(ByVal Value As Integer)
        _SimplePermissionID = Value
      End Set
    End Property
    <XmlIgnore()> Public Property RoleID() As Integer
      Get
        Return _roleID
      End Get
      Set(ByVal Value As Integer)
        _roleID = Value
      End Set
    End Property
    <XmlElement("rolename")> Public Property RoleName() As String
      Get
        Return _RoleName
      End Get
      Set(ByVal Value As String)
        _RoleName = Value
      End Set
    End Property
    <XmlElement("allowaccess")> Public Property AllowAccess() As Boolean
      Get
        Return _AllowAccess
      End Get
      Set(ByVal Value As Boolean)
        _AllowAccess = Value
      End Set
    End Property
    ''' <summary>
    ''' RoleName and SimplePermissionID are not compared, so two entries for the same role,
    ''' permission and access are equal even when their ids differ. The collection's Contains,
    ''' IndexOf and Remove rely on this equality.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Dim eq As Boolean
      ' Requires an exact type match, so a subclass instance never equals a base instance.
      If (obj Is Nothing) OrElse Me.GetType() IsNot obj.GetType Then
        eq = False
      Else
        Dim p As SimplePermissionInfo = CType(obj, SimplePermissionInfo)
        eq = ((Me.AllowAccess = p.AllowAccess) And (Me.RoleID = p.RoleID) And (Me.PermissionId = p.PermissionId))
      End If
      Return eq
    End Function

  End Class

  Public Class SimplePermissionController

    ''' <summary>
    ''' Returns True for the first entry whose key matches exactly and whose RoleName includes the
    ''' current user. An empty collection returns False.
    ''' </summary>
    Public Shared Function HasSimplePermission(ByVal objSimplePermissions As SimplePermissionCollection, ByVal PermissionKey As String) As Boolean
      With objSimplePermissions
        Dim i As Integer
        For i = 0 To .Count - 1
          Dim objSimplePermission As SimplePermissionInfo = .Item(i)
          If objSimplePermission.PermissionKey = PermissionKey AndAlso PortalSecurity.IsInRoles(objSimplePermission.RoleName) Then
            Return True
          End If
        Next
      End With
      Return False
    End Function

    ''' <summary>
    ''' Only the built-in ALLOW permission passes the filter, so the result holds one entry per
    ''' numeric role id in AllowRoles; for example, "1;4" gives two entries.
    ''' </summary>
    Public Function GetSimplePermissionsCollection(ByVal AllowRoles As String, ByVal PortalId As Integer, ByVal ModuleId As Integer) As SimplePermissionCollection
      Dim objSimplePermissionCollection As IList = New SimplePermissionCollection
      Dim objPermissionController As New DotNetNuke.Security.Permissions.PermissionController
      Dim objPermission As DotNetNuke.Security.Permissions.PermissionInfo
      For Each objPermission In GetPermissions()
        If objPermission.PermissionCode <> "SYSTEM_MODULE_DEFINITION" AndAlso objPermission.PermissionKey = "ALLOW" Then
          AddRolesToCollection(CType(objSimplePermissionCollection, SimplePermissionCollection), AllowRoles, objPermission)
        End If
      Next
      Return CType(objSimplePermissionCollection, SimplePermissionCollection)
    End Function

    Private Sub AddRolesToCollection(ByRef PermColl As SimplePermissionCollection, ByVal PermissionRoles As String, ByVal Permission As DotNetNuke.Security.Permissions.PermissionInfo)
      Dim roleID As String
      ' Empty or non-numeric segments, such as the one after a trailing ';', are skipped.
      For Each roleID In PermissionRoles.Split(New Char() {";"c})
        If IsNumeric(roleID) Then
          Dim objSimplePermission As New SimplePermissionInfo
          objSimplePermission.AllowAccess = True
          ' The id is derived from the role: role 4 gives 4000 and role -1 gives -1000, so entries
          ' sort by role through this value.
          objSimplePermission.SimplePermissionID = 1000 * Integer.Parse(roleID)
          objSimplePermission.PermissionId = Permission.PermissionID
          objSimplePermission.PermissionKey = Permission.PermissionKey
          objSimplePermission.RoleID = Integer.Parse(roleID)
          PermColl.Add(objSimplePermission)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Turns role ids into role names, each followed by ';'. For example, "1;3" gives the two names
    ''' joined and ended by ';', and a single id "3" gives its name plus ';'. An empty or blank
    ''' string gives just ";".
    ''' </summary>
    Public Function GetRoleNamesFromRoleIDs(ByVal Roles As String) As String
      Dim strRoles As String = ""
      ' A ';' at position 0 does not count, so such a string takes the single-id branch.
      If Roles.IndexOf(";") > 0 Then
        Dim arrRoles As String() = Split(Roles, ";")
        Dim i As Integer
        For i = 0 To arrRoles.Length - 1
          If IsNumeric(arrRoles(i)) Then
            strRoles = strRoles & Globals.GetRoleName(Convert.ToInt32(arrRoles(i))) & ";"
          End If
        Next
      ElseIf Roles.Trim.Length > 0 Then
        strRoles = Globals.GetRoleName(Convert.ToInt32(Roles.Trim))
      End If
      If Not strRoles.EndsWith(";") Then
        strRoles &= ";"
      End If
      Return strRoles
    End Function

    ''' <summary>
    ''' Built in memory rather than loaded: it returns one ALLOW permission with fixed ids, which is
    ''' the entry GetSimplePermissionsCollection filters on.
    ''' </summary>
    Public Shared Function GetPermissions() As ArrayList
      Dim arrPermissions As New ArrayList
      Dim objPermission As New DotNetNuke.Security.Permissions.PermissionInfo
      objPermission.ModuleDefID = 1
      objPermission.PermissionCode = "WELNOVEL_DMX"
      objPermission.PermissionID = 1
      objPermission.PermissionKey = "ALLOW"
      objPermission.PermissionName = "SimpleAllow"
      arrPermissions.Add(objPermission)
      Return arrPermissions
    End Function

  End Class

End Namespace
