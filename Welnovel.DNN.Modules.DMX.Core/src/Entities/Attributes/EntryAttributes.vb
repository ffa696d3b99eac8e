' Holds the attribute values of one DMX entry and the keyed collection that groups them.
' EntryAttributeInfo pairs an entry id and an attribute id with a text value and the attribute's
' definition. It is filled from a data reader, answers DNN token lookups, and is written to XML or
' JSON. EntryAttributesCollection keeps its items in a list plus a name-to-position dictionary,
' which must be kept in step whenever positions change. The collection formats each value by its
' attribute's value type when a token asks for it, and CompareEntryAttributes supplies the sort
' order that its equality check relies on.
Imports System
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Runtime.Serialization

Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Common

Imports DotNetNuke
Imports DotNetNuke.ComponentModel.DataAnnotations
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Framework
Imports DotNetNuke.Services.Tokens
Imports DotNetNuke.Services.Exceptions

Namespace Entities.Attributes
''' <summary>
''' Type names that EntryAttributesCollection.GetProperty lowercases and compares with an
''' attribute's lowercased ValueType to choose a format; Select and any type not listed there fall
''' through to the raw text.
''' </summary>
Public Class AttributeTypes
    Public Shared [String] As String = "String"
    Public Shared [Integer] As String = "Integer"
    Public Shared [Double] As String = "Double"
    Public Shared [Date] As String = ("Date")
    Public Shared [Boolean] As String = ("Boolean")
    Public Shared [Select] As String = ("Select")
End Class

<Serializable> _
<XmlRoot("EntryAttribute")> _
<DataContract()> _
Public Class EntryAttributeInfo
    Implements DotNetNuke.Entities.Modules.IHydratable
    Implements IPropertyAccess

#Region " Constructors "

    ''' <summary>
    ''' Starts with an empty definition, so the Attribute getter's lazy database lookup does not run
    ''' for objects built this way, as in hydration or XML import.
    ''' </summary>
    Public Sub New()
        Attribute = New AttributeInfo
    End Sub

    Public Sub New(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal AttributeId As Integer, ByVal Value As String)
        Me.AttributeId = AttributeId
        Me.EntryId = EntryId
        Me.Value = Value
        ' Loads the definition for the current thread's culture name, while the lazy getter below
        ' passes an empty culture.
        Attribute = AttributesController.GetAttribute(AttributeId, Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub

#End Region

#Region " Properties "

    Private _EntryId As Integer
    Public Property EntryId() As Integer
        Get
            Return _EntryId
        End Get
        Set(ByVal value As Integer)
            _EntryId = value
        End Set
    End Property

    Private _AttributeId As Integer
    Public Property AttributeId() As Integer
        Get
            Return _AttributeId
        End Get
        Set(ByVal value As Integer)
            _AttributeId = value
        End Set
    End Property

    Private _Value As String
    <DataMember()>
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property

    Private _attribute As AttributeInfo
    <DataMember()>
    Public Property Attribute() As AttributeInfo
        Get
            ' Loads the definition on first read using the current AttributeId, so AttributeId has
            ' to be set before that first read.
            If _attribute Is Nothing Then _attribute = AttributesController.GetAttribute(AttributeId, "")
            Return _attribute
        End Get
        Set(ByVal Value As AttributeInfo)
            _attribute = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True and stays True when the reader given to Fill has no Applies column.
    ''' </summary>
    Private _applies As Boolean = True
    <DataMember()>
    Public Property Applies() As Boolean
        Get
            Return _applies
        End Get
        Set(ByVal Value As Boolean)
            _applies = Value
        End Set
    End Property

#End Region

