' Describes one extension record and moves it between a database row, DNN token replacement, XML
' and JSON. Fill loads the properties from a data reader, and GetProperty exposes the same values
' to tokens by lower-cased name. WriteXml and ReadXml write and read child elements in one fixed
' order, so any change to one must be mirrored in the other. ToXml writes the same fields as
' attributes of a single element instead, and WriteJSON serializes the DataMember properties.
' Icon16Html and Icon32Html are computed from Icon16 and Icon32 on every read rather than stored.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Instrumentation
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Log
Imports DotNetNuke.Services.Log.EventLog
Imports DotNetNuke.Services.Tokens

Namespace Framework


    ''' <summary>
    ''' The Extension is an object used to describe a DMX extension
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    <Serializable()>
    <XmlRoot("Extension")>
    <DataContract()> _
    Public Class ExtensionInfo
        Implements IHydratable
        Implements IPropertyAccess
        Implements IXmlSerializable

#Region " Members "

        ''' <summary>
        ''' Every listed column must be present in the reader. Null.SetNull maps a DBNull column to
        ''' the DNN null value for the type of the second argument, so the current property value
        ''' only supplies that type. A null IsPrivate or ViewByDefault therefore becomes False.
        ''' </summary>
        Public Sub Fill(ByVal dr As IDataReader) Implements IHydratable.Fill
            PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), PortalId))
            AccessRights = Convert.ToString(Null.SetNull(dr("AccessRights"), AccessRights))
            Addon = Convert.ToString(Null.SetNull(dr("Addon"), Addon))
            ControlToLoad = Convert.ToString(Null.SetNull(dr("ControlToLoad"), ControlToLoad))
            Custom = Convert.ToString(Null.SetNull(dr("Custom"), Custom))
            DownloadUrl = Convert.ToString(Null.SetNull(dr("DownloadUrl"), DownloadUrl))
            EditControl = Convert.ToString(Null.SetNull(dr("EditControl"), EditControl))
            EntryTypes = Convert.ToString(Null.SetNull(dr("EntryTypes"), EntryTypes))
            ExtensionKey = Convert.ToString(Null.SetNull(dr("ExtensionKey"), ExtensionKey))
            Icon16 = Convert.ToString(Null.SetNull(dr("Icon16"), Icon16))
            Icon32 = Convert.ToString(Null.SetNull(dr("Icon32"), Icon32))
            IsPrivate = Convert.ToBoolean(Null.SetNull(dr("IsPrivate"), IsPrivate))
            MimeType = Convert.ToString(Null.SetNull(dr("MimeType"), MimeType))
            NodePattern = Convert.ToString(Null.SetNull(dr("NodePattern"), NodePattern))
            ResourceFile = Convert.ToString(Null.SetNull(dr("ResourceFile"), ResourceFile))
            SettingsControl = Convert.ToString(Null.SetNull(dr("SettingsControl"), SettingsControl))
            ViewByDefault = Convert.ToBoolean(Null.SetNull(dr("ViewByDefault"), ViewByDefault))
            ViewControl = Convert.ToString(Null.SetNull(dr("ViewControl"), ViewControl))
        End Sub

        ''' <summary>
        ''' Always reports 0 and discards assignments, so every instance looks the same to any
        ''' helper that keys hydrated objects on KeyID.
        ''' </summary>
        Public Property KeyID() As Integer Implements IHydratable.KeyID
            Get
                Return 0
            End Get
            Set(Value As Integer)
            End Set
        End Property

        ''' <summary>
        ''' Matches names case-insensitively by lower-casing them. Unknown names set
        ''' PropertyNotFound and return Null.NullString, which lets the token engine tell them apart
        ''' from an empty value. The "D" default applies only to PortalId: PortalId 5 gives "5" with
        ''' an empty format and "005" with "D3". String fields pass strFormat through unchanged, and
        ''' the two booleans ignore it in favour of a localized yes/no.
        ''' </summary>
        Public Function GetProperty(strPropertyName As String, strFormat As String, formatProvider As System.Globalization.CultureInfo, AccessingUser As DotNetNuke.Entities.Users.UserInfo, AccessLevel As DotNetNuke.Services.Tokens.Scope, ByRef PropertyNotFound As Boolean) As String Implements DotNetNuke.Services.Tokens.IPropertyAccess.GetProperty

            Dim OutputFormat As String = String.Empty
            Dim objPortalSettings As DotNetNuke.Entities.Portals.PortalSettings = DotNetNuke.Entities.Portals.PortalController.Instance.GetCurrentPortalSettings()
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If
            Select Case strPropertyName.ToLower
                Case "portalid"
                    Return (PortalId.ToString(OutputFormat, formatProvider))
                Case "accessrights"
                    Return PropertyAccess.FormatString(AccessRights, strFormat)
                Case "addon"
                    Return PropertyAccess.FormatString(Addon, strFormat)
                Case "controltoload"
                    Return PropertyAccess.FormatString(ControlToLoad, strFormat)
                Case "custom"
                    Return PropertyAccess.FormatString(Custom, strFormat)
                Case "downloadurl"
                    Return PropertyAccess.FormatString(DownloadUrl, strFormat)
                Case "editcontrol"
                    Return PropertyAccess.FormatString(EditControl, strFormat)
                Case "entrytypes"
                    Return PropertyAccess.FormatString(EntryTypes, strFormat)
                Case "extensionkey"
                    Return PropertyAccess.FormatString(ExtensionKey, strFormat)
                Case "icon16"
                    Return PropertyAccess.FormatString(Icon16, strFormat)
                Case "icon32"
                    Return PropertyAccess.FormatString(Icon32, strFormat)
                Case "isprivate"
                    Return PropertyAccess.Boolean2LocalizedYesNo(IsPrivate, formatProvider)
                Case "mimetype"
                    Return PropertyAccess.FormatString(MimeType, strFormat)
                Case "nodepattern"
                    Return PropertyAccess.FormatString(NodePattern, strFormat)
                Case "resourcefile"
                    Return PropertyAccess.FormatString(ResourceFile, strFormat)
                Case "settingscontrol"
                    Return PropertyAccess.FormatString(SettingsControl, strFormat)
                Case "viewbydefault"
                    Return PropertyAccess.Boolean2LocalizedYesNo(ViewByDefault, formatProvider)
                Case "viewcontrol"
                    Return PropertyAccess.FormatString(ViewControl, strFormat)
                ' Produces the markup computed by the Icon16Html getter, not the raw Icon16 value.
                Case "icon16html"
                    Return PropertyAccess.FormatString(Icon16Html, strFormat)
                Case "icon32html"
                    Return PropertyAccess.FormatString(Icon32Html, strFormat)
                Case Else
                    PropertyNotFound = True
            End Select
            Return Null.NullString
        End Function
        ''' <summary>
        ''' Declares token output from this object fully cacheable, so replaced text may be reused
        ''' without calling GetProperty again.
        ''' </summary>
        Public ReadOnly Property Cacheability() As DotNetNuke.Services.Tokens.CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
            Get
                Return CacheLevel.fullyCacheable
            End Get
        End Property


        ''' <summary>
        ''' Returning Nothing is the usual IXmlSerializable answer when no schema is supplied.
        ''' </summary>
        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function
        ''' <summary>
        ''' When the reader is not already on the named element, this scans forward with
        ''' ReadToFollowing. ReadElementContentAsString returns the text and moves past the end tag,
        ''' often onto the next sibling, so the following call usually needs no scan. A failed scan
        ''' leaves the reader off any element, and the result is then "".
        ''' </summary>
        Private Function readElement(reader As XmlReader, ElementName As String) As String

            If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> ElementName Then
                reader.ReadToFollowing(ElementName)
            End If
            If reader.NodeType = XmlNodeType.Element Then
                Return reader.ReadElementContentAsString()
            Else
                Return ""
            End If
        End Function
        Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
            Try
                ' The depth of the node the reader starts on marks where this object's content
                ' ends, for the cleanup loop below.
                Dim startDepth As Integer = reader.Depth

                ' Reads are forward-only, so these calls must follow the element order WriteXml
                ' uses. If an element is missing, the scan runs to the end of the input and every
                ' later field also becomes "". If several Extension elements follow one another,
                ' the scan can take the value from the next one.
                ExtensionKey = readElement(reader, "ExtensionKey")
                ' A missing or non-numeric PortalId becomes Null.NullInteger instead of being left
                ' at whatever TryParse wrote.
                If Not Integer.TryParse(readElement(reader, "PortalId"), PortalId) Then PortalId = Null.NullInteger
                AccessRights = readElement(reader, "AccessRights")
                Addon = readElement(reader, "Addon")
                ControlToLoad = readElement(reader, "ControlToLoad")
                Custom = readElement(reader, "Custom")
                DownloadUrl = readElement(reader, "DownloadUrl")
                EditControl = readElement(reader, "EditControl")
                EntryTypes = readElement(reader, "EntryTypes")
                Icon16 = readElement(reader, "Icon16")
                Icon32 = readElement(reader, "Icon32")
                Dim sIsPrivate As String = readElement(reader, "IsPrivate")
                ' Boolean.TryParse accepts the "True"/"False" written by WriteXml, ignoring case.
                ' On "" or any other text it sets IsPrivate to False.
                Boolean.TryParse(sIsPrivate, IsPrivate)
                MimeType = readElement(reader, "MimeType")
                NodePattern = readElement(reader, "NodePattern")
                ResourceFile = readElement(reader, "ResourceFile")
                SettingsControl = readElement(reader, "SettingsControl")
                Dim sViewByDefault As String = readElement(reader, "ViewByDefault")
                Boolean.TryParse(sViewByDefault, ViewByDefault)
                ViewControl = readElement(reader, "ViewControl")
                ' Skips any remaining children, such as elements this method does not read, until
                ' the reader climbs back to the starting depth. The end tag is then consumed so
                ' the caller resumes after this object.
                While reader.Depth > startDepth AndAlso reader.Read()
                End While
                If reader.Depth = startDepth AndAlso reader.NodeType = XmlNodeType.EndElement Then
                    reader.ReadEndElement()
                End If


            Catch exc As Exception
                ' Log it
                Exceptions.LogException(exc)
                ' Logs first, then rethrows a generic exception that carries the original as its
                ' inner exception.
                Throw New Exception("An error occured during import of an Extension", exc)
            End Try
        End Sub

        ''' <summary>
        ''' Writes its own Extension wrapper with one child per field, in the order ReadXml reads
        ''' them. A Nothing string produces an empty element, and ReadXml reads that back as "", not
        ''' Nothing.
        ''' </summary>
        Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
            writer.WriteStartElement("Extension")


            writer.WriteElementString("ExtensionKey", ExtensionKey)

            writer.WriteElementString("PortalId", PortalId.ToString)

            writer.WriteElementString("AccessRights", AccessRights)

            writer.WriteElementString("Addon", Addon)

            writer.WriteElementString("ControlToLoad", ControlToLoad)

            writer.WriteElementString("Custom", Custom)

            writer.WriteElementString("DownloadUrl", DownloadUrl)

            writer.WriteElementString("EditControl", EditControl)

            writer.WriteElementString("EntryTypes", EntryTypes)

            writer.WriteElementString("Icon16", Icon16)

            writer.WriteElementString("Icon32", Icon32)

            ' Boolean.ToString writes "True" or "False", which ReadXml parses back.
            writer.WriteElementString("IsPrivate", IsPrivate.ToString)

            writer.WriteElementString("MimeType", MimeType.ToString)

            writer.WriteElementString("NodePattern", NodePattern)

            writer.WriteElementString("ResourceFile", ResourceFile)

            writer.WriteElementString("SettingsControl", SettingsControl)

            writer.WriteElementString("ViewByDefault", ViewByDefault.ToString)

            writer.WriteElementString("ViewControl", ViewControl)

            writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Uses "Extension" as the element name.
        ''' </summary>
        Public Function ToXml() As String
            Return ToXml("Extension")
        End Function

        ''' <summary>
        ''' Builds a single self-closing element with every field as an attribute. For example,
        ''' ExtensionKey "a&amp;b" becomes ExtensionKey="a&amp;amp;b". ReadXml reads child elements,
        ''' so this form is not what it consumes.
        ''' </summary>
        Public Function ToXml(elementName As String) As String
            Dim xml As New StringBuilder

            xml.Append("<")
            xml.Append(elementName)

            AddAttribute(xml, "ExtensionKey", ExtensionKey)

            AddAttribute(xml, "PortalId", PortalId.ToString)

            AddAttribute(xml, "AccessRights", AccessRights)

            AddAttribute(xml, "Addon", Addon)

            AddAttribute(xml, "ControlToLoad", ControlToLoad)

            AddAttribute(xml, "Custom", Custom)

            AddAttribute(xml, "DownloadUrl", DownloadUrl)

            AddAttribute(xml, "EditControl", EditControl)

            AddAttribute(xml, "EntryTypes", EntryTypes)

            AddAttribute(xml, "Icon16", Icon16)

            AddAttribute(xml, "Icon32", Icon32)

            AddAttribute(xml, "IsPrivate", IsPrivate.ToString)

            AddAttribute(xml, "MimeType", MimeType.ToString)

            AddAttribute(xml, "NodePattern", NodePattern)

            AddAttribute(xml, "ResourceFile", ResourceFile)

            AddAttribute(xml, "SettingsControl", SettingsControl)

            AddAttribute(xml, "ViewByDefault", ViewByDefault.ToString)

            AddAttribute(xml, "ViewControl", ViewControl)

            xml.Append(" />")

            Return xml.ToString
        End Function

        ''' <summary>
        ''' SecurityElement.Escape turns &lt;, &gt;, ", ' and &amp; into entities, so attribute
        ''' values cannot end the quoted attribute early. A Nothing value yields Nothing, and the
        ''' attribute is written as Name="".
        ''' </summary>
        Private Sub AddAttribute(ByRef xml As StringBuilder, attributeName As String, attributeValue As String)
            xml.Append(" " & attributeName)
            xml.Append("=" & """" & System.Security.SecurityElement.Escape(attributeValue) & """")
        End Sub

        ''' <summary>
        ''' DataContractJsonSerializer writes only DataMember properties, so the JSON includes the
        ''' computed Icon16Html and Icon32Html strings. Those two properties have setters only
        ''' because the serializer requires them on data members.
        ''' </summary>
        Public Sub WriteJSON(ByRef s As Stream)
            Dim ser = New DataContractJsonSerializer(GetType(ExtensionInfo))
            ser.WriteObject(s, Me)

        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' XmlSerializer needs a parameterless constructor before it calls ReadXml, and it also
        ''' suits callers that Fill an empty instance. Strings start as Nothing, PortalId as 0 and
        ''' the booleans as False.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The parameters share the property names, so Me. is needed to assign the properties
        ''' rather than the parameters.
        ''' </summary>
        Public Sub New(ExtensionKey As String, PortalId As Integer, AccessRights As String, Addon As String, ControlToLoad As String, Custom As String, DownloadUrl As String, EditControl As String, EntryTypes As String, Icon16 As String, Icon32 As String, IsPrivate As Boolean, MimeType As String, NodePattern As String, ResourceFile As String, SettingsControl As String, ViewByDefault As Boolean, ViewControl As String)
            Me.PortalId = PortalId
            Me.AccessRights = AccessRights
            Me.Addon = Addon
            Me.ControlToLoad = ControlToLoad
            Me.Custom = Custom
            Me.DownloadUrl = DownloadUrl
            Me.EditControl = EditControl
            Me.EntryTypes = EntryTypes
            Me.ExtensionKey = ExtensionKey
            Me.Icon16 = Icon16
            Me.Icon32 = Icon32
            Me.IsPrivate = IsPrivate
            Me.MimeType = MimeType
            Me.NodePattern = NodePattern
            Me.ResourceFile = ResourceFile
            Me.SettingsControl = SettingsControl
            Me.ViewByDefault = ViewByDefault
            Me.ViewControl = ViewControl
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Holds Null.NullInteger after ReadXml finds no parsable value.
        ''' </summary>
        <DataMemberAttribute()>
        Public Property PortalId As Integer

        <DataMemberAttribute()>
        Public Property AccessRights As String

        <DataMemberAttribute()>
        Public Property Addon As String

        <DataMemberAttribute()>
        Public Property ControlToLoad As String

        <DataMemberAttribute()>
        Public Property Custom As String

        <DataMemberAttribute()>
        Public Property DownloadUrl As String

        <DataMemberAttribute()>
        Public Property EditControl As String

        <DataMemberAttribute()>
        Public Property EntryTypes As String

        <DataMemberAttribute()>
        Public Property ExtensionKey As String

        <DataMemberAttribute()>
        Public Property Icon16 As String

        <DataMemberAttribute()>
        Public Property Icon32 As String

        <DataMemberAttribute()>
        Public Property IsPrivate As Boolean

        <DataMemberAttribute()>
        Public Property MimeType As String

        <DataMemberAttribute()>
        Public Property NodePattern As String

        <DataMemberAttribute()>
        Public Property ResourceFile As String

        <DataMemberAttribute()>
        Public Property SettingsControl As String

        <DataMemberAttribute()>
        Public Property ViewByDefault As Boolean

        <DataMemberAttribute()>
        Public Property ViewControl As String

        ''' <summary>
        ''' An Icon16 containing "/" after its first character is treated as an image path and
        ''' prefixed with the application path with nothing in between. Otherwise it becomes a CSS
        ''' icon class: "Folder" gives &lt;div class="dmxicon-16-folder" &gt;&lt;/div&gt;. A value
        ''' whose only slash is the first character, such as "/a.png", takes the class branch, and
        ''' "" gives the class "dmxicon-16-".
        ''' </summary>
        <DataMemberAttribute()>
        Public Property Icon16Html As String
            Get
                If Icon16.IndexOf("/") > 0 Then
                    Return String.Format("<img src=""{0}{1}"" border=""0"" />", DotNetNuke.Common.Globals.ApplicationPath, Icon16)
                Else
                    Return String.Format("<div class=""dmxicon-16-{0}"" ></div>", Icon16.ToLower)
                End If
            End Get
            Private Set(value As String)
            End Set
        End Property

        ''' <summary>
        ''' Follows the same rules as Icon16Html, using Icon32 and the dmxicon-32- class prefix. The
        ''' setter is public but discards the value.
        ''' </summary>
        <DataMemberAttribute()>
        Public Property Icon32Html As String
            Get
                If Icon32.IndexOf("/") > 0 Then
                    Return String.Format("<img src=""{0}{1}"" border=""0"" />", DotNetNuke.Common.Globals.ApplicationPath, Icon32)
                Else
                    Return String.Format("<div class=""dmxicon-32-{0}"" ></div>", Icon32.ToLower)
                End If
            End Get
            Set(value As String)
            End Set
        End Property


#End Region

    End Class


End Namespace
