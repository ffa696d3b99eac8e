' Represents one grant of a permission inside a portal: which permission, to which role or user,
' whether access is allowed and when it expires. The key, add-on and resource file come from
' PermissionInfo. Entries are filled from a data reader by Fill, built from a looked-up
' PermissionInfo by the copying constructor, or read from XML through either ReadXml overload.
' They are written out as XML elements, attribute strings, token values or JSON. Fill and the
' XmlReader overload never set PermissionKey, which is why the collection resolves missing keys by
' PermissionId.
Option Strict On
Option Explicit On
Imports System
Imports DotNetNuke
Imports DotNetNuke.Common.Utilities

Imports System.Text
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Data

Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports System.Xml
Imports System.Web
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports DotNetNuke.UI.Modules
Imports DotNetNuke.Services.Search
Imports DotNetNuke.Services.Localization
Imports System.Collections.Hashtable
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Services.Localization
Imports DotNetNuke.Services.Exceptions
Imports System.Runtime.Serialization.Json
Imports DotNetNuke.Services.Tokens

Namespace Security.ApplicationPermissions
    ''' <summary>
    ''' XmlRoot names the element XmlSerializer uses, and DataContract limits the JSON from
    ''' WriteJSON to members marked DataMember.
    ''' </summary>
    <Serializable(), XmlRoot("ApplicationPermission"), DataContract()> _
Public Class ApplicationPermissionInfo
        Inherits PermissionInfo

#Region "Constructors"

        ''' <summary>
        ''' Sets the six stored fields directly; names, key, add-on and resource file keep their
        ''' defaults.
        ''' </summary>
        Public Sub New(ByVal PermissionId As Integer, ByVal PortalId As Integer, ByVal RoleId As Integer, ByVal UserId As Integer, ByVal AllowAccess As Boolean, ByVal Expires As DateTime)
            Me.PortalId = PortalId
            Me.AllowAccess = AllowAccess
            Me.Expires = Expires
            Me.PermissionId = PermissionId
            Me.RoleId = RoleId
            Me.UserId = UserId
        End Sub

#End Region

#Region "Private Members"

        ''' <summary>
        ''' -1 marks a portal or permission not yet set; _Expires starts at DateTime.MinValue, the
        ''' default for the type.
        ''' </summary>
        Private _PortalId As Integer = -1
        Private _Expires As DateTime
        Private _PermissionId As Integer = -1
        Private _RoleId As Integer = Common.Globals.glbRoleNothing
        Private _UserId As Integer = Common.Globals.glbUserNothing

