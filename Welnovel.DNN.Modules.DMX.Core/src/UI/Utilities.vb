' Shared helpers for the module's pages and setup output. They build HTML fragments for permission
' tables and category lists, and write progress text straight into an HttpResponse, flushing it
' when indent or time is used. They read dialog sizes and HTML templates from the shared
' localization resource file, and register the module stylesheet. The feedback overloads all end
' either in the plain Write overload or in WriteFeedback with indent and showtime. The only shared
' state is the per-tab doc type dictionary, which lives in DataCache and is written under
' _docTypesLock.
Option Strict On

#Region " Imports "

Imports System.Collections.Generic
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Security.Permissions

Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Cache
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Upgrade
Imports DotNetNuke.Web.Client
Imports DotNetNuke.Web.Client.ClientResourceManagement

Imports ComponentArt.Web.UI


#End Region

Namespace UI

    Public Class Utilities

#Region " Shared Methods "

        ''' <summary>
        ''' Builds one table row per permission key. The first grant for a key writes the localized
        ''' permission name and a cell boundary, and each later grant adds ", " and its holder's
        ''' name. Example: View granted to All Users and to role Editors gives
        ''' "&lt;tr&gt;&lt;td&gt;View label&lt;/td&gt;&lt;td&gt;All Users,
        ''' Editors&lt;/td&gt;&lt;/tr&gt;".
        ''' </summary>
        Public Shared Function FormatPermissions(ByVal permissions As EntryPermissionCollection) As String
            Dim hash As New Hashtable
            Dim htmlResult As New StringBuilder

            For Each permission As PermissionInfo In permissions
                ' Throws InvalidCastException if the collection holds a PermissionInfo that is not
                ' an EntryPermissionInfo.
                Dim permissionInfo As EntryPermissionInfo = CType(permission, EntryPermissionInfo)

                Dim permissionKey As String = permissionInfo.PermissionKey
                Dim permissionValue As String = ""

                ' Text already stored for this key means this is a further grant of the same
                ' permission, so a separator is added instead of a new label.
                If (Not hash(permissionKey) Is Nothing) Then
                    permissionValue = CStr(hash(permissionKey)) & ", "
                Else
                    permissionValue = Localization.GetString(permissionInfo.PermissionKey & ".Permission", permissionInfo.ResourceFile) & "</td><td>"
                End If

                ' A negative UserId marks a role grant. The role id is compared as a string with
                ' the platform's special role ids for all users and for unauthenticated users.
                If permissionInfo.UserId < 0 Then
                    If permissionInfo.RoleId.ToString = Globals.glbRoleAllUsers Then
                        permissionValue += Localization.GetString("AllUsers", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                    ElseIf permissionInfo.RoleId.ToString = Globals.glbRoleUnauthUser Then
                        permissionValue += Localization.GetString("UnauthenticatedUsers", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                    Else
                        permissionValue += permissionInfo.RoleName
                    End If
                Else
                    ' If the user lookup returns Nothing, no name is added for this grant.
                    Dim user As UserInfo = UserController.GetUserById(permissionInfo.PortalId, permissionInfo.UserId)

                    If Not (user Is Nothing) Then
                        permissionValue += user.DisplayName
                    End If
                End If

                hash(permissionKey) = permissionValue
            Next

            ' Rows come out in Hashtable key order, which need not match the order of the input
            ' collection.
            For Each key As String In hash.Keys
                htmlResult.Append("<tr><td>")

                htmlResult.Append(CStr(hash(key)))

                htmlResult.Append("</td></tr>")
            Next

            Return htmlResult.ToString
        End Function

        ''' <summary>
        ''' Joins the names with ", " and no trailing separator. An empty list gives an empty
        ''' string.
        ''' </summary>
        Public Shared Function FormatCategories(ByVal categories As List(Of CategoryInfo)) As String
            Dim sb As New StringBuilder()
            Dim first As Boolean = True

            For Each cat As CategoryInfo In categories
                If first Then
                    first = False
                Else
                    sb.Append(", ")
                End If
                sb.Append(cat.CategoryName)
            Next

            Return sb.ToString()
        End Function

#Region "Render Time"

        Public Shared Function FormatSize(ByVal Bts As Long) As String
            Return Common.Globals.FormatSize(Bts)
        End Function

#End Region

#Region " Dialog Message Methods "

        ''' <summary>
        ''' The message is a format string, so literal braces must be doubled. The "&lt;br /&gt;" is
        ''' added before formatting, so it is never treated as a placeholder.
        ''' </summary>
        Public Shared Sub WriteFeedbackFormat(ByVal response As System.Web.HttpResponse, ByVal newLine As Boolean, ByVal message As String, ByVal ParamArray args() As Object)
            If newLine Then message &= "<br />"
            Utilities.WriteFeedback(response, String.Format(message, args))
        End Sub
        Public Shared Sub WriteFeedbackFormat(ByVal response As System.Web.HttpResponse, ByVal indent As Integer, ByVal newLine As Boolean, ByVal message As String, ByVal ParamArray args() As Object)
            If newLine Then message &= "<br />"
            Utilities.WriteFeedback(response, indent, String.Format(message, args))
        End Sub
        ''' <summary>
        ''' The showtime Boolean sits before the ParamArray, so callers must pass it explicitly to
        ''' reach this overload.
        ''' </summary>
        Public Shared Sub WriteFeedbackFormat(ByVal response As System.Web.HttpResponse, ByVal indent As Integer, ByVal newLine As Boolean, ByVal message As String, ByVal showtime As Boolean, ByVal ParamArray args() As Object)
            If newLine Then message &= "<br />"
            Utilities.WriteFeedback(response, indent, String.Format(message, args), showtime)
        End Sub

        ''' <summary>
        ''' Always prefixes the elapsed time.
        ''' </summary>
        Public Shared Sub WriteFeedbackLine(ByVal response As System.Web.HttpResponse, ByVal indent As Integer, ByVal message As String)
            Utilities.WriteFeedback(response, indent, message & "<br />", True)
        End Sub

        ''' <summary>
        ''' Writes two lines at the same indent, the error message and then the stack trace, each
        ''' with the elapsed time.
        ''' </summary>
        Public Shared Sub WriteFeedback(ByVal response As System.Web.HttpResponse, ByVal indent As Integer, ByVal ex As Exception)
            Utilities.WriteFeedbackFormat(response, indent, True, "Error: {0}", ex.Message)
            Utilities.WriteFeedbackFormat(response, indent, True, "{0}", ex.StackTrace)
        End Sub

        ''' <summary>
        ''' Writes the text unchanged, with no indent or time and no flush.
        ''' </summary>
        Public Shared Sub WriteFeedback(ByVal response As System.Web.HttpResponse, ByVal message As String)
            response.Write(message)
        End Sub

        Public Shared Sub WriteFeedback(ByVal response As System.Web.HttpResponse, ByVal newLine As Boolean, ByVal message As String)
            If newLine Then message &= "<br />"
            response.Write(message)
        End Sub

        Public Shared Sub WriteFeedback(ByVal response As System.Web.HttpResponse, ByVal indent As Integer, ByVal message As String)
            WriteFeedback(response, indent, message, True)
        End Sub

        ''' <summary>
        ''' Cuts the elapsed upgrade time to three digits after its last "." and adds " -". Example:
        ''' "00:00:05.1234567" becomes "00:00:05.123 -".
        ''' </summary>
        Public Shared Sub WriteFeedback(ByVal response As System.Web.HttpResponse, ByVal indent As Integer, ByVal message As String, ByVal showtime As Boolean)
            Dim tmeCurrentRunningTime As TimeSpan = DotNetNuke.Services.Upgrade.Upgrade.RunTime
            Dim str As String = ""

            If showtime Then
                str = str & tmeCurrentRunningTime.ToString.Substring(0, tmeCurrentRunningTime.ToString.LastIndexOf(".") + 4) _
                 & " -"
            End If

            ' The loop is inclusive, so indent 0 still writes one &nbsp; and indent 2 writes
            ' three.
            For i As Integer = 0 To indent
                str &= "&nbsp;"
            Next

            str &= message
            response.Write(str)
            ' Flushing sends each line to the browser at once, so progress shows during long
            ' operations and is not held until the page ends.
            response.Flush()
        End Sub

        ''' <summary>
        ''' Writes at indent 0 without the time, so the result sits right after the preceding step
        ''' text.
        ''' </summary>
        Public Shared Sub WriteSuccessError(ByVal response As System.Web.HttpResponse, ByVal bSuccess As Boolean)
            If bSuccess Then
                Utilities.WriteFeedback(response, 0, "<font color='green'>Success</font><br />", False)
            Else
                Utilities.WriteFeedback(response, 0, "<font color='red'>Error!</font><br />", False)
            End If
        End Sub

        Public Shared Sub WriteSuccessError(ByVal response As System.Web.HttpResponse, ByVal bSuccess As Boolean, ByVal message As String)
            If bSuccess Then
                Utilities.WriteFeedback(response, 0, "<font color='green'>" & message & "</font><br />", False)
            Else
                Utilities.WriteFeedback(response, 0, "<font color='red'>" & message & "</font><br />", False)
            End If
        End Sub

#End Region

#Region "Dialog Methods"
        ''' <summary>
        ''' This method will return the Dialog Offset width from resource file for the key ResourceName.WidthOffset
        ''' </summary>
        ''' <param name="ResourceName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDialogOffsetWidth(ByVal ResourceName As String) As Integer
            ' Returns 1024 when the resource key is missing, empty or not numeric.
            Dim strWidth As String = DotNetNuke.Services.Localization.Localization.GetString(ResourceName + ".WidthOffset", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")

            If Not String.IsNullOrEmpty(strWidth) AndAlso IsNumeric(strWidth) Then
                Return Integer.Parse(strWidth)
            Else
                Return 1024
            End If

        End Function

        ''' <summary>
        ''' This method will return the Dialog Offset height from resource file for the key ResourceName.HeightOffset
        ''' </summary>
        ''' <param name="ResourceName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDialogOffsetHeight(ByVal ResourceName As String) As Integer
            ' Returns 800 when the resource key is missing, empty or not numeric.
            Dim strHeight As String = DotNetNuke.Services.Localization.Localization.GetString(ResourceName + ".HeightOffset", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")

            If Not String.IsNullOrEmpty(strHeight) AndAlso IsNumeric(strHeight) Then
                Return Integer.Parse(strHeight)
            Else
                Return 800
            End If
        End Function

        ''' <summary>
        ''' This method will return the Dialog width, adding the offset from resource file for the key ResourceName.WidthOffset
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDialogWidth(ByVal ResourceName As String, ByVal InsideWidth As Integer, _
         ByVal ScreenWidth As Integer) As Unit
            ' Adds the resource offset to the inner width. Example: inner 600 with offset "40"
            ' gives 640px. A missing or non-numeric offset leaves 600px.
            Dim width As Integer = InsideWidth
            Dim strWidth As String

            strWidth = DotNetNuke.Services.Localization.Localization.GetString(ResourceName + ".WidthOffset", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")


            If Not String.IsNullOrEmpty(strWidth) AndAlso IsNumeric(strWidth) Then

                width = width + Integer.Parse(strWidth)
            End If
            Return Unit.Pixel(width)
        End Function

        ''' <summary>
        ''' This method will return the Dialog height, adding the offset from resource file for the key ResourceName.HeightOffset
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDialogHeight(ByVal ResourceName As String, ByVal InsideHeight As Integer, _
         ByVal ScreenHeight As Integer) As Unit
            ' Inner height plus the resource offset. Example: 400 with "60" gives 460px. A missing
            ' offset leaves the inner height.
            Dim height As Integer = InsideHeight
            Dim strHeight As String

            strHeight = DotNetNuke.Services.Localization.Localization.GetString(ResourceName + ".HeightOffset", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")

            If Not String.IsNullOrEmpty(strHeight) AndAlso IsNumeric(strHeight) Then
                height = height + Integer.Parse(strHeight)
            End If

            Return Unit.Pixel(height)
        End Function

        ''' <summary>
        ''' This method will return the Dialog header from resource file for the key ResourceName.Header
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDialogHeader(ByVal ResourceName As String, ByVal DialogName As String, ByVal Title As String, ByVal AppPath As String) As DialogContent

            Dim divHeader As New DialogContent()

            ' The Header resource is a format string with {0} as the dialog name, {1} as the
            ' application path and {2} as the title.
            divHeader.Controls.Add(New LiteralControl(String.Format(DotNetNuke.Services.Localization.Localization.GetString(ResourceName + ".Header", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), DialogName, AppPath, Title)))

            Return divHeader
        End Function

        ''' <summary>
        ''' This method will render the Dialog content frame and add the "ctrlToRender" object in the content.
        ''' </summary>
        ''' <param name="ResourceName"></param>
        ''' <param name="ctrlToRender"></param>
        ''' <param name="AppPath"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDialogContentFrame(ByVal ResourceName As String, ByVal ctrlToRender As ViewerBase, _
         ByVal AppPath As String) As DialogContent

            Dim divContent As New DialogContent()
            Dim strRender As New StringBuilder
            Dim sw As New System.IO.StringWriter(strRender)

            Dim htmlTW As New HtmlTextWriter(sw)
            ' The control is rendered to a string first so that its HTML can be inserted into the
            ' Content template as {1}.
            ctrlToRender.RenderControl(htmlTW)

            ' Template slots: {0} is the application path, {1} the rendered HTML, and {2} and {3}
            ' the control's render width and height.
            divContent.Controls.Add(New LiteralControl(String.Format(DotNetNuke.Services.Localization.Localization.GetString(ResourceName & ".Content", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), AppPath, strRender.ToString(), ctrlToRender.RenderWidth, ctrlToRender.RenderHeight)))

            Return divContent

        End Function

        ''' <summary>
        ''' This method will return the Dialog footer from resource file for the key ResourceName.Footer
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDialogFooter(ByVal ResourceName As String, ByVal AppPath As String) As DialogContent

            Dim divFooter As New DialogContent()
            ' The Footer resource takes the application path as {0}.
            divFooter.Controls.Add(New LiteralControl(String.Format(DotNetNuke.Services.Localization.Localization.GetString(ResourceName + ".Footer", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), AppPath)))
            Return divFooter

        End Function

        ''' <summary>
        ''' Will get the client template for the call back panels 
        ''' </summary>
        ''' <returns>Client template </returns>
        ''' <remarks></remarks>
        Public Shared Function GetLoadingPanelClientTemplate(ByVal AppPath As String) As ClientTemplate

            ' Uses the "Default" resource set.
            Return GetLoadingPanelClientTemplate("Default", AppPath)

        End Function

        ''' <summary>
        ''' Will get the client template for the call back panels 
        ''' </summary>
        ''' <param name="ResourceName">Falls back to "Default" when empty</param>
        ''' <returns>Returns clientTemplate </returns>
        ''' <remarks></remarks>
        Public Shared Function GetLoadingPanelClientTemplate(ByVal ResourceName As String, ByVal AppPath As String) As ClientTemplate

            If (String.IsNullOrEmpty(ResourceName)) Then
                ResourceName = "Default"
            End If

            Dim ControlTemplate As New ClientTemplate()
            ' The Loading resource takes the application path as {0}.
            ControlTemplate.Controls.Add(New LiteralControl(String.Format(DotNetNuke.Services.Localization.Localization.GetString(ResourceName + ".Loading", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), AppPath)))
            Return ControlTemplate

        End Function

