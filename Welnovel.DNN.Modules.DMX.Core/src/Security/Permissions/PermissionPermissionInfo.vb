' Carries one permission record: the ids of the permission, role, user and portal, an access flag
' and an expiry, plus role, user and permission names for display. Fill loads it from a data
' reader row, and GetProperty exposes its fields as formatted tokens. The record can be written
' and read back as child-element XML (WriteXml and ReadXml), emitted as a one-element attribute
' string (ToXml), read from an XmlNode, or written as JSON. Equals compares only ids, access flag
' and expiry, while Clone copies every field into a new instance.
#Region " Namespaces "
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Welnovel.DNN.Modules.DMX.Common

Imports DotNetNuke
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Tokens

#End Region

Namespace Security.Permissions

    ''' <summary>
    ''' XmlRoot names the root PermissionPermission, the same element name WriteXml and ToXml()
    ''' emit. DataContract limits WriteJSON output to members marked DataMember.
    ''' </summary>
    <Serializable(), XmlRoot("PermissionPermission"), DataContract()>
    Public Class PermissionPermissionInfo
        Inherits PermissionInfo

        ' Private Member Variables
        '
        Private _AllowAccess As Boolean
        ''' <summary>
        ''' Neither constructor assigns this, so it stays DateTime.MinValue until Fill, ReadXml or
        ''' the setter gives it a value.
        ''' </summary>
        Private _Expires As DateTime
        Private _RoleId As Integer
        Private _UserId As Integer
        Private _Username As String
        Private _DisplayName As String
        ''' <summary>
        ''' Besides the setter, the RoleName getter can fill this in.
        ''' </summary>
        Private _RoleName As String

        ''' <summary>
        ''' Copies the reader's current row into the object, so each column named below must be in
        ''' the result set. Null.SetNull turns a DBNull column into the DNN null value for the
        ''' property's type. For example, a row with no user yields Null.NullInteger in UserId
        ''' rather than a conversion error.
        ''' </summary>
        Public Overrides Sub Fill(ByVal dr As System.Data.IDataReader)

            'PermissionInfo
            PermissionId = Convert.ToInt32(Null.SetNull(dr("PermissionId"), PermissionId))
            RoleId = Convert.ToInt32(Null.SetNull(dr("RoleId"), RoleId))
            PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), PortalId))

            'PermissionPermissionInfo
            AllowAccess = Convert.ToBoolean(Null.SetNull(dr("AllowAccess"), AllowAccess))
            ' A DBNull expiry becomes Null.NullDate through the same Null.SetNull rule.
            Expires = CDate(Null.SetNull(dr("Expires"), Expires))
            UserId = Convert.ToInt32(Null.SetNull(dr("UserId"), UserId))

            'FPInfo
            Addon = Convert.ToString(Null.SetNull(dr("Addon"), Addon))

            'PermissionInfo
            PermissionKey = Convert.ToString(Null.SetNull(dr("PermissionKey"), PermissionKey))
            ResourceFile = Convert.ToString(Null.SetNull(dr("ResourceFile"), ResourceFile))
            Username = Convert.ToString(Null.SetNull(dr("Username"), Username))
            DisplayName = Convert.ToString(Null.SetNull(dr("DisplayName"), DisplayName))
            RoleName = Convert.ToString(Null.SetNull(dr("RoleName"), RoleName))
        End Sub

        ''' <summary>
        ''' Token-replacement entry point. Numeric fields and Expires are formatted with
        ''' OutputFormat, while string fields use the caller's strFormat unchanged. AccessingUser
        ''' and AccessLevel play no part in the result.
        ''' </summary>
        Public Overrides Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String,
                                               ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As DotNetNuke.Entities.Users.UserInfo,
                                               ByVal AccessLevel As DotNetNuke.Services.Tokens.Scope, ByRef PropertyNotFound As Boolean) As String

            Dim OutputFormat As String = String.Empty
            PortalController.Instance.GetCurrentPortalSettings()

            ' An empty format falls back to "D". PermissionId 42 then renders as "42", and Expires
            ' renders in the long date pattern of formatProvider.
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If

            ' Matching goes through ToLower, so "UserId", "USERID" and "userid" all reach the same
            ' case.
            Select Case strPropertyName.ToLower
            'PermissionInfo
                Case "permissionid"
                    Return PermissionId.ToString(OutputFormat, formatProvider)
                Case "roleid"
                    Return RoleId.ToString(OutputFormat, formatProvider)
                Case "portalid"
                    Return PortalId.ToString(OutputFormat, formatProvider)

            'PermissionPermissionInfo
                Case "allowaccess"
                    ' Rendered as localized yes/no text rather than True/False.
                    Return PropertyAccess.Boolean2LocalizedYesNo(AllowAccess, formatProvider)
                Case "expires"
                    Return Expires.ToString(OutputFormat, formatProvider)
                Case "userid"
                    Return UserId.ToString(OutputFormat, formatProvider)

            'FPInfo
                Case "addon"
                    ' String fields get strFormat as given, not the "D" fallback.
                    Return PropertyAccess.FormatString(Addon, strFormat)

            'PermissionInfo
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
                ' An unknown name is reported through the ByRef PropertyNotFound flag, with
                ' Null.NullString as the text.
                Case Else
                    PropertyNotFound = True
                    Return Null.NullString
            End Select

        End Function

        ''' <summary>
        ''' Reads the child elements WriteXml writes, using the same element names. Integer fields
        ''' that fail to parse become Null.NullInteger.
        ''' </summary>
        Public Overrides Sub ReadXml(ByVal reader As System.Xml.XmlReader)
            Try

                'PermissionInfo
                Dim _strValue As String = readElement(reader, "PermissionId")
                Dim _intValue As Integer = PermissionId
                ' Example: the text "abc" makes TryParse return False, so PermissionId ends up as
                ' Null.NullInteger.
                Dim _isParsed As Boolean = Integer.TryParse(_strValue, _intValue)
                PermissionId = _intValue
                If Not _isParsed Then
                    PermissionId = Null.NullInteger
                End If
                _strValue = readElement(reader, "RoleId")
                _intValue = RoleId
                _isParsed = Integer.TryParse(_strValue, _intValue)
                RoleId = _intValue
                If Not _isParsed Then
                    RoleId = Null.NullInteger
                End If
                _strValue = readElement(reader, "PortalId")
                _intValue = PortalId
                _isParsed = Integer.TryParse(_strValue, _intValue)
                PortalId = _intValue
                If Not _isParsed Then
                    PortalId = Null.NullInteger
                End If

                'PermissionPermissionInfo
                _strValue = readElement(reader, "AllowAccess")
                Dim _blnValue As Boolean = AllowAccess
                ' The parse result is not checked, and TryParse resets its output on failure.
                ' Unreadable text therefore yields False rather than keeping the previous
                ' AllowAccess.
                Boolean.TryParse(_strValue, _blnValue)
                AllowAccess = _blnValue
                _strValue = readElement(reader, "Expires")
                Dim _datValue As DateTime = Expires
                ' Likewise, unreadable text yields DateTime.MinValue. Parsing uses the current
                ' culture, matching the culture-dependent text WriteXml produces for Expires.
                DateTime.TryParse(_strValue, _datValue)
                Expires = _datValue
                _strValue = readElement(reader, "UserId")
                _intValue = UserId
                _isParsed = Integer.TryParse(_strValue, _intValue)
                UserId = _intValue
                If Not _isParsed Then
                    UserId = Null.NullInteger
                End If

                'FPInfo
                Addon = readElement(reader, "Addon")

                'PermissionInfo
                PermissionKey = readElement(reader, "PermissionKey")
                ResourceFile = readElement(reader, "ResourceFile")
                Username = readElement(reader, "Username")
                DisplayName = readElement(reader, "DisplayName")
                RoleName = readElement(reader, "RoleName")

            Catch exc As Exception
                ' The failure is logged through the DNN exception log, then rethrown wrapped, with
                ' the original available as InnerException.
                DotNetNuke.Services.Exceptions.Exceptions.LogException(exc)
                Throw New Exception("An error occured during import of an PermissionPermission", exc)

            End Try

        End Sub

        ''' <summary>
        ''' Writes one PermissionPermission element holding a child element per field, named as
        ''' ReadXml expects them.
        ''' </summary>
        Public Overrides Sub WriteXml(ByVal writer As System.Xml.XmlWriter)


            writer.WriteStartElement("PermissionPermission")

            'PermissionInfo
            writer.WriteElementString("PermissionId", PermissionId.ToString)
            writer.WriteElementString("RoleId", RoleId.ToString)
            writer.WriteElementString("PortalId", PortalId.ToString)

            'PermissionPermissionInfo
            writer.WriteElementString("AllowAccess", AllowAccess.ToString)
            ' DateTime.ToString uses the current culture's pattern, so reading this back relies on
            ' the same culture being active.
            writer.WriteElementString("Expires", Expires.ToString)
            writer.WriteElementString("UserId", UserId.ToString)

            'FPInfo
            writer.WriteElementString("Addon", Addon)

            'PermissionInfo

            writer.WriteElementString("PermissionKey", PermissionKey)
            writer.WriteElementString("ResourceFile", ResourceFile)
            writer.WriteElementString("Username", Username)
            writer.WriteElementString("DisplayName", DisplayName)
            writer.WriteElementString("RoleName", RoleName)

            ' Closes the wrapper element opened above.
            writer.WriteEndElement()


        End Sub

        ''' <summary>
        ''' Delegates to ToXml(elementName), using the class's usual element name.
        ''' </summary>
        Public Overrides Function ToXml() As String
            ' by default use 'PermissionPermission' as the name of the element

            Return ToXml("PermissionPermission")

        End Function 'ToXml

        <DataMember()> _
        Public Property AllowAccess() As Boolean
            Get
                Return _AllowAccess
            End Get
            Set(ByVal Value As Boolean)
                _AllowAccess = Value
            End Set
        End Property

        <DataMember()> _
        Public Property Expires() As Date
            Get
                Return _Expires
            End Get
            Set(ByVal Value As Date)
                _Expires = Value
            End Set
        End Property

        <DataMember()> _
        Public Property RoleId() As Integer
            Get
                Return _RoleId
            End Get
            Set(ByVal Value As Integer)
                _RoleId = Value
            End Set
        End Property

        <DataMember()> _
        Public Property UserId() As Integer
            Get
                Return _UserId
            End Get
            Set(ByVal Value As Integer)
                _UserId = Value
            End Set
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' New constructor
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Sub New()
            ' Starts with no role and no user, taken from the platform's glbRoleNothing and
            ' glbUserNothing values, and with access denied.
            _RoleId = Common.Globals.glbRoleNothing
            _AllowAccess = False
            _RoleName = Null.NullString
            _UserId = Common.Globals.glbUserNothing
            _Username = Null.NullString
            _DisplayName = Null.NullString

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Constructor to clone from permissionInfo
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Sub New(ByVal pi As PermissionInfo)
            ' The role and user fields are reset exactly as in the default constructor. Then only
            ' the five base fields below are copied from pi. Passing Nothing raises
            ' NullReferenceException at the first copy.
            _RoleId = Common.Globals.glbRoleNothing
            _AllowAccess = False
            _RoleName = Null.NullString
            _UserId = Common.Globals.glbUserNothing
            _Username = Null.NullString
            _DisplayName = Null.NullString

            Me.Addon = pi.Addon
            Me.PermissionId = pi.PermissionId
            Me.PermissionKey = pi.PermissionKey
            Me.PortalId = pi.PortalId
            Me.ResourceFile = pi.ResourceFile


        End Sub

        <DataMember()> _
        Public Property Username() As String
            Get
                Return _Username
            End Get
            Set(ByVal Value As String)
                _Username = Value
            End Set
        End Property

        <DataMember()> _
        Public Property DisplayName() As String
            Get
                Return _DisplayName
            End Get
            Set(ByVal Value As String)
                _DisplayName = Value
            End Set
        End Property

        ''' <summary>
        ''' When the name is empty and RoleId is -1, the getter stores "All Users" in _RoleName.
        ''' That value then sticks even if RoleId changes later. Example: a row with RoleId -1 and
        ''' no RoleName reads back as "All Users", and Clone and ToXml carry that text.
        ''' </summary>
        <DataMember()> _
        Public Property RoleName() As String
            Get
                'If the user does not have a RoleName set it to "All Users"
                If String.IsNullOrEmpty(_RoleName) AndAlso RoleId = -1 Then
                    _RoleName = "All Users"
                End If

                Return _RoleName
            End Get
            Set(ByVal Value As String)
                _RoleName = Value
            End Set
        End Property


        ''' <summary>
        ''' Equality requires the exact same runtime type and agreement on the six values below.
        ''' Names, PermissionKey, Addon and ResourceFile are ignored, so two records that differ
        ''' only in DisplayName compare equal.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing OrElse Not (Me.GetType Is obj.GetType) Then
                Return False
            End If

            Dim p As PermissionPermissionInfo = CType(obj, PermissionPermissionInfo)
            Return Me.AllowAccess = p.AllowAccess And _
            Me.Expires = p.Expires And _
            Me.PortalId = p.PortalId And _
            Me.RoleId = p.RoleId And _
            Me.UserId = p.UserId And _
            Me.PermissionId = p.PermissionId
        End Function

        ''' <summary>
        ''' Copies every property, including the base IsAllowedToEdit, into an instance built by the
        ''' default constructor. Reading RoleName here can store "All Users" on both objects when
        ''' RoleId is -1.
        ''' </summary>
        Public Function Clone() As PermissionPermissionInfo

            Return New PermissionPermissionInfo() With {.Addon = Addon, _
                                                        .AllowAccess = AllowAccess, _
                                                        .DisplayName = DisplayName, _
                                                        .Expires = Expires, _
                                                        .IsAllowedToEdit = IsAllowedToEdit, _
                                                        .PermissionId = PermissionId, _
                                                        .PermissionKey = PermissionKey, _
                                                        .PortalId = PortalId, _
                                                        .ResourceFile = ResourceFile, _
                                                        .RoleId = RoleId, _
                                                        .RoleName = RoleName, _
                                                        .UserId = UserId, _
                                                        .Username = Username}

        End Function

        ''' <summary>
        ''' Alternative import from a node whose child elements are first collected by name into a
        ''' Hashtable, mapped to their InnerText. A repeated child name makes Hashtable.Add throw
        ''' ArgumentException. Expires and DisplayName are not read here, so they keep their current
        ''' values.
        ''' </summary>
        Public Overloads Sub ReadXml(ByVal xN As XmlNode)
            Dim objNames As New Hashtable
            Dim objXmlNode As XmlNode
            For Each objXmlNode In xN.ChildNodes
                objNames.Add(objXmlNode.Name, objXmlNode.InnerText)
            Next

            objNames.ReadValue("PermissionId", Me.PermissionId)
            objNames.ReadValue("Addon", Me.Addon)
            objNames.ReadValue("AllowAccess", Me.AllowAccess)
            objNames.ReadValue("PermissionKey", Me.PermissionKey)
            objNames.ReadValue("PortalId", Me.PortalId)
            objNames.ReadValue("ResourceFile", Me.ResourceFile)
            objNames.ReadValue("RoleID", Me.RoleId)
            objNames.ReadValue("UserID", Me.UserId)
            objNames.ReadValue("RoleName", Me.RoleName)
            objNames.ReadValue("UserName", Me.Username)
        End Sub


#Region "Serialization"

        ''' <summary>
        ''' Builds a single self-closing element that carries each field as an attribute added
        ''' through AddAttribute, in the shape &lt;PermissionPermission PermissionId="..." ...
        ''' /&gt;.
        ''' </summary>
        Public Overrides Function ToXml(ByVal elementName As String) As String

            Dim sb As New StringBuilder()
            sb.Append("<")
            sb.Append(elementName)

            'PermissionInfo
            AddAttribute(sb, "PermissionId", Me.PermissionId.ToString)
            AddAttribute(sb, "RoleId", Me.RoleId.ToString)
            AddAttribute(sb, "PortalId", Me.PortalId.ToString)

            'PermissionPermissionInfo
            AddAttribute(sb, "AllowAccess", Me.AllowAccess.ToString)
            ' Unlike WriteXml, Expires is converted to UTC and written in the culture-invariant
            ' "u" pattern yyyy-MM-dd HH:mm:ssZ. ToUniversalTime treats a value of unspecified kind
            ' as local time.
            AddAttribute(sb, "Expires", Me.Expires.ToUniversalTime.ToString("u"))
            AddAttribute(sb, "UserId", Me.UserId.ToString)

            'FPInfo
            AddAttribute(sb, "Addon", Me.Addon)

            'PermissionInfo
            AddAttribute(sb, "PermissionKey", Me.PermissionKey)
            AddAttribute(sb, "ResourceFile", Me.ResourceFile)
            AddAttribute(sb, "Username", Me.Username)
            AddAttribute(sb, "DisplayName", Me.DisplayName)
            AddAttribute(sb, "RoleName", Me.RoleName)

            sb.Append(" />")

            Return sb.ToString

        End Function

        ''' <summary>
        ''' DataContractJsonSerializer writes only DataMember members. On this class those are
        ''' AllowAccess, Expires, RoleId, UserId, Username, DisplayName and RoleName.
        ''' </summary>
        Public Overrides Sub WriteJSON(ByRef s As Stream)
            Dim ser As New DataContractJsonSerializer(GetType(PermissionPermissionInfo))
            ser.WriteObject(s, Me)
        End Sub

#End Region


    End Class

End Namespace
