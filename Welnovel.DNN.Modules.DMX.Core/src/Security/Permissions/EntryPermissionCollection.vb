' Holds the permissions attached to an entry as a typed list of EntryPermissionInfo items. It
' offers access queries over them, a ';'-delimited string form, XML import and export, and a row
' stream for a SQL table-valued parameter. Several members fill in a missing PermissionKey by
' looking up the item's PermissionId through PermissionsController, so reading an item can change
' it in place. Access checks match a key against grants for All Users (RoleId -1), a specific user
' id, or the current user's role names, and count only items whose AllowAccess is set.
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Imports Microsoft.SqlServer.Server

Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Search

Imports System.Data

Namespace Security.Permissions
    ''' <summary>
    ''' The base type is List(Of PermissionInfo), so every stored item must be an
    ''' EntryPermissionInfo for the indexer cast and the typed For Each loops below to succeed.
    ''' </summary>
    <Serializable()> _
    Public Class EntryPermissionCollection
        Inherits List(Of PermissionInfo)
        Implements IXmlSerializable, IEnumerable(Of SqlDataRecord)

#Region "Constructors"

        ''' <summary>
        ''' Each element is cast to EntryPermissionInfo, so an element of any other type throws
        ''' InvalidCastException, and an empty list gives an empty collection.
        ''' </summary>
        Public Sub New(ByVal EntryPermissions As ArrayList)
            For PerNum As Integer = 0 To EntryPermissions.Count - 1
                Dim PER As EntryPermissionInfo = CType(EntryPermissions(PerNum), EntryPermissionInfo)
                Me.Add(PER)
            Next
        End Sub

        Public Sub New()

        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Shadows the base indexer so callers get EntryPermissionInfo without casting, but code
        ''' holding a List(Of PermissionInfo) reference still reaches the base indexer.
        ''' </summary>
        Default Public Shadows Property Item(ByVal index As Integer) As EntryPermissionInfo
            Get
                Return DirectCast(MyBase.Item(index), EntryPermissionInfo)
            End Get
            Set(ByVal value As EntryPermissionInfo)
                MyBase.Item(index) = value
            End Set
        End Property

#End Region

