' Defines a per-portal log type record and a static controller that moves it to and from the data
' provider. LogTypeInfo is hydrated from a data reader by Fill, which the controller reaches
' through CBO. It exposes its values to DNN token replacement through GetProperty. It can
' serialize itself as XML elements, as a single self-closing element with attributes, or as JSON.
' ReadXml reads the settings back in the same order WriteXml writes them, but it skips LogTypeKey
' and PortalId. The controller's add and update calls pass every property positionally in one
' fixed order.
Imports System.Xml.Serialization, Welnovel.DNN.Modules.DMX.Data
Imports System.IO, System.Runtime.Serialization.Json
Imports System.Runtime.Serialization
Imports System.Xml
Imports DotNetNuke.Common.Utilities

Namespace Services.Logging

    ''' <summary>
    ''' Settings for one log type key in one portal: three boolean flags, five notification values
    ''' held as strings, and an optional resource file used to localize the type's phrase.
    ''' </summary>
    <Serializable()> _
    <XmlRoot("LogType")> _
    <DataContract()> _
    Public Class LogTypeInfo
        Implements DotNetNuke.Entities.Modules.IHydratable, DotNetNuke.Services.Tokens.IPropertyAccess
        Implements IXmlSerializable

        ''' <summary>
        ''' Each column goes through Null.SetNull, which turns DBNull into DNN's null value for the
        ''' property's type, so Convert does not fail on missing database values. The reader must
        ''' still contain every column named here, because indexing an IDataReader by an absent name
        ''' throws.
        ''' </summary>
        Public Sub Fill(ByVal dr As IDataReader) Implements DotNetNuke.Entities.Modules.IHydratable.Fill
            PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), PortalId))
            AttachFile = Convert.ToBoolean(Null.SetNull(dr("AttachFile"), AttachFile))
            CustomSend = Convert.ToBoolean(Null.SetNull(dr("CustomSend"), CustomSend))
            LogTypeKey = Convert.ToString(Null.SetNull(dr("LogTypeKey"), LogTypeKey))
            NotifyApprovers = Convert.ToString(Null.SetNull(dr("NotifyApprovers"), NotifyApprovers))
            NotifyAudit = Convert.ToBoolean(Null.SetNull(dr("NotifyAudit"), NotifyAudit))
            NotifyEditors = Convert.ToString(Null.SetNull(dr("NotifyEditors"), NotifyEditors))
            NotifyOwner = Convert.ToString(Null.SetNull(dr("NotifyOwner"), NotifyOwner))
            NotifySelf = Convert.ToString(Null.SetNull(dr("NotifySelf"), NotifySelf))
            NotifySubscribers = Convert.ToString(Null.SetNull(dr("NotifySubscribers"), NotifySubscribers))
            ResourceFile = Convert.ToString(Null.SetNull(dr("ResourceFile"), ResourceFile))
        End Sub

        ''' <summary>
        ''' Always reports 0 and discards any assignment, so the object carries no key value of its
        ''' own.
        ''' </summary>
        Public Property KeyID() As Integer Implements DotNetNuke.Entities.Modules.IHydratable.KeyID
            Get
                Return 0
            End Get
            Set(ByVal Value As Integer)
            End Set
        End Property
        ''' <summary>
        ''' Matches the property name case-insensitively and returns a string. Booleans become a
        ''' localized yes/no, and string values go through FormatString with the caller's format. An
        ''' unknown name sets PropertyNotFound and returns Null.NullString.
        ''' </summary>
        Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo, ByVal AccessingUser As DotNetNuke.Entities.Users.UserInfo, ByVal AccessLevel As DotNetNuke.Services.Tokens.Scope, ByRef PropertyNotFound As Boolean) As String Implements DotNetNuke.Services.Tokens.IPropertyAccess.GetProperty
            Dim OutputFormat As String = String.Empty
            Dim PortalSettings As DotNetNuke.Entities.Portals.PortalSettings = DotNetNuke.Framework.ServiceLocator(Of DotNetNuke.Entities.Portals.IPortalController, DotNetNuke.Entities.Portals.PortalController).Instance.GetCurrentPortalSettings()
            ' An empty format falls back to "D", but only PortalId uses it. For example, PortalId
            ' 5 gives "5" with an empty format and "005" with "D3".
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If
            Select Case strPropertyName.ToLower
                Case "portalid"
                    Return (PortalId.ToString(OutputFormat, formatProvider))
                Case "attachfile"
                    Return DotNetNuke.Services.Tokens.PropertyAccess.Boolean2LocalizedYesNo(AttachFile, formatProvider)
                Case "customsend"
                    Return DotNetNuke.Services.Tokens.PropertyAccess.Boolean2LocalizedYesNo(CustomSend, formatProvider)
                Case "logtypekey"
                    ' The string cases pass the raw strFormat, not OutputFormat, so the "D"
                    ' default never reaches them.
                    Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(LogTypeKey, strFormat)
                Case "notifyapprovers"
                    Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(NotifyApprovers, strFormat)
                Case "notifyaudit"
                    Return DotNetNuke.Services.Tokens.PropertyAccess.Boolean2LocalizedYesNo(NotifyAudit, formatProvider)
                Case "notifyeditors"
                    Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(NotifyEditors, strFormat)
                Case "notifyowner"
                    Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(NotifyOwner, strFormat)
                Case "notifyself"
                    Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(NotifySelf, strFormat)
                Case "notifysubscribers"
                    Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(NotifySubscribers, strFormat)
                Case "resourcefile"
                    Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(ResourceFile, strFormat)
                ' Looks up the resource key LogTypeKey plus ".Phrase" in ResourceFile, or in the
                ' module's shared resources when ResourceFile is empty. For example, a key
                ' "Upload" is looked up as "Upload.Phrase".
                Case "phrase"
                    Try
                        If String.IsNullOrEmpty(ResourceFile) Then
                            Return DotNetNuke.Services.Localization.Localization.GetString((LogTypeKey & ".Phrase"), "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                        Else
                            Return DotNetNuke.Services.Localization.Localization.GetString((LogTypeKey & ".Phrase"), ResourceFile)
                        End If
                    Catch ex As Exception
                        ' Runs only if the standard lookup throws. It retries through the module's
                        ' own Localization helper, passing the portal's default language (whatever
                        ' that language is, despite the variable's name) and the culture name of
                        ' formatProvider. This means formatProvider must not be Nothing on this
                        ' path.
                        Dim en_US = New DotNetNuke.Entities.Portals.PortalController().GetPortal(PortalId).DefaultLanguage
                        If String.IsNullOrEmpty(ResourceFile) Then
                            Return Services.Notification.Localization.GetString(PortalId, en_US, (LogTypeKey & ".Phrase"), "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources", formatProvider.Name)
                        Else
                            Return Services.Notification.Localization.GetString(PortalId, en_US, (LogTypeKey & ".Phrase"), ResourceFile, formatProvider.Name)
                        End If
                    End Try
                Case Else
                    PropertyNotFound = True
                    Return DotNetNuke.Common.Utilities.Null.NullString
            End Select
        End Function
        ''' <summary>
        ''' Declares the token output fully cacheable, so token replacement may reuse a rendered
        ''' value instead of calling GetProperty again.
        ''' </summary>
        Public ReadOnly Property Cacheability() As DotNetNuke.Services.Tokens.CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
            Get
                Return DotNetNuke.Services.Tokens.CacheLevel.fullyCacheable
            End Get
        End Property
#Region " Xml Serialization "
        ''' <summary>
        ''' Returns Nothing, as IXmlSerializable implementations conventionally do; the schema plays
        ''' no part in reading or writing.
        ''' </summary>
        Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
            Return Nothing
        End Function
        ''' <summary>
        ''' If the reader is not already on the named element, it moves forward to the next element
        ''' with that name. It then returns the element's text and moves past it, or returns "" when
        ''' no such element follows. Because ReadToFollowing only moves forward, elements must
        ''' arrive in the order they are requested. If one element is missing, the reader ends up at
        ''' the end of the input, so every later read also returns "".
        ''' </summary>
        Private Function readElement(ByVal reader As System.Xml.XmlReader, ByVal ElementName As String) As String
            If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> ElementName Then
                reader.ReadToFollowing(ElementName)
            End If

            If (reader.NodeType = XmlNodeType.Element) Then
                Return reader.ReadElementContentAsString
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Reads the fields in the same order WriteXml writes them. LogTypeKey and PortalId are not
        ''' read, so they keep whatever values the object already had. Boolean.TryParse sets its
        ''' target to False when the text is empty or not "True"/"False", so a missing AttachFile
        ''' element becomes False.
        ''' </summary>
        Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
            Try
                Boolean.TryParse(readElement(reader, "AttachFile"), AttachFile)
                Boolean.TryParse(readElement(reader, "CustomSend"), CustomSend)
                NotifyApprovers = readElement(reader, "NotifyApprovers")
                Boolean.TryParse(readElement(reader, "NotifyAudit"), NotifyAudit)
                NotifyEditors = readElement(reader, "NotifyEditors")
                NotifyOwner = readElement(reader, "NotifyOwner")
                NotifySelf = readElement(reader, "NotifySelf")
                NotifySubscribers = readElement(reader, "NotifySubscribers")
                ResourceFile = readElement(reader, "ResourceFile")
            Catch ex As Exception
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
                Throw New Exception("An error occured during import of an LogType", ex)
            End Try
        End Sub
        ''' <summary>
        ''' Writes its own LogType wrapper element. When XmlSerializer calls this method, it has
        ''' already written the XmlRoot element, so the output has a LogType element nested inside a
        ''' LogType element. ReadXml still finds the children because ReadToFollowing searches at
        ''' any depth.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
            writer.WriteStartElement("LogType")
            writer.WriteElementString("LogTypeKey", LogTypeKey)
            writer.WriteElementString("PortalId", PortalId.ToString)
            writer.WriteElementString("AttachFile", AttachFile.ToString)
            writer.WriteElementString("CustomSend", CustomSend.ToString)
            writer.WriteElementString("NotifyApprovers", NotifyApprovers)
            writer.WriteElementString("NotifyAudit", NotifyAudit.ToString)
            writer.WriteElementString("NotifyEditors", NotifyEditors)
            writer.WriteElementString("NotifyOwner", NotifyOwner)
            writer.WriteElementString("NotifySelf", NotifySelf)
            writer.WriteElementString("NotifySubscribers", NotifySubscribers)
            writer.WriteElementString("ResourceFile", ResourceFile)

            writer.WriteEndElement()
        End Sub
        Public Function ToXml() As String
            Return ToXml("LogType")
        End Function
        ''' <summary>
        ''' Builds one self-closing element with every property as an attribute, in the same order
        ''' as WriteXml. For example, ToXml("Item") with LogTypeKey "a&amp;b" starts with &lt;Item
        ''' LogTypeKey="a&amp;amp;b".
        ''' </summary>
        Public Function ToXml(elementName As String) As String
            Dim xml As New System.Text.StringBuilder
            xml.Append("<")
            xml.Append(elementName)
            AddAttribute(xml, "LogTypeKey", LogTypeKey)
            AddAttribute(xml, "PortalId", PortalId.ToString)
            AddAttribute(xml, "AttachFile", AttachFile.ToString)
            AddAttribute(xml, "CustomSend", CustomSend.ToString)
            AddAttribute(xml, "NotifyApprovers", NotifyApprovers)
            AddAttribute(xml, "NotifyAudit", NotifyAudit.ToString)
            AddAttribute(xml, "NotifyEditors", NotifyEditors)
            AddAttribute(xml, "NotifyOwner", NotifyOwner)
            AddAttribute(xml, "NotifySelf", NotifySelf)
            AddAttribute(xml, "NotifySubscribers", NotifySubscribers)
            AddAttribute(xml, "ResourceFile", ResourceFile)
            xml.Append(" />")
            Return xml.ToString
        End Function
        ''' <summary>
        ''' SecurityElement.Escape replaces the five XML-special characters with entities. For a
        ''' Nothing value it returns Nothing, which string concatenation treats as empty, so the
        ''' attribute comes out as name="".
        ''' </summary>
        Private Sub AddAttribute(ByRef xml As System.Text.StringBuilder, ByVal attributeName As String, ByVal attributeValue As String)
            xml.Append(" " & attributeName)
            xml.Append("=""" & System.Security.SecurityElement.Escape(attributeValue) & """")
        End Sub
        ''' <summary>
        ''' Serializes only the properties marked DataMember, using DataContractJsonSerializer. By
        ''' default those members appear in alphabetical order, for example
        ''' {"AttachFile":false,"CustomSend":false,...}. The JSON is written at the stream's current
        ''' position, and the stream is left open.
        ''' </summary>
        Public Sub WriteJSON(ByRef s As Stream)
            Dim serializer As New DataContractJsonSerializer(GetType(LogTypeInfo))
            serializer.WriteObject(s, Me)
        End Sub
#End Region
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The parameter order puts LogTypeKey first and PortalId second. This differs from both
        ''' Fill and the controller's data calls, so match arguments by name when adding a field.
        ''' </summary>
        Public Sub New(LogTypeKey As String, PortalId As Integer, AttachFile As Boolean, CustomSend As Boolean, NotifyApprovers As String, NotifyAudit As Boolean, NotifyEditors As String, NotifyOwner As String, NotifySelf As String, NotifySubscribers As String, ResourceFile As String)
            Me.PortalId = PortalId
            Me.AttachFile = AttachFile
            Me.CustomSend = CustomSend
            Me.LogTypeKey = LogTypeKey
            Me.NotifyApprovers = NotifyApprovers
            Me.NotifyAudit = NotifyAudit
            Me.NotifyEditors = NotifyEditors
            Me.NotifyOwner = NotifyOwner
            Me.NotifySelf = NotifySelf
            Me.NotifySubscribers = NotifySubscribers
            Me.ResourceFile = ResourceFile
        End Sub
        Private _PortalId As Integer
        ''' <summary>
        ''' DataMember marks each property for the DataContract serializers used by WriteJSON.
        ''' XmlSerializer ignores it and uses the IXmlSerializable methods above.
        ''' </summary>
        <DataMember()>
        Public Property PortalId() As Integer
            Get
                Return _PortalId
            End Get
            Set(ByVal Value As Integer)
                _PortalId = Value
            End Set
        End Property
        Private _AttachFile As Boolean
        <DataMember()>
        Public Property AttachFile() As Boolean
            Get
                Return _AttachFile
            End Get
            Set(ByVal Value As Boolean)
                _AttachFile = Value
            End Set
        End Property
        Private _CustomSend As Boolean
        <DataMember()>
        Public Property CustomSend() As Boolean
            Get
                Return _CustomSend
            End Get
            Set(ByVal Value As Boolean)
                _CustomSend = Value
            End Set
        End Property
        Private _LogTypeKey As String
        <DataMember()>
        Public Property LogTypeKey() As String
            Get
                Return _LogTypeKey
            End Get
            Set(ByVal Value As String)
                _LogTypeKey = Value
            End Set
        End Property
        Private _NotifyApprovers As String
        <DataMember()>
        Public Property NotifyApprovers() As String
            Get
                Return _NotifyApprovers
            End Get
            Set(ByVal Value As String)
                _NotifyApprovers = Value
            End Set
        End Property
        Private _NotifyAudit As Boolean
        <DataMember()>
        Public Property NotifyAudit() As Boolean
            Get
                Return _NotifyAudit
            End Get
            Set(ByVal Value As Boolean)
                _NotifyAudit = Value
            End Set
        End Property
        Private _NotifyEditors As String
        <DataMember()>
        Public Property NotifyEditors() As String
            Get
                Return _NotifyEditors
            End Get
            Set(ByVal Value As String)
                _NotifyEditors = Value
            End Set
        End Property
        Private _NotifyOwner As String
        <DataMember()>
        Public Property NotifyOwner() As String
            Get
                Return _NotifyOwner
            End Get
            Set(ByVal Value As String)
                _NotifyOwner = Value
            End Set
        End Property
        Private _NotifySelf As String
        <DataMember()>
        Public Property NotifySelf() As String
            Get
                Return _NotifySelf
            End Get
            Set(ByVal Value As String)
                _NotifySelf = Value
            End Set
        End Property
        Private _NotifySubscribers As String
        <DataMember()>
        Public Property NotifySubscribers() As String
            Get
                Return _NotifySubscribers
            End Get
            Set(ByVal Value As String)
                _NotifySubscribers = Value
            End Set
        End Property
        Private _ResourceFile As String
        <DataMember()>
        Public Property ResourceFile() As String
            Get
                Return _ResourceFile
            End Get
            Set(ByVal Value As String)
                _ResourceFile = Value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Static pass-throughs from LogTypeInfo to the data provider. A log type is identified by the
    ''' pair of LogTypeKey and PortalId.
    ''' </summary>
    Public Class LogTypesController

        Public Shared Function GetLogType(ByVal LogTypeKey As String, ByVal PortalId As Int32) As LogTypeInfo
            ' CBO.FillObject hydrates the object through Fill and returns Nothing when the reader
            ' yields no row.
            Return CBO.FillObject(Of LogTypeInfo)(DataProvider.Instance().GetLogType(LogTypeKey, PortalId))
        End Function
        Public Shared Sub AddLogType(ByVal objLogType As LogTypeInfo)
            ' Arguments are positional, in the order PortalId, flags, key, then notification
            ' values and ResourceFile. This order must stay in step with DataProvider.AddLogType,
            ' because several neighboring parameters share a type and a swap would still compile.
            DataProvider.Instance().AddLogType(objLogType.PortalId, objLogType.AttachFile, objLogType.CustomSend, objLogType.LogTypeKey, objLogType.NotifyApprovers, objLogType.NotifyAudit, objLogType.NotifyEditors, objLogType.NotifyOwner, objLogType.NotifySelf, objLogType.NotifySubscribers, objLogType.ResourceFile)
        End Sub
        Public Shared Sub UpdateLogType(ByVal objLogType As LogTypeInfo)
            ' Uses the same positional order as AddLogType. Which row gets updated is decided by
            ' the provider from the values passed.
            DataProvider.Instance().UpdateLogType(objLogType.PortalId, objLogType.AttachFile, objLogType.CustomSend, objLogType.LogTypeKey, objLogType.NotifyApprovers, objLogType.NotifyAudit, objLogType.NotifyEditors, objLogType.NotifyOwner, objLogType.NotifySelf, objLogType.NotifySubscribers, objLogType.ResourceFile)
        End Sub
        Public Shared Sub DeleteLogType(ByVal LogTypeKey As String, ByVal PortalId As Int32)
            ' Removes the log type for this key in this portal only; the same key in other portals
            ' is not affected by this call.
            DataProvider.Instance().DeleteLogType(LogTypeKey, PortalId)
        End Sub
        Public Shared Function GetLogTypes(ByVal PortalId As Int32) As ArrayList
            ' Returns an untyped ArrayList whose items are LogTypeInfo objects built through Fill,
            ' so callers must cast each item.
            Return CBO.FillCollection(DataProvider.Instance().GetLogTypes(PortalId), GetType(LogTypeInfo))
        End Function
    End Class
End Namespace
