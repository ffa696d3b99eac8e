Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security
Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Portals
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml

Namespace Services.Scripts
Partial Public Class Scripts
	Implements IRunScript

	Private _locale As String
	Private _portalId As Integer = -1
	Private _applicationMapPath As String = ""
	Private _settings As Common.Settings.PortalSettings

	Private _params As Specialized.NameValueCollection = Nothing

	''' <summary>
	''' Dispatches on the lowercased Command parameter, and an unknown command does nothing. A
	''' missing Command makes ToLower throw, which the outer Catch reports to the output and then
	''' rethrows.
	''' </summary>
	Public Sub RunCode(ByRef portalSettings As DotNetNuke.Entities.Portals.PortalSettings, ByRef output As System.Web.HttpResponse, ByVal parameters As System.Collections.Specialized.NameValueCollection) Implements IRunScript.RunCode
		Try
			_portalId = portalSettings.PortalId
			_applicationMapPath = DotNetNuke.Common.Globals.ApplicationMapPath
			_settings = Common.Settings.PortalSettings.GetPortalSettings(_portalId)
			_params = parameters

			Select Case parameters("Command").ToLower
				Case "runportaladdonscripts"
					Dim addonPath As String = HttpContext.Current.Server.MapPath("~/DesktopModules/Welnovel/DMX/Addons")
					If IO.Directory.Exists(addonPath) Then
						Dim ainfo As DirectoryInfo = New DirectoryInfo(addonPath)
						Dim adirs() As DirectoryInfo = ainfo.GetDirectories
						For Each adir As DirectoryInfo In adirs
							' Each addon folder has its own Try, so a failing script is reported
							' and the loop goes on to the next folder.
							Try
								Utilities.WriteFeedbackLine(output, 1, "Looking for portal init file for addon " & adir.Name & ":")
								If File.Exists(adir.FullName & "/Portal.InitSQL.Resources") Then
									Utilities.WriteFeedbackLine(output, 1, "Loading script ...")
									Dim sr As StreamReader = File.OpenText(adir.FullName & "/Portal.InitSQL.Resources")
									Dim sql As String = sr.ReadToEnd
									sr.Close()
									sr.Dispose()
									Utilities.WriteFeedbackLine(output, 1, "Running script ...")
									' Tokens are substituted before the script runs, and the
									' provider's result text is echoed as feedback.
									Me.ReplaceVariables(sql)
									Utilities.WriteFeedbackLine(output, 1, Data.DataProvider.Instance.ExecuteScript(sql))
								Else
									Utilities.WriteFeedbackLine(output, 1, "No script found")
								End If
							Catch ex As Exception
								Utilities.WriteFeedbackLine(output, 1, "Error")
								Utilities.WriteFeedbackLine(output, 1, ex.Message & " - " & ex.StackTrace)
							End Try
						Next
					End If

				Case "restartapplication"
					Common.Configuration.Touch()
				Case "export"
					Utilities.WriteFeedbackLine(output, 1, "Starting Export")
					' Export goes to an Export subfolder of the mapped DMX root, which is created
					' on first use.
					Dim exportPath As String = Common.Paths.GetMappedPath(Common.Paths.PathTypes.DMXRoot) & "Export/"
					If Not IO.Directory.Exists(exportPath) Then IO.Directory.CreateDirectory(exportPath)
					Utilities.WriteFeedbackLine(output, 1, "Export to " & exportPath)
					Common.EntryUtils.ExportContent(_portalId, 0, exportPath, True, output)
					Utilities.WriteFeedbackLine(output, 1, "Export Finished")
				Case "syncfolders"
					SyncFolders.SyncFolders.RunCode(portalSettings, output, parameters)
				Case "emptyrecyclebin"
					EntriesController.EmptyRecycleBin(_portalId, DMXUser.GetCurrentUser, output)
				Case "emptygraveyard"
					EntriesController.EmptyGraveyard(_portalId, DMXUser.GetCurrentUser, output)
				Case "emptytempdir"
					Common.Globals.CleanTempDirectory(portalSettings.PortalId, Now)
					Exit Select
			End Select
		Catch ex As Exception
			Utilities.WriteFeedbackLine(output, 1, "Unhandled error in script.")
			Utilities.WriteFeedbackLine(output, 1, ex.Message)
			Utilities.WriteFeedbackLine(output, 1, ex.StackTrace)
			' The error is written to the response first, then rethrown so the caller still sees
			' it.
			Throw
		End Try
	End Sub

	''' <summary>
	''' Runs each /Script/Process/Run node of an XML file under Admin/Scripts in document order. It
	''' returns False when the file is missing or at the first failing step, without running later
	''' steps. Earlier steps stay applied.
	''' </summary>
	Public Function RunScript(ByVal scriptName As String, ByVal PortalSettings As DotNetNuke.Entities.Portals.PortalSettings) As Boolean
		_portalId = PortalSettings.PortalId
		_applicationMapPath = Globals.ApplicationMapPath
		_settings = Common.Settings.PortalSettings.GetPortalSettings(_portalId)
		Dim scriptFile As String = HttpContext.Current.Server.MapPath(Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/Scripts/" & scriptName))
		If Not File.Exists(scriptFile) Then Return False

		Try
			Dim scriptDoc As New XmlDocument
			scriptDoc.Load(scriptFile)

			For Each processnode As XmlNode In scriptDoc.SelectNodes("/Script/Process/Run")
				Select Case processnode.Attributes("RunType").InnerText.ToUpper
					Case "CODE"
						Try
							' The node text serves as both the type name and the cache key for the
							' created object.
							Dim obj As IRunScript = DirectCast(DotNetNuke.Framework.Reflection.CreateObject(processnode.InnerText, processnode.InnerText), IRunScript)
							Dim parameters As New Specialized.NameValueCollection
							' The query string is copied first, then every attribute except
							' RunType is added. Add appends, so a name present in both reads back
							' as comma-joined values.
							parameters.Add(HttpContext.Current.Request.QueryString)
							If processnode.Attributes.Count > 1 Then
								For Each attribute As XmlAttribute In processnode.Attributes
									If attribute.Name <> "RunType" Then
										parameters.Add(attribute.Name, attribute.Value)
									End If
								Next
							End If
							' The step's feedback goes to a throwaway StringWriter and is never
							' shown.
							Using sw As New StringWriter
								Dim response As New HttpResponse(sw)
								obj.RunCode(PortalSettings, response, parameters)
							End Using
						Catch ex As Exception
							Return False
						End Try
					Case "SQL"
						Try
							' Descends through first children to the leaf, so for <Run
							' RunType="SQL"><![CDATA[...]]></Run> the CDATA node's Value is the
							' script.
							Do While processnode.ChildNodes.Count > 0
								processnode = processnode.ChildNodes(0)
							Loop
							Dim Script As String = processnode.Value
							Me.ReplaceVariables(Script)
							Data.DataProvider.Instance.ExecuteScript(Script)
						Catch ex As Exception
							Return False
						End Try
				End Select
			Next
		Catch ex As Exception
			Return False
		End Try
		Return True
	End Function

	Private Sub ReplaceVariables(ByRef sql As String)
		' Every @word token goes through ReplaceVariable. For example, with portal 3 and
		' name=O'Neil, "Id=@PortalId AND N='@name'" becomes "Id=3 AND N='O''Neil'".
		sql = Regex.Replace(sql, "@(\w+)", New MatchEvaluator(AddressOf Me.ReplaceVariable))
	End Sub

	Private Function ReplaceVariable(ByVal m As Match) As String
		Dim varname As String = m.Groups.Item(1).Value
		Select Case varname.ToLowerInvariant
			Case "portalid"
				Return _portalId.ToString
			Case "applicationmappath"
				Return Globals.ApplicationMapPath
			Case Else
				Try
					Dim value As String = _params(varname)
					' Unmatched tokens are left as they are, so SQL variables the script declares
					' itself survive substitution.
					If value Is Nothing Then Return "@" & varname
					' Single quotes are doubled so the value stays inside a SQL string literal.
					Return value.Replace("'", "''")
				Catch
					' unfound param, leave variable alone
					Return "@" & varname
				End Try
		End Select
	End Function

End Class

End Namespace
