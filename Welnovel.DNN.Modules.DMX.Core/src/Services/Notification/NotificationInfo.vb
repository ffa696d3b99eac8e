' Holds one notification record (portal, log entry id, sent time, template text and recipient
' user) together with the LogInfo entry it refers to, and converts it to and from several forms.
' Fill loads every value from one data reader row, including the embedded Log. The five-argument
' constructor instead loads the Log by id through LogsController. GetProperty answers token
' requests and hands any name it does not know to Log. ReadXml, WriteXml, ToXml and WriteJSON read
' or write the same fields, and every writer except WriteXml's scalar part also needs Log to be
' set.
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Tokens
Imports System.Globalization
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace Services.Notification
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' NotificationInfo object contains access to database row defining Notification
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    <Serializable(), XmlRoot("Notification")>
    <DataContract()>
    Public Class NotificationInfo
        Implements IHydratable, IPropertyAccess, IXmlSerializable

#Region "Private Members"

        ''' <summary>
        ''' Stays Nothing after the parameterless constructor until Fill, the five-argument
        ''' constructor or the Log setter assigns it. GetProperty's fallback, WriteXml and ToXml all
        ''' dereference it without a check.
        ''' </summary>
        Private _Log As LogInfo
        Private _PortalId As Int32
        Private _LogId As Int32
        Private _Sent As Date
        Private _Template As String
        Private _UserId As Int32

#End Region

#Region "Public Methods"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Fill hydrates the object when read from the database.
        ''' </summary>
        ''' <param name="dr">Data is read from the IDataRecord</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Sub Fill(dr As IDataReader) Implements IHydratable.Fill
            ' Null.SetNull uses the current property value only for its type: a DBNull column
            ' becomes DNN's null sentinel for that type (Null.NullInteger here), and any other
            ' value passes through.
            PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), PortalId))

            LogId = Convert.ToInt32(Null.SetNull(dr("LogId"), LogId))

            Sent = CDate(Null.SetNull(dr("Sent"), Sent))

            Template = Convert.ToString(Null.SetNull(dr("Template"), Template))

            ' The database column is RecipientUserId, but it is stored in UserId, which is also
            ' the name used by the XML, JSON and token output.
            UserId = Convert.ToInt32(Null.SetNull(dr("RecipientUserId"), UserId))

            ' The log is filled from the same reader row rather than looked up separately, so the
            ' row must already carry the log's columns when it reaches Fill.
            Log = New LogInfo()
            Log.Fill(dr)
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' KeyID returns the KeyID
        ''' </summary>
        ''' <returns>An Integer</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Property KeyID() As Integer Implements IHydratable.KeyID
            Get
                ' KeyID is only another name for LogId, so the hydration key and the log reference
                ' can never differ.
                Return LogId
            End Get
            Set(value As Integer)
                LogId = Value
            End Set
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' If the value of useful token is found, replace its value with 
        ''' useful token
        ''' </summary>
        ''' <param name="strPropertyName"></param>
        ''' <param name="strFormat"></param>
        ''' <param name="formatProvider"></param>
        ''' <param name="AccessingUser"></param>
        ''' <param name="AccessLevel"></param>
        ''' <param name="PropertyNotFound"></param>
        ''' <returns>Return revised value</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function GetProperty(strPropertyName As String, strFormat As String, formatProvider As CultureInfo, AccessingUser As UserInfo, AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
            ' With no format given, "D" is used. For the integer fields it gives plain digits (42
            ' gives "42"), but for Sent it is the long date pattern, which leaves out the time.
            Dim OutputFormat As String = String.Empty
            Dim portalSettings As PortalSettings = PortalController.Instance.GetCurrentPortalSettings()
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If
            ' Names are lower-cased before matching, so "PortalId", "portalid" and "PORTALID" all
            ' hit the same case.
            Select Case strPropertyName.ToLower
                Case "portalid"
                    Return PortalId.ToString(OutputFormat, formatProvider)
                Case "logid"
                    Return LogId.ToString(OutputFormat, formatProvider)
                Case "sent"
                    Return Sent.ToString(OutputFormat, formatProvider)
                Case "template"
                    ' Template gets the caller's strFormat, not OutputFormat, so the "D" default
                    ' is never applied to this string.
                    Return PropertyAccess.FormatString(Template, strFormat)
                Case "userid"
                    Return UserId.ToString(OutputFormat, formatProvider)
                Case Else
                    Dim strOut As String = Null.NullString
                    ' Any other name goes to Log with the same arguments, including
                    ' PropertyNotFound by reference, so Log decides whether the name is known.
                    strOut = Log.GetProperty(strPropertyName, strFormat, formatProvider, AccessingUser, AccessLevel, PropertyNotFound)
                    ' An empty string from Log counts as not found, even when Log does have that
                    ' property and its value is just empty.
                    If Not String.IsNullOrEmpty(strOut) Then
                        Return strOut
                    Else
                        PropertyNotFound = True
                        Return Null.NullString
                    End If
            End Select
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the cache level of this object
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public ReadOnly Property Cacheability() As CacheLevel Implements IPropertyAccess.Cacheability
            Get
                ' fullyCacheable allows the token engine to cache output built from this object.
                Return CacheLevel.fullyCacheable
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the schema
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            ' No schema is supplied; ReadXml and WriteXml below define the element layout
            ' themselves.
            Return Nothing
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' readElement reads the next element from the Reader
        ''' </summary>
        ''' <param name="reader">XmlReader to use</param>
        ''' <param name="ElementName">Name of the element</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Function readElement(reader As XmlReader, ElementName As String) As String
            ' When the reader is not already on the requested element, it skips forward. If no
            ' such element follows, the reader ends up off any element and the method returns "".
            If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> ElementName Then
                reader.ReadToFollowing(ElementName)
            End If
            If reader.NodeType = XmlNodeType.Element Then
                ' ReadElementContentAsString consumes the whole element and moves the reader past
                ' it. Because of this, ReadXml must ask for elements in the order they appear,
                ' since the reader never goes back.
                Return reader.ReadElementContentAsString
            Else
                Return ""
            End If
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Reads a NotificationInfo from an XmlReader
        ''' </summary>
        ''' <param name="reader">The XmlReader to use</param>
        ''' -----------------------------------------------------------------------------
        Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
            Try
                ' VB copies the property into the ByRef argument and back, so a failed parse first
                ' stores 0 and this line then replaces it with Null.NullInteger. A missing element
                ' gives "", which fails too.
                If Integer.TryParse(readElement(reader, "PortalId"), PortalId) = False Then
                    PortalId = Null.NullInteger
                End If
                If Integer.TryParse(readElement(reader, "LogId"), LogId) = False Then
                    LogId = Null.NullInteger
                End If
                ' Sent has no fallback: a failed parse leaves it at DateTime.MinValue. Parsing
                ' uses the current culture, matching WriteXml's culture-dependent Sent.ToString,
                ' so a round trip relies on both running under the same culture.
                DateTime.TryParse(readElement(reader, "Sent"), Sent)
                ' The fields are read in WriteXml's order (PortalId, LogId, Sent, Template,
                ' UserId). The Log element that WriteXml writes afterwards is not read here.
                Template = readElement(reader, "Template")
                If Integer.TryParse(readElement(reader, "UserId"), UserId) = False Then
                    UserId = Null.NullInteger
                End If
            Catch exc As Exception
                ' The original error is logged first and then rethrown as the inner exception of a
                ' generic import error, so callers see one consistent message.
                Exceptions.LogException(exc)

                Throw New Exception("An error occured during import of an Notification", exc)
            End Try

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Writes a NotificationInfo to an XmlWriter
        ''' </summary>
        ''' <param name="writer">The XmlWriter to use</param>
        ''' -----------------------------------------------------------------------------
        Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
            writer.WriteStartElement("Notification")
            writer.WriteElementString("PortalId", PortalId.ToString)
            writer.WriteElementString("LogId", LogId.ToString)
            ' This uses the culture's general date-time format, unlike ToXml, which writes UTC in
            ' the "u" pattern.
            writer.WriteElementString("Sent", Sent.ToString)
            writer.WriteElementString("Template", Template)
            writer.WriteElementString("UserId", UserId.ToString)
            ' Log writes its own markup inside the Notification element, after the five scalar
            ' elements.
            Log.WriteXml(writer)
            writer.WriteEndElement()
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Serialize this Notification to an XML string.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Overloads Function ToXml() As String
            ' Uses "Notification" as the root element name, the same as the XmlRoot attribute on
            ' the class.
            Return ToXml("Notification")
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Serialize this Notification to an XML string.
        ''' </summary>
        ''' <param name="elementName">The element name to be used</param>
        ''' -----------------------------------------------------------------------------
        Public Overloads Function ToXml(elementName As String) As String
            ' The string is built by hand: the scalar fields become attributes of the root element
            ' and the log becomes a child element named "Log".
            Dim xml As StringBuilder = New StringBuilder
            xml.Append("<")
            xml.Append(elementName)
            AddAttribute(xml, "PortalId", PortalId.ToString)
            AddAttribute(xml, "LogId", LogId.ToString)
            ' The value is converted to UTC and written as yyyy-MM-dd HH:mm:ssZ. A value of Local
            ' kind is shifted by the machine's offset, and a value of Utc kind is written
            ' unchanged.
            AddAttribute(xml, "Sent", Sent.ToUniversalTime.ToString("u"))
            AddAttribute(xml, "Template", Template)
            AddAttribute(xml, "UserId", UserId.ToString)
            xml.Append(">")
            xml.Append(Log.ToXml("Log"))
            xml.Append("</")
            xml.Append(elementName)
            xml.Append(">")
            Return xml.ToString
        End Function

        ''' <summary>
        ''' SecurityElement.Escape turns &lt;, &gt;, &amp;, " and ' into entities, so a value
        ''' containing a double quote cannot end the attribute early.
        ''' </summary>
        Private Sub AddAttribute(ByRef xml As StringBuilder, attributeName As String, attributeValue As String)
            xml.Append(" " & attributeName)
            xml.Append("=""" & System.Security.SecurityElement.Escape(attributeValue) & """")
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Puts the notification into a json string
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Sub WriteJSON(ByRef s As Stream)
            ' Only members marked DataMember are written: Log, PortalId, LogId, Sent, Template and
            ' UserId. LogInfo must therefore be serializable by the data contract serializer too.
            ' The stream is left open at its new position.
            Dim ser As New DataContractJsonSerializer(GetType(NotificationInfo))
            ser.WriteObject(s, Me)
        End Sub

#End Region

#Region "Constructors"
        ''' <summary>
        ''' Needed by Fill, by ReadXml and by the serializers. It leaves every field at its default
        ''' and Log as Nothing.
        ''' </summary>
        Sub New()

        End Sub

        ''' <summary>
        ''' UserId comes first in the argument list, ahead of LogId and PortalId, so callers passing
        ''' positional integers must follow this order.
        ''' </summary>
        Sub New(UserId As Integer, LogId As Integer, PortalId As Integer, Sent As DateTime, Template As String)
            Me.LogId = LogId
            Me.PortalId = PortalId
            Me.Sent = Sent
            Me.Template = Template
            Me.UserId = UserId
            ' Log is loaded from LogsController by the id just stored, so changing LogId later
            ' does not refresh Log.
            Me.Log = LogsController.GetLog(LogId)
        End Sub

#End Region

#Region "Properties"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' LogInfo are used to track interesting actions or events
        ''' </summary>
        ''' <value></value>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        <DataMember()>
        Public Property Log() As LogInfo
            Get
                Return _Log
            End Get
            Set(value As LogInfo)
                _Log = Value
            End Set
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' PortalId of the notification
        ''' </summary>
        ''' <value></value>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        <DataMember()>
        Public Property PortalId() As Int32
            Get
                Return _PortalId
            End Get
            Set(value As Int32)
                _PortalId = Value
            End Set
        End Property

        ''' <summary>
        ''' The JSON member names come from the property names, so renaming a property changes the
        ''' WriteJSON output.
        ''' </summary>
        <DataMember()>
        Public Property LogId As Integer
            Get
                Return _LogId
            End Get
            Set(value As Integer)
                _LogId = value
            End Set
        End Property
        <DataMember()>
        Public Property Sent() As Date
            Get
                Return _Sent
            End Get
            Set(value As Date)
                _Sent = Value
            End Set
        End Property
        <DataMember()>
        Public Property Template() As String
            Get
                Return _Template
            End Get
            Set(value As String)
                _Template = Value
            End Set
        End Property
        <DataMember()>
        Public Property UserId() As Int32
            Get
                Return _UserId
            End Get
            Set(value As Int32)
                _UserId = Value
            End Set
        End Property

#End Region

    End Class

End Namespace
