' Holds one pairing of an attribute id with an entry type name, whether it comes from a database
' row, a token source or an XML fragment. Fill loads both fields from a data reader row.
' GetProperty serves them to DNN token replacement by case-insensitive name, and WriteXml emits
' them as child elements. Both values are plain fields with no checks, so a zero id or an empty
' type passes through unchanged.
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports System.Globalization
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Framework
Imports DotNetNuke.Services.Tokens

Namespace Entities.Attributes

    <Serializable(), XmlRoot("AttributeEntrytype")>
    Public Class AttributeEntrytypeInfo
        Implements IHydratable, IPropertyAccess, IXmlSerializable

#Region " Constructors "
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets both values through the properties; the parameterless constructor leaves the id at
        ''' 0 and the type as Nothing.
        ''' </summary>
        Public Sub New(ByVal AttributeId As Integer, ByVal EntryType As String)
            Me.AttributeId = AttributeId
            Me.EntryType = EntryType
        End Sub
#End Region

#Region " Private Members "
        Private _AttributeId As Integer
        Private _EntryType As String
#End Region

#Region " Public Properties "
        Public Property AttributeId() As Integer
            Get
                Return _AttributeId
            End Get
            Set(ByVal Value As Integer)
                _AttributeId = Value
            End Set
        End Property

        Public Property EntryType() As String
            Get
                Return _EntryType
            End Get
            Set(ByVal Value As String)
                _EntryType = Value
            End Set
        End Property
#End Region

#Region " Public Methods "
        Public Sub Fill(ByVal dr As IDataReader) Implements IHydratable.Fill
            ' Null.SetNull substitutes DNN's null value for the current property's type when the
            ' column is DBNull, so the reader must have AttributeId and EntryType columns, but
            ' either may be empty.
            AttributeId = Convert.ToInt32(Null.SetNull(dr("AttributeId"), AttributeId))
            EntryType = Convert.ToString(Null.SetNull(dr("EntryType"), EntryType))
        End Sub

        ''' <summary>
        ''' Always reports 0 and discards assignments, so this object carries no key of its own for
        ''' hydration.
        ''' </summary>
        Public Property KeyID As Integer Implements IHydratable.KeyID
            Get
                Return 0
            End Get
            Set(value As Integer)
                ' this procedure intentionally left blank
            End Set
        End Property

        ''' <summary>
        ''' Names are matched after lower-casing, so AttributeID and attributeid both resolve; any
        ''' other name sets PropertyNotFound and returns DNN's null string.
        ''' </summary>
        Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As CultureInfo, ByVal AccessingUser As UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
            Dim OutputFormat As String = String.Empty

            Dim _portalSettings As PortalSettings = CType(ServiceLocator(Of IPortalController, PortalController).Instance.GetCurrentPortalSettings(), PortalSettings)

            ' An empty format falls back to D for the integer, so id 7 gives 7 and format D3 gives
            ' 007; EntryType gets the caller's format exactly as given.
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If
            Select Case strPropertyName.ToLower
                Case "attributeid"
                    Return (AttributeId.ToString(OutputFormat, formatProvider))
                Case "entrytype"
                    Return (PropertyAccess.FormatString(EntryType, strFormat))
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

#Region " IXmlSerializable Implementation "
        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' Moves forward to the next element with the given name unless already on one, then
        ''' returns its text content, which also steps the reader past that element; when no such
        ''' element follows, it yields an empty string.
        ''' </summary>
        Private Function readElement(reader As XmlReader, elementName As String) As String
            If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> elementName Then
                reader.ReadToFollowing(elementName)
            End If
            If reader.NodeType = XmlNodeType.Element Then
                Return reader.ReadElementContentAsString()
            End If
            Return ""
        End Function

        Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml

        End Sub

        ''' <summary>
        ''' Writes an AttributeEntrytype element with AttributeId and EntryType children, the id as
        ''' its ToString text.
        ''' </summary>
        Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
            writer.WriteStartElement("AttributeEntrytype")
            writer.WriteElementString("AttributeId", AttributeId.ToString())
            writer.WriteElementString("EntryType", EntryType)
            writer.WriteEndElement()
        End Sub
#End Region
    End Class

End Namespace
