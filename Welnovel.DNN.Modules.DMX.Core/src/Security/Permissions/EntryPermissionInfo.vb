' Holds one access rule that ties a permission to an entry and to a role or a user, plus a list
' whose items are cast to PermissionPermissionInfo and that answers permission questions for the
' current user. A rule object is filled from a data reader, from forward-only XML elements or from
' an XmlNode. It is written back out as XML elements, as a single self-closing tag with
' attributes, or as JSON through its DataMember properties. The list's queries and its XmlWriter
' output first fill any missing PermissionKey on an item by looking it up from
' PermissionsController by PermissionId, so items are changed in place and later calls reuse the
' key. Reading the list from XML needs a Permissions element followed by at least one Permission
' element, and each item reads its own fields.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Tokens

Namespace Security.Permissions

    ''' <summary>
    ''' The entry, role, user, expiry and name fields declared here sit beside the inherited Addon,
    ''' PermissionId, PermissionKey, PortalId, ResourceFile and IsAllowedToEdit fields, and the
    ''' attributes let the same object pass through binary, XML and JSON serializers.
    ''' </summary>
    <Serializable()>
    <XmlRoot("EntryPermission")>
    <DataContract>
    Public Class EntryPermissionInfo
        Inherits PermissionInfo

#Region " Private Members "

        ''' <summary>
        ''' Backing store for RoleName, kept as a field so the getter can substitute and cache "All
        ''' Users" when no name is set and RoleId is -1.
        ''' </summary>
        Private _RoleName As String

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Fills permissions object by the data from the data reader
        ''' </summary>
        ''' <param name="dr"></param>
        Public Overrides Sub Fill(dr As IDataReader)
            ' Null.SetNull returns the column value, or, when the column is DBNull, the DotNetNuke
            ' null value for the type of the property passed as its second argument, so a null
            ' EntryId column becomes Null.NullInteger instead of failing the conversion.
            AllowAccess = Convert.ToBoolean(Null.SetNull(dr("AllowAccess"), AllowAccess))
            EntryId = Convert.ToInt32(Null.SetNull(dr("EntryId"), EntryId))
            Expires = CType(Null.SetNull(dr("Expires"), Expires), Date)
            PermissionId = Convert.ToInt32(Null.SetNull(dr("PermissionId"), PermissionId))
            PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), PortalId))
            RoleId = Convert.ToInt32(Null.SetNull(dr("RoleId"), RoleId))
            UserId = Convert.ToInt32(Null.SetNull(dr("UserId"), UserId))
            Addon = Convert.ToString(Null.SetNull(dr("Addon"), Addon))
            PermissionKey = Convert.ToString(Null.SetNull(dr("PermissionKey"), PermissionKey))
            ResourceFile = Convert.ToString(Null.SetNull(dr("ResourceFile"), ResourceFile))
            Username = Convert.ToString(Null.SetNull(dr("Username"), Username))
            DisplayName = Convert.ToString(Null.SetNull(dr("DisplayName"), DisplayName))
            ' RoleName goes through the property setter, so a null column stores the null string
            ' and the getter may later replace it with "All Users" when RoleId is -1.
            RoleName = Convert.ToString(Null.SetNull(dr("RoleName"), RoleName))
        End Sub

        ''' <summary>
        ''' Property names match case-insensitively through ToLower. Numbers and Expires use
        ''' strFormat, or "D" when it is empty, so EntryId 42 renders as "42" with no format and as
        ''' "00042" with "D5", while Expires under "D" gives the long date pattern of
        ''' formatProvider. Strings pass the raw strFormat to PropertyAccess.FormatString, and
        ''' AllowAccess becomes a localized yes or no; AccessingUser and AccessLevel are not
        ''' consulted.
        ''' </summary>
        Public Overrides Function GetProperty(strPropertyName As String, strFormat As String, formatProvider As CultureInfo, AccessingUser As UserInfo, AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String
            Dim OutputFormat As String = String.Empty
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If
            Select Case strPropertyName.ToLower
                Case "allowaccess"
                    Return PropertyAccess.Boolean2LocalizedYesNo(AllowAccess, formatProvider)
                Case "entryid"
                    Return EntryId.ToString(OutputFormat, formatProvider)
                Case "expires"
                    Return Expires.ToString(OutputFormat, formatProvider)
                Case "permissionid"
                    Return PermissionId.ToString(OutputFormat, formatProvider)
                Case "portalid"
                    Return PortalId.ToString(OutputFormat, formatProvider)
                Case "roleid"
                    Return RoleId.ToString(OutputFormat, formatProvider)
                Case "userid"
                    Return UserId.ToString(OutputFormat, formatProvider)
                Case "addon"
                    Return PropertyAccess.FormatString(Addon, strFormat)
                Case "permissionkey"
                    Return PropertyAccess.FormatString(PermissionKey, strFormat)
                Case "resourcefile"
                    Return PropertyAccess.FormatString(ResourceFile, strFormat)
                Case "username"
                    Return PropertyAccess.FormatString(Username, strFormat)
                Case "displayname"
                    Return PropertyAccess.FormatString(DisplayName, strFormat)
                Case "rolename"
                    Return PropertyAccess.FormatString(RoleName, strFormat)
            End Select
            ' A name not handled above sets PropertyNotFound and returns Null.NullString, so the
            ' caller can tell a missing property from an empty value.
            PropertyNotFound = True
            Return Null.NullString
        End Function
#End Region

#Region " Properties "

        ''' <summary>
        ''' Indicates whether role is allowed access to specified entry
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <DataMember>
        Public Property AllowAccess() As Boolean = True

        ''' <summary>
        ''' Gets and sets the EntryId
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <DataMember>
        Public Property EntryId() As Integer = -1

        ''' <summary>
        ''' Gets and sets the Expires
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <DataMember>
        Public Property Expires() As Date

        ''' <summary>
        ''' Gets and sets the role ID
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <DataMember>
        Public Property RoleId() As Integer = Common.Globals.glbRoleNothing

        ''' <summary>
        ''' Gets and sets the UserId
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <DataMember>
        Public Property UserId() As Integer = Common.Globals.glbUserNothing

        ''' <summary>
        ''' User name of a user-based rule; Fill, ReadXml and Clone set it, but Equals does not
        ''' compare it.
        ''' </summary>
        <DataMember>
        Public Property Username() As String = ""

        ''' <summary>
        ''' Filled by Fill, ReadXml(XmlReader) and Clone; ReadXml(XmlNode) does not set it.
        ''' </summary>
        <DataMember>
        Public Property DisplayName() As String = ""

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Public constructor 
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Public Sub New()
            ' The constructor body runs after the property initializers, so these assignments win:
            ' a new instance starts with AllowAccess False and EntryId Null.NullInteger, even
            ' though the initializers say True and -1.
            MyBase.New()
            _EntryId = Null.NullInteger
            _RoleId = Common.Globals.glbRoleNothing
            _AllowAccess = False
            _RoleName = Null.NullString
            _UserId = Common.Globals.glbUserNothing
            _Username = Null.NullString
            _DisplayName = Null.NullString
        End Sub

        ''' <summary>
        ''' Starts from the same defaults as the parameterless constructor, then copies the
        ''' inherited permission fields from pi. Entry, role and user keep their defaults until the
        ''' caller sets them, and a Nothing pi throws at the first copy.
        ''' </summary>
        Public Sub New(pi As PermissionInfo)
            _EntryId = Null.NullInteger
            _RoleId = Common.Globals.glbRoleNothing
            _AllowAccess = False
            _RoleName = Null.NullString
            _UserId = Common.Globals.glbUserNothing
            _Username = Null.NullString
            _DisplayName = Null.NullString
            Addon = pi.Addon
            IsAllowedToEdit = pi.IsAllowedToEdit
            PermissionId = pi.PermissionId
            PermissionKey = pi.PermissionKey
            PortalId = pi.PortalId
            ResourceFile = pi.ResourceFile
        End Sub
#End Region

#Region "Read Xml "
        ''' <summary>
        ''' When no name is stored and RoleId is -1, the getter writes "All Users" into _RoleName.
        ''' Later reads, clones and serializers keep that name even if RoleId changes afterwards.
        ''' </summary>
        <DataMember>
        Public Property RoleName() As String
            Get
                If String.IsNullOrEmpty(_RoleName) AndAlso RoleId = -1 Then _RoleName = "All Users"
                Return _RoleName
            End Get
            Set(value As String)

                _RoleName = value
            End Set
        End Property

        ''' <summary>
        ''' Two rules are equal when their runtime types match and AllowAccess, Expires, EntryId,
        ''' RoleId, UserId and PermissionId agree. Names, Addon, PermissionKey, PortalId and
        ''' ResourceFile are ignored, so rules differing only in those compare equal.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean

            '//Test for null object or different type
            If (obj Is Nothing) OrElse Me.GetType() IsNot obj.GetType() Then Return False

            Dim rp As EntryPermissionInfo = DirectCast(obj, EntryPermissionInfo)

            Return AllowAccess = rp.AllowAccess And _
                Expires = rp.Expires And _
                EntryId = rp.EntryId And _
                RoleId = rp.RoleId And _
                UserId = rp.UserId And _
                PermissionId = rp.PermissionId
        End Function
        ''' <summary>
        ''' Copies each field into a fresh instance, overriding the constructor defaults. RoleName
        ''' is read through its getter, so a rule with RoleId -1 and no name clones with RoleName
        ''' "All Users".
        ''' </summary>
        Public Function Clone() As EntryPermissionInfo
            Return New EntryPermissionInfo() With {
                .Addon = Addon,
                .AllowAccess = AllowAccess,
                .DisplayName = DisplayName,
                .EntryId = EntryId,
                .Expires = Expires,
                .IsAllowedToEdit = IsAllowedToEdit,
                .PermissionId = PermissionId,
                .PermissionKey = PermissionKey,
                .PortalId = PortalId,
                .ResourceFile = ResourceFile,
                .RoleId = RoleId,
                .RoleName = RoleName,
                .UserId = UserId,
                .Username = Username
            }
        End Function

        ''' <summary>
        ''' Reads the child elements in the same order WriteXml writes them, from a forward-only
        ''' reader, and converts text with TryParse.
        ''' </summary>
        Public Overrides Sub ReadXml(reader As XmlReader)
            Try

                Dim strAllowAccess As String = readElement(reader, "AllowAccess")
                Dim bAllowAccess = AllowAccess
                ' Boolean.TryParse always overwrites its output, so text that does not parse
                ' leaves AllowAccess False rather than its previous value.
                Boolean.TryParse(strAllowAccess, bAllowAccess)
                AllowAccess = bAllowAccess

                Dim strEntryId As String = readElement(reader, "EntryId")
                Dim iEntryId = EntryId
                ' Integer.TryParse writes 0 on failure, so the success flag is checked to turn a
                ' missing or bad EntryId into Null.NullInteger instead of 0. PermissionId,
                ' PortalId, RoleId and UserId follow the same pattern.
                Dim bEntryIdSucceeded = Integer.TryParse(strEntryId, iEntryId)
                EntryId = iEntryId
                If Not bEntryIdSucceeded Then EntryId = Null.NullInteger

                Dim strExpires As String = readElement(reader, "Expires")
                Dim dtExpires = Expires
                ' Date.TryParse uses the current culture, as does the Expires.ToString() call in
                ' WriteXml; text that does not parse leaves Expires at Date.MinValue.
                Date.TryParse(strExpires, dtExpires)
                Expires = dtExpires

                Dim strPermissionId As String = readElement(reader, "PermissionId")
                Dim iPermissionId = PermissionId
                Dim bPermissionIdSucceeded = Integer.TryParse(strPermissionId, iPermissionId)
                PermissionId = iPermissionId
                If Not bPermissionIdSucceeded Then PermissionId = Null.NullInteger

                Dim strPortalId As String = readElement(reader, "PortalId")
                Dim iPortalId = PortalId
                Dim bPortalIdSucceeded = Integer.TryParse(strPortalId, iPortalId)
                PortalId = iPortalId
                If Not bPortalIdSucceeded Then PortalId = Null.NullInteger

                Dim strRoleId As String = readElement(reader, "RoleId")
                Dim iRoleId = RoleId
                Dim bRoleIdSucceeded = Integer.TryParse(strRoleId, iRoleId)
                RoleId = iRoleId
                If Not bRoleIdSucceeded Then RoleId = Null.NullInteger

                Dim strUserId As String = readElement(reader, "UserId")
                Dim iUserId = UserId
                Dim bUserIdSucceeded = Integer.TryParse(strUserId, iUserId)
                UserId = iUserId
                If Not bUserIdSucceeded Then UserId = Null.NullInteger

                Addon = readElement(reader, "Addon")
                PermissionKey = readElement(reader, "PermissionKey")
                ResourceFile = readElement(reader, "ResourceFile")
                Username = readElement(reader, "Username")
                DisplayName = readElement(reader, "DisplayName")
                RoleName = readElement(reader, "RoleName")
            Catch e As Exception
                ' The exception is logged, then rethrown wrapped with the original as
                ' InnerException, so the import of this rule stops here.
                Exceptions.LogException(e)
                Throw New Exception("An error occured during import of an EntryPermission", e)
            End Try
        End Sub
