' Holds one direct-access key record (portal, key, download count, email, entry, expiry and user)
' and moves it between forms. Fill loads it from a data reader, and GetProperty exposes its fields
' to token replacement. ReadXml and WriteXml handle XmlSerializer import and export, ToXml builds
' a single attribute-only element, and WriteJSON emits the DataMember properties. ReadXml must
' read child elements in the order WriteXml writes them.
#Region "Namespaces"
Imports System.Data
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Tokens
Imports Welnovel.DNN.Modules.DMX.Entities
#End Region

Namespace Services.Mail

#Region "Structures"
    <Serializable()>
    <XmlRoot("DirectAccessKey")>
    <DataContract()>
    Public Class DirectAccessKeyInfo
        Implements IHydratable
        Implements IPropertyAccess
        Implements IXmlSerializable

#Region "Constructors"
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Arguments are assigned by name, so their order here, with Key second, need not follow
        ''' the property order.
        ''' </summary>
        Public Sub New(PortalId As Integer, Key As String, Downloads As Integer, Email As String, EntryId As Integer,
                       Expires As DateTime,
                       UserId As Integer)
            Me.PortalId = PortalId
            Me.Downloads = Downloads
            Me.Email = Email
            Me.EntryId = EntryId
            Me.Expires = Expires
            Me.Key = Key
            Me.UserId = UserId
        End Sub
#End Region

#Region "Properties"
        <DataMember()>
        Public Property PortalId As Integer
        <DataMember()>
        Public Property Downloads As Integer
        <DataMember()>
        Public Property Email As String
        <DataMember()>
        Public Property EntryId As Integer
        <DataMember()>
        Public Property Expires As DateTime
        <DataMember()>
        Public Property Key As String
        <DataMember()>
        Public Property UserId As Integer
#End Region

#Region " IHydratable "
        ''' <summary>
        ''' When a column holds DBNull, DNN's Null.SetNull substitutes the null marker for the type
        ''' of the current property value instead of failing the conversion.
        ''' </summary>
        Public Sub Fill(ByVal dr As System.Data.IDataReader) Implements IHydratable.Fill
            PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), PortalId))
            Downloads = Convert.ToInt32(Null.SetNull(dr("Downloads"), Downloads))
            Email = Convert.ToString(Null.SetNull(dr("Email"), Email))
            EntryId = Convert.ToInt32(Null.SetNull(dr("EntryId"), EntryId))
            Expires = Null.SetNull(dr("Expires"), Expires)
            Key = Convert.ToString(Null.SetNull(dr("Key"), Key))
            UserId = Convert.ToInt32(Null.SetNull(dr("UserId"), UserId))
        End Sub

        ''' <summary>
        ''' The record has no single numeric key; KeyID always reads 0, and assignments are
        ''' discarded.
        ''' </summary>
        Public Property KeyID() As Integer Implements DotNetNuke.Entities.Modules.IHydratable.KeyID
            Get
                Return 0
            End Get
            Set(ByVal Value As Integer)
            End Set
        End Property
#End Region

