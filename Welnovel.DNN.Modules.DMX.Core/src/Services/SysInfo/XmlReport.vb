' Builds a system information report as an XML document: the constructor streams elements into a
' StringBuilder through one XmlWriter under a Report root, then parses the finished text into
' itself with LoadXml. InfoSettings flags choose which optional sections are written: server, host
' settings, config files, usage tables, file system, logs and host login. The DMX section and the
' module producer pass run on every call. Section bodies come from helpers on Common and from data
' provider readers, and modules whose business controller implements ISysInfoProducer append their
' own XML at the end.
Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Data
Imports DotNetNuke.Common.Globals
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports System.Xml

Namespace Services.SysInfo

    ''' <summary>
    ''' Deriving from XmlDocument lets a caller use the finished report directly as a DOM once the
    ''' constructor returns.
    ''' </summary>
    Public Class XmlReport
        Inherits XmlDocument

        Private _root As XmlNode

        Public Sub New(ByVal settings As InfoSettings)
            Dim sb = New StringBuilder()
            Dim xws As New XmlWriterSettings()
            Using writer As XmlWriter = XmlWriter.Create(sb, xws)
                writer.WriteStartDocument()
                writer.WriteStartElement("Report")
                ' The Created timestamp is converted to UTC and formatted with the "u" pattern, a
                ' sortable form ending in Z.
                writer.WriteAttributeString("Created", Now.ToUniversalTime().ToString("u"))
                'server info
                If settings.ServerInfo Then
                    Common.AddServer(writer)
                End If
                If settings.HostInfo Then
                    Common.AddHostSettings(writer)
                End If
                'config
                If settings.Configs Then
                    Common.AddXmlFile(writer, "Compression", ApplicationMapPath & "/Compression.config")
                    ' The pattern matches, case-insensitively, the text after validationkey=",
                    ' decryptionkey=", a sitesqlserver key's value=" or connectionstring=", up to
                    ' the next quote. The last argument replaces each such value with asterisks
                    ' before the file is added.
                    Common.AddXmlFile(writer, "WebConfig", ApplicationMapPath & "/web.config",
                                               "(?i)(?<=validationkey=""|decryptionkey=""|key=""sitesqlserver"" value=""|connectionstring="")[^""]+(?-i)", "*******")
                End If
                If settings.GeneralUsage Then
                    Common.AddDataReader(writer, "DatabaseUsage", "Table", DataProvider.Instance().DatabaseUsage())
                    Common.AddDataReader(writer, "InstalledModules", "Module", DotNetNuke.Data.DataProvider.Instance().GetDesktopModules)
                    'module usage and localization
                    Common.AddDataReader(writer, "ModuleUsage", "Module", DataProvider.Instance().GetModuleUsageList)
                    Common.AddDataReader(writer, "Portals", "Portal", DataProvider.Instance().GetPortalDetails())
                End If
                If settings.FileSystem Then
                    ' FileSystem wraps the bin listing and each portal's DMX folder listing; the
                    ' two Boolean flags passed to AddFileSystemDetails are reversed between the
                    ' bin folder and the portal folders.
                    writer.WriteStartElement("FileSystem")
                    Common.AddFileSystemDetails(writer, ApplicationMapPath & "/bin", True, False)
                    For Each objPortal As PortalInfo In (New PortalController()).GetPortals()
                        ' Only portals whose home directory starts with "portals/", in any case,
                        ' have their DMX folder listed, as a path under the application root.
                        If objPortal.HomeDirectory.ToLower.StartsWith("portals/") Then
                            Common.AddFileSystemDetails(writer, ApplicationMapPath & "/" & objPortal.HomeDirectory & "/DMX", False, True)
                        End If
                    Next

                    writer.WriteEndElement()
                End If

                If settings.EventLog Then
                    'event log
                    Common.AddEventLog(writer)
                    Common.AddScheduleLog(writer)
                End If

                ' The DMX section is written whatever the settings flags say: host settings,
                ' license, installations, then one Portal element per portal.
                writer.WriteStartElement("DMX")
                Global.Welnovel.DNN.Modules.DMX.Common.Settings.HostSettings.GetHostSettings().WriteXml(writer)
                Licensing.License.GetLicense.WriteXml(writer)

                'installations
                Common.AddDataReader(writer, "DMXInfo", "Portal", DataProvider.Instance().DMXInfo())
                'portals
                For Each objPortal As PortalInfo In (New PortalController()).GetPortals()
                    writer.WriteStartElement("Portal")
                    writer.WriteAttributeString("Id", objPortal.PortalID.ToString())
                    Global.Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings.GetPortalSettings(objPortal.PortalID).WriteXml(writer)

                    'some more portal level stuff
                    Common.AddDataReader(writer, "Extensions", "Extension", DataProvider.Instance.GetExtensionsByPortal(objPortal.PortalID))
                    Common.AddDataReader(writer, "Permissions", "Permission", DataProvider.Instance.GetPermissionPermissions(objPortal.PortalID))
                    Common.AddDataReader(writer, "LogTypes", "LogType", DataProvider.Instance.GetLogTypes(objPortal.PortalID))
                    'modules
                    Using dr As IDataReader = DataProvider.Instance().GetModuleInstancesByDefinition(objPortal.PortalID, "Welnovel\DMX")
                        While dr.Read
                            writer.WriteStartElement("Module")
                            Dim module_Id As Integer = CInt(dr("ModuleId"))
                            writer.WriteAttributeString("Id", module_Id.ToString())
                            Global.Welnovel.DNN.Modules.DMX.Common.Settings.ModuleSettings.GetModuleSettings(module_Id).WriteXml(writer)
                            writer.WriteEndElement()
                        End While
                    End Using
                    ' Closes the Portal element opened above, after all of its modules.
                    writer.WriteEndElement()
                Next
                ' Closes the DMX element.
                writer.WriteEndElement()

                If settings.HostCreated Then
                    writer.WriteStartElement("HostLogin")
                    ' Until uses the same "u" pattern as Created; the password and URL are written
                    ' exactly as the settings hold them.
                    writer.WriteElementString("Until", settings.HostExpires.ToString("u"))
                    writer.WriteElementString("HostPassword", settings.HostPassword)
                    writer.WriteElementString("Url", settings.Url)
                    writer.WriteEndElement()
                End If

                ' Every desktop module is scanned regardless of the settings flags; those with an
                ' empty BusinessControllerClass are passed over.
                For Each desktopModule As DesktopModuleInfo In DesktopModuleController.GetDesktopModules(Null.NullInteger).Values
                    If desktopModule.BusinessControllerClass <> "" Then
                        ' Any failure while creating a module's business controller or running its
                        ' ProduceInfo is logged. That module is skipped and the report goes on.
                        Try
                            Dim controller As Object = DotNetNuke.Framework.Reflection.CreateObject(desktopModule.BusinessControllerClass, "")
                            If TypeOf controller Is ISysInfoProducer Then
                                Dim producerSb As New StringBuilder()
                                Dim producerXws As New XmlWriterSettings()
                                ' Fragment conformance lets a producer write several top-level
                                ' elements, or none, without the writer demanding a single root.
                                producerXws.ConformanceLevel = ConformanceLevel.Fragment
                                Using producerWriter As XmlWriter = XmlWriter.Create(producerSb, producerXws)
                                    CType(controller, ISysInfoProducer).ProduceInfo(producerWriter)
                                End Using
                                ' WriteRaw copies the producer's text into the report unchanged,
                                ' as children of Report, so that text must be well-formed on its
                                ' own for the later LoadXml to succeed.
                                writer.WriteRaw(producerSb.ToString())
                            End If
                        Catch ex As Exception
                            DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
                        End Try
                    End If
                Next
            End Using
            ' Parsing runs after the Using block, so the writer has been disposed and all of its
            ' output is already in sb.
            Me.LoadXml(sb.ToString)
        End Sub
    End Class
End Namespace
