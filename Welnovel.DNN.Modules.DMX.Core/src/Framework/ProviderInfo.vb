' A data object for one provider record, holding an ID, a provider string, a name and a numeric
' type. It can be filled from a data reader by CBO, read through GetProperty in token replacement,
' and written as XML, an attribute-only XML string or JSON. ReadXml and WriteXml share one layout:
' a "Provider" wrapper containing ProviderID, Provider, ProviderName and ProviderType elements in
' that order. FriendlyName localizes the name from resource files for types 1 and 2, which are the
' storage and search values of ProvidersController.ProviderType.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Services.Tokens
Imports System.Web.Caching


Imports DotNetNuke.Services.Localization

Namespace Framework

''' <summary>
''' Only the four DataMember properties go into the JSON written by WriteJSON; FriendlyName and
''' KeyID are left out.
''' </summary>
<Serializable(), XmlRoot("Provider")> _
<DataContract()> _
Public Class ProviderInfo
    Implements IHydratable
    Implements IPropertyAccess
    Implements IXmlSerializable
#Region "Private Members"

    Private _Provider As String
    Private _ProviderID As Integer
    Private _ProviderName As String
    Private _ProviderType As Integer

#End Region

#Region "Constructors"

    ''' <summary>
    ''' XmlSerializer requires a public parameterless constructor, and CBO uses it before calling
    ''' Fill.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal ProviderID As Integer, ByVal Provider As String, ByVal ProviderName As String, ByVal ProviderType As Integer)
        Me.Provider = Provider
        Me.ProviderID = ProviderID
        Me.ProviderName = ProviderName
        Me.ProviderType = ProviderType
    End Sub

#End Region

#Region "Public Properties"

    <DataMember()> _
    Public Property Provider() As String
        Get
            Return _Provider
        End Get
        Set(ByVal value As String)
            _Provider = value
        End Set
    End Property

    <DataMember()> _
    Public Property ProviderID() As Integer
        Get
            Return _ProviderID
        End Get
        Set(ByVal value As Integer)
            _ProviderID = value
        End Set
    End Property

    <DataMember()> _
    Public Property ProviderName() As String
        Get
            Return _ProviderName
        End Get
        Set(ByVal value As String)
            _ProviderName = value
        End Set
    End Property

    <DataMember()> _
    Public Property ProviderType() As Integer
        Get
            Return _ProviderType
        End Get
        Set(ByVal value As Integer)
            _ProviderType = value
        End Set
    End Property

    ''' <summary>
    ''' The resource path is built from ProviderName. For example, type 1 with the name "FileSystem"
    ''' reads ProviderName.Text from
    ''' "DesktopModules/Welnovel/DMX/Providers/StorageProviders/FileSystem/App_LocalResources/SharedResources".
    ''' Other types, or any exception, return the raw ProviderName.
    ''' </summary>
    Public ReadOnly Property FriendlyName() As String
        Get
            Try
                Select Case ProviderType
                    Case 1
                        Return Localization.GetString("ProviderName.Text", "DesktopModules/Welnovel/DMX/Providers/StorageProviders/" & ProviderName + "/App_LocalResources/SharedResources")
                    Case 2
                        Return Localization.GetString("ProviderName.Text", "DesktopModules/Welnovel/DMX/Providers/SearchProviders/" & ProviderName + "/App_LocalResources/SharedResources")
                    Case Else
                        Return ProviderName
                End Select
            Catch ex As Exception
                Return ProviderName
            End Try

        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Null.SetNull turns a DBNull column into DNN's null value for the property's type instead of
    ''' failing the conversion.
    ''' </summary>
    Public Sub Fill(ByVal dr As System.Data.IDataReader) Implements IHydratable.Fill

        Me.Provider = Convert.ToString(Null.SetNull(dr("Provider"), Me.Provider))
        Me.ProviderID = Convert.ToInt32(Null.SetNull(dr("ProviderID"), Me.ProviderID))
        Me.ProviderName = Convert.ToString(Null.SetNull(dr("ProviderName"), Me.ProviderName))
        Me.ProviderType = Convert.ToInt32(Null.SetNull(dr("ProviderType"), Me.ProviderType))

    End Sub

    ''' <summary>
    ''' CBO uses KeyID as the identity, which here is simply ProviderID.
    ''' </summary>
    Public Property KeyID() As Integer Implements IHydratable.KeyID
        Get
            Return Me.ProviderID
        End Get
        Set(ByVal value As Integer)
            Me.ProviderID = value
        End Set
    End Property

    ''' <summary>
    ''' Property names are matched case-insensitively. Integers default to the "D" format, so
    ''' ProviderID 7 gives "7", while format "D3" gives "007". Unknown names set PropertyNotFound
    ''' and return Null.NullString.
    ''' </summary>
    Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
        Dim OutputFormat As String = String.Empty
        Dim portalSettings As PortalSettings = DotNetNuke.Framework.ServiceLocator(Of IPortalController, PortalController).Instance.GetCurrentPortalSettings()
        If strFormat = String.Empty Then
            OutputFormat = "D"
        Else
            OutputFormat = strFormat
        End If
        Select Case strPropertyName.ToLower
            Case "provider"
                Return PropertyAccess.FormatString(Provider, strFormat)
            Case "providerid"
                Return ProviderID.ToString(OutputFormat, formatProvider)
            Case "providername"
                Return PropertyAccess.FormatString(ProviderName, strFormat)
            Case "providertype"
                Return ProviderType.ToString(OutputFormat, formatProvider)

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

    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' ReadToFollowing jumps to the next element of that name anywhere ahead, and
    ''' ReadElementContentAsString moves past its end tag. Calls must therefore follow document
    ''' order. If the name is not found, the reader ends off an element and "" is returned.
    ''' </summary>
    Private Function readElement(ByVal reader As System.Xml.XmlReader, ByVal ElementName As String) As String
        If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = ElementName Then
            'fine
        Else
            reader.ReadToFollowing(ElementName)
        End If

        If reader.NodeType = XmlNodeType.Element Then
            Return reader.ReadElementContentAsString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Without first stepping to ProviderID, readElement would see the wrapper itself as the
    ''' "Provider" element. ProviderID is passed over by ReadToFollowing and is not assigned, so it
    ''' keeps its current value.
    ''' </summary>
    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        Try
            ' Step inside the wrapper element, which shares its name with the Provider child.
            If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "Provider" AndAlso Not reader.IsEmptyElement Then
                reader.ReadToDescendant("ProviderID")
            End If
            Provider = readElement(reader, "Provider")
            ProviderName = readElement(reader, "ProviderName")
            Dim _ProviderType As String = readElement(reader, "ProviderType")
            ' An empty or non-numeric value leaves ProviderType as Null.NullInteger; "2" gives 2.
            If Integer.TryParse(_ProviderType, ProviderType) Then
                'ok
            Else
                ProviderType = Null.NullInteger
            End If
        Catch ex As Exception
            DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
            ' The error is logged, then rethrown wrapped so the import caller sees the failure.
            Throw New Exception("An error occured during import of an Provider", ex)
        End Try

    End Sub

    ''' <summary>
    ''' ProviderID comes first, which is the element ReadXml steps into before reading the rest.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        writer.WriteStartElement("Provider")
        writer.WriteElementString("ProviderID", ProviderID.ToString())
        writer.WriteElementString("Provider", Provider)
        writer.WriteElementString("ProviderName", ProviderName)
        writer.WriteElementString("ProviderType", ProviderType.ToString())
        writer.WriteEndElement()
    End Sub

    Public Function ToXml() As String
        Return ToXml("Provider")
    End Function

    ''' <summary>
    ''' Produces one self-closing element with four attributes, such as &lt;Provider ProviderID="3"
    ''' Provider="…" ProviderName="…" ProviderType="1" /&gt;, with each value escaped, so "A&amp;B"
    ''' becomes "A&amp;amp;B".
    ''' </summary>
    Public Function ToXml(ByVal elementName As String) As String

        Dim xml As New StringBuilder
        xml.Append("<")
        xml.Append(elementName)
        AddAttribute(xml, "ProviderID", ProviderID.ToString())
        AddAttribute(xml, "Provider", Provider)
        AddAttribute(xml, "ProviderName", ProviderName)
        AddAttribute(xml, "ProviderType", ProviderType.ToString())
        xml.Append(" />")
        Return xml.ToString

    End Function

    Private Sub AddAttribute(ByRef xml As StringBuilder, ByVal attributeName As String, ByVal attributeValue As String)

        xml.Append(" " & attributeName)
        xml.Append("=" & Chr(34) & System.Security.SecurityElement.Escape(attributeValue) & Chr(34))

    End Sub

    ''' <summary>
    ''' Writes the DataContract JSON at the stream's current position; the caller owns and closes
    ''' the stream.
    ''' </summary>
    Public Sub WriteJSON(ByRef s As System.IO.Stream)
        Dim ProviderSerializer As System.Runtime.Serialization.Json.DataContractJsonSerializer
        ProviderSerializer = New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(ProviderInfo))
        ProviderSerializer.WriteObject(s, Me)
    End Sub

#End Region

End Class


End Namespace