#Region "IHydratable"

    ''' <summary>
    ''' Copies one row into this object. Null.SetNull turns a DBNull column into the DNN null value
    ''' for the type of its second argument. Only the first three columns are required; a missing
    ''' later column throws inside a Try and is ignored.
    ''' </summary>
    Public Sub Fill(ByVal dr As System.Data.IDataReader) Implements DotNetNuke.Entities.Modules.IHydratable.Fill

        AttributeId = Convert.ToInt32(Null.SetNull(dr("AttributeId"), AttributeId))
        Me.EntryId = Convert.ToInt32(Null.SetNull(dr("EntryId"), Me.EntryId))
        Me.Value = Convert.ToString(Null.SetNull(dr("Value"), Me.Value))
        Try
            ' Reading Attribute here may start the lazy definition lookup if no definition is set
            ' yet.
            Applies = Convert.ToBoolean(Null.SetNull(dr("Applies"), Attribute.Required))
        Catch
        End Try

        ' The definition columns share one Try. The first missing column stops the rest of the
        ' block, while fields already copied keep their new values. For example, a reader without
        ' ControlToLoad still sets Addon but leaves IsPrivate through ViewOrder unchanged.
        Try
            Attribute.Addon = Convert.ToString(Null.SetNull(dr("Addon"), Attribute.Addon))
            Attribute.ControlToLoad = Convert.ToString(Null.SetNull(dr("ControlToLoad"), Attribute.ControlToLoad))
            Attribute.IsPrivate = Convert.ToBoolean(Null.SetNull(dr("IsPrivate"), Attribute.IsPrivate))
            Attribute.Key = Convert.ToString(Null.SetNull(dr("Key"), Attribute.Key))
            Attribute.AttributeName = Convert.ToString(Null.SetNull(dr("AttributeName"), Attribute.AttributeName))
            Attribute.PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), Attribute.PortalId))
            Attribute.Required = Convert.ToBoolean(Null.SetNull(dr("Required"), Attribute.Required))
            Attribute.ResourceFile = Convert.ToString(Null.SetNull(dr("ResourceFile"), Attribute.ResourceFile))
            Attribute.Values = Convert.ToString(Null.SetNull(dr("Values"), Attribute.Values))
            Attribute.ValueType = Convert.ToString(Null.SetNull(dr("ValueType"), Attribute.ValueType))
            Attribute.ViewOrder = Convert.ToInt32(Null.SetNull(dr("ViewOrder"), Attribute.ViewOrder))
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Always reports 0 and ignores assignment, so no row key is carried through hydration.
    ''' </summary>
    Public Property KeyID() As Integer Implements DotNetNuke.Entities.Modules.IHydratable.KeyID
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

#End Region