#End Region

#Region " Serialization "
        ''' <summary>
        ''' Writes one EntryPermission element with a child per field, in the order ReadXml reads
        ''' them back. IsAllowedToEdit is not written, so it does not survive this round trip.
        ''' </summary>
        Public Overrides Sub WriteXml(writer As XmlWriter)
            ' Write start of main elemenqt
            writer.WriteStartElement("EntryPermission")

            ' write out properties
            writer.WriteElementString("AllowAccess", AllowAccess.ToString())
            writer.WriteElementString("EntryId", EntryId.ToString())
            ' Expires is written in the current culture's general date format, which ReadXml
            ' parses back under the same culture.
            writer.WriteElementString("Expires", Expires.ToString())
            writer.WriteElementString("PermissionId", PermissionId.ToString())
            writer.WriteElementString("PortalId", PortalId.ToString())
            writer.WriteElementString("RoleId", RoleId.ToString())
            writer.WriteElementString("UserId", UserId.ToString())
            writer.WriteElementString("Addon", Addon)
            writer.WriteElementString("PermissionKey", PermissionKey)
            writer.WriteElementString("ResourceFile", ResourceFile)
            writer.WriteElementString("Username", Username)
            writer.WriteElementString("DisplayName", DisplayName)
            writer.WriteElementString("RoleName", RoleName)

            ' Write end of main element
            writer.WriteEndElement()
        End Sub

        Public Overrides Function ToXml() As String
            ' EntryPermission is used as the element name.
            Return ToXml("EntryPermission")
        End Function

        ''' <summary>
        ''' Builds one self-closing element whose fields are all attributes appended by
        ''' AddAttribute, in the same field order as WriteXml.
        ''' </summary>
        Public Overrides Function ToXml(elementName As String) As String
            ' Create the StringBuilder
            Dim xml As Text.StringBuilder = New Text.StringBuilder

            ' Start the main element
            xml.Append("<")
            xml.Append(elementName)

            ' write out Attributes
            AddAttribute(xml, "AllowAccess", AllowAccess.ToString())
            AddAttribute(xml, "EntryId", EntryId.ToString())
            ' Unlike WriteXml, Expires is converted to UTC and written in the culture-independent
            ' "u" universal sortable pattern, which ends in Z.
            AddAttribute(xml, "Expires", Expires.ToUniversalTime.ToString("u"))
            AddAttribute(xml, "PermissionId", PermissionId.ToString())
            AddAttribute(xml, "PortalId", PortalId.ToString())
            AddAttribute(xml, "RoleId", RoleId.ToString())
            AddAttribute(xml, "UserId", UserId.ToString())
            AddAttribute(xml, "Addon", Addon)
            AddAttribute(xml, "PermissionKey", PermissionKey)
            AddAttribute(xml, "ResourceFile", ResourceFile)
            AddAttribute(xml, "Username", Username)
            AddAttribute(xml, "DisplayName", DisplayName)
            AddAttribute(xml, "RoleName", RoleName)

            ' end the main Element
            xml.Append(" />")

            ' return the XMLstring
            Return xml.ToString
        End Function

        ''' <summary>
        ''' DataContractJsonSerializer writes the members marked DataMember to the stream at its
        ''' current position and leaves the stream open.
        ''' </summary>
        Public Overrides Sub WriteJSON(ByRef s As Stream)
            Dim ser As New DataContractJsonSerializer(GetType(EntryPermissionInfo))
            ser.WriteObject(s, Me)
        End Sub

        ''' <summary>
        ''' Copies each child's name and inner text into a Hashtable, then hands each value to
        ''' ReadValue for the matching property. Hashtable.Add throws on a repeated child name, and
        ''' lookups use the exact key spelling, so only children named as in these calls, such as
        ''' RoleID, UserID and UserName, are matched. EntryId, Expires and DisplayName are not read
        ''' here.
        ''' </summary>
        Public Overloads Sub ReadXml(xN As XmlNode)
            Dim nodes = New Hashtable
            For Each xnc As XmlNode In xN.ChildNodes
                nodes.Add(xnc.Name, xnc.InnerText)
            Next
            'Apply values to Permission
            nodes.ReadValue("PermissionId", PermissionId)
            nodes.ReadValue("Addon", Addon)
            nodes.ReadValue("AllowAccess", AllowAccess)
            nodes.ReadValue("PermissionKey", PermissionKey)
            nodes.ReadValue("PortalId", PortalId)
            nodes.ReadValue("ResourceFile", ResourceFile)
            nodes.ReadValue("RoleID", RoleId)
            nodes.ReadValue("UserID", UserId)
            nodes.ReadValue("RoleName", RoleName)
            nodes.ReadValue("UserName", Username)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' A list typed as PermissionInfo whose members are cast to PermissionPermissionInfo when
    ''' accessed. It adds lookup helpers and IXmlSerializable reading and writing of a Permissions
    ''' wrapper.
    ''' </summary>
    <Serializable()>
    Public Class PermissionPermissionCollection
        Inherits List(Of PermissionInfo)
        Implements IXmlSerializable
