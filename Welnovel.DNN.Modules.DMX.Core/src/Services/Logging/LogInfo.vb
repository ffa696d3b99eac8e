Imports System.Globalization
Imports System.Runtime.Serialization
Imports System.Xml
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Tokens
Imports Welnovel.DNN.Modules.DMX.Data

Namespace Services.Logging

    ''' <summary>One row of the module's audit log: who (UserId) did what (Action) to which entry and when.</summary>
    <Serializable()>
    <DataContract()>
    Public Class LogInfo
        Implements DotNetNuke.Entities.Modules.IHydratable, IPropertyAccess

        ''' <summary>
        ''' -1 and Null.NullDate mark an unset value. Fill keeps DNN's null for the field's type
        ''' when a column is DBNull, and AddLog replaces LogId with the stored row's id.
        ''' </summary>
        <DataMember()> Public Property LogId As Integer = -1
        <DataMember()> Public Property PortalId As Integer = -1
        <DataMember()> Public Property Action As String = ""
        <DataMember()> Public Property Datime As DateTime = Null.NullDate
        <DataMember()> Public Property EntryId As Integer = -1
        <DataMember()> Public Property UserId As Integer = -1

        Private _logType As LogTypeInfo
        ''' <summary>The settings of this action on the portal, read on first use.</summary>
        Public Property LogType As LogTypeInfo
            Get
                ' Read once and cached for the Action and PortalId current at that moment.
                ' Changing either later does not reload it, while the setter replaces it directly.
                If _logType Is Nothing Then _logType = LogTypesController.GetLogType(Action, PortalId)
                Return _logType
            End Get
            Set(value As LogTypeInfo)
                _logType = value
            End Set
        End Property

        ''' <summary>
        ''' Each column named here must be present in the reader. A DBNull value becomes DNN's null
        ''' for the field's type, for example -1 for the integers.
        ''' </summary>
        Public Sub Fill(ByVal dr As IDataReader) Implements DotNetNuke.Entities.Modules.IHydratable.Fill
            LogId = Convert.ToInt32(Null.SetNull(dr("LogId"), LogId))
            PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), PortalId))
            Action = Convert.ToString(Null.SetNull(dr("Action"), Action))
            Datime = Convert.ToDateTime(Null.SetNull(dr("Datime"), Datime))
            EntryId = Convert.ToInt32(Null.SetNull(dr("EntryId"), EntryId))
            UserId = Convert.ToInt32(Null.SetNull(dr("UserId"), UserId))
        End Sub

        ''' <summary>
        ''' The IHydratable key is an alias of LogId, so setting it sets LogId.
        ''' </summary>
        Public Property KeyID As Integer Implements DotNetNuke.Entities.Modules.IHydratable.KeyID
            Get
                Return LogId
            End Get
            Set(value As Integer)
                LogId = value
            End Set
        End Property

        ''' <summary>
        ''' Resolves a token property by name in any letter case. Unknown names set PropertyNotFound
        ''' and return an empty string.
        ''' </summary>
        Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As CultureInfo, ByVal AccessingUser As DotNetNuke.Entities.Users.UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
            ' An empty format becomes "D". Integers then print as plain digits (LogId 42 gives
            ' "42", an unset one "-1"), and Datime prints in the long date pattern of
            ' formatProvider, without the time.
            Dim OutputFormat As String = If(strFormat = String.Empty, "D", strFormat)
            Select Case strPropertyName.ToLower
                Case "logid" : Return LogId.ToString(OutputFormat, formatProvider)
                Case "portalid" : Return PortalId.ToString(OutputFormat, formatProvider)
                ' Action takes strFormat as given, not the "D" default, through DNN's string
                ' formatting.
                Case "action" : Return PropertyAccess.FormatString(Action, strFormat)
                Case "datime" : Return Datime.ToString(OutputFormat, formatProvider)
                Case "entryid" : Return EntryId.ToString(OutputFormat, formatProvider)
                Case "userid" : Return UserId.ToString(OutputFormat, formatProvider)
                Case Else
                    PropertyNotFound = True
                    Return Null.NullString
            End Select
        End Function

        ''' <summary>
        ''' DNN's token engine may cache token output from this object without restriction.
        ''' </summary>
        Public ReadOnly Property Cacheability As CacheLevel Implements IPropertyAccess.Cacheability
            Get
                Return CacheLevel.fullyCacheable
            End Get
        End Property

        ''' <summary>
        ''' Writes a Log element with one child per field. Datime uses the sortable "u" pattern on
        ''' the stored value, whereas ToXml converts it to universal time first.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As XmlWriter)
            writer.WriteStartElement("Log")
            writer.WriteElementString("LogId", LogId.ToString)
            writer.WriteElementString("PortalId", PortalId.ToString)
            writer.WriteElementString("Action", Action)
            writer.WriteElementString("Datime", Datime.ToString("u"))
            writer.WriteElementString("EntryId", EntryId.ToString)
            writer.WriteElementString("UserId", UserId.ToString)
            writer.WriteEndElement()
        End Sub

        ''' <summary>One self-closing element with every field as an attribute.</summary>
        Public Function ToXml(ByVal elementName As String) As String
            Dim xml As New System.Text.StringBuilder
            xml.Append("<").Append(elementName)
            ' Only Action passes through XmlSafeValue, because the other values here are numbers.
            xml.AppendFormat(" LogId=""{0}"" PortalId=""{1}"" Action=""{2}""", LogId, PortalId, Common.Globals.XmlSafeValue(Action))
            xml.AppendFormat(" Datime=""{0}"" EntryId=""{1}"" UserId=""{2}"" />", Datime.ToUniversalTime.ToString("u"), EntryId, UserId)
            Return xml.ToString
        End Function

    End Class

    ''' <summary>
    ''' Static pass-throughs from LogInfo to the data provider's log procedures.
    ''' </summary>
    Public Class LogsController

        ''' <summary>Stores the log row and returns its new LogId.</summary>
        Public Shared Function AddLog(ByVal objLog As LogInfo) As Integer
            ' The id the provider returns is written back into objLog as well as returned, so the
            ' caller's object carries the stored row's id.
            objLog.LogId = DataProvider.Instance().AddLog(objLog.PortalId, objLog.Action, objLog.Datime, objLog.EntryId, objLog.UserId)
            Return objLog.LogId
        End Function

        Public Shared Sub UpdateLog(ByVal objLog As LogInfo)
            DataProvider.Instance().UpdateLog(objLog.PortalId, objLog.Action, objLog.Datime, objLog.EntryId, objLog.LogId, objLog.UserId)
        End Sub

        Public Shared Function GetLog(ByVal LogId As Integer) As LogInfo
            ' CBO.FillObject reads the first row into a new LogInfo through Fill and yields
            ' Nothing when the reader has no row.
            Return CBO.FillObject(Of LogInfo)(DataProvider.Instance().GetLog(LogId))
        End Function

        ''' <summary>The newest MaxRecords rows of the entry; -1 for all.</summary>
        Public Shared Function GetLogsByEntry(ByVal EntryId As Integer, ByVal MaxRecords As Integer) As List(Of LogInfo)
            ' Each row is read through Fill, and no rows give an empty list.
            Return CBO.FillCollection(Of LogInfo)(DataProvider.Instance().GetLogsByEntry(EntryId, MaxRecords))
        End Function

        ''' <summary>Hands the log of one entry over to another, e.g. when a version replaces it.</summary>
        Public Shared Sub MoveLog(ByVal OldEntryId As Integer, ByVal NewEntryId As Integer)
            DataProvider.Instance().MoveLog(OldEntryId, NewEntryId)
        End Sub

    End Class

End Namespace
