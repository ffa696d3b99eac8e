' Runs a step-by-step admin script defined in an XML resource file, writing progress and results
' as HTML straight to the response. Page_Load reads the target ids, script name and starting run
' number from the request, loads the script XML, checks the Permission attribute against the
' current user, then walks each Process/Run element from the start number on. CODE runs create an
' IRunScript by type name, SQL runs execute a statement, SQLTEST runs compare a scalar to an
' expected value, and BREAK runs stop with a link that resumes at the next run. ReplaceVariables
' substitutes @portalid, @tabid, @moduleid and @applicationmappath tokens into SQL text before it
' is executed.
Imports System.Web.UI
Imports System.Web
Imports System.Xml
Imports System.Collections.Specialized
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.Services.Scripts
Imports Welnovel.DNN.Modules.DMX.Data
Imports System.Text.RegularExpressions
Imports DotNetNuke.Entities.Users

Namespace Controls.Admin
Public Class RunScriptExecute
    Inherits ScriptPage

    Private _locale As String
    Private _portalId As Integer = -1
    Private _moduleId As Integer = -1
    Private _tabId As Integer = -1
    Private _applicationMapPath As String = ""
    Private _script As String = ""
    ''' <summary>
    ''' Zero-based index of the first Run element to execute. Earlier runs are skipped, so resume
    ''' and retry links can re-enter the script partway through.
    ''' </summary>
    Private _startRunNr As Integer = 0
    Private _settings As Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Read QueryString Params
        Request.Params.ReadValue("PortalId", _portalId)
        Request.Params.ReadValue("TabId", _tabId)
        Request.Params.ReadValue("ModuleId", _moduleId)
        Request.Params.ReadValue("Script", _script)
        Request.Params.ReadValue("Run", _startRunNr)

        ' Normalising slashes first lets the next line strip a directory prefix written with
        ' either separator.
        _script = _script.Replace("/", "\")
        ' Keeps only the text after the last backslash. LastIndexOf is zero-based and Mid is
        ' one-based, so "x\Setup" gives index 1 and Mid from 3, which is "Setup". A name with no
        ' backslash gives -1, and Mid from 1 keeps the whole string.
        _script = Mid(_script, _script.LastIndexOf("\"c) + 2)
        ' Resolves the bare name to a physical file in the module's Admin/Scripts folder, adding
        ' the ".Resources" extension, so "Setup" loads Scripts\Setup.Resources.
        _script = Server.MapPath(ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/Scripts/")) + _script + ".Resources"
        _scriptXml.Load(_script)

        _settings = New Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings(_portalId)

        StartScript(_headTags)

        Response.Write("<h1>Run Script</h1>")
        Utilities.WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Portal ID: {0}", _portalId)
        Utilities.WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Tab ID: {0}", _tabId)
        Utilities.WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Module ID: {0}", _moduleId)
        Utilities.WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Run Nr: {0}", _startRunNr)
        Utilities.WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Script: {0}", _script)
        Try
            ' If the Title or Permission attribute or the Description element is absent,
            ' SelectSingleNode returns Nothing. Reading InnerText then throws, and the outer Catch
            ' reports the failure.
            Dim node As XmlNode = _scriptXml.DocumentElement.SelectSingleNode("/Script/@Title")
            Utilities.WriteFeedback(HttpContext.Current.Response, 1, "Script title: " + node.InnerText + vbCrLf)
            node = _scriptXml.DocumentElement.SelectSingleNode("/Script/@Permission")
            Utilities.WriteFeedback(HttpContext.Current.Response, 1, "Checking permission: ")
            Dim check As Boolean = False
            ' "admin" requires IsInGodMode and "host" requires IsSuperUser. Any other value is
            ' upper-cased and looked up in ApplicationPermissions, and god mode also passes that
            ' check.
            If node.InnerText.ToLower = "admin" Then
                check = User.IsInGodMode
            ElseIf node.InnerText.ToLower = "host" Then
                check = User.IsSuperUser
            Else
                Dim perm As String = node.InnerText
                check = User.ApplicationPermissions.Contains(perm.ToUpper) Or User.IsInGodMode
            End If
            If check Then
                Utilities.WriteSuccessError(HttpContext.Current.Response, True)
                node = _scriptXml.DocumentElement.SelectSingleNode("/Script/Description")
                Utilities.WriteFeedbackLine(HttpContext.Current.Response, 1, "Script description: " + node.InnerText)
                ' Counts every Run element, including skipped ones, so runNr matches the index
                ' carried in the Run query value.
                Dim runNr As Integer = 0
                For Each nodeElement As XmlNode In _scriptXml.SelectNodes("/Script/Process/Run")
                    If runNr >= _startRunNr Then
                        Select Case nodeElement.Attributes("RunType").InnerText.ToUpper()
                            Case "CODE"
                                Try
                                    Utilities.WriteFeedback(HttpContext.Current.Response, 1, "Instantiating " + nodeElement.InnerText + ": ")
                                    ' The type name from the element text is passed as both
                                    ' arguments to the DotNetNuke reflection helper. A failed
                                    ' creation or cast lands in the Catch below, which reports it
                                    ' and ends the loop.
                                    Dim runScript As IRunScript = CType(DotNetNuke.Framework.Reflection.CreateObject(nodeElement.InnerText, nodeElement.InnerText), IRunScript)
                                    ' Success here only covers instantiation. An exception from
                                    ' RunCode still reaches the Catch, which writes a failure mark
                                    ' after this one.
                                    Utilities.WriteSuccessError(HttpContext.Current.Response, True)
                                    Dim parameters As New NameValueCollection()
                                    ' A count of one means only RunType is present, so there are
                                    ' no extra parameters to copy.
                                    If nodeElement.Attributes.Count > 1 Then
                                        Dim attribute As XmlAttribute
                                        For Each attribute In nodeElement.Attributes
                                            If attribute.Name <> "RunType" Then
                                                parameters.Add(attribute.Name, attribute.Value)
                                            End If
                                        Next
                                    End If
                                    Dim key As String
                                    ' Query-string values are added after the attributes.
                                    ' NameValueCollection.Add keeps both entries under a shared
                                    ' key, so a name present in both yields a comma-joined value.
                                    For Each key In Request.QueryString.AllKeys
                                        parameters.Add(key, Request.QueryString(key))
                                    Next
                                    runScript.RunCode(PortalSettings, HttpContext.Current.Response, parameters)
                                Catch exc As Exception
                                    Utilities.WriteSuccessError(HttpContext.Current.Response, False)
                                    Utilities.WriteFeedbackLine(HttpContext.Current.Response, 1, exc.Message)
                                    Exit For
                                End Try
                            ' This branch has no Try of its own. A database error goes to the
                            ' outer Catch, which stops all remaining runs.
                            Case "SQL"
                                Utilities.WriteFeedbackLine(HttpContext.Current.Response, 1, "Processing script: ")
                                Response.Write("<pre>")
                                ' Descends to the first leaf node, such as a text or CDATA child,
                                ' and reads its Value as the SQL. This reassigns only the loop
                                ' variable, so the enumeration is unaffected.
                                While nodeElement.ChildNodes.Count > 0
                                    nodeElement = nodeElement.ChildNodes(0)
                                End While
                                Dim sql As String = nodeElement.Value
                                ReplaceVariables(sql)
                                Utilities.WriteFeedback(HttpContext.Current.Response, 1, vbCrLf + sql + vbCrLf + vbCrLf + "", False)
                                Response.Write("</pre>")
                                Utilities.WriteFeedback(HttpContext.Current.Response, 1, "Running script: ")
                                Dim scriptResult As String = DataProvider.Instance().ExecuteScript(sql)
                                Utilities.WriteSuccessError(HttpContext.Current.Response, True)
                                Response.Write("<pre>")
                                Utilities.WriteFeedback(HttpContext.Current.Response, 1, scriptResult + vbCrLf + "", False)
                                Response.Write("</pre>")
                            Case "BREAK"
                                Response.Write("<br /><br />")
                                Utilities.WriteFeedbackLine(HttpContext.Current.Response, 0, nodeElement.InnerText)
                                ' The resume link points at runNr + 1, so the next request starts
                                ' just after this BREAK. The original Script value is re-encoded
                                ' so the next request derives the same file.
                                Response.Write("<h2><a href='" + ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/RunScriptExecute.aspx?PortalId=" + _portalId.ToString + "&TabId=" + _tabId.ToString + "&ModuleId=" + _moduleId.ToString + "&Script=" + HttpUtility.UrlEncode(Request.Params("Script")) + "&Run=" + (runNr + 1).ToString) + "'>Click Here To Continue Script</a></h2><br><br>")
                                Exit For
                            Case "SQLTEST"
                                Try
                                    Dim expectedResult As String = nodeElement.Attributes("Result").Value
                                    ' Keeps the Run element, because nodeElement is moved down to
                                    ' its leaf below and ErrorMessage must be read from the Run
                                    ' itself.
                                    Dim runNode As XmlNode = nodeElement
                                    Utilities.WriteFeedbackLine(HttpContext.Current.Response, 1, "Running test: ")
                                    Response.Write("<pre>")
                                    While nodeElement.ChildNodes.Count > 0
                                        nodeElement = nodeElement.ChildNodes(0)
                                    End While
                                    Dim sql As String = nodeElement.InnerText
                                    ReplaceVariables(sql)
                                    Utilities.WriteFeedback(HttpContext.Current.Response, 1, vbCrLf + sql + vbCrLf + vbCrLf + "", False)
                                    Response.Write("</pre>")
                                    Utilities.WriteFeedback(HttpContext.Current.Response, 1, "Script result: ")
                                    ' CStr converts the scalar for a plain string comparison, so a
                                    ' count of 1 matches Result="1". A DBNull result fails the
                                    ' conversion and is handled by the Catch below.
                                    Dim scriptResult As String = CStr(DataProvider.Instance().ExecuteScalar(sql))
                                    Response.Write(scriptResult)
                                    If scriptResult = expectedResult Then
                                        Utilities.WriteSuccessError(HttpContext.Current.Response, True)
                                    Else
                                        Utilities.WriteSuccessError(HttpContext.Current.Response, False)
                                        Response.Write("<br /><br />")
                                        Utilities.WriteFeedbackLine(HttpContext.Current.Response, 0, runNode.Attributes("ErrorMessage").InnerText)
                                        ' The retry link uses runNr itself, so the next request
                                        ' re-runs this same test rather than moving past it.
                                        Response.Write("<h2><a href='" + ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/RunScriptExecute.aspx?PortalId=" + _portalId.ToString + "&TabId=" + _tabId.ToString + "&ModuleId=" + _moduleId.ToString + "&Script=" + HttpUtility.UrlEncode(Request.Params("Script")) + "&Run=" + (runNr).ToString) + "'>Click Here To Try Again</a></h2><br><br>")
                                        Exit For
                                    End If
                                Catch objException As Exception
                                    Response.Write("<br /><br />")
                                    Utilities.WriteFeedbackLine(HttpContext.Current.Response, 0, objException.Message)
                                    Response.Write("<h2><a href='" + ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/RunScriptExecute.aspx?PortalId=" + _portalId.ToString + "&TabId=" + _tabId.ToString + "&ModuleId=" + _moduleId.ToString + "&Script=" + HttpUtility.UrlEncode(Request.Params("Script")) + "&Run=" + (runNr).ToString) + "'>Click Here To Try Again</a></h2><br><br>")
                                    Exit For
                                End Try
                        End Select
                    End If
                    ' Incremented whether or not the run was executed. An Exit For leaves before
                    ' it, so the links above compute from the current index.
                    runNr += 1
                Next
            Else
                Utilities.WriteSuccessError(HttpContext.Current.Response, False)
            End If
        Catch exc As Exception
            Utilities.WriteSuccessError(HttpContext.Current.Response, False)
            Utilities.WriteFeedbackLine(HttpContext.Current.Response, 1, exc.Message)
        End Try
        ' Written after the Try, so the finish message and return link appear on success, on
        ' permission failure and after an error alike.
        Utilities.WriteFeedback(HttpContext.Current.Response, 0, "Finished Running Script<br>")
        Response.Write("<br><br><h2><a href='" + ResolveUrl("~/Default.aspx?TabId=" & _tabId) + "'>Click Here To Return To DMX</a></h2><br><br>")

        EndScript()

    End Sub

    Private Sub ReplaceVariables(ByRef sql As String)
        ' Every @word token is passed to ReplaceVariable. For example, "WHERE PortalID=@PortalId
        ' AND Name=@Name" with portal 0 becomes "WHERE PortalID=0 AND Name=@Name".
        sql = Regex.Replace(sql, "@(\w+)", New MatchEvaluator(AddressOf ReplaceVariable))
    End Sub

    Private Function ReplaceVariable(ByVal m As Match) As String
        Dim variableName As String = m.Groups(1).Value

        Select Case variableName.ToLowerInvariant()
            Case "portalid"
                Return _portalId.ToString()
            Case "tabid"
                Return _tabId.ToString()
            Case "moduleid"
                Return _moduleId.ToString()
            Case "applicationmappath"
                Return DotNetNuke.Common.Globals.ApplicationMapPath
            Case Else
                Return "@" & variableName
        End Select
    End Function


#Region "Private Variables"
    Private _headTags As String = ""
    ''' <summary>
    ''' Loaded once in Page_Load and then read by both the permission check and the run loop.
    ''' </summary>
    Private _scriptXml As New XmlDocument()
#End Region

End Class
End Namespace