#Region " IPropertyAccess "
        Public Function GetProperty(strPropertyName As String, strFormat As String, formatProvider As System.Globalization.CultureInfo, AccessingUser As UserInfo, AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
            Dim OutputFormat As String = String.Empty
            ' An empty or Nothing format (VB compares Nothing equal to the empty string) becomes
            ' "D": plain digits for the integers, so 42 gives "42", and the long date pattern of
            ' formatProvider for Expires.
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If
            ' Names match case-insensitively; an unknown name sets PropertyNotFound and returns
            ' Null.NullString. Email and Key receive the caller's raw strFormat, not the "D"
            ' default.
            Select Case strPropertyName.ToLower
                Case "portalid"
                    Return PortalId.ToString(OutputFormat, formatProvider)
                Case "downloads"
                    Return Downloads.ToString(OutputFormat, formatProvider)
                Case "email"
                    Return PropertyAccess.FormatString(Email, strFormat)
                Case "entryid"
                    Return EntryId.ToString(OutputFormat, formatProvider)
                Case "expires"
                    Return Expires.ToString(OutputFormat, formatProvider)
                Case "key"
                    Return PropertyAccess.FormatString(Key, strFormat)
                Case "userid"
                    Return UserId.ToString(OutputFormat, formatProvider)
                Case Else
                    PropertyNotFound = True
            End Select
            Return Null.NullString
        End Function

        Public ReadOnly Property Cacheability() As CacheLevel Implements IPropertyAccess.Cacheability
            Get
                Return CacheLevel.fullyCacheable
            End Get
        End Property
#End Region

#Region " IXmlSerializable "
        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' Moves forward only. If the reader is not already on the named element, it skips ahead to
        ''' the next one and returns its text, leaving the reader after it. When none follows, the
        ''' reader ends at the end of input and "" comes back, so every later lookup also returns
        ''' "".
        ''' </summary>
        Private Function readElement(reader As System.Xml.XmlReader, ElementName As String) As String
            If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> ElementName Then
                reader.ReadToFollowing(ElementName)
            End If
            If reader.NodeType = XmlNodeType.Element Then Return reader.ReadElementContentAsString()
            Return ""
        End Function

        Public Sub ReadXml(reader As System.Xml.XmlReader) Implements IXmlSerializable.ReadXml
            Try
                ' Parse the file in order
                Dim tmpStr As String
                tmpStr = readElement(reader, "PortalId")
                ' An empty or non-numeric value becomes Null.NullInteger rather than 0.
                If Not Int32.TryParse(tmpStr, PortalId) Then PortalId = Null.NullInteger
                Key = readElement(reader, "Key")
                tmpStr = readElement(reader, "Downloads")
                If Not Int32.TryParse(tmpStr, Downloads) Then Downloads = Null.NullInteger
                Email = readElement(reader, "Email")
                tmpStr = readElement(reader, "EntryId")
                If Not Int32.TryParse(tmpStr, EntryId) Then EntryId = Null.NullInteger
                tmpStr = readElement(reader, "Expires")
                ' The result is not checked, so an unparseable value leaves Expires at
                ' DateTime.MinValue. Parsing uses the current culture, as does the
                ' Expires.ToString call in WriteXml.
                DateTime.TryParse(tmpStr, Expires)
                tmpStr = readElement(reader, "UserId")
                If Not Int32.TryParse(tmpStr, UserId) Then UserId = Null.NullInteger
            Catch exc As Exception ' log it
                ' The failure is logged through DNN, then rethrown wrapped with the original as
                ' inner exception.
                DotNetNuke.Services.Exceptions.Exceptions.LogException(exc)
                Throw New Exception("An error occured during import of an DirectAccessKey", exc)
            End Try
        End Sub

        Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
            ' XmlSerializer writes the XmlRoot element itself before calling WriteXml, so this
            ' element sits inside it. ReadXml searches by child name and so passes over both
            ' levels.
            writer.WriteStartElement("DirectAccessKey")
            writer.WriteElementString("PortalId", PortalId.ToString)
            writer.WriteElementString("Key", Key)
            writer.WriteElementString("Downloads", Downloads.ToString)
            writer.WriteElementString("Email", Email)
            writer.WriteElementString("EntryId", EntryId.ToString)
            writer.WriteElementString("Expires", Expires.ToString)
            writer.WriteElementString("UserId", UserId.ToString)
            writer.WriteEndElement()
        End Sub
#End Region

#Region "XmlMethods"
        Public Overloads Function ToXml() As String
            Return ToXml("DirectAccessKey")
        End Function

        Public Overloads Function ToXml(elementName As String) As String
            Dim sbXml As New StringBuilder
            sbXml.Append("<")
            sbXml.Append(elementName)
            AddAttribute(sbXml, "PortalId", PortalId.ToString)
            AddAttribute(sbXml, "Key", Key)
            AddAttribute(sbXml, "Downloads", Downloads.ToString)
            AddAttribute(sbXml, "Email", Email)
            AddAttribute(sbXml, "EntryId", EntryId.ToString)
            ' Unlike WriteXml, Expires is converted to UTC and written in the culture-independent
            ' "u" pattern; ToUniversalTime treats an Unspecified Kind as local time.
            AddAttribute(sbXml, "Expires", Expires.ToUniversalTime.ToString("u"))
            AddAttribute(sbXml, "UserId", UserId.ToString)
            sbXml.Append(" />")
            Return sbXml.ToString
        End Function

        ''' <summary>
        ''' SecurityElement.Escape replaces &amp;, &lt;, &gt;, quote and apostrophe, so each value
        ''' stays inside its double-quoted attribute.
        ''' </summary>
        Private Sub AddAttribute(ByRef xml As StringBuilder, attributeName As String, attributeValue As String)
            xml.Append(" " & attributeName)
            xml.Append("=""" & System.Security.SecurityElement.Escape(attributeValue) & """")
        End Sub
#End Region

#Region "JSON methods"
        ''' <summary>
        ''' Only DataMember properties are written. The stream stays open afterwards, positioned
        ''' after the JSON.
        ''' </summary>
        Public Sub WriteJSON(ByRef s As Stream)
            Dim serializer As New DataContractJsonSerializer(GetType(DirectAccessKeyInfo))
            ' Serialize this object to the stream.
            serializer.WriteObject(s, Me)
        End Sub
#End Region

    End Class
#End Region

End Namespace
