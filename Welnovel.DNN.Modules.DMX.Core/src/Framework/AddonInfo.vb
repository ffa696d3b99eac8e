' Holds one add-on record of seven values and converts it between several forms. Fill loads it
' from a data reader row, ReadXml and WriteXml exchange it as child elements, ToXml writes it as
' one attribute-only element, WriteJSON serializes the data-contract members, and GetProperty
' exposes each value to token replacement. The backing fields are the only state, and every path
' reads or writes the same seven properties. ReadXml expects the child elements in the order
' WriteXml writes them.
Imports System
Imports System.Runtime.Serialization
Imports System.IO
Imports System.Data
Imports System.Xml
Imports System.Xml.Serialization
Imports DotNetNuke
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Collections
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Tokens
Imports DotNetNuke.Entities
Imports DotNetNuke.Entities.Modules

Namespace Framework


    <DataContract()> _
    <Serializable()> _
    <XmlRoot("Addon")> _
    Public Class AddonInfo
        Implements IHydratable
        Implements IPropertyAccess
        Implements IXmlSerializable

#Region " Public Properties "

        Private _AddonKey As String
        <DataMember()> _
        Public Property AddonKey() As String
            Get
                Return _AddonKey
            End Get
            Set(ByVal value As String)
                _AddonKey = value
            End Set
        End Property

        Private _Availability As String
        <DataMember()> _
        Public Property Availability() As String
            Get
                Return _Availability
            End Get
            Set(ByVal value As String)
                _Availability = value
            End Set
        End Property

        Private _Controller As String
        <DataMember()> _
        Public Property Controller() As String
            Get
                Return _Controller
            End Get
            Set(ByVal value As String)
                _Controller = value
            End Set
        End Property

        Private _Description As String
        <DataMember()> _
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property

        Private _Features As Integer
        <DataMember()> _
        Public Property Features() As Integer
            Get
                Return _Features
            End Get
            Set(ByVal value As Integer)
                _Features = value
            End Set
        End Property

        Private _Installed As DateTime
        <DataMember()> _
        Public Property Installed() As DateTime
            Get
                Return _Installed
            End Get
            Set(ByVal value As DateTime)
                _Installed = value
            End Set
        End Property

        Private _Name As String
        <DataMember()> _
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Null.SetNull turns a DBNull column into DotNetNuke's null value for the property's type,
        ''' using the current property value only to pick that type. A NULL Features column
        ''' therefore becomes Null.NullInteger instead of failing in Convert.ToInt32. The reader
        ''' must already be on a row that has all seven columns.
        ''' </summary>
        Public Sub Fill(ByVal dr As IDataReader) Implements IHydratable.Fill
            AddonKey = Convert.ToString(Null.SetNull(dr("AddonKey"), AddonKey))
            Availability = Convert.ToString(Null.SetNull(dr("Availability"), Availability))
            Controller = Convert.ToString(Null.SetNull(dr("Controller"), Controller))
            Description = Convert.ToString(Null.SetNull(dr("Description"), Description))
            Features = Convert.ToInt32(Null.SetNull(dr("Features"), Features))
            Installed = CType(Null.SetNull(dr("Installed"), Installed), DateTime)
            Name = Convert.ToString(Null.SetNull(dr("Name"), Name))
        End Sub

        ''' <summary>
        ''' Always reports 0 and ignores assignments, so this type has no integer key for hydration
        ''' to use.
        ''' </summary>
        Public Property KeyID() As Integer Implements IHydratable.KeyID
            Get
                Return 0
            End Get
            Set(ByVal Value As Integer)
            End Set
        End Property

        Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As Users.UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
            Dim OutputFormat As String = String.Empty
            Dim portalSettings As Portals.PortalSettings = DotNetNuke.Framework.ServiceLocator(Of Portals.IPortalController, Portals.PortalController).Instance.GetCurrentPortalSettings
            ' The "D" default applies only to Features and Installed; the text properties get
            ' strFormat unchanged. With an empty format, Features 42 gives "42" and Installed
            ' gives the long date pattern of formatProvider. With "D4", Features 42 gives "0042".
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If

            ' The input is lowered before matching, so "AddonKey" and "addonkey" both reach the
            ' first case.
            Select Case strPropertyName.ToLower
                Case "addonkey"
                    Return PropertyAccess.FormatString(AddonKey, strFormat)
                Case "availability"
                    Return PropertyAccess.FormatString(Availability, strFormat)
                Case "controller"
                    Return PropertyAccess.FormatString(Controller, strFormat)
                Case "description"
                    Return PropertyAccess.FormatString(Description, strFormat)
                Case "features"
                    Return Features.ToString(OutputFormat, formatProvider)
                Case "installed"
                    Return Installed.ToString(OutputFormat, formatProvider)
                Case "name"
                    Return PropertyAccess.FormatString(Name, strFormat)

                ' An unknown name is reported only through the ByRef flag, and control falls
                ' through to return Null.NullString.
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

        Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' Unless the reader already sits on the named element, this searches forward for it, then
        ''' returns its text and leaves the reader after it. ReadToFollowing never looks back, so an
        ''' element placed earlier than expected is passed over. If no match is found, the reader
        ''' ends past the document and this call and every later one return an empty string.
        ''' </summary>
        Private Function readElement(ByVal reader As XmlReader, ByVal ElementName As String) As String
            If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> ElementName Then
                reader.ReadToFollowing(ElementName)
            End If
            If reader.NodeType = XmlNodeType.Element Then
                Return reader.ReadElementContentAsString()
            Else
                Return ""
            End If
        End Function

        Public Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml

            Try
                AddonKey = readElement(reader, "AddonKey")
                Availability = readElement(reader, "Availability")
                Controller = readElement(reader, "Controller")
                Description = readElement(reader, "Description")
                ' VB copies the TryParse result back into Features. A failed parse, which would
                ' leave 0, is replaced with Null.NullInteger.
                If Not Integer.TryParse(readElement(reader, "Features"), Features) Then Features = Null.NullInteger
                ' There is no fallback here: a missing or unparsable date leaves Installed at
                ' DateTime.MinValue. Parsing uses the current culture, which matches
                ' Installed.ToString() in WriteXml only when both run under the same culture.
                Date.TryParse(readElement(reader, "Installed"), Installed)
                Name = readElement(reader, "Name")
            Catch ex As Exception
                Exceptions.LogException(ex)
                Throw New Exception("An error occured during import of an Addon", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Writes the children in the exact order ReadXml reads them, so reordering either side
        ''' makes ReadXml skip values.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
            writer.WriteStartElement("Addon")
            writer.WriteElementString("AddonKey", AddonKey)
            writer.WriteElementString("Availability", Availability)
            writer.WriteElementString("Controller", Controller)
            writer.WriteElementString("Description", Description)
            writer.WriteElementString("Features", Features.ToString())
            writer.WriteElementString("Installed", Installed.ToString())
            writer.WriteElementString("Name", Name)
            writer.WriteEndElement()
        End Sub

        Public Function ToXml() As String
            Return ToXml("Addon")
        End Function

        ''' <summary>
        ''' Builds one self-closing element with an attribute per property; elementName "Addon" and
        ''' Name "A&amp;B" end as &lt;Addon ... Name="A&amp;amp;B" /&gt;. Unlike WriteXml, Installed
        ''' is converted to UTC and written in the culture-independent "u" pattern, with an
        ''' unspecified-kind value treated as local time.
        ''' </summary>
        Public Function ToXml(ByVal elementName As String) As String
            Dim xml As New System.Text.StringBuilder
            xml.Append("<")
            xml.Append(elementName)
            AddAttribute(xml, "AddonKey", AddonKey)
            AddAttribute(xml, "Availability", Availability)
            AddAttribute(xml, "Controller", Controller)
            AddAttribute(xml, "Description", Description)
            AddAttribute(xml, "Features", Features.ToString())
            AddAttribute(xml, "Installed", Installed.ToUniversalTime.ToString("u"))
            AddAttribute(xml, "Name", Name)
            xml.Append(" />")

            Return xml.ToString
        End Function

        ''' <summary>
        ''' SecurityElement.Escape turns &lt;, &gt;, &amp;, quotes and apostrophes into entities, so
        ''' a quote inside a value stays within the attribute.
        ''' </summary>
        Private Sub AddAttribute(ByRef xml As System.Text.StringBuilder, ByVal attributeName As String, ByVal attributeValue As String)
            xml.Append(" " & attributeName)
            xml.Append("=""" & System.Security.SecurityElement.Escape(attributeValue) & """")
        End Sub

        ''' <summary>
        ''' Only the DataMember properties are written, so KeyID never appears in the JSON; the
        ''' caller owns the stream.
        ''' </summary>
        Public Sub WriteJSON(ByRef s As System.IO.Stream)
            Dim ser As New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(AddonInfo))
            ser.WriteObject(s, Me)
        End Sub

#End Region

#Region " Public Constructors "

        ''' <summary>
        ''' XmlSerializer and CBO hydration both create the object through this parameterless
        ''' constructor before filling it.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New( _
        ByVal AddonKey As String, _
        ByVal Availability As String, _
        ByVal Controller As String, _
        ByVal Description As String, _
        ByVal Features As Integer, _
        ByVal Installed As DateTime, _
        ByVal Name As String)

            Me.AddonKey = AddonKey
            Me.Availability = Availability
            Me.Controller = Controller
            Me.Description = Description
            Me.Features = Features
            Me.Installed = Installed
            Me.Name = Name

        End Sub

#End Region

    End Class

End Namespace
