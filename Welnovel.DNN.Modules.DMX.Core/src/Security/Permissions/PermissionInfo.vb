' PermissionInfo holds one permission definition: portal, addon, permission key and resource file.
' It moves that data between a database row, DNN token replacement, XML and JSON. Fill copies a
' data reader row, and GetProperty serves the same fields to tokens. WriteXml writes child
' elements that ReadXml reads back in the same order, while ToXml gives a one-element attribute
' form. WriteJSON sends the DataMember properties to a stream. ReadXml restores every element
' WriteXml writes except PermissionId, which keeps whatever value the instance already had.
Imports System.Data
Imports System.Runtime.Serialization
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Tokens
Imports DotNetNuke.Entities.Users
Imports System.IO
Imports System.Runtime.Serialization.Json

Namespace Security.Permissions

    ''' <summary>
    ''' XmlRoot sets the root element name XmlSerializer uses. DataContract means JSON output
    ''' includes only members marked DataMember.
    ''' </summary>
    <Serializable()>
    <XmlRoot("Permission")>
    <DataContract>
    Public Class PermissionInfo
        Implements IHydratable
        Implements IPropertyAccess
        Implements IXmlSerializable

#Region " Private Members "

        ''' <summary>
        ''' Backing fields start with integers at 0 and strings as Nothing until a constructor, Fill
        ''' or ReadXml assigns them.
        ''' </summary>
        Private _PortalId As Integer
        Private _Addon As String

        Private _PermissionId As Integer
        Private _PermissionKey As String
        Private _ResourceFile As String
        Private _IsAllowedToEdit As Boolean = False
        Private _Permissions As List(Of String)

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Expects columns named exactly as below. Null.SetNull uses its second argument only to
        ''' pick the target type, so a DBNull column becomes the DNN null value for that type.
        ''' </summary>
        Public Overridable Sub Fill(ByVal dr As IDataReader) Implements IHydratable.Fill

            'Map the properties
            PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), PortalId))
            Addon = Convert.ToString(Null.SetNull(dr("Addon"), Addon))

            PermissionId = Convert.ToInt32(Null.SetNull(dr("PermissionId"), PermissionId))
            PermissionKey = Convert.ToString(Null.SetNull(dr("PermissionKey"), PermissionKey))
            ResourceFile = Convert.ToString(Null.SetNull(dr("ResourceFile"), ResourceFile))

        End Sub

        ''' <summary>
        ''' Gets and sets the Key ID 
        ''' </summary>
        ''' <remarks>In an object hierarchy this Key ID can identify its direct parent</remarks>
        Public Property KeyID() As Integer Implements IHydratable.KeyID
            Get
                ' KeyID is an alias, so code using IHydratable reads and writes the same value as
                ' PermissionId.
                Return PermissionId
            End Get
            Set(ByVal Value As Integer)
                PermissionId = Value
            End Set
        End Property

        ''' <summary>
        ''' The name match ignores case, and AccessingUser and AccessLevel are not used. Integers
        ''' use strFormat, or "D" when it is empty, so PortalId 3 gives "3", or "0003" with "D4".
        ''' Strings pass strFormat unchanged to FormatString. PermissionName, IsAllowedToEdit and
        ''' Permissions cannot be reached here.
        ''' </summary>
        Public Overridable Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
            Dim OutputFormat As String = String.Empty
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If

            Select Case strPropertyName.ToLower
                Case "portalid"
                    Return PortalId.ToString(OutputFormat, formatProvider)
                Case "addon"
                    Return PropertyAccess.FormatString(Addon, strFormat)
                Case "permissionid"
                    Return PermissionId.ToString(OutputFormat, formatProvider)
                Case "permissionkey"
                    Return PropertyAccess.FormatString(PermissionKey, strFormat)
                Case "resourcefile"
                    Return PropertyAccess.FormatString(ResourceFile, strFormat)
                Case Else
                    PropertyNotFound = True
            End Select

            ' Reached only for an unmatched name, because every matched case returns directly.
            Return Null.NullString
        End Function

        Public ReadOnly Property Cacheability() As DotNetNuke.Services.Tokens.CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
            Get
                ' Fully cacheable fits here because GetProperty's output never depends on the
                ' accessing user.
                Return CacheLevel.fullyCacheable
            End Get
        End Property

        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' Reading only moves forward. If the reader is not already on the requested element,
        ''' ReadToFollowing skips ahead to the next element with that name anywhere later in the
        ''' document. Callers must therefore ask for elements in document order.
        ''' </summary>
        Public Shared Function readElement(reader As System.Xml.XmlReader, ElementName As String) As String

            If Not (reader.NodeType = System.Xml.XmlNodeType.Element AndAlso reader.Name = ElementName) Then
                reader.ReadToFollowing(ElementName)
            End If


            ' When ReadToFollowing finds nothing, the reader ends at end of file and is not on an
            ' element, so the method returns "" instead of reading.
            If (reader.NodeType = System.Xml.XmlNodeType.Element) Then
                Return reader.ReadElementContentAsString
            Else : Return ""
            End If
        End Function

        Public Overridable Sub ReadXml(reader As System.Xml.XmlReader) Implements IXmlSerializable.ReadXml

            Try
                ' TryParse writes straight into PortalId. Text that is missing or does not parse,
                ' such as "abc", leaves the 0 from TryParse, which is then replaced by
                ' Null.NullInteger. The PermissionId element written first is skipped over on the
                ' way to PortalId.
                If Integer.TryParse(readElement(reader, "PortalId"), Me.PortalId) = False Then Me.PortalId = Null.NullInteger

                Me.Addon = readElement(reader, "Addon")
                Me.PermissionKey = readElement(reader, "PermissionKey")
                Me.ResourceFile = readElement(reader, "ResourceFile")

            Catch Exc As Exception
                ' The error is logged, then rethrown wrapped with the original as InnerException,
                ' so callers still see the import fail.
                Exceptions.LogException(Exc)
                Throw New Exception("An error occured during import of an Permission", Exc)
            End Try

        End Sub

        Public Overridable Sub WriteXml(writer As System.Xml.XmlWriter) Implements IXmlSerializable.WriteXml
            ' Element order here must match the order ReadXml requests, because readElement cannot
            ' go back.
            writer.WriteStartElement("Permission")
            writer.WriteElementString("PermissionId", PermissionId.ToString)
            writer.WriteElementString("PortalId", PortalId.ToString)
            writer.WriteElementString("Addon", Addon)
            writer.WriteElementString("PermissionKey", PermissionKey)
            writer.WriteElementString("ResourceFile", ResourceFile)
            writer.WriteEndElement()
        End Sub

        Public Overridable Function ToXml() As String
            Return ToXml("Permission")
        End Function

        Public Overridable Function ToXml(elementName As String) As String

            ' Produces one self-closing element with every field as an attribute, for example
            ' <Permission PermissionId="5" PortalId="0" ... />.
            Dim output As New Text.StringBuilder()
            output.Append("<")
            output.Append(elementName)
            Me.AddAttribute(output, "PermissionId", PermissionId.ToString)
            Me.AddAttribute(output, "PortalId", Me.PortalId.ToString)
            Me.AddAttribute(output, "Addon", Me.Addon)
            Me.AddAttribute(output, "PermissionKey", Me.PermissionKey)
            Me.AddAttribute(output, "ResourceFile", Me.ResourceFile)
            output.Append(" />")

            Return output.ToString

        End Function
        Friend Sub AddAttribute(ByRef xml As System.Text.StringBuilder, attributeName As String, attributeValue As String)
            xml.Append(" " & attributeName)
            ' Only the value is escaped; SecurityElement.Escape replaces the characters &, <, >, "
            ' and '. The attribute name is written as given. A Nothing value gives an empty
            ' attribute value.
            xml.Append("=""" & System.Security.SecurityElement.Escape(attributeValue) & """")
        End Sub

        ''' <summary>
        ''' Write a customized object to json stream
        ''' </summary>
        ''' <param name="s">the stream object</param>
        Public Overridable Sub WriteJSON(ByRef s As Stream)
            ' Only DataMember properties are written, so IsAllowedToEdit and Permissions are left
            ' out. Output starts at the stream's current position, and the caller keeps ownership
            ' of the stream.
            Dim ser As DataContractJsonSerializer = New DataContractJsonSerializer(GetType(PermissionInfo))
            ser.WriteObject(s, Me)
        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' XmlSerializer and reflection-based hydration need this parameterless constructor to
        ''' create instances.
        ''' </summary>
        Public Sub New()

        End Sub

        Sub New(PermissionId As Integer, PortalId As Integer, Addon As String, PermissionKey As String, ResourceFile As String)

            Me.PortalId = PortalId
            Me.Addon = Addon

            Me.PermissionId = PermissionId
            Me.PermissionKey = PermissionKey
            Me.ResourceFile = ResourceFile

        End Sub
#End Region

#Region " Properties "

        <DataMember>
        Public Property PortalId() As Integer
            Get
                Return _PortalId
            End Get
            Set(ByVal Value As Integer)
                _PortalId = Value
            End Set
        End Property

        <DataMember>
        Public Property Addon() As String
            Get
                Return _Addon
            End Get
            Set(ByVal Value As String)
                _Addon = Value
            End Set
        End Property

        <DataMember>
        Public Property PermissionId() As Integer
            Get
                Return _PermissionId
            End Get
            Set(ByVal Value As Integer)
                _PermissionId = Value
            End Set
        End Property
        <DataMember>
        Public Property PermissionKey() As String
            Get
                Return _PermissionKey
            End Get
            Set(ByVal Value As String)
                _PermissionKey = Value
            End Set
        End Property
        <DataMember>
        Public Property ResourceFile() As String
            Get
                Return _ResourceFile
            End Get
            Set(ByVal Value As String)
                _ResourceFile = Value
            End Set
        End Property

        ''' <summary>
        ''' PermissionName always mirrors PermissionKey. The empty private setter gives the
        ''' DataMember property the setter the data contract serializer requires, and any incoming
        ''' value is discarded.
        ''' </summary>
        <DataMember>
        Public Property PermissionName() As String
            Get
                Return _PermissionKey
            End Get
            Private Set(ByVal Value As String)
            End Set
        End Property

        ''' <summary>
        ''' Not set by Fill, XML or JSON, so it stays False until a caller assigns it.
        ''' </summary>
        Public Property IsAllowedToEdit() As Boolean
            Get
                Return _IsAllowedToEdit
            End Get
            Set(ByVal Value As Boolean)
                _IsAllowedToEdit = Value
            End Set
        End Property

        ''' <summary>
        ''' Nothing until assigned, and not carried by any of the serialization paths above.
        ''' </summary>
        Public Property Permissions As List(Of String)
            Get
                Return _Permissions
            End Get
            Set(ByVal Value As List(Of String))
                _Permissions = Value
            End Set
        End Property

#End Region

    End Class

End Namespace