#Region " Constructors "
        ''' <summary>
        ''' Each ArrayList element is cast with CType, so an element that is not a
        ''' PermissionPermissionInfo throws InvalidCastException before the remaining elements are
        ''' added.
        ''' </summary>
        Public Sub New(PermissionPermissions As ArrayList)
            For index = 0 To PermissionPermissions.Count - 1
                Dim o As PermissionPermissionInfo = CType(PermissionPermissions(index), PermissionPermissionInfo)
                Add(o)
            Next
        End Sub
        Public Sub New()
        End Sub

#End Region

#Region " Member methods "

        ''' <summary>
        ''' Shadows the base indexer to return PermissionPermissionInfo. The getter throws
        ''' InvalidCastException if another PermissionInfo subtype was added through the base List
        ''' methods.
        ''' </summary>
        Default Public Shadows Property Item(index As Integer) As PermissionPermissionInfo
            Get
                Return CType(MyBase.Item(index), PermissionPermissionInfo)
            End Get
            Set(value As PermissionPermissionInfo)
                MyBase.Item(index) = value
            End Set
        End Property

        ''' <summary>
        ''' Builds a semicolon-delimited list of who holds PermissionKey. RoleId -1 adds All Users,
        ''' a RoleId of 0 or more adds the role name, and otherwise a UserId of 0 or more adds the
        ''' user id. The result always starts and ends with a semicolon, for example ";All
        ''' Users;Editors;" for one all-users rule and one role rule, or ";" when nothing matches;
        ''' AllowAccess is not checked.
        ''' </summary>
        Public Overloads Function ToString(PermissionKey As String) As String
            Dim ret = ""
            For Each f In Me
                Dim EntryPermission As PermissionPermissionInfo = CType(f, PermissionPermissionInfo)
                If EntryPermission.PermissionKey Is Nothing Then
                    ' Get permission key
                    Dim pi As PermissionInfo
                    ' A missing key is fetched once by PermissionId and stored on the item, so
                    ' later calls skip the lookup. The same lazy fill appears in each query below
                    ' and in WriteXml.
                    pi = PermissionsController.GetPermission(EntryPermission.PermissionId)
                    EntryPermission.PermissionKey = pi.PermissionKey
                End If
                If EntryPermission.PermissionKey = PermissionKey Then
                    ' Get permission key
                    If EntryPermission.RoleId = -1 Then
                        ret += ";All Users"
                    ElseIf EntryPermission.RoleId > -1 Then
                        ret += ";" + EntryPermission.RoleName
                    ElseIf EntryPermission.UserId > -1 Then
                        ret += ";" + EntryPermission.UserId.ToString()
                    End If
                End If
            Next
            Return ret + ";"
        End Function

        ''' <summary>
        ''' Scans the rules that are allowed and carry PermissionKey. For each one it returns True
        ''' on the first of these hits: RoleId -1 (all users), a UserId equal to the current user's,
        ''' or a RoleName among the user's roles. Rules with AllowAccess False are skipped rather
        ''' than treated as denials, and no current user means False.
        ''' </summary>
        Public Function CurrentUserHasPermission(PermissionKey As String) As Boolean
            Dim user = DMXUser.GetCurrentUser
            If user IsNot Nothing Then
                For Each f In Me
                    Dim EntryPermission As PermissionPermissionInfo = CType(f, PermissionPermissionInfo)
                    If EntryPermission.PermissionKey Is Nothing Then
                        ' Get permission key
                        Dim pi As PermissionInfo
                        pi = PermissionsController.GetPermission(EntryPermission.PermissionId)
                        EntryPermission.PermissionKey = pi.PermissionKey
                    End If
                    If EntryPermission.AllowAccess AndAlso EntryPermission.PermissionKey = PermissionKey Then
                        ' permission key match
                        If EntryPermission.RoleId = -1 Then
                            ' Role Id for all users
                            Return True
                        ElseIf EntryPermission.UserId = user.UserID Then
                            ' UserId match
                            Return True
                        Else
                            ' Roles are matched by name, so a role rule grants nothing unless its
                            ' RoleName is filled.
                            For Each role As String In user.Roles
                                If EntryPermission.RoleName = role Then
                                    ' role name match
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
        ''' True when at least one allowed rule carries the key, whatever its role or user.
        ''' </summary>
        Public Function ContainsPermissionKey(permissionKey As String) As Boolean
            For Each f In Me
                Dim ep = CType(f, PermissionPermissionInfo)
                If ep.PermissionKey Is Nothing Then
                    ' Get permission key
                    Dim pi As PermissionInfo
                    pi = PermissionsController.GetPermission(ep.PermissionId)
                    ep.PermissionKey = pi.PermissionKey
                End If
                If ep.AllowAccess AndAlso ep.PermissionKey = permissionKey Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Exact match on key, role and user, ignoring AllowAccess, so a disallowed rule still
        ''' counts as present.
        ''' </summary>
        Public Function ContainsPermission(permissionKey As String, RoleId As Integer, UserId As Integer) As Boolean
            For Each f In Me
                Dim ep = CType(f, PermissionPermissionInfo)
                If ep.PermissionKey Is Nothing Then
                    ' Get permission key
                    Dim pi As PermissionInfo
                    pi = PermissionsController.GetPermission(ep.PermissionId)
                    ep.PermissionKey = pi.PermissionKey
                End If
                If ep.PermissionKey = permissionKey And ep.RoleId = RoleId And ep.UserId = UserId Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Looks up the permission by key and portal, builds a rule from it, then sets portal, role
        ''' and user. The rule is appended with no duplicate check, so the same rule can be added
        ''' twice unless the caller first checks ContainsPermission.
        ''' </summary>
        Public Overloads Sub AddPermission(PortalId As Integer, PermissionId As Integer, PermissionKey As String, RoleId As Integer, UserId As Integer)

            Dim p = PermissionsController.GetPermission(PermissionKey, PortalId)
            Dim ep As New PermissionPermissionInfo(p)
            With ep
                .PortalId = PortalId
                .RoleId = RoleId
                .UserId = UserId
            End With
            Add(ep)
        End Sub
