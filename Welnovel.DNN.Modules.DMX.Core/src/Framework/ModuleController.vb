' Builds the XML document that describes a menu request and provides the module's upgrade, script
' and import/export hooks for DotNetNuke. CurrentRequest captures portal, user, locale and object
' identifiers when it is constructed. It assembles its XML lazily on the first read of Xml,
' pulling entry data, clipboard contents and menu resources from other controllers.
' ModuleController runs version-specific migration steps in UpgradeModule and then resets the
' menus of each portal returned by GetDMXPortals; Upgrade does the same reset after an optional
' folder cleanup. RunCode dispatches administrative commands by name, and export/import delegate
' to the serializer.
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Services.Logging

Imports Welnovel.DNN.Modules.DMX.UI

Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Exceptions

Imports System.Web
Imports System.Xml
Imports System.IO
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Scripts
Imports DotNetNuke.Entities.Portals
Imports System.Text

Namespace Framework
''' <summary>
''' The XML is built once and cached in _xml, so changes to AdditionalXml or ObjectList made after
''' the first read of Xml do not appear in it.
''' </summary>
Public Class CurrentRequest
	Private _xml As String = Nothing
	Private _portalId As Integer = -1
	Private _userId As Integer = -1
	Private _isDocAdmin As Boolean = False
	Private _parentId As String = Nothing
	Private _rawObjectList As String = Nothing
	Private _locale As String = "en-US"
	Private _IsContextMenu As Boolean = False
	Private _webDAVEnabled As Boolean = False
	Private _moduleBase As UI.ModuleBase
	''' <summary>
	''' objects(0) is required and becomes the parent id, so an empty ParamArray throws
	''' IndexOutOfRangeException. objects(1), if given, is a comma-separated list that is kept raw
	''' for the ObjectList attribute and also split into ObjectList; any further elements are
	''' ignored.
	''' </summary>
	Public Sub New(ByVal PortalId As Integer, ModuleBase As ModuleBase, ByVal CurrentUser As Welnovel.DNN.Modules.DMX.Security.DMXUser, ByVal Locale As String, ByVal IsContextMenu As Boolean, ByVal AdditionalXml As String, ByVal ParamArray objects() As String)
		_portalId = PortalId
		_userId = CurrentUser.UserID
		_isDocAdmin = CurrentUser.IsDocAdmin
		_locale = Locale
		_IsContextMenu = IsContextMenu
		Me.AdditionalXml = AdditionalXml
		_parentId = objects(0)
		If objects.Length > 1 Then
			_rawObjectList = objects(1)
			' For example, "ent5,ent7" becomes the list {"ent5", "ent7"}, while _rawObjectList
			' keeps "ent5,ent7".
			Me.ObjectList = objects(1).Split(","c).ToList()

		End If
		_webDAVEnabled = CurrentUser.CanUseWebDAV
		Me._moduleBase = ModuleBase
	End Sub
	Public ReadOnly Property Xml() As String
		Get
			' Generation is deferred to the first read, so the constructor does no database or
			' HttpContext work.
			If _xml Is Nothing Then GenerateXml()
			Return _xml
		End Get
	End Property

	Public Property AdditionalXml As String = Nothing

	Public Property ObjectList As List(Of String) = Nothing

	''' <summary>
	''' Requires HttpContext.Current and _moduleBase to be set. Child content is appended in a fixed
	''' order: additional XML, object entries, parent collection, clipboard, then menu resources.
	''' </summary>
	Private Sub GenerateXml()
		Dim result As New System.Text.StringBuilder
		result.Append("<Request")
		Common.Globals.AddAttribute(result, "ParentId", _parentId, False)
		' An empty value is written when no list was passed, so the ObjectList attribute is
		' present in every request.
		If _rawObjectList Is Nothing Then
			Common.Globals.AddAttribute(result, "ObjectList", "", False)
		Else
			Common.Globals.AddAttribute(result, "ObjectList", _rawObjectList, False)
		End If
		Common.Globals.AddAttribute(result, "Locale", _locale, False)
		Common.Globals.AddAttribute(result, "PortalId", _portalId.ToString, False)
		Common.Globals.AddAttribute(result, "UserId", _userId.ToString, False)
		Common.Globals.AddAttribute(result, "IsContextMenu", _IsContextMenu.ToString, False)
		Common.Globals.AddAttribute(result, "IsEditable", _moduleBase.IsEditable.ToString, False)


		Dim BrowserBrand As String = HttpContext.Current.Request.Browser.Browser
		Dim BrowserVersion As String = HttpContext.Current.Request.Browser.Version

		' When the brand is not reported as IE, the user agent is checked for a Trident token. A
		' match reports IE with the Trident version, so "Trident/7.0" yields version "7.0". A null
		' user agent is treated as empty and does not match.
		If BrowserBrand <> "IE" Then
			'We do some extra IE detection
			Dim isIE11 = System.Text.RegularExpressions.Regex.Match(If(HttpContext.Current.Request.UserAgent, ""), "Trident\/(\d+\.\d+)")
			If isIE11.Success Then
				BrowserBrand = "IE"
				BrowserVersion = isIE11.Groups.Item(1).Value

			End If

		End If

		Common.Globals.AddAttribute(result, "Browser", BrowserBrand, False)
		Common.Globals.AddAttribute(result, "BrowserVersion", BrowserVersion, False)

		' Closes the opening tag; everything appended after this line is child content of Request.
		result.Append(">")


		'throw in additional xml that may be required for a particular menu call
		result.Append(Me.AdditionalXml)

		If ObjectList IsNot Nothing AndAlso ObjectList.Count <> 0 Then

			If ObjectList.Count > 1 Then

				' Each id loses its first three characters and gets a trailing semicolon, so
				' {"ent5", "ent7"} gives "5;7;".
				Dim sObjects As String = ""
				For Each o In ObjectList
					sObjects = sObjects & Mid(o, 4) & ";"
				Next
				' Only the prefix of the first element decides whether list XML is requested; if
				' it lacks "ent", nothing is appended for the whole list.
				If ObjectList(0).StartsWith("ent") Then
					result.Append(EntriesController.GetEntryListXml(sObjects, _portalId, _webDAVEnabled, _userId, _locale))
				End If

			Else

				If ObjectList(0).StartsWith("ent") Then
					' Integer.Parse on the text after the prefix throws FormatException for
					' non-numeric ids, and that exception surfaces from the Xml property.
					result.Append(EntriesController.GetEntryXml(Integer.Parse(Mid(ObjectList(0), 4)), _portalId, _webDAVEnabled, _userId, _locale))
				End If

			End If

		End If

		' The "ent0" parent gets a synthesized root collection entry instead of a database lookup.
		' It always carries VIEW permission and carries ADD only for document admins.
		If _parentId = "ent0" Then
			'try, is portal admin or DocumentAdmin
			result.Append("<Collection><Entry CollectionId=""-1"" Deleted=""0"" Entry="""" EntryId=""0"" EntryType=""Collection"" FileSize=""0"" LastVersionId=""0"" PortalId="""" Owner=""-20"" Version=""1"" IsLocked=""0"">")
			result.Append("<Permission PermissionKey=""" & DefaultPermissionTypes.VIEW & """/>")
			If _isDocAdmin Then
				result.Append("<Permission PermissionKey=""" & DefaultPermissionTypes.ADD & """/>")
			End If
			result.Append("</Entry></Collection>")
		ElseIf _parentId.StartsWith("ent") Then
			result.Append("<Collection>")

			result.Append(EntriesController.GetEntryXml(Integer.Parse(Mid(_parentId, 4)), _portalId, _webDAVEnabled, _userId, _locale))
			result.Append("</Collection>")
		End If
		' The clipboard is looked up per portal and is written only when it holds something; its
		' content is rendered for the current user and locale.
		Dim clipBrd = Common.ClipBoard.GetClipBoard(_portalId)
		If Not clipBrd.IsEmpty Then
			result.Append("<ClipBoard>")
			result.Append(clipBrd.ToXml(_userId, _locale, _webDAVEnabled))
			result.Append("</ClipBoard>")

		End If

		result.Append(UI.MenuController.MenuResources(_portalId, _locale))

		result.Append("</Request>")
		_xml = result.ToString

		' With host debug enabled, each generated request overwrites the same file in the
		' temporary files folder.
		If Common.Settings.HostSettings.GetHostSettings.Debug Then
			Common.Globals.SaveTextToFile(Common.Paths.GetMappedPath(Common.Paths.PathTypes.TemporaryFiles) & "LastRequestedMenu.Xml", _xml)

		End If
	End Sub

End Class
''' <summary>
''' The DotNetNuke business controller that implements the upgrade, portability and script
''' interfaces.
''' </summary>
Public Class ModuleController
	Implements IUpgradeable
	Implements IPortable
	Implements IRunScript
	''' <summary>
	''' Runs the data provider upgrade for the given version, then any version-specific steps, then
	''' the menu reset. Any exception skips the remaining steps and is reported in the returned
	''' text, so an empty string means every step succeeded.
	''' </summary>
	Public Function UpgradeModule(ByVal version As String) As String Implements IUpgradeable.UpgradeModule
		Dim sRes As String = ""
		Try
			Data.DataProvider.Instance().Upgrade(version)

			Select Case version
				Case "04.00.00"
					LoggingController.LogMessage(SimpleLogger.Level.Info, "Upgrading 04.00.00")
					Common.Configuration.AddItemsToConfig()
				Case "05.00.00"
					LoggingController.LogMessage(SimpleLogger.Level.Info, "Upgrading 05.00.00")
					Common.Configuration.AddItemsToConfig()
				Case "05.01.00"
					LoggingController.LogMessage(SimpleLogger.Level.Info, "Upgrading 05.01.00")
					Common.Configuration.RenameWelnovelCAConfigComponents()
					'Cleanup by deleting dll
					Try
						' A failed delete is only logged, so the upgrade for this version still
						' completes.
						File.Delete(System.IO.Path.Combine(Globals.ApplicationMapPath, "bin\Welnovel.ComponentArt.Web.UI.dll"))
					Catch ex As Exception
						Exceptions.LogException(New Exception("Cannot delete bin\Welnovel.ComponentArt.Web.UI.dll. You must do this yourself if it's still there.", ex))
					End Try
				Case "05.02.00"
					LoggingController.LogMessage(SimpleLogger.Level.Info, "Upgrading 05.02.00")
					'new version of thumbnailer does not require legacy files to be converted
					'so take legacy files and put them in the appropriate folder
					For Each pf As PortalInfo In New PortalController().GetPortals()
						Dim templatesFolder = Common.Paths.GetMappedPath(Common.Paths.PathTypes.ViewTemplates, pf.PortalID)
						For Each oldFile In Directory.GetFiles(templatesFolder)
							Dim fileName = Path.GetFileName(oldFile)
							Try
								' Template files are expected to be named "<size>-<name>":
								' "32-folder.png" moves to the "32" subfolder as "folder.png". A
								' name without a hyphen makes Left throw, and a non-numeric prefix
								' leaves the file in place.
								Dim iconSize As String = Left(fileName, fileName.IndexOf("-"c))
								If IsNumeric(iconSize) Then
									Dim iconSizePath = IO.Path.Combine(templatesFolder, iconSize)
									If Not Directory.Exists(iconSizePath) Then
										Directory.CreateDirectory(iconSizePath)
									End If
									' File.Move throws if the target already exists; the empty
									' Catch below leaves such files where they are and continues
									' with the next one.
									File.Move(oldFile, iconSizePath & "\" & Mid(fileName, fileName.IndexOf("-"c) + 2))
								End If

							Catch ex As Exception
							End Try
						Next
					Next

				Case "05.02.02"
					LoggingController.LogMessage(SimpleLogger.Level.Info, "Upgrading 05.02.02")
					Common.Configuration.RepairWebDAV()
					Common.Configuration.AddItemsToConfig()
				Case "05.02.03"
					LoggingController.LogMessage(SimpleLogger.Level.Info, "Upgrading 05.02.03")
					Common.Configuration.RenameWelnovelRadUpload()
				Case "05.03.00"
					LoggingController.LogMessage(SimpleLogger.Level.Info, "Upgrading 05.03.00")
					' Host-wide settings files are migrated with portal id -1, while per-portal
					' files below use the portal's own id.
					Common.Settings.SettingsController.MigrateSettingsFile(Path.Combine(Globals.HostMapPath, "DMXHostSettings.Config"), -1)
					Common.Settings.SettingsController.MigrateSettingsFile(Path.Combine(Globals.HostMapPath, "DMXLicense.Config"), -1)
					For Each portal As PortalInfo In New PortalController().GetPortals()
						Dim DNNHomeDirectory As String = portal.HomeDirectory
						' Builds the physical path of the portal home directory by converting its
						' forward slashes for Path.Combine.
						Dim homeDirectoryPath = Path.Combine(Globals.ApplicationMapPath, DNNHomeDirectory.Replace("/", "\"))
						If Not DNNHomeDirectory.StartsWith("~/") Then DNNHomeDirectory = "~/" & DNNHomeDirectory
						Common.Settings.SettingsController.MigrateSettingsFile(Path.Combine(homeDirectoryPath, "DMX.Config"), portal.PortalID)
						UI.Utilities.UpgradeTemplateSprites(Common.Paths.GetMappedPath(Common.Paths.PathTypes.ViewTemplates, portal.PortalID))
					Next
				Case "05.03.01"
					For Each portal As PortalInfo In New PortalController().GetPortals()
						UI.Utilities.UpgradeTemplateSprites(Common.Paths.GetMappedPath(Common.Paths.PathTypes.ViewTemplates, portal.PortalID))
					Next

				Case "05.03.02"
					Common.Configuration.RenameWelnovelRadUploadAspx()
				Case "05.03.06"
					Common.Configuration.RemoveRunTime2Dependencies()
				Case "06.00.00"
					For Each portal As PortalInfo In New PortalController().GetPortals()
						Services.Templating.TemplateController.UpgradeTemplates5To6(portal.PortalID)
						' Converts the semicolon-separated role ids in the "WebDAVPermissions"
						' setting into application permissions. For "3;7;", roles 3 and 7 are
						' stored and the trailing empty entry is skipped. Portals without the
						' WEBDAV permission are skipped.
						Dim WebDAVPermission = Security.Permissions.PermissionsController.GetPermission("WEBDAV", portal.PortalID)
						If WebDAVPermission IsNot Nothing Then 'somehow some DMX instances do not have this permission
							Using dr = Data.DataProvider.Instance.GetSettings(portal.PortalID)
								While dr.Read
									If CStr(dr("SettingName")) = "WebDAVPermissions" Then
										Dim WebDAVRoleIds = Common.Globals.GetAString(dr("SettingValue")).Split(";"c)
										For Each roleId As String In WebDAVRoleIds
											If Not roleId = "" AndAlso IsNumeric(roleId) Then
												Dim roleNumber As Integer
												Try
													roleNumber = Integer.Parse(roleId)
													Dim ApplPermInfo As New Security.ApplicationPermissions.ApplicationPermissionInfo() With {.PermissionId = WebDAVPermission.PermissionId, .RoleId = roleNumber}
													Security.ApplicationPermissions.ApplicationPermissionsController.SetApplicationPermission(ApplPermInfo)
												Catch ex As Exception
													' A role that cannot be stored is logged, and the
													' remaining roles are still processed.
													Exceptions.LogException(New Exception("Cannot store the WebDAV permission for role " & roleId & " in portal " & portal.PortalID.ToString & ". You must set it yourself.", ex))

												End Try

											End If
										Next
										' Only the first matching setting row is used.
										Exit While
									End If
								End While
							End Using

						End If

					Next
					' web.config is loaded, edited and saved once, after all portals have been
					' processed.
					Dim cfg As XmlDocument = DotNetNuke.Common.Utilities.Config.Load()

					Common.WebConfig.AddWebDAVRemoveIIS7(cfg)

					DotNetNuke.Common.Utilities.Config.Save(cfg)

			End Select

			' Runs for every version, including those without a matching Case, so menus are
			' rebuilt after each upgrade step.
			For Each portalId In GetDMXPortals()
				UI.MenuController.ResetMenus(portalId)
			Next
		Catch ex As Exception
			sRes &= "Error: " & ex.Message & vbCrLf
			Try
				Exceptions.LogException(ex)
			Catch
			End Try
		End Try
		Return sRes
	End Function


	Public Shared Sub Upgrade(ByVal fromVersion As String)
		' This is a string comparison, which orders zero-padded versions correctly: "06.01.04"
		' sorts before "06.01.05".
		If fromVersion < "06.01.05" Then
			'per v6.2.0 documentation folder no longer comes with the DMX folder
			Try
				' The delete is recursive; a missing folder or a locked file raises an exception,
				' which is ignored.
				Directory.Delete(Globals.ApplicationMapPath & "\DesktopModules\Welnovel\DMX\Documentation", True)
			Catch ex As Exception
			End Try
		End If
		For Each portalId In GetDMXPortals()
			UI.MenuController.ResetMenus(portalId)
		Next
	End Sub

	''' <summary>
	''' Dispatches on the lowercased Command parameter, and unknown commands do nothing. A missing
	''' Command makes ToLower throw, and that exception is caught and logged like any other failure.
	''' </summary>
	Public Sub RunCode(ByRef portalSettings As PortalSettings, ByRef output As HttpResponse, ByVal parameters As System.Collections.Specialized.NameValueCollection) Implements IRunScript.RunCode
		Try
			Select Case parameters("Command").ToLower.ToLower
				Case "installconfig"
					UI.Utilities.WriteFeedbackLine(output, 1, "Installing WebDAV and Upload component to web.config")
					Common.Configuration.AddItemsToConfig()

				Case "uninstallconfig"
					UI.Utilities.WriteFeedbackLine(output, 1, "Removing all Welnovel references from web.config")
					Common.Configuration.RemoveAllWelnovelHandlersAndModules()

				Case "rundataupgrade"
					Dim version As String = parameters("Version").ToLower

					UI.Utilities.WriteFeedbackLine(output, 1, "Running data upgrade procedure for DMX " & version)
					Data.DataProvider.Instance().Upgrade(version, output)

				Case "reinstallconfig"
					UI.Utilities.WriteFeedbackLine(output, 1, "Removing all Welnovel references from web.config")
					' Existing references are removed before the items are added back, so the
					' install starts from a config without them.
					Common.Configuration.RemoveAllWelnovelHandlersAndModules()
					UI.Utilities.WriteFeedbackLine(output, 1, "Installing WebDAV and Upload component to web.config")
					Common.Configuration.AddItemsToConfig()
				Case "restartapp"
					Common.Configuration.Touch()
			End Select
		Catch ex As Exception
			Try 'for some reason (up to and including DNN 7) exception module does not recognize ModuleController as a business controller
				Exceptions.LogException(ex)
			Catch
			End Try
		End Try

	End Sub

	''' <summary>
	''' Reads the first column of each row as a portal id, in the order the data provider returns
	''' them.
	''' </summary>
	Public Shared Function GetDMXPortals() As List(Of Integer)
		Dim DMXPortals As New List(Of Integer)
		Using dr As IDataReader = Data.DataProvider.Instance.GetDMXPortals
			While dr.Read
				DMXPortals.Add(CInt(dr(0)))
			End While
		End Using
		Return DMXPortals
	End Function

	''' <summary>
	''' Export and import are handled entirely by DMXSerializer.
	''' </summary>
	Public Function ExportModule(ByVal ModuleID As Integer) As String Implements IPortable.ExportModule
		Return DMXSerializer.ExportModule(ModuleID)
	End Function

	Public Sub ImportModule(ByVal ModuleID As Integer, ByVal Content As String, ByVal Version As String, ByVal UserID As Integer) Implements IPortable.ImportModule
		DMXSerializer.ImportModule(ModuleID, Content, Version, UserID)
	End Sub

End Class

End Namespace