#Region "IPropertyAccess"

    ''' <summary>
    ''' Answers DNN token lookups by property name, matched case-insensitively. Numeric fields use
    ''' strFormat, or "D" when it is empty, so EntryId 42 gives "42" by default and "00042" with
    ''' "D5". Text fields pass strFormat to FormatString unchanged, and Boolean fields ignore it and
    ''' give a localized yes or no. An unknown name sets PropertyNotFound and returns
    ''' Null.NullString.
    ''' </summary>
    Public Function GetProperty(ByVal strPropertyName As String, _
ByVal strFormat As String, _
ByVal formatProvider As System.Globalization.CultureInfo, _
ByVal AccessingUser As Users.UserInfo, _
ByVal AccessLevel As DotNetNuke.Services.Tokens.Scope, _
ByRef PropertyNotFound As Boolean) As String Implements DotNetNuke.Services.Tokens.IPropertyAccess.GetProperty
        Dim OutputFormat As String = String.Empty
        If strFormat = String.Empty Then
            OutputFormat = "D"
        Else
            OutputFormat = strFormat
        End If
        Select Case strPropertyName.ToLower
            Case "attributeid"
                Return AttributeId.ToString(OutputFormat, formatProvider)
            Case "entryid"
                Return EntryId.ToString(OutputFormat, formatProvider)
            Case "value"
                Return PropertyAccess.FormatString(Value, strFormat)
            Case "addon"
                Return PropertyAccess.FormatString(Attribute.Addon, strFormat)
            Case "controltoload"
                Return PropertyAccess.FormatString(Attribute.ControlToLoad, strFormat)
            Case "isprivate"
                Return PropertyAccess.Boolean2LocalizedYesNo(Attribute.IsPrivate, formatProvider)
            Case "key"
                Return PropertyAccess.FormatString(Attribute.Key, strFormat)
            Case "name", "attributename"
                Return PropertyAccess.FormatString(Attribute.AttributeName, strFormat)
            Case "portalid"
                Return Attribute.PortalId.ToString(OutputFormat, formatProvider)
            Case "required"
                Return PropertyAccess.Boolean2LocalizedYesNo(Attribute.Required, formatProvider)
            Case "resourcefile"
                Return PropertyAccess.FormatString(Attribute.ResourceFile, strFormat)
            Case "values"
                Return PropertyAccess.FormatString(Attribute.Values, strFormat)
            Case "valuetype"
                Return PropertyAccess.FormatString(Attribute.ValueType, strFormat)
            Case "vieworder"
                Return Attribute.ViewOrder.ToString(OutputFormat, formatProvider)
            Case Else
                PropertyNotFound = True
        End Select
        Return Null.NullString
    End Function

    ''' <summary>
    ''' Lets the token engine cache output built from this object without limits.
    ''' </summary>
    Public ReadOnly Property Cacheability() As DotNetNuke.Services.Tokens.CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
        Get
            Return DotNetNuke.Services.Tokens.CacheLevel.fullyCacheable
        End Get
    End Property

#End Region