#End Region

#Region "DocType Methods"

        ''' <summary>
        ''' Serializes creation of the cached dictionary and writes to it.
        ''' </summary>
        Private Shared ReadOnly _docTypesLock As New Object()

        ''' <summary>
        ''' Returns the one dictionary stored in DataCache under "DocTypes", creating and caching an
        ''' empty one on first use. If the cache drops it, all mappings are lost and a fresh empty
        ''' dictionary takes its place.
        ''' </summary>
        Public Shared Function DocTypes() As Dictionary(Of Integer, String)
            Dim strCacheKey As String = "DocTypes"
            SyncLock _docTypesLock
                Dim result As Dictionary(Of Integer, String) = CType(DataCache.GetCache(strCacheKey), Dictionary(Of Integer, String))

                If result Is Nothing Then
                    result = New Dictionary(Of Integer, String)()
                    DataCache.SetCache(strCacheKey, result)
                End If

                Return result
            End SyncLock
        End Function

        Public Shared Sub SetDocType(ByVal TabId As Integer, ByVal DocType As String)
            SyncLock _docTypesLock
                ' This enters _docTypesLock again through DocTypes. SyncLock is re-entrant for the
                ' same thread, so it does not block.
                Dim types As Dictionary(Of Integer, String) = DocTypes()
                If types.ContainsKey(TabId) Then
                    types(TabId) = DocType
                Else
                    types.Add(TabId, DocType)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' A tab with no stored doc type gives "U".
        ''' </summary>
        Public Shared Function GetDocType(ByVal TabId As Integer) As String
            Dim types As Dictionary(Of Integer, String) = DocTypes()
            If types.ContainsKey(TabId) Then
                Return types(TabId)
            End If

            Return "U"
        End Function

#End Region

#Region "Authentication methods"

        ''' <summary>
        ''' A slash in Image marks a path: it is resolved from the application root and put into
        ''' ImageUrlBlock as {0}. Otherwise Image is treated as a CSS class name, lowercased and put
        ''' into CssBlock. Example: "Edit" becomes "edit".
        ''' </summary>
        Public Shared Function GetImageHtmlBlock(ByVal Image As String, ByVal CssBlock As String, ByVal ImageUrlBlock As String) As String
            If Image.IndexOf("/") > -1 Then
                Return String.Format(ImageUrlBlock, Globals.ResolveUrl("~/" & Image))
            Else
                Return String.Format(CssBlock, Image.ToLower())
            End If
        End Function

        ''' <summary>
        ''' Same choice as the overload above, with Remarks supplied as {1} to whichever block is
        ''' used.
        ''' </summary>
        Public Shared Function GetImageHtmlBlock(ByVal Image As String, ByVal Remarks As String, ByVal CssBlock As String, ByVal ImageUrlBlock As String) As String
            If Image.IndexOf("/") > -1 Then
                Return String.Format(ImageUrlBlock, Globals.ResolveUrl("~/" & Image), Remarks)
            Else
                Return String.Format(CssBlock, Image.ToLower(), Remarks)
            End If
        End Function