#Region "Public Functions"

        ''' -----------------------------------------------------------------------------
        ''' <summary>Remove "No Access" permissions.</summary>
        ''' <remarks>Filters out "no access" permissions.</remarks>
        ''' <returns>EntryPermissionCollection</returns>
        ''' -----------------------------------------------------------------------------
        Public Function RemoveNoAccess() As EntryPermissionCollection

            ' The new collection holds the same item objects whose AllowAccess is True, and the
            ' current collection is left unchanged.
            Dim NewPerColl As New EntryPermissionCollection

            For Each Per As EntryPermissionInfo In Me
                If Per.AllowAccess Then
                    NewPerColl.Add(Per)
                End If
            Next

            Return NewPerColl
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>Perpare permission string.</summary>
        ''' <remarks>This method takes a ';' seperated string of User/Role names
        ''' and prepares it for database storage</remarks>
        ''' -----------------------------------------------------------------------------
        Public Overloads Function ToString(ByVal PermissionKey As String) As String
            ' The result has a ';' at both ends, e.g. an All Users grant plus a role named Editors
            ' gives ";All Users;Editors;", and no matching item gives ";".
            Dim Ret As String = ""

            For Each Per As EntryPermissionInfo In Me

                ' An item loaded without a key gets it from PermissionsController by PermissionId
                ' and keeps it, so later calls skip the lookup.
                If Per.PermissionKey Is Nothing Then
                    Dim PermInfo As PermissionInfo = PermissionsController.GetPermission(Per.PermissionId)
                    Per.PermissionKey = PermInfo.PermissionKey
                End If

                If Per.PermissionKey = PermissionKey Then
                    ' Branch order matters: RoleId -1 writes All Users, and any RoleId of 0 or
                    ' more writes the role name. UserId is considered only when RoleId is below -1
                    ' (for example -3), and then the user's number is written; if UserId is also
                    ' -1 or lower, nothing is added.
                    If Per.RoleId = -1 Then
                        Ret = Ret & ";All Users"
                    ElseIf Per.RoleId > -1 Then
                        Ret = Ret & ";" & Per.RoleName
                    ElseIf Per.UserId > -1 Then
                        Ret = Ret & ";" & Per.UserId.ToString
                    End If
                End If

            Next

            Return Ret & ";"
        End Function

        Public Function CurrentUserHasPermission(ByVal PermissionKey As String) As Boolean
            ' Returns False when there is no current user. Otherwise the first allowed item with
            ' the given key that grants All Users, the user's own id, or a role name the user
            ' holds returns True.
            Dim _User As DMXUser = DMXUser.GetCurrentUser()

            If _User IsNot Nothing Then
                'if current user is a member of all users role then give them permission
                For Each Per As EntryPermissionInfo In Me
                    If Per.PermissionKey Is Nothing Then
                        Dim PermInfo As PermissionInfo = PermissionsController.GetPermission(Per.PermissionId)
                        Per.PermissionKey = PermInfo.PermissionKey
                    End If

                    If Per.AllowAccess = True AndAlso Per.PermissionKey = PermissionKey Then
                        ' A RoleId of -1 grants any user that was found, before the user id or
                        ' roles are checked.
                        If Per.RoleId = -1 Then
                            '-1 = All Users
                            Return True
                        ElseIf Per.UserId = _User.UserID Then
                            Return True
                        Else
                            ' Roles are matched by the item's RoleName, not by RoleId.
                            For Each _Role As String In _User.Roles
                                If Per.RoleName = _Role Then
                                    Return True
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' True when any item with AllowAccess set carries the key, whatever role or user it is
        ''' for.
        ''' </summary>
        Public Function ContainsPermissionKey(ByVal permissionKey As String) As Boolean
            For Each Per As EntryPermissionInfo In Me
                If Per.PermissionKey Is Nothing Then
                    Dim PermInfo As PermissionInfo = PermissionsController.GetPermission(Per.PermissionId)
                    Per.PermissionKey = PermInfo.PermissionKey
                End If

                If Per.AllowAccess = True AndAlso Per.PermissionKey = permissionKey Then
                    Return True
                End If
            Next
            Return False
        End Function

        Public Function ContainsPermission(ByVal permissionKey As String, ByVal RoleId As Integer, ByVal UserId As Integer) As Boolean
            For Each Per As EntryPermissionInfo In Me
                If Per.PermissionKey Is Nothing Then
                    Dim PermInfo As PermissionInfo = PermissionsController.GetPermission(Per.PermissionId)
                    Per.PermissionKey = PermInfo.PermissionKey
                End If

                ' All four values must match exactly. For example, a grant for role 5 stored with
                ' UserId -1 is found by (key, 5, -1) but not by (key, 5, 0).
                If Per.PermissionKey = permissionKey _
                     And Per.RoleId = RoleId _
                     And Per.UserId = UserId _
                     And Per.AllowAccess = True Then
                    Return True
                End If
            Next
            Return False
        End Function

        Public Sub AddPermission(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal PermissionKey As String, ByVal RoleId As Integer, ByVal UserId As Integer)
            ' Looks up the permission definition by key within the portal and wraps it in a new
            ' granting item. It is appended without checking for an equal grant, so
            ' ContainsPermission can be used first to avoid duplicates.
            Dim PermInfo As PermissionInfo = PermissionsController.GetPermission(PermissionKey, PortalId)

            Dim NewPer As New EntryPermissionInfo(PermInfo)
            NewPer.AllowAccess = True
            NewPer.EntryId = EntryId
            NewPer.RoleId = RoleId
            NewPer.UserId = UserId

            Me.Add(NewPer)
        End Sub

#End Region