#Region "Xml"

    ''' <summary>
    ''' Moves the reader forward to the next element named ElementName unless it already sits on
    ''' one. It then returns that element's text and advances past it, or returns "" when no such
    ''' element follows and the reader has reached the end.
    ''' </summary>
    Private Function readElement(ByVal reader As XmlReader, ByVal ElementName As String) As String
        If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> ElementName Then
            reader.ReadToFollowing(ElementName)
        End If
        If reader.NodeType = XmlNodeType.Element Then
            Return reader.ReadElementContentAsString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Restores only Value; the forward search skips the EntryId and AttributeId elements that
    ''' WriteXml emits. Any failure is logged and rethrown wrapped in a new exception.
    ''' </summary>
    Public Sub ReadXml(ByVal reader As XmlReader)
        Try
            Value = readElement(reader, "Value")
        Catch ex As Exception
            Exceptions.LogException(ex)
            Throw New Exception("An error occured during import of an EntryAttribute", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes EntryId, AttributeId and Value, in that order, inside one EntryAttribute element.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As XmlWriter)
        writer.WriteStartElement("EntryAttribute")
        writer.WriteElementString("EntryId", EntryId.ToString())
        writer.WriteElementString("AttributeId", AttributeId.ToString())
        writer.WriteElementString("Value", Value)
        writer.WriteEndElement()
    End Sub

#End Region

    ''' <summary>
    ''' The JSON holds only the members marked DataMember, which are Value, Attribute and Applies;
    ''' EntryId and AttributeId are not written.
    ''' </summary>
    Public Sub WriteJSON(ByRef s As IO.Stream)
        Dim ser As New DataContractJsonSerializer(GetType(EntryAttributeInfo))
        ser.WriteObject(s, Me)
    End Sub
End Class

<Serializable()> _
Public Class EntryAttributesCollection
    Inherits CollectionBase
    Implements DotNetNuke.Services.Tokens.IPropertyAccess
    Implements System.Xml.Serialization.IXmlSerializable

#Region " Constructors "

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Goes through Add, so items whose lookup key is already taken are dropped. Each element must
    ''' be an EntryAttributeInfo, or the cast throws.
    ''' </summary>
    Public Sub New(ByVal EntryAttributes As ArrayList)
        Dim intCounter As Integer
        For intCounter = 0 To EntryAttributes.Count - 1
            Dim attribute As EntryAttributeInfo = CType(EntryAttributes(intCounter), EntryAttributeInfo)
            Me.Add(attribute)
        Next
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Replaces the item at a position without touching _index, so a replacement with a different
    ''' key is found by name only after Insert, Remove or CompareTo rebuilds the index.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As EntryAttributeInfo
        Get
            Return CType(List(index), EntryAttributeInfo)
        End Get
        Set(ByVal value As EntryAttributeInfo)
            List(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Maps each entry's lookup key to its position in List. Add, Insert, Remove and CompareTo write to it.
    ''' </summary>
    Private _index As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Looks an item up by its index key: the attribute's Key, or "att" plus AttributeId when Key
    ''' is empty, or "Unknown" plus position when the definition or Key is missing. Keys are
    ''' compared case-sensitively, and a miss returns Nothing. Setting an absent name calls Add,
    ''' which files the value under its own key rather than under attname.
    ''' </summary>
    Default Public Property Item(ByVal attname As String) As EntryAttributeInfo
        Get
            If _index.ContainsKey(attname) Then
                Return CType(List(_index(attname)), EntryAttributeInfo)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As EntryAttributeInfo)
            If _index.ContainsKey(attname) Then
                List(_index(attname)) = value
            Else
                Add(value)
            End If
        End Set
    End Property

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Appends the item, records its key and returns its new position, or returns -1 without adding
    ''' when the key is already present. For example, with two items of AttributeId 7 and an empty
    ''' Key, the first lands under "att7" at position 0 and the second returns -1. Items without a
    ''' definition or Key are filed under "Unknown" plus their position at that moment.
    ''' </summary>
    Public Function Add(ByVal value As EntryAttributeInfo) As Integer
        Dim c As Integer = -1
        If value.Attribute Is Nothing OrElse value.Attribute.Key Is Nothing Then
            c = List.Add(value)
            _index.Add("Unknown" + c.ToString, c)
        Else
            If value.Attribute.Key = "" Then
                If Not _index.ContainsKey("att" + value.AttributeId.ToString) Then
                    c = List.Add(value)
                    _index.Add("att" + value.AttributeId.ToString, c)
                End If
            Else
                If Not _index.ContainsKey(value.Attribute.Key) Then
                    c = List.Add(value)
                    _index.Add(value.Attribute.Key, c)
                End If
            End If
        End If

        Return c
    End Function

    Public Function IndexOf(ByVal value As EntryAttributeInfo) As Integer
        Return List.IndexOf(value)
    End Function

    ''' <summary>
    ''' Positions from index onward shift up by one, so the whole index is rebuilt. No duplicate
    ''' check is made here, unlike in Add.
    ''' </summary>
    Public Sub Insert(ByVal index As Integer, ByVal value As EntryAttributeInfo)
        List.Insert(index, value)
        RebuildIndex()
    End Sub

    ''' <summary>
    ''' Later positions move down by one, so the index is rebuilt for the same reason.
    ''' </summary>
    Public Sub Remove(ByVal value As EntryAttributeInfo)
        List.Remove(value)
        RebuildIndex()
    End Sub

    ''' <summary>
    ''' Uses the list's own equality test, not the key index.
    ''' </summary>
    Public Function Contains(ByVal value As EntryAttributeInfo) As Boolean
        Return (List.Contains(value))
    End Function

    ''' <summary>
    ''' Returns True when both collections hold the same number of items and every pair matches
    ''' under CompareEntryAttributes after sorting. Both collections are sorted in place and their
    ''' indexes rebuilt, so callers see the new order afterwards. For example, items with
    ''' AttributeId 3 and 1 compare equal to items 1 and 3 when their keys and values match.
    ''' </summary>
    Public Function CompareTo(ByVal objEntryAttributesCollection As EntryAttributesCollection) As Boolean
        If objEntryAttributesCollection.Count <> [Count] Then
            Return False
        End If
        InnerList.Sort(New CompareEntryAttributes())
        objEntryAttributesCollection.InnerList.Sort(New CompareEntryAttributes())
        RebuildIndex()
        objEntryAttributesCollection.RebuildIndex()
        Dim comparer As New CompareEntryAttributes()
        For i As Integer = 0 To InnerList.Count - 1
            If comparer.Compare(InnerList(i), objEntryAttributesCollection.InnerList(i)) <> 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Clears and refills the index from the current positions with the same key rules as Add. When
    ''' two items share a key, the earlier position wins, so a lookup by name returns the first of
    ''' them.
    ''' </summary>
    Private Sub RebuildIndex()
        _index.Clear()
        For c As Integer = 0 To List.Count - 1
            Dim value As EntryAttributeInfo = CType(List(c), EntryAttributeInfo)
            Dim key As String
            If value.Attribute Is Nothing OrElse value.Attribute.Key Is Nothing Then
                key = "Unknown" + c.ToString
            ElseIf value.Attribute.Key = "" Then
                key = "att" + value.AttributeId.ToString
            Else
                key = value.Attribute.Key
            End If
            If Not _index.ContainsKey(key) Then _index.Add(key, c)
        Next
    End Sub

#End Region

#Region "IPropertyAccess"

    Public ReadOnly Property Cacheability() As DotNetNuke.Services.Tokens.CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
        Get
            Return DotNetNuke.Services.Tokens.CacheLevel.fullyCacheable
        End Get
    End Property

    ''' <summary>
    ''' Formats the value of the item whose index key equals strPropertyName, using that item's
    ''' ValueType. An empty value returns String.Empty and a missing item returns Null.NullString;
    ''' PropertyNotFound stays unset in both cases. Conversion failures from CBool, CDate, CDbl or
    ''' CInt are not caught here.
    ''' </summary>
    Public Function GetProperty(ByVal strPropertyName As String, _
        ByVal strFormat As String, _
        ByVal formatProvider As System.Globalization.CultureInfo, _
        ByVal AccessingUser As Users.UserInfo, _
        ByVal AccessLevel As DotNetNuke.Services.Tokens.Scope, _
        ByRef PropertyNotFound As Boolean) As String Implements DotNetNuke.Services.Tokens.IPropertyAccess.GetProperty

        Dim OutputFormat As String = String.Empty
        If strFormat = String.Empty Then
            OutputFormat = "D"
        Else
            OutputFormat = strFormat
        End If

        Dim _att As EntryAttributeInfo = Item(strPropertyName)

        If Not _att Is Nothing Then
            If String.IsNullOrEmpty(_att.Value) Then Return String.Empty

            Select Case _att.Attribute.ValueType.ToLower

                Case AttributeTypes.Boolean.ToLower
                    Return Common.Globals.FormatBoolean(CBool(_att.Value), strFormat)

                Case AttributeTypes.Date.ToLower
                    ' Only the first 19 characters are parsed, the length of yyyy-MM-ddTHH:mm:ss,
                    ' so a trailing fraction or offset is cut off. The "D" default gives the long
                    ' date pattern.
                    Return CDate(Left(_att.Value, 19)).ToString(OutputFormat, formatProvider)

                Case AttributeTypes.Double.ToLower
                    ' Doubles default to the general "G" format because "D" is not a valid format
                    ' for floating-point values.
                    Return CDbl(_att.Value).ToString(If(strFormat = String.Empty, "G", strFormat), formatProvider)

                Case AttributeTypes.Integer.ToLower
                    ' CInt parses with the current culture and rounds fractional text to the
                    ' nearest even integer, so "2.5" gives 2.
                    Return CInt(_att.Value).ToString(OutputFormat, formatProvider)

                Case Else
                    Return _att.Value
            End Select

        Else
            Return Null.NullString
        End If

    End Function
#End Region

#Region "IXmlSerializable"

    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' Performs the same search as the item class's helper, but returns the element's full markup,
    ''' including its own tags, which ReadXml then loads as a document.
    ''' </summary>
    Private Function readElement(ByVal reader As XmlReader, ByVal ElementName As String) As String
        If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> ElementName Then
            reader.ReadToFollowing(ElementName)
        End If
        If reader.NodeType = XmlNodeType.Element Then
            Return reader.ReadOuterXml
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Each child of the EntryAttributes element becomes a new item, with the child's name as
    ''' AttributeName and its inner text as Value. Key and AttributeId keep their defaults, so how
    ''' Add files and de-duplicates these items depends on the Key a new AttributeInfo starts with.
    ''' </summary>
    Public Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
        Try
            Dim EntryAttributesCollection As String = readElement(reader, "EntryAttributes")
            Dim root As XmlDocument = New XmlDocument
            root.LoadXml(EntryAttributesCollection)
            For Each xN As XmlNode In root.DocumentElement.ChildNodes
                Dim EntryAttribute As New EntryAttributeInfo
                EntryAttribute.Attribute = New AttributeInfo
                With EntryAttribute
                    .Attribute.AttributeName = xN.Name
                    .Value = xN.InnerText
                End With
                Me.Add(EntryAttribute)
            Next

        Catch ex As Exception
            Exceptions.LogException(ex)
            Throw New Exception("An error occured during import of an Category", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the reader overload, this one puts the child's name into Key, so items can be found
    ''' by that name. Every child node is used, including text and comment nodes, which arrive with
    ''' names such as "#text".
    ''' </summary>
    Public Sub ReadXml(ByVal xN As XmlNode)
        For Each x As XmlNode In xN.ChildNodes
            Dim EntryAttribute As New EntryAttributeInfo
            EntryAttribute.Attribute = New AttributeInfo
            With EntryAttribute
                .Attribute.Key = x.Name
                .Value = x.InnerText
            End With
            Me.Add(EntryAttribute)
        Next
    End Sub

    ''' <summary>
    ''' Writes each value as an element named after its Key. VerifyNCName throws for keys that are
    ''' not valid XML names, such as "first name" or an empty key, and that item is then silently
    ''' left out.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
        writer.WriteStartElement("EntryAttributes")
        For Each _att As EntryAttributeInfo In Me
            Try
                XmlConvert.VerifyNCName(_att.Attribute.Key)
                writer.WriteElementString(_att.Attribute.Key, _att.Value)
            Catch ex As Exception

            End Try
        Next
        writer.WriteEndElement()
    End Sub

#End Region

End Class

''' <summary>
''' Orders items by AttributeId, then by Key and then by Value, comparing the texts ordinally;
''' CompareOrdinal puts Nothing before any string. For example, AttributeId 5 with key "b" sorts
''' before 5 with "c" and after 4 with "z".
''' </summary>
Public Class CompareEntryAttributes
    Implements IComparer

    Public Sub New()
    End Sub

    Public Function Compare(ByVal x As [Object], ByVal y As [Object]) As Integer Implements IComparer.Compare
        Dim ax As EntryAttributeInfo = CType(x, EntryAttributeInfo)
        Dim ay As EntryAttributeInfo = CType(y, EntryAttributeInfo)
        Dim result As Integer = ax.AttributeId.CompareTo(ay.AttributeId)
        If result = 0 Then result = String.CompareOrdinal(KeyOf(ax), KeyOf(ay))
        If result = 0 Then result = String.CompareOrdinal(ax.Value, ay.Value)
        Return result

    End Function

    ''' <summary>
    ''' Returns Nothing when there is no definition, so the key comparison still works. Reading
    ''' Attribute may first run its lazy lookup.
    ''' </summary>
    Private Shared Function KeyOf(ByVal value As EntryAttributeInfo) As String
        If value.Attribute Is Nothing Then Return Nothing
        Return value.Attribute.Key
    End Function
End Class
End Namespace