#End Region

#Region "Refresh Web Page"

        ''' <summary>
        ''' The timeout is in milliseconds, as setTimeout expects. The url is placed as-is inside a
        ''' single-quoted JavaScript string.
        ''' </summary>
        Public Shared Sub WriteJSRefreshPage(ByVal response As System.Web.HttpResponse, ByVal timeout As Integer, _
         ByVal url As String)
            response.Write("<script type=""text/javascript"">" & vbCrLf)
            ' The CDATA markers inside comments keep the script valid when the page is parsed as
            ' XHTML.
            response.Write("/* <![CDATA[ */" & vbCrLf)
            response.Write(String.Format("setTimeout(""window.location='{1}';"",{0})", timeout, url) & vbCrLf)
            response.Write("/* ]]> */" & vbCrLf)
            response.Write("</script>" & vbCrLf)
        End Sub

#End Region

#Region "Upgrade Template Sprites"

        ''' <summary>
        ''' Searches only the direct subfolders of templatesPath, not the folder itself or deeper
        ''' levels. In each *.resources file, every img tag that contains [entry:iconNN], with two
        ''' digits, is replaced by [entry:iconNNhtml]. Example: an img tag carrying [entry:icon05]
        ''' becomes [entry:icon05html].
        ''' </summary>
        Public Shared Sub UpgradeTemplateSprites(ByVal templatesPath As String)
            Dim templatePaths() As String = System.IO.Directory.GetDirectories(templatesPath)
            For Each path As String In templatePaths
                Dim resourceFiles() As String = System.IO.Directory.GetFiles(path, "*.resources")
                For Each resourceFile As String In resourceFiles
                    Dim resource As String = Common.Globals.ReadFile(resourceFile)
                    ' (?si) makes the match case-insensitive and lets it span lines inside a tag.
                    ' (?-si) switches both options off again. Each [^>]+ needs at least one
                    ' character on each side of the token.
                    Dim newResource As String = System.Text.RegularExpressions.Regex.Replace(resource, _
                     "(?si)<img [^>]+\[entry\:icon(\d\d)\][^>]+>(?-si)", _
                     "[entry:icon$1html]")

                    ' A file is written back only when something was replaced, so unchanged
                    ' templates keep their file times.
                    If newResource <> resource Then
                        Common.Globals.SaveTextToFile(resourceFile, newResource)
                    End If
                Next
            Next
        End Sub

#End Region

        ''' <summary>
        ''' Adds the module.css to the page
        ''' </summary>
        ''' <param name="page"> The current page that the module is placed on. </param>
        ''' <remarks></remarks>
        Public Shared Sub AddModuleCss(ByVal page As Page)
            Dim applicationPath As String = Globals.ApplicationPath + "/DesktopModules/Welnovel/DMX"

            Dim safeApplicationPath As String = Globals.CreateValidID(applicationPath)

            ' With composite files enabled, the plain URL is registered. Otherwise the module
            ' version is added as a query string, so the URL changes whenever the version does.
            If Common.Settings.HostSettings.GetHostSettings().CrmEnableCompositeFiles Then
                ClientResourceManager.RegisterStyleSheet(page, _
                 Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/module.css"))
            Else
                ClientResourceManager.RegisterStyleSheet(page, _
                     Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/module.css?_=" _
                 & Common.Settings.Configuration.GetConfiguration().DmxVersion))
            End If
        End Sub

#End Region

    End Class

End Namespace
