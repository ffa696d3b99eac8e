Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports DotNetNuke.Entities.Users
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Common.Settings

Namespace Services.SysInfo

    ''' <summary>What a system report contains, and the support login it announces.</summary>
    Public Class InfoSettings
        Public Property ServerInfo As Boolean = True
        Public Property HostInfo As Boolean = True
        Public Property Configs As Boolean = True
        Public Property GeneralUsage As Boolean = True
        Public Property FileSystem As Boolean = True
        Public Property EventLog As Boolean = True
        ''' <summary>
        ''' These defaults are computed when an InfoSettings is created, so the event window covers
        ''' the seven days before that moment. AddEventLog compares only the date parts, so the
        ''' window is whole days.
        ''' </summary>
        Public Property EventsStart As DateTime = Now.AddDays(-7)
        Public Property EventsEnd As DateTime = Now
        ''' <summary>
        ''' AddEventLog checks this cap before writing each event, so a value of 0 or less writes an
        ''' empty EventLog element.
        ''' </summary>
        Public Property MaxEvents As Integer = 500
        Public Property HostCreated As Boolean = False
        Public Property HostExpires As DateTime = Now
        Public Property HostPassword As String = ""

        ''' <summary>The address of the site the report comes from.</summary>
        Public ReadOnly Property Url As String
            Get
                ' Without an HttpContext, for example on a background thread, there is no request
                ' to resolve against, so the application path is returned instead of a full server
                ' URL.
                If System.Web.HttpContext.Current Is Nothing Then Return DotNetNuke.Common.Globals.ApplicationPath
                Return Welnovel.DNN.Modules.DMX.Common.Urls.ResolveServerUrl("~/")
            End Get
        End Property
    End Class

    ''' <summary>A module that adds its own part to the system report.</summary>
    Public Interface ISysInfoProducer
        Sub ProduceInfo(ByVal writer As XmlWriter)
    End Interface

    ''' <summary>Building the system report for support, and the temporary support host login.</summary>
    Public Class Common

        ''' <summary>
        ''' CreateHostLogin and CheckHostExpiry both look up the account by this name at portal -1,
        ''' which is the host level. Renaming it would leave an existing account that neither method
        ''' can find.
        ''' </summary>
        Private Const SupportUserName As String = "DMXSupport"
        ''' <summary>
        ''' AddEventLog reads its date window and cap only from this shared field. Every request
        ''' therefore sees the settings stored by the last CreateAndSaveReport, or the defaults if
        ''' none has run.
        ''' </summary>
        Private Shared _eventSettings As New InfoSettings

        ''' <summary>Where CreateAndSaveReport leaves the zipped report.</summary>
        Public Shared ReadOnly Property GetReportMapPath As String
            Get
                ' The file name is fixed, so each report replaces the previous one in the
                ' host-level temporary folder.
                Return Welnovel.DNN.Modules.DMX.Common.Paths.GetMappedPath(Welnovel.DNN.Modules.DMX.Common.Paths.PathTypes.TemporaryFiles, -1) & "SysInfo.zip"
            End Get
        End Property

        Public Shared Sub CreateAndSaveReport(ByVal settings As InfoSettings)
            ' This must be assigned before the report is built, so that AddEventLog uses this
            ' call's window and cap rather than those of an earlier call.
            _eventSettings = settings
            Dim report As New XmlReport(settings)
            If File.Exists(GetReportMapPath) Then File.Delete(GetReportMapPath)
            ' The entry stream must be closed before the archive. Disposing the archive writes the
            ' zip directory and closes the file stream opened by File.Create.
            Using zip As New ZipArchive(File.Create(GetReportMapPath), ZipArchiveMode.Create)
                Using s As Stream = zip.CreateEntry("SysInfo.xml").Open()
                    report.Save(s)
                End Using
            End Using
        End Sub

        Public Shared Sub AddServer(ByVal writer As XmlWriter)
            writer.WriteStartElement("Server")
            writer.WriteElementString("MachineName", Environment.MachineName)
            writer.WriteElementString("OSVersion", Environment.OSVersion.ToString)
            writer.WriteElementString("Framework", Environment.Version.ToString)
            writer.WriteElementString("Processors", Environment.ProcessorCount.ToString)
            writer.WriteElementString("ApplicationMapPath", DotNetNuke.Common.Globals.ApplicationMapPath)
            ' The "u" pattern writes the time as sortable universal time, with a trailing Z.
            writer.WriteElementString("ServerTime", Now.ToUniversalTime().ToString("u"))
            writer.WriteEndElement()
        End Sub

        ''' <summary>The host settings, without passwords.</summary>
        Public Shared Sub AddHostSettings(ByVal writer As XmlWriter)
            writer.WriteStartElement("HostSettings")
            For Each setting As KeyValuePair(Of String, String) In DotNetNuke.Entities.Controllers.HostController.Instance.GetSettingsDictionary()
                ' The test is a case-insensitive substring match. Any key containing "password",
                ' such as "SMTPPassword", is left out, and all other values are written as they
                ' are.
                If Not setting.Key.ToLower.Contains("password") Then
                    writer.WriteStartElement("Setting")
                    writer.WriteAttributeString("Key", setting.Key)
                    ' A null value becomes an empty Setting element rather than a missing one.
                    writer.WriteString(If(setting.Value, ""))
                    writer.WriteEndElement()
                End If
            Next
            writer.WriteEndElement()
        End Sub

        Public Shared Sub AddXmlFile(ByVal writer As XmlWriter, ByVal elementName As String, ByVal fileName As String)
            ' Passing no pattern makes the full overload skip the replacement and copy the file
            ' text unchanged.
            AddXmlFile(writer, elementName, fileName, Nothing, Nothing)
        End Sub

        ''' <summary>The text of the file, with every match of the pattern replaced, e.g. to hide keys.</summary>
        Public Shared Sub AddXmlFile(ByVal writer As XmlWriter, ByVal elementName As String, ByVal fileName As String, ByVal pattern As String, ByVal replacement As String)
            ' A missing file writes nothing at all, not even an empty element.
            If Not File.Exists(fileName) Then Exit Sub
            Dim content As String = File.ReadAllText(fileName)
            ' The pattern is a .NET regular expression, so the replacement can use group
            ' references such as $1.
            If Not String.IsNullOrEmpty(pattern) Then content = Regex.Replace(content, pattern, replacement)
            writer.WriteStartElement(elementName)
            writer.WriteCData(content)
            writer.WriteEndElement()
        End Sub

        ''' <summary>One rowElement per row, holding one element per column; the reader is closed.</summary>
        Public Shared Sub AddDataReader(ByVal writer As XmlWriter, ByVal elementName As String, ByVal rowElement As String, ByVal dr As IDataReader)
            writer.WriteStartElement(elementName)
            ' The Using disposes the reader even if writing throws. The caller must not use the
            ' reader after passing it in.
            Using dr
                While dr.Read
                    writer.WriteStartElement(rowElement)
                    For i As Integer = 0 To dr.FieldCount - 1
                        ' Column names are encoded into valid element names, so "Log Type" becomes
                        ' "Log_x0020_Type". A DBNull value becomes an empty element.
                        writer.WriteElementString(XmlConvert.EncodeLocalName(dr.GetName(i)), If(dr.IsDBNull(i), "", Convert.ToString(dr.GetValue(i))))
                    Next
                    writer.WriteEndElement()
                End While
            End Using
            writer.WriteEndElement()
        End Sub

        ''' <summary>The folder with its size; its files when listFiles, its subfolders when recursive.</summary>
        Public Shared Sub AddFileSystemDetails(ByVal writer As XmlWriter, ByVal folder As String, ByVal listFiles As Boolean, ByVal recursive As Boolean)
            Dim di As New DirectoryInfo(folder)
            ' A missing folder writes nothing.
            If Not di.Exists Then Exit Sub
            writer.WriteStartElement("Folder")
            writer.WriteAttributeString("Path", di.FullName)
            Dim files As FileInfo() = di.GetFiles()
            writer.WriteAttributeString("Files", files.Length.ToString)
            ' Size counts only the files directly in this folder, not its subfolders. An empty
            ' folder gives 0.
            writer.WriteAttributeString("Size", files.Sum(Function(f) f.Length).ToString)
            If listFiles Then
                For Each f As FileInfo In files
                    writer.WriteStartElement("File")
                    writer.WriteAttributeString("Name", f.Name)
                    writer.WriteAttributeString("Size", f.Length.ToString)
                    writer.WriteAttributeString("Modified", f.LastWriteTimeUtc.ToString("u"))
                    ' Files without a version resource return an empty or null FileVersion, and
                    ' those files get no Version attribute.
                    Dim version As String = Diagnostics.FileVersionInfo.GetVersionInfo(f.FullName).FileVersion
                    If Not String.IsNullOrEmpty(version) Then writer.WriteAttributeString("Version", version)
                    writer.WriteEndElement()
                Next
            End If
            If recursive Then
                For Each subFolder As DirectoryInfo In di.GetDirectories()
                    ' Each subfolder's Folder element is nested inside this one, because this
                    ' element is only closed after the loop.
                    AddFileSystemDetails(writer, subFolder.FullName, listFiles, recursive)
                Next
            End If
            writer.WriteEndElement()
        End Sub

        ''' <summary>The host's event log from the report's EventsStart day to its EventsEnd day, at most MaxEvents rows.</summary>
        Public Shared Sub AddEventLog(ByVal writer As XmlWriter)
            ' The whole event log is loaded into memory first. Date filtering and the cap are then
            ' applied row by row.
            Dim events As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetEventLog())
            writer.WriteStartElement("EventLog")
            Dim count As Integer = 0
            For Each row As DataRow In events.Rows
                Dim created As DateTime
                ' Rows are filtered by date only when LogCreateDate exists and parses in the
                ' current culture. Other rows are always kept and still count toward the cap.
                If events.Columns.Contains("LogCreateDate") AndAlso DateTime.TryParse(Convert.ToString(row("LogCreateDate")), created) Then
                    ' Both ends are inclusive by day. With a window from day 1 to day 8, an event
                    ' at 23:59 on day 8 is still written.
                    If created.Date < _eventSettings.EventsStart.Date OrElse created.Date > _eventSettings.EventsEnd.Date Then Continue For
                End If
                ' The cap is tested before counting, so with a cap of 500, rows 1 to 500 are
                ' written and the loop stops at the 501st qualifying row.
                If count >= _eventSettings.MaxEvents Then Exit For
                count += 1
                writer.WriteStartElement("Event")
                For Each column As DataColumn In events.Columns
                    ' Every column of the table is written. Convert.ToString turns DBNull into an
                    ' empty string.
                    writer.WriteElementString(XmlConvert.EncodeLocalName(column.ColumnName), Convert.ToString(row(column)))
                Next
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
        End Sub

        Public Shared Sub AddScheduleLog(ByVal writer As XmlWriter)
            ' This writes two sibling elements. AddDataReader closes each reader after its rows
            ' are written.
            AddDataReader(writer, "Schedule", "Item", DataProvider.Instance().GetSchedule())
            AddDataReader(writer, "ScheduleHistory", "Item", DataProvider.Instance().GetScheduleHistory())
        End Sub

        ''' <summary>
        ''' Creates (or renews) the support host account valid until the given date and returns
        ''' its new random password.
        ''' </summary>
        Public Shared Function CreateHostLogin(ByVal Until As DateTime) As String
            Dim password As String = Welnovel.DNN.Modules.DMX.Common.Globals.RandomString(12, 16) & Welnovel.DNN.Modules.DMX.Common.Globals.RandomNumber(10, 99).ToString
            Dim user As UserInfo = UserController.GetUserByName(-1, SupportUserName)
            ' Any earlier account under the support name is deleted first, so each call leaves one
            ' account with the new password.
            If user IsNot Nothing Then UserController.DeleteUser(user, False, False)
            user = New UserInfo()
            With user
                ' A user at portal -1 with IsSuperUser set is a host account, not a portal user.
                .PortalID = -1
                .Username = SupportUserName
                .DisplayName = "DMX Support"
                .FirstName = "DMX"
                .LastName = "Support"
                .Email = "support@vendor.example"
                .IsSuperUser = True
                .Membership.Password = password
                .Membership.Approved = True
            End With
            ' If creation fails, the method returns an empty string and leaves the expiry
            ' unchanged. Any earlier account has already been deleted by then.
            If UserController.CreateUser(user) <> DotNetNuke.Security.Membership.UserCreateStatus.Success Then Return ""
            Dim host As HostSettings = HostSettings.GetHostSettings()
            ' The expiry is a single host-wide setting. CheckHostExpiry reads it, and it is shared
            ' with anything else that uses HostExpires.
            host.HostExpires = Until
            host.UpdateSettings()
            Return password
        End Function

        ''' <summary>Removes the support host account once its time has run out.</summary>
        Public Shared Sub CheckHostExpiry(ByVal msg As StringBuilder)
            ' The account stays until HostExpires is reached. Until then, nothing is deleted and
            ' no message is added.
            If HostSettings.GetHostSettings().HostExpires > Now Then Exit Sub
            Dim user As UserInfo = UserController.GetUserByName(-1, SupportUserName)
            If user Is Nothing Then Exit Sub
            UserController.DeleteUser(user, False, False)
            ' A message is appended only when an account was actually removed.
            msg.AppendLine("Removed the expired support host login")
        End Sub

    End Class

End Namespace
