' An attribute definition entity that moves between several forms. DNN's CBO fills it from a data
' reader through Fill and KeyID, and the token engine reads its fields as text through
' GetProperty. ReadXml and WriteXml carry it through import and export, ToXml gives a single
' element with the fields as XML attributes, and WriteJSON emits its data members as JSON. Entry
' types and localized names are not part of the row: each is loaded from the DataProvider on first
' read and then kept in the instance. ReadXml relies on elements arriving in the order WriteXml
' writes them.
Imports System
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Services.Localization
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Framework
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Tokens
Imports System.Xml

Namespace Entities.Attributes
    <Serializable()>
    <XmlRoot("Attribute")>
    <DataContract()>
    Public Class AttributeInfo
        Implements IHydratable
        Implements IPropertyAccess
        Implements IXmlSerializable


        ''' <summary>
        ''' Nothing here means the entry types have not been loaded yet.
        ''' </summary>
        Private _EntryTypes As List(Of String)
        ''' <summary>
        ''' On first read, EntryTypes loads the attribute's entry types from the database and keeps
        ''' that list. An empty list counts as loaded, and only setting Nothing makes the next read
        ''' query again. Because it is a DataMember, WriteJSON reads it and can trigger that query.
        ''' </summary>
        <DataMember()>
        Public Property EntryTypes() As List(Of String)
            Get
                If _EntryTypes Is Nothing Then
                    _EntryTypes = AttributeEntrytypesController.GetAttributeEntrytypesByAttribute(AttributeId)
                End If
                Return _EntryTypes
            End Get
            Set(ByVal value As List(Of String))
                _EntryTypes = value
            End Set
        End Property

        ''' <summary>
        ''' Stays Nothing until first read, or until ReadXml assigns it directly.
        ''' </summary>
        Private _attributeNameLocalizations As LocalizedText
        ''' <summary>
        ''' An AttributeId of -1 gives an empty LocalizedText with no database call, and any other
        ''' id loads the AttributeName localizations for that id. A new object from the
        ''' parameterless constructor has AttributeId 0, so it takes the database branch. The result
        ''' is cached, so changing AttributeId later does not reload it.
        ''' </summary>
        Public Property AttributeNameLocalizations() As LocalizedText
            Get
                If _attributeNameLocalizations Is Nothing Then
                    If _AttributeId = -1 Then

                        _attributeNameLocalizations = New LocalizedText()
                    Else

                        _attributeNameLocalizations = New LocalizedText(DataProvider.Instance().GetAttributeLocalizations(AttributeId), "AttributeName")
                    End If
                End If
                Return _attributeNameLocalizations
            End Get
            Set(ByVal value As LocalizedText)
                _attributeNameLocalizations = value
            End Set
        End Property

        ''' <summary>
        ''' CBO calls this when hydrating from a reader. Each DBNull column is replaced by DNN's
        ''' null value for the property's type; the current value is passed only to select that
        ''' type. The reader must expose all fourteen named columns. EntryTypes and localizations
        ''' are not filled here and load lazily.
        ''' </summary>
        Public Sub Fill(dr As IDataReader) Implements IHydratable.Fill
            PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), PortalId))
            Addon = Convert.ToString(Null.SetNull(dr("Addon"), Addon))
            AttributeId = Convert.ToInt32(Null.SetNull(dr("AttributeId"), AttributeId))
            AttributeName = Convert.ToString(Null.SetNull(dr("AttributeName"), AttributeName))
            CollectionId = Convert.ToInt32(Null.SetNull(dr("CollectionId"), CollectionId))
            ControlToLoad = Convert.ToString(Null.SetNull(dr("ControlToLoad"), ControlToLoad))
            IsPrivate = Convert.ToBoolean(Null.SetNull(dr("IsPrivate"), IsPrivate))
            [Key] = Convert.ToString(Null.SetNull(dr("Key"), [Key]))
            Required = Convert.ToBoolean(Null.SetNull(dr("Required"), Required))
            ResourceFile = Convert.ToString(Null.SetNull(dr("ResourceFile"), ResourceFile))
            ShowInUI = Convert.ToBoolean(Null.SetNull(dr("ShowInUI"), ShowInUI))
            Values = Convert.ToString(Null.SetNull(dr("Values"), Values))
            ValueType = Convert.ToString(Null.SetNull(dr("ValueType"), ValueType))
            ViewOrder = Convert.ToInt32(Null.SetNull(dr("ViewOrder"), ViewOrder))
        End Sub

        ''' <summary>
        ''' CBO uses KeyID as the identity key. It is AttributeId under another name, so setting
        ''' either one changes both.
        ''' </summary>
        Public Property KeyID() As Integer Implements IHydratable.KeyID
            Get
                Return AttributeId
            End Get
            Set(value As Integer)
                AttributeId = value
            End Set
        End Property


        ''' <summary>
        ''' Serves token replacement, matching the property name without regard to case. Numbers use
        ''' strFormat, or "D" when it is empty, so ViewOrder 7 with no format gives "7". Strings go
        ''' through PropertyAccess.FormatString with the raw format, and booleans become localized
        ''' yes/no text. An unknown name sets PropertyNotFound and returns Null.NullString.
        ''' AccessingUser and AccessLevel are not consulted.
        ''' </summary>
        Public Function GetProperty(strPropertyName As String, strFormat As String, formatProvider As CultureInfo, AccessingUser As UserInfo, AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
            Dim OutputFormat As String = String.Empty

            Dim _portalSettings As PortalSettings = ServiceLocator(Of IPortalController, PortalController).Instance.GetCurrentPortalSettings()

            If strFormat = String.Empty Then

                OutputFormat = "D"
            Else

                OutputFormat = strFormat
            End If

            Select Case strPropertyName.ToLower()


                Case "portalid"
                    Return PortalId.ToString(OutputFormat, formatProvider)
                Case "addon"
                    Return PropertyAccess.FormatString(Addon, strFormat)
                Case "attributeid"
                    Return AttributeId.ToString(OutputFormat, formatProvider)
                Case "attributename"
                    Return PropertyAccess.FormatString(AttributeName, strFormat)
                Case "collectionid"
                    Return CollectionId.ToString(OutputFormat, formatProvider)
                Case "controltoload"
                    Return PropertyAccess.FormatString(ControlToLoad, strFormat)
                Case "isprivate"
                    Return PropertyAccess.Boolean2LocalizedYesNo(IsPrivate, formatProvider)
                Case "key"
                    Return PropertyAccess.FormatString([Key], strFormat)
                Case "required"
                    Return PropertyAccess.Boolean2LocalizedYesNo(Required, formatProvider)
                Case "resourcefile"
                    Return PropertyAccess.FormatString(ResourceFile, strFormat)
                Case "showinui"
                    Return PropertyAccess.Boolean2LocalizedYesNo(ShowInUI, formatProvider)
                Case "values"
                    Return PropertyAccess.FormatString(Values, strFormat)
                Case "valuetype"
                    Return PropertyAccess.FormatString(ValueType, strFormat)
                Case "vieworder"
                    Return ViewOrder.ToString(OutputFormat, formatProvider)
                Case Else
                    PropertyNotFound = True
            End Select

            Return Null.NullString
        End Function

        ''' <summary>
        ''' fullyCacheable tells the token engine it may cache output built from this object.
        ''' </summary>
        Public ReadOnly Property Cacheability() As CacheLevel Implements IPropertyAccess.Cacheability
            Get
                Return CacheLevel.fullyCacheable
            End Get
        End Property


        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function


        ''' <summary>
        ''' Returns the text of the named element, moving the reader forward to it if it is not
        ''' already there. ReadToFollowing only moves forward, so elements must be requested in
        ''' document order. If one is missing, the reader runs to the end, and this call and every
        ''' later one return "". ReadElementContentAsString leaves the reader past the element,
        ''' ready for the next call.
        ''' </summary>
        Private Function readElement(ByVal reader As XmlReader, ByVal ElementName As String) As String
            If Not (reader.NodeType = XmlNodeType.Element AndAlso reader.Name = ElementName) Then
                reader.ReadToFollowing(ElementName)
            End If
            If reader.NodeType = XmlNodeType.Element Then
                Return reader.ReadElementContentAsString()
            Else
                Return ""
            End If

        End Function


        ''' <summary>
        ''' Reads fields in the order WriteXml writes them. AttributeId is never read: the search
        ''' for PortalId passes over it, so the object keeps its own id. The localizations element
        ''' must come after ViewOrder.
        ''' </summary>
        Public Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml


            Try

                Dim strPortalId As String = readElement(reader, "PortalId")
                ' A missing or non-numeric value becomes Null.NullInteger rather than the 0 that
                ' TryParse leaves behind. CollectionId and ViewOrder follow the same rule.
                If Not Integer.TryParse(strPortalId, PortalId) Then PortalId = Null.NullInteger
                Addon = readElement(reader, "Addon")
                AttributeName = readElement(reader, "AttributeName")

                Dim strCollectionId As String = readElement(reader, "CollectionId")
                If Not Integer.TryParse(strCollectionId, CollectionId) Then CollectionId = Null.NullInteger
                ControlToLoad = readElement(reader, "ControlToLoad")
                Dim strIsPrivate As String = readElement(reader, "IsPrivate")
                Dim blnIsPrivate As Boolean = IsPrivate
                ' Boolean.TryParse writes False into its target when it fails, so an empty or
                ' unparsable value yields False, not the prior value. The "True" and "False" text
                ' written by WriteXml parses in either case. Required and ShowInUI work the same
                ' way.
                Boolean.TryParse(strIsPrivate, blnIsPrivate)
                IsPrivate = blnIsPrivate
                [Key] = readElement(reader, "Key")
                Dim strRequired As String = readElement(reader, "Required")
                Dim blnRequired As Boolean = Required
                Boolean.TryParse(strRequired, blnRequired)
                Required = blnRequired
                ResourceFile = readElement(reader, "ResourceFile")
                Dim strShowInUI As String = readElement(reader, "ShowInUI")
                Dim blnShowInUI As Boolean = ShowInUI
                Boolean.TryParse(strShowInUI, blnShowInUI)
                ShowInUI = blnShowInUI
                Values = readElement(reader, "Values")
                ValueType = readElement(reader, "ValueType")

                Dim strViewOrder As String = readElement(reader, "ViewOrder")
                If Not Integer.TryParse(strViewOrder, ViewOrder) Then ViewOrder = Null.NullInteger


                ' ReadStartElement throws if the reader is not on an AttributeNameLocalizations
                ' start element, and the catch below turns that into the import error. On success
                ' the reader sits inside the element for LocalizedText.ReadXml. Assigning the
                ' field directly skips the lazy database load.
                reader.ReadStartElement("AttributeNameLocalizations")
                Dim localizations As New LocalizedText()
                localizations.ReadXml(reader)
                _attributeNameLocalizations = localizations

            Catch ex As Exception

                ' The original error is logged through DNN and then wrapped, so callers receive
                ' the underlying cause as InnerException.
                Exceptions.LogException(ex)
                Throw New Exception("An error occured during import of an Attribute", ex)

            End Try

        End Sub

        ''' <summary>
        ''' Writes its own Attribute element around the fields, including AttributeId, in the order
        ''' ReadXml expects. Reading AttributeNameLocalizations here can query the database if it
        ''' has not been loaded yet.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
            writer.WriteStartElement("Attribute")
            writer.WriteElementString("AttributeId", AttributeId.ToString())
            writer.WriteElementString("PortalId", PortalId.ToString())
            writer.WriteElementString("Addon", Addon)
            writer.WriteElementString("AttributeName", AttributeName)
            writer.WriteElementString("CollectionId", CollectionId.ToString())
            writer.WriteElementString("ControlToLoad", ControlToLoad)
            writer.WriteElementString("IsPrivate", IsPrivate.ToString())
            writer.WriteElementString("Key", [Key])
            writer.WriteElementString("Required", Required.ToString())
            writer.WriteElementString("ResourceFile", ResourceFile)
            writer.WriteElementString("ShowInUI", ShowInUI.ToString())
            writer.WriteElementString("Values", Values)
            writer.WriteElementString("ValueType", ValueType)
            writer.WriteElementString("ViewOrder", ViewOrder.ToString())
            writer.WriteStartElement("AttributeNameLocalizations")
            AttributeNameLocalizations.WriteXml(writer)
            writer.WriteEndElement()
            writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Uses "Attribute" as the element name.
        ''' </summary>
        Public Function ToXml() As String
            Return ToXml("Attribute")
        End Function

        ''' <summary>
        ''' Builds a single self-closing element with every field as an XML attribute. For example,
        ''' ToXml("Item") with AttributeId 5 starts "&lt;Item AttributeId="5"". Values are inserted
        ''' with XML special characters escaped.
        ''' </summary>
        Public Function ToXml(ByVal elementName As String) As String
            Dim xml As StringBuilder = New StringBuilder
            xml.Append("<")
            xml.Append(elementName)
            AddAttribute(xml, "AttributeId", AttributeId.ToString())
            AddAttribute(xml, "PortalId", PortalId.ToString())
            AddAttribute(xml, "Addon", Addon)
            AddAttribute(xml, "AttributeName", AttributeName)
            AddAttribute(xml, "CollectionId", CollectionId.ToString())
            AddAttribute(xml, "ControlToLoad", ControlToLoad)
            AddAttribute(xml, "IsPrivate", IsPrivate.ToString())
            AddAttribute(xml, "Key", [Key])
            AddAttribute(xml, "Required", Required.ToString())
            AddAttribute(xml, "ResourceFile", ResourceFile)
            AddAttribute(xml, "ShowInUI", ShowInUI.ToString())
            AddAttribute(xml, "Values", Values)
            AddAttribute(xml, "ValueType", ValueType)
            AddAttribute(xml, "ViewOrder", ViewOrder.ToString())
            xml.Append(" />")
            Return xml.ToString()
        End Function

        ''' <summary>
        ''' Each pair is written as a leading space, the name and the escaped value in double
        ''' quotes. For example, Key a&amp;b becomes Key="a&amp;amp;b". Names are written as given,
        ''' without escaping.
        ''' </summary>
        Private Sub AddAttribute(ByRef xml As StringBuilder, ByVal attributeName As String, ByVal attributeValue As String)
            xml.Append(" " & attributeName)
            xml.Append("=""" & System.Security.SecurityElement.Escape(attributeValue) & """")
        End Sub

        ''' <summary>
        ''' DataContractJsonSerializer writes the DataMember properties into the stream: the
        ''' fourteen fields plus EntryTypes, which may load from the database, but not
        ''' AttributeNameLocalizations.
        ''' </summary>
        Public Sub WriteJSON(ByRef s As Stream)
            Dim serializer = New DataContractJsonSerializer(GetType(AttributeInfo))
            serializer.WriteObject(s, Me)
        End Sub

        ''' <summary>
        ''' Defaults Addon to "Core". Numeric fields start at 0 and other strings at Nothing until
        ''' set.
        ''' </summary>
        Public Sub New()

            Me.Addon = "Core"
        End Sub

        ''' <summary>
        ''' Sets every field from the arguments, and the passed Addon replaces the "Core" default.
        ''' EntryTypes and localizations stay unloaded until read.
        ''' </summary>
        Public Sub New(AttributeId As Integer, PortalId As Integer, Addon As String, AttributeName As String, CollectionId As Integer, ControlToLoad As String, IsPrivate As Boolean, [Key] As String, Required As Boolean, ResourceFile As String, ShowInUI As Boolean, Values As String, ValueType As String, ViewOrder As Integer)

            Me.Addon = "Core"
            Me.PortalId = PortalId
            Me.Addon = Addon
            Me.AttributeId = AttributeId
            Me.AttributeName = AttributeName
            Me.CollectionId = CollectionId
            Me.ControlToLoad = ControlToLoad
            Me.IsPrivate = IsPrivate
            Me.Key = [Key]
            Me.Required = Required
            Me.ResourceFile = ResourceFile
            Me.ShowInUI = ShowInUI
            Me.Values = Values
            Me.ValueType = ValueType
            Me.ViewOrder = ViewOrder
        End Sub

        ''' <summary>
        ''' These are plain wrappers over the private fields below. Their DataMember attribute is
        ''' what puts each one into WriteJSON output.
        ''' </summary>
        <DataMember()>
        Public Property PortalId() As Int32
            Get
                Return _PortalId
            End Get
            Set(ByVal Value As Int32)
                _PortalId = Value
            End Set
        End Property
        <DataMember()>
        Public Property Addon() As String
            Get
                Return _Addon
            End Get
            Set(ByVal Value As String)
                _Addon = Value
            End Set
        End Property
        <DataMember()>
        Public Property AttributeId() As Int32
            Get
                Return _AttributeId
            End Get
            Set(ByVal Value As Int32)
                _AttributeId = Value
            End Set
        End Property
        <DataMember()>
        Public Property AttributeName() As String
            Get
                Return _AttributeName
            End Get
            Set(ByVal Value As String)
                _AttributeName = Value
            End Set
        End Property
        <DataMember()>
        Public Property CollectionId() As Int32
            Get
                Return _CollectionId
            End Get
            Set(ByVal Value As Int32)
                _CollectionId = Value
            End Set
        End Property
        <DataMember()>
        Public Property ControlToLoad() As String
            Get
                Return _ControlToLoad
            End Get
            Set(ByVal Value As String)
                _ControlToLoad = Value
            End Set
        End Property
        <DataMember()>
        Public Property IsPrivate() As Boolean
            Get
                Return _IsPrivate
            End Get
            Set(ByVal Value As Boolean)
                _IsPrivate = Value
            End Set
        End Property
        <DataMember()>
        Public Property [Key]() As String
            Get
                Return _Key
            End Get
            Set(ByVal Value As String)
                _Key = Value
            End Set
        End Property
        <DataMember()>
        Public Property Required() As Boolean
            Get
                Return _Required
            End Get
            Set(ByVal Value As Boolean)
                _Required = Value
            End Set
        End Property
        <DataMember()>
        Public Property ResourceFile() As String
            Get
                Return _ResourceFile
            End Get
            Set(ByVal Value As String)
                _ResourceFile = Value
            End Set
        End Property
        <DataMember()>
        Public Property ShowInUI() As Boolean
            Get
                Return _ShowInUI
            End Get
            Set(ByVal Value As Boolean)
                _ShowInUI = Value
            End Set
        End Property
        <DataMember()>
        Public Property Values() As String
            Get
                Return _Values
            End Get
            Set(ByVal Value As String)
                _Values = Value
            End Set
        End Property
        <DataMember()>
        Public Property ValueType() As String
            Get
                Return _ValueType
            End Get
            Set(ByVal Value As String)
                _ValueType = Value
            End Set
        End Property
        <DataMember()>
        Public Property ViewOrder() As Int32
            Get
                Return _ViewOrder
            End Get
            Set(ByVal Value As Int32)
                _ViewOrder = Value
            End Set
        End Property


#Region " Private Members "
        ''' <summary>
        ''' Integer fields start at 0, Booleans at False and strings at Nothing. GetProperty, ToXml
        ''' and WriteXml see these values if neither Fill nor a constructor has set them.
        ''' </summary>
        Private _PortalId As Int32
        Private _Addon As String
        Private _AttributeId As Int32
        Private _AttributeName As String
        Private _CollectionId As Int32
        Private _ControlToLoad As String
        Private _IsPrivate As Boolean
        Private _Key As String
        Private _Required As Boolean
        Private _ResourceFile As String
        Private _ShowInUI As Boolean
        Private _Values As String
        Private _ValueType As String
        Private _ViewOrder As Int32

#End Region


    End Class


End Namespace