#End Region

#Region "Serialization "

        ''' <summary>
        ''' Following the IXmlSerializable convention, no schema is supplied.
        ''' </summary>
        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' Moves forward to the named element unless the reader already sits on it, then returns
        ''' its text and moves past it. If no such element follows, ReadToFollowing leaves the
        ''' reader at end of input and an empty string is returned. The search is not bounded by the
        ''' current parent, so it can reach a same-named element further on.
        ''' </summary>
        Private Function readElement(reader As XmlReader, ElementName As String) As String
            If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> ElementName Then reader.ReadToFollowing(ElementName)
            Dim value As String
            If reader.NodeType = XmlNodeType.Element Then
                value = reader.ReadElementContentAsString()
            Else
                value = ""
            End If
            Return value
        End Function
        ''' <summary>
        ''' Expects &lt;Permissions&gt; and then one or more &lt;Permission&gt; siblings. After each
        ''' Permission start tag is consumed, the item reads its own fields, and ReadToNextSibling
        ''' then moves to the next Permission or ends the loop. A Permissions element with no
        ''' Permission child makes the inner ReadStartElement throw, which is logged and rethrown
        ''' wrapped.
        ''' </summary>
        Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
            Try
                reader.ReadStartElement("Permissions") ' from <Permissions>
                Do
                    reader.ReadStartElement("Permission") ' from <Permission>
                    Dim ep As New PermissionPermissionInfo
                    ep.ReadXml(reader)
                    Me.Add(ep)

                Loop While reader.ReadToNextSibling("Permission")

            Catch e As Exception
                Exceptions.LogException(e)
                Throw New Exception("An error occured during import of an Category", e)
            End Try
        End Sub
        ''' <summary>
        ''' Every child node, whatever its name or node type, becomes one item that reads itself
        ''' from that node.
        ''' </summary>
        Public Sub ReadXml(xN As XmlNode)
            For Each xnc As XmlNode In xN.ChildNodes
                Dim ep As New PermissionPermissionInfo
                ep.ReadXml(xnc)
                Me.Add(ep)
            Next

        End Sub
        ''' <summary>
        ''' Wraps each item's own XML in a Permissions element. Missing keys are filled first, so
        ''' every written rule carries its PermissionKey.
        ''' </summary>
        Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
            writer.WriteStartElement("Permissions")
            For Each ep As PermissionPermissionInfo In Me
                If ep.PermissionKey Is Nothing Then
                    ' Get permission key
                    Dim pi As PermissionInfo
                    pi = PermissionsController.GetPermission(ep.PermissionId)
                    ep.PermissionKey = pi.PermissionKey
                End If
                ep.WriteXml(writer)
            Next
            writer.WriteEndElement()
        End Sub
#End Region
    End Class
End Namespace
