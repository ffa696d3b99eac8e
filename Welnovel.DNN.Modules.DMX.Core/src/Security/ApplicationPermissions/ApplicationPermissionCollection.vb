' Holds a portal's permission grants as a typed list, answers permission questions against them,
' and reads and writes them as XML. Each query walks the items in order. When an item has no
' PermissionKey, the query fetches it by PermissionId through PermissionsController and stores it
' on the item, so later calls skip the lookup. CurrentUserHasPermission and ContainsPermissionKey
' look only at entries with AllowAccess set, while ContainsPermission and ToString ignore it. The
' typed indexer and the For Each loops cast every element to ApplicationPermissionInfo.
Option Strict On
Option Explicit On
Imports System
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports DotNetNuke
Imports System.Xml.Schema
Imports System.Xml
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Localization
Imports DotNetNuke.Services.Exceptions

Namespace Security.ApplicationPermissions
    <Serializable()> _
 Public Class ApplicationPermissionCollection
        Inherits List(Of PermissionInfo)
        Implements IXmlSerializable
        ''' <summary>
        ''' Casts each element to ApplicationPermissionInfo, so an element of any other type makes
        ''' CType throw and stops the constructor part way through.
        ''' </summary>
        Public Sub New(ByVal ApplicationPermissions As ArrayList)
            For index As Integer = 0 To ApplicationPermissions.Count - 1
                Dim objApplicationPermission As ApplicationPermissionInfo
                objApplicationPermission = CType(ApplicationPermissions(index), ApplicationPermissionInfo)
                MyBase.Add(objApplicationPermission)
            Next
        End Sub
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Shadows the base indexer to return the derived type; DirectCast throws if an item added
        ''' through the base list is a plain PermissionInfo.
        ''' </summary>
        Default Public Shadows Property Item(index As Integer) As ApplicationPermissionInfo
            Get
                Return DirectCast(MyBase.Item(index), ApplicationPermissionInfo)
            End Get
            Set(ByVal Value As ApplicationPermissionInfo)
                MyBase.Item(index) = Value
            End Set
        End Property

        ''' <summary>
        ''' Lists who holds PermissionKey, whether access is allowed or not. RoleId -1 adds "All
        ''' Users" and a non-negative RoleId adds the role name. A user id is added only when RoleId
        ''' is below -1 and UserId is not negative. For example, matches with RoleId -1 and a role
        ''' named Editors give ";All Users;Editors;", and no match gives ";", so every name sits
        ''' between semicolons.
        ''' </summary>
        Public Overloads Function ToString(PermissionKey As String) As String
            Dim sPermissions As String = ""
            For Each objApplicationPermission As ApplicationPermissionInfo In Me
                If objApplicationPermission.PermissionKey Is Nothing Then
                    Dim permission = PermissionsController.GetPermission(objApplicationPermission.PermissionId)
                    objApplicationPermission.PermissionKey = permission.PermissionKey
                End If
                If objApplicationPermission.PermissionKey = PermissionKey Then
                    If objApplicationPermission.RoleId = -1 Then
                        sPermissions += ";All Users"
                    ElseIf objApplicationPermission.RoleId > -1 Then
                        sPermissions += ";" + objApplicationPermission.RoleName
                    ElseIf objApplicationPermission.UserId > -1 Then
                        sPermissions += ";" + objApplicationPermission.UserId.ToString()
                    End If
                End If
            Next
            Return sPermissions + ";"
        End Function
        ''' <summary>
        ''' Returns False at once when there is no current user. Otherwise the first allowed entry
        ''' for PermissionKey grants access if it targets all users (RoleId -1), the user's own id,
        ''' or one of the user's role names. Roles are matched by name, not by RoleId.
        ''' </summary>
        Public Function CurrentUserHasPermission(PermissionKey As String) As Boolean
            Dim user = DMXUser.GetCurrentUser()
            If user IsNot Nothing Then
                For Each ap As ApplicationPermissionInfo In Me
                    If ap.PermissionKey Is Nothing Then
                        Dim permission = PermissionsController.GetPermission(ap.PermissionId)
                        ap.PermissionKey = permission.PermissionKey
                    End If
                    If ap.AllowAccess AndAlso ap.PermissionKey = PermissionKey Then
                        If ap.RoleId = -1 Then Return True 'All Users
                        If ap.UserId = user.UserID Then Return True 'current user
                        For Each r In user.Roles 'role name match
                            If ap.RoleName = r Then Return True
                        Next
                    End If
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' True when any entry with AllowAccess set carries permissionKey, whoever it is granted
        ''' to.
        ''' </summary>
        Public Function ContainsPermissionKey(permissionKey As String) As Boolean
            For Each fp As ApplicationPermissionInfo In Me
                If fp.PermissionKey Is Nothing Then
                    Dim permission = PermissionsController.GetPermission(fp.PermissionId)
                    fp.PermissionKey = permission.PermissionKey
                End If
                If fp.AllowAccess AndAlso fp.PermissionKey = permissionKey Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Requires an exact match on key, role and user and ignores AllowAccess, so a denied entry
        ''' still counts.
        ''' </summary>
        Public Function ContainsPermission(permissionKey As String, RoleId As Integer, UserId As Integer) As Boolean
            For Each fp As ApplicationPermissionInfo In Me
                If fp.PermissionKey Is Nothing Then
                    Dim permission = PermissionsController.GetPermission(fp.PermissionId)
                    fp.PermissionKey = permission.PermissionKey
                End If
                If fp.PermissionKey = permissionKey And fp.RoleId = RoleId And fp.UserId = UserId Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Looks the permission up by key within the portal and copies it into a new entry for the
        ''' given role and user. The copying constructor leaves AllowAccess False, so
        ''' CurrentUserHasPermission and ContainsPermissionKey skip this entry until AllowAccess is
        ''' set.
        ''' </summary>
        Public Sub AddPermission(PortalId As Integer, ApplicationId As Integer, PermissionKey As String, RoleId As Integer, UserId As Integer)
            Dim permission = PermissionsController.GetPermission(PermissionKey, PortalId)
            Dim applicationPermission = New ApplicationPermissionInfo(permission)
            applicationPermission.PortalId = PortalId
            applicationPermission.RoleId = RoleId
            applicationPermission.UserId = UserId
            MyBase.Add(applicationPermission)
        End Sub