#Region "IXmlSerializable Members"

        ''' <summary>
        ''' Returning Nothing is the usual IXmlSerializable answer when no schema is supplied.
        ''' </summary>
        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' Moves forward to the named element if the reader is not already on it, then returns its
        ''' text and reads past it. Returns an empty string when no such element follows.
        ''' </summary>
        Private Function readElement(ByVal reader As XmlReader, ByVal ElementName As String) As String
            If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> ElementName Then
                reader.ReadToFollowing(ElementName)
            End If
            If reader.NodeType = XmlNodeType.Element Then
                Return reader.ReadElementContentAsString
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Expects a Permissions element with Permission children. The loop body runs before the
        ''' sibling test, so at least one Permission element is needed. Any failure is logged and
        ''' rethrown wrapped in a new Exception, and items added before the failure stay in the
        ''' collection.
        ''' </summary>
        Public Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
            Try
                reader.ReadStartElement("Permissions")

                Do
                    reader.ReadStartElement("Permission")

                    Dim Per As New EntryPermissionInfo
                    Per.ReadXml(reader)
                    Me.Add(Per)

                Loop While reader.ReadToNextSibling("Permission")
            Catch exc As Exception
                Exceptions.LogException(exc)
                Throw New Exception("An error occured during import of an Category", exc)
            End Try
        End Sub

        ''' <summary>
        ''' Reads each child node into a new item and keeps only those whose RoleName is neither
        ''' empty nor Nothing; VB string comparison treats Nothing as "", so both are skipped.
        ''' </summary>
        Public Sub ReadXml(ByVal xN As XmlNode)
            For Each Node As XmlNode In xN.ChildNodes
                Dim per As New EntryPermissionInfo
                per.ReadXml(Node)
                If per.RoleName <> "" Then
                    Me.Add(per)
                End If
            Next
        End Sub

        Public Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
            writer.WriteStartElement("Permissions")

            For Each Per As EntryPermissionInfo In Me

                ' The key is filled in before the item writes itself.
                If Per.PermissionKey Is Nothing Then
                    Dim PermInfo As PermissionInfo = PermissionsController.GetPermission(Per.PermissionId)
                    Per.PermissionKey = PermInfo.PermissionKey
                End If

                Per.WriteXml(writer)
            Next

            writer.WriteEndElement()
        End Sub

#End Region

#Region "IEnumerable(Of SqlDataRecord) Members"

        ''' <summary>
        ''' Streams the items as rows with columns in ordinal order AllowAccess, Expires,
        ''' PermissionId, RoleId and UserId, matching the SetXxx indexes below. One SqlDataRecord is
        ''' reused and refilled for every item, so a consumer must read each row before advancing;
        ''' any earlier records it kept show only the latest values.
        ''' </summary>
        Private Iterator Function GetSqlDataRecordEnumerator() As IEnumerator(Of SqlDataRecord) Implements IEnumerable(Of SqlDataRecord).GetEnumerator
            Dim record As New SqlDataRecord( _
                    New SqlMetaData("AllowAccess", SqlDbType.Bit), _
                    New SqlMetaData("Expires", SqlDbType.DateTime), _
                    New SqlMetaData("PermissionId", SqlDbType.Int), _
                    New SqlMetaData("RoleId", SqlDbType.Int), _
                    New SqlMetaData("UserId", SqlDbType.Int))
            For Each per As EntryPermissionInfo In Me
                record.SetBoolean(0, per.AllowAccess)
                ' An Expires equal to Nothing, the type's default, is sent as SQL NULL rather than
                ' as that default value.
                If per.Expires = Nothing Then
                    record.SetDBNull(1)
                Else
                    record.SetDateTime(1, per.Expires)
                End If
                record.SetInt32(2, per.PermissionId)
                record.SetInt32(3, per.RoleId)
                record.SetInt32(4, per.UserId)
                Yield record
            Next per
        End Function

#End Region

    End Class
End Namespace