#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Copies six columns of the current row. Null.SetNull turns a database null into
        ''' DotNetNuke's null value for the property's type, so the property's present value only
        ''' selects that type. Names, key and add-on are not read here.
        ''' </summary>
        Overrides Sub Fill(ByVal dr As System.Data.IDataReader)
            'Read the datareader and populate the properties
            PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), PortalId))
            AllowAccess = Convert.ToBoolean(Null.SetNull(dr("AllowAccess"), AllowAccess))
            Expires = CDate(Null.SetNull(dr("Expires"), Expires))
            PermissionId = Convert.ToInt32(Null.SetNull(dr("PermissionId"), PermissionId))
            RoleId = Convert.ToInt32(Null.SetNull(dr("RoleId"), RoleId))
            UserId = Convert.ToInt32(Null.SetNull(dr("UserId"), UserId))
        End Sub


#Region "IXMLSerializable"

        ''' <summary>
        ''' Serves token replacement, matching the property name without regard to case. An empty
        ''' format becomes "D", which prints integers as plain digits and Expires in the long date
        ''' pattern of formatProvider. AllowAccess ignores the format and shows a localized yes or
        ''' no. Any other name sets PropertyNotFound and returns Null.NullString.
        ''' </summary>
        Overrides Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String
            Dim OutputFormat As String = String.Empty
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If
            Select Case strPropertyName.ToLower
                Case "portalid"
                    Return PortalId.ToString(OutputFormat, formatProvider)
                Case "allowaccess"
                    Return PropertyAccess.Boolean2LocalizedYesNo(AllowAccess, formatProvider)
                Case "expires"
                    Return Expires.ToString(OutputFormat, formatProvider)
                Case "permissionid"
                    Return PermissionId.ToString(OutputFormat, formatProvider)
                Case "roleid"
                    Return RoleId.ToString(OutputFormat, formatProvider)
                Case "userid"
                    Return UserId.ToString(OutputFormat, formatProvider)
                Case Else
                    PropertyNotFound = True
            End Select

            Return Null.NullString
        End Function
        ''' <summary>
        ''' Reads only AllowAccess and Expires, in the order WriteXml writes them, because an
        ''' XmlReader moves only forward; the ids stay as they were. The properties are passed
        ''' ByRef, so a value that fails to parse still overwrites them with False or
        ''' DateTime.MinValue. Any failure is logged and rethrown wrapped.
        ''' </summary>
        Public Overrides Sub ReadXml(ByVal reader As System.Xml.XmlReader)
            Try
                Dim s As String
                s = readElement(reader, "AllowAccess")
                Boolean.TryParse(s, AllowAccess)

                s = readElement(reader, "Expires")
                DateTime.TryParse(s, Expires)

            Catch ex As Exception
                Exceptions.LogException(ex)
                Throw New Exception("An error occured during import of an ApplicationPermission", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Writes each value as a child element using ToString. Expires therefore follows the
        ''' current culture and parses back correctly only under a matching culture in ReadXml.
        ''' </summary>
        Public Overrides Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
            writer.WriteStartElement("ApplicationPermission")
            writer.WriteElementString("PermissionId", PermissionId.ToString())
            writer.WriteElementString("PortalId", PortalId.ToString())
            writer.WriteElementString("RoleId", RoleId.ToString())
            writer.WriteElementString("UserId", UserId.ToString())
            writer.WriteElementString("AllowAccess", AllowAccess.ToString())
            writer.WriteElementString("Expires", Expires.ToString())
            writer.WriteEndElement()
        End Sub
        Overrides Function ToXml() As String
            Return ToXml("ApplicationPermission")
        End Function

        ''' <summary>
        ''' Builds one self-closing element with the values as attributes. Expires is first
        ''' converted to UTC, with an Unspecified kind treated as local time. It is then written in
        ''' the sortable "u" pattern yyyy-MM-dd HH:mm:ssZ, unlike the culture-dependent text of
        ''' WriteXml.
        ''' </summary>
        Overrides Function ToXml(ByVal elementName As String) As String
            Dim sb As New StringBuilder
            sb.Append("<")
            sb.Append(elementName)
            AddAttribute(sb, "PermissionId", PermissionId.ToString)
            AddAttribute(sb, "PortalId", PortalId.ToString)
            AddAttribute(sb, "RoleId", RoleId.ToString())
            AddAttribute(sb, "UserId", UserId.ToString())
            AddAttribute(sb, "AllowAccess", AllowAccess.ToString)
            AddAttribute(sb, "Expires", Expires.ToUniversalTime.ToString("u"))
            sb.Append(" />")
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Writes this entry as JSON straight into the given stream, with the serializer's type
        ''' fixed to ApplicationPermissionInfo.
        ''' </summary>
        Public Overrides Sub WriteJSON(ByRef s As IO.Stream)
            Dim oSerializer As New DataContractJsonSerializer(GetType(ApplicationPermissionInfo))
            oSerializer.WriteObject(s, Me)

        End Sub
#End Region

        <DataMember()> _
Public Property PortalId() As Integer
            Get
                Return _PortalId
            End Get
            Set(ByVal Value As Integer)
                _PortalId = Value
            End Set
        End Property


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
Public Property Expires() As DateTime
            Get
                Return _Expires
            End Get
            Set(ByVal Value As DateTime)
                _Expires = Value
            End Set
        End Property

        <DataMember()> _
Public Property PermissionId() As Integer
            Get
                Return _PermissionId
            End Get
            Set(ByVal Value As Integer)
                _PermissionId = Value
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

#End Region
#Region "Constructors"
        Sub New()

        End Sub
        ''' <summary>
        ''' RoleId and UserId keep their field defaults and Expires stays DateTime.MinValue, so the
        ''' caller sets whom the entry is for.
        ''' </summary>
        Sub New(pi As PermissionInfo)
            Addon = pi.Addon
            'AllowAccess - default is false. since permission does not belong to any user
            PermissionId = pi.PermissionId
            PermissionKey = pi.PermissionKey
            PortalId = pi.PortalId
            ResourceFile = pi.ResourceFile
        End Sub
#End Region

#Region "ExtendedProperties"

        <DataMember()> _
        Public Property Username() As String
            Get
                Return _Username
            End Get
            Set(value As String)
                _Username = value
            End Set
        End Property
        <DataMember()> _
    Public Property DisplayName() As String
            Get
                Return _DisplayName
            End Get
            Set(value As String)
                _DisplayName = value
            End Set
        End Property
        ''' <summary>
        ''' An empty name on an entry with RoleId -1 is replaced by "All Users" and stored on first
        ''' read, so it persists. If RoleId is later changed to 5, RoleName still returns "All
        ''' Users" until it is set.
        ''' </summary>
        <DataMember()> _
        Public Property RoleName() As String
            Get
                If String.IsNullOrEmpty(_RoleName) AndAlso RoleId = -1 Then
                    _RoleName = "All Users"
                End If

                Return _RoleName
            End Get
            Set(value As String)
                _RoleName = value
            End Set
        End Property
        Private _AllowAccess As Boolean = False
        Private _RoleName As String = Null.NullString
        Private _Username As String = Null.NullString
        Private _DisplayName As String = Null.NullString