#Region "IXmlSerializable"
        Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
            Return Nothing
        End Function
        ''' <summary>
        ''' Moves forward to the named element unless the reader is already on it.
        ''' ReadElementContentAsString returns its text and leaves the reader after the element; ""
        ''' comes back when none is found.
        ''' </summary>
        Private Function readElement(ByVal reader As System.Xml.XmlReader, ByVal ElementName As String) As String
            If reader.NodeType <> System.Xml.XmlNodeType.Element OrElse reader.Name <> ElementName Then
                reader.ReadToFollowing(ElementName)
            End If
            If (reader.NodeType = System.Xml.XmlNodeType.Element) Then
                Return reader.ReadElementContentAsString()
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Expects a Permissions element holding Permission elements. Each Permission start tag is
        ''' consumed, a new entry reads the content after it, and the loop goes on while a following
        ''' Permission sibling exists. A Permissions element with no Permission child makes the
        ''' second ReadStartElement throw. Every failure is logged and rethrown wrapped in a new
        ''' exception.
        ''' </summary>
        Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
            Try
                reader.ReadStartElement("Permissions")
                Do
                    reader.ReadStartElement("Permission")
                    Dim objportalPermission As New ApplicationPermissionInfo
                    objportalPermission.ReadXml(reader)
                    MyBase.Add(objportalPermission)
                Loop While reader.ReadToNextSibling("Permission")
            Catch ex As Exception
                Exceptions.LogException(ex)
                Throw New Exception("An error occured during import of an Category", ex)
            End Try
        End Sub
        ''' <summary>
        ''' Turns every child node of xN into an entry, whatever its name, and the entry picks its
        ''' fields from that child's own children.
        ''' </summary>
        Public Sub ReadXml(ByVal xN As XmlNode)
            For Each xCN As XmlNode In xN.ChildNodes
                Dim objportalPermission As New ApplicationPermissionInfo
                objportalPermission.ReadXml(xCN)
                MyBase.Add(objportalPermission)
            Next
        End Sub
        ''' <summary>
        ''' Wraps the entries' own elements in one Permissions element, fetching and storing any
        ''' missing PermissionKey on each item before writing it.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
            writer.WriteStartElement("Permissions")
            For Each objportalPermission As ApplicationPermissionInfo In Me
                If objportalPermission.PermissionKey Is Nothing Then
                    Dim per = PermissionsController.GetPermission(objportalPermission.PermissionId)
                    objportalPermission.PermissionKey = per.PermissionKey
                End If
                objportalPermission.WriteXml(writer)
            Next
            writer.WriteEndElement()
        End Sub

#End Region
    End Class
End Namespace