#End Region
#Region "Equals and Clone"
        ''' <summary>
        ''' Equal only for objects of exactly the same runtime type whose six stored fields match;
        ''' names, key, add-on and resource file are not compared.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If (obj Is Nothing OrElse Not Me.GetType() Is obj.GetType) Then
                Return False
            End If
            Dim npi = DirectCast(obj, ApplicationPermissionInfo)
            Return AllowAccess = npi.AllowAccess And
            Expires = npi.Expires And
            PortalId = npi.PortalId And
            RoleId = npi.RoleId And
            UserId = npi.UserId And
            PermissionId = npi.PermissionId
        End Function
        ''' <summary>
        ''' Copies the listed properties into a new entry. RoleName is taken through its getter, so
        ''' cloning an unnamed RoleId -1 entry stores "All Users" on both the original and the copy.
        ''' </summary>
        Public Function Clone() As ApplicationPermissionInfo
            Return New ApplicationPermissionInfo With {
                    .Addon = Addon,
                    .AllowAccess = AllowAccess,
                    .DisplayName = DisplayName,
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
#End Region
#Region "XMLSerializable"

        ''' <summary>
        ''' Collects each child's name and inner text into a Hashtable, so a repeated child name
        ''' makes Add throw ArgumentException; the ReadValue calls then pick values by name. Unlike
        ''' the XmlReader overload, this one covers ids, key, add-on and names, and nothing here
        ''' reads Expires.
        ''' </summary>
        Public Overloads Sub ReadXml(xN As XmlNode)
            Dim cN As New Hashtable
            For Each cX As XmlNode In xN.ChildNodes
                cN.Add(cX.Name, cX.InnerText)
            Next
            cN.ReadValue("PermissionId", PermissionId)
            cN.ReadValue("Addon", Addon)
            cN.ReadValue("AllowAccess", AllowAccess)
            cN.ReadValue("PermissionKey", PermissionKey)
            cN.ReadValue("PortalId", PortalId)
            cN.ReadValue("ResourceFile", ResourceFile)
            cN.ReadValue("RoleID", RoleId)
            cN.ReadValue("UserID", UserId)
            cN.ReadValue("RoleName", RoleName)
            cN.ReadValue("UserName", Username)
        End Sub

#End Region

    End Class
End Namespace
