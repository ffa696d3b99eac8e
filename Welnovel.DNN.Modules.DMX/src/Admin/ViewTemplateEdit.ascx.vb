Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI

Imports DotNetNuke
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI.Modules
Imports DotNetNuke.UI.Utilities

Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Paths
Imports Welnovel.DNN.Modules.DMX.UI
Imports Components = Welnovel.DNN.Modules.DMX.Services

Namespace Admin

Partial Public Class ViewTemplateEdit
    Inherits Framework.AdminPanel

#Region "Private Declarations"
    ''' <summary>
    ''' Cached folder of the selected template; Nothing means it has not yet been worked out for
    ''' this request.
    ''' </summary>
    Private _templatePath As String
    Private _templateType As PathTypes = PathTypes.ViewTemplates
    ''' <summary>
    ''' Folder name under the module's Resources directory that holds the system templates;
    ''' Page_Init may replace it from the request.
    ''' </summary>
    Private _templateTypeName As String = "ViewTemplates"

#End Region

#Region "Public Properties"
    Public Overrides ReadOnly Property RequiredPermission As String
        Get
            Return "ADMIN"
        End Get
    End Property
    ''' <summary>
    ''' Lazily maps the dropdown's current value on first read and then keeps that result, so read
    ''' it only once the selection for this request is final.
    ''' </summary>
    Public Property TemplatePath() As String
        Get
            If _templatePath Is Nothing Then
                _templatePath = GetTemplateMappedPath(ddTemplates.SelectedValue)
            End If
            Return _templatePath
        End Get
        Set(ByVal value As String)
            _templatePath = value
        End Set
    End Property
    Public Property TemplateType() As PathTypes
        Get
            Return _templateType
        End Get
        Set(ByVal value As PathTypes)
            _templateType = value
        End Set
    End Property
    Public Property TemplateTypeName() As String
        Get
            Return _templateTypeName
        End Get
        Set(ByVal value As String)
            _templateTypeName = value
        End Set
    End Property
#End Region

#Region "Event Handlers"

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

        ' Without composite files, the version is appended as a query string, so a new version
        ' gives the script a new URL.
        If Settings.HostSettings.CrmEnableCompositeFiles Then
            Page.ClientScript.RegisterClientScriptInclude("viewtemplateedit", ResolveUrl("~/DesktopModules/Welnovel/DMX/js/ViewTemplateEdit.js"))
        Else
            Page.ClientScript.RegisterClientScriptInclude("viewtemplateedit", ResolveUrl("~/DesktopModules/Welnovel/DMX/js/ViewTemplateEdit.js") & "?_=" & Settings.Configuration.DmxVersion)
        End If

        Request.Params.ReadValue("Type", TemplateTypeName)
        ' TemplateTypeName becomes a folder segment in Page_Load and in both path helpers, so
        ' anything that is not a single plain folder name falls back to ViewTemplates.
        If Not IsValidFolderName(TemplateTypeName) Then
            TemplateTypeName = "ViewTemplates"
        End If
        Select Case TemplateTypeName.ToLower

        End Select


    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        lblError.Text = ""

        ' The template list is built only on the first plain request; postbacks and both callbacks
        ' rely on the dropdown's restored state instead.
        If (Not (IsPostBack) And Not ContentCallBack.IsCallback And Not SaveCallBack.IsCallback) Then

            tblEdit.Visible = False

            ddFile.Attributes.Add("onChange", "Javascript:changeTemplate(this.options[this.selectedIndex].value)")

            cmdReturn.Attributes.Add("onClick", "Javascript:checkSave();return true;")

            ClientAPI.AddButtonConfirm(cmdDelete, Localization.GetString("Delete.Confirm", LocalResourceFile))

            ddTemplates.Items.Clear()
            ddTemplates.Items.Add(New ListItem("Default [System]", "[G]" & "Default"))

            Dim dirinfo As DirectoryInfo
            ' System templates are subfolders of Resources/<type> and get the "[G]" prefix; local
            ' ones, from the mapped TemplateType path, get "[P]". Every value therefore has a
            ' three-character prefix that later code strips with Mid(…, 4).
            Dim dir As New DirectoryInfo(HttpContext.Current.Server.MapPath(DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/Resources/" & TemplateTypeName & "/")))
            For Each dirinfo In dir.GetDirectories
                If dirinfo.Name <> "Default" Then
                    ddTemplates.Items.Add(New ListItem(dirinfo.Name & " [System]", "[G]" & dirinfo.Name))
                End If
            Next

            dir = New DirectoryInfo(Paths.GetMappedPath(TemplateType))
            For Each dirinfo In dir.GetDirectories
                ddTemplates.Items.Add(New ListItem(dirinfo.Name & " [Local]", "[P]" & dirinfo.Name))
            Next

            ' If the stored template is not in the list, FindByValue returns Nothing and the
            ' exception is swallowed, so the first item, Default [System], stays selected.
            Try
                ddTemplates.Items.FindByValue(Settings.ModuleSettings.Template).Selected = True
            Catch ex As Exception
            End Try

            ' System templates can be copied or downloaded but not edited or deleted, so those two
            ' buttons are hidden for "[G]" values.
            If (ddTemplates.SelectedValue.StartsWith("[G]")) Then
                cmdEdit.Visible = False
                cmdDelete.Visible = False
            Else
                cmdEdit.Visible = True
                cmdDelete.Visible = True
            End If

        End If

        ' Set on every request, including callbacks, so the loading panel is always configured.
        ContentCallBack.LoadingPanelClientTemplate = UI.Utilities.GetLoadingPanelClientTemplate(AppPath)

    End Sub

    Private Sub ddTemplates_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddTemplates.SelectedIndexChanged
        If (ddTemplates.SelectedValue.StartsWith("[G]")) Then
            cmdEdit.Visible = False
            cmdDelete.Visible = False
        Else
            cmdEdit.Visible = True
            cmdDelete.Visible = True
        End If

    End Sub

    Private Sub cmdDownload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDownload.Click

        Try
            Dim zipPath As String
            ' The zip goes into the local templates folder and is named after the template, e.g.
            ' "[P]Blue" gives "Blue.zip". An older zip of that name is deleted first so its
            ' contents are not kept.
            zipPath = Paths.GetMappedPath(TemplateType) & Mid(ddTemplates.SelectedValue, 4) & ".zip"
            If File.Exists(zipPath) Then
                File.Delete(zipPath)
            End If

            Dim files As New List(Of String)

            ' Full paths are collected with TemplatePath as the base, so the zip entries can be
            ' stored relative to the template folder.
            GetTemplateFileList(files, TemplatePath, TemplatePath, True)
            Components.Compression.AddFilesToZip(zipPath, files, TemplatePath, False)

            ' Redirects to the public URL of the same zip; passing False lets the request finish
            ' instead of ending it.
            Response.Redirect(Paths.GetPath(TemplateType) & Mid(ddTemplates.SelectedValue, 4) & ".zip", False)

        Catch exc As Exception
            ReturnError(exc.Message)
        End Try

    End Sub

    Private Sub cmdUpload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUpload.Click
        If Not ctlUpload.HasFile Then
            ReturnError(Localization.GetString("MustUploadFile.Error", LocalResourceFile))
            Exit Sub
        End If

        Dim fileName As String

        ' The upload is saved in the local templates root itself, beside the template folders,
        ' before it is extracted.
        fileName = GetMappedPath(TemplateType) & ctlUpload.FileName

        If Not fileName.ToLower.EndsWith(".zip") Then
            ReturnError(Localization.GetString("MustBeZip.Error", LocalResourceFile))
            Exit Sub
        End If

        Dim templateName As String
        ' The name from the text box wins; otherwise the zip's own name is used, e.g. "Blue.zip"
        ' gives "Blue".
        templateName = txtUpload.Text.Trim
        If templateName = "" Then
            templateName = Path.GetFileNameWithoutExtension(ctlUpload.FileName)
        End If
        If Not IsValidFolderName(templateName) Then
            ReturnError("Invalid template name.")
            Exit Sub
        End If
        Dim newTemplatePath As String
        newTemplatePath = GetMappedPath(TemplateType) & templateName

        If Directory.Exists(newTemplatePath) Then
            ReturnError(Localization.GetString("TemplateExists.Error", LocalResourceFile))
            Exit Sub
        End If

        Try
            ctlUpload.SaveAs(fileName)
            ' Extracts into a new folder named after the template; the last argument is True for
            ' anyone who is not a superuser.
            Components.Compression.UnzipFile(fileName, newTemplatePath, True, Not User.IsSuperUser)
        Catch exc As Exception
            ReturnError(exc.Message)
            Exit Sub
        End Try

        ' Adds the list entry only if it is missing, then selects it so the new template is
        ' current and can be edited or deleted.
        If ddTemplates.Items.FindByValue("[P]" & templateName) Is Nothing Then
            ddTemplates.Items.Add(New ListItem(templateName & " [Local]", "[P]" & templateName))
        End If
        ddTemplates.ClearSelection()
        ddTemplates.Items.FindByValue("[P]" & templateName).Selected = True

        cmdEdit.Visible = True
        cmdDelete.Visible = True
        txtUpload.Text = ""


    End Sub

    Private Sub cmdCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCopy.Click

        Dim templateName As String
        templateName = txtCopy.Text.Trim
        If String.IsNullOrEmpty(templateName) Then
            ReturnError(Localization.GetString("CopyRequired.Error", LocalResourceFile))
            Exit Sub
        End If
        If Not IsValidFolderName(templateName) Then
            ReturnError("Invalid template name.")
            Exit Sub
        End If
        Dim newTemplatePath As String
        newTemplatePath = GetMappedPath(TemplateType) & templateName

        If Directory.Exists(newTemplatePath) Then
            ReturnError(Localization.GetString("TemplateExists.Error", LocalResourceFile))
            Exit Sub
        End If

        ' Copies whichever template is selected, system or local; the copy is always created as a
        ' local "[P]" template.
        Common.Globals.XCopy(TemplatePath, newTemplatePath)

        If ddTemplates.Items.FindByValue("[P]" & templateName) Is Nothing Then
            ddTemplates.Items.Add(New ListItem(templateName & " [Local]", "[P]" & templateName))
        End If
        ddTemplates.ClearSelection()
        ddTemplates.Items.FindByValue("[P]" & templateName).Selected = True

        cmdEdit.Visible = True
        cmdDelete.Visible = True
        txtCopy.Text = ""

    End Sub

    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDelete.Click

        Try
            ' Removes the selected template folder and all its contents, then falls back to
            ' selecting Default [System]. On an exception the list is left unchanged.
            Directory.Delete(TemplatePath, True)

            ddTemplates.Items.Remove(ddTemplates.SelectedItem)
            ddTemplates.ClearSelection()
            ddTemplates.Items.FindByValue("[G]Default").Selected = True
            cmdEdit.Visible = False
            cmdDelete.Visible = False
            txtCopy.Text = ""

        Catch exc As Exception
            ReturnError(exc.Message)
        End Try

    End Sub

    Private Sub cmdEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEdit.Click
        ddFile.Items.Clear()
        ' Lists the files relative to the template folder, so ddFile values can be appended
        ' straight to TemplatePath.
        AddFilesToDropdown(TemplatePath, TemplatePath)

        ' Loads the first file in the list, which is selected by default after the dropdown is
        ' refilled.
        txtContent.Text = Common.Globals.GetAString(Common.Globals.ReadFile(TemplatePath & ddFile.SelectedValue))
        txtContent.Attributes.Add("onKeyPress", "Javascript:templateChanged(this.value)")
        txtContent.Attributes.Add("onChange", "Javascript:templateChanged(this.value)")

        tblEdit.Visible = True
        ' Locks the template choice while the editor is open. cmdReturn_Click uses the disabled
        ' dropdown to tell edit mode from browse mode.
        ddTemplates.Enabled = False
        txtCopy.Enabled = False
        cmdCopy.Enabled = False
        cmdEdit.Enabled = False
        cmdDelete.Enabled = False

    End Sub

    Private Sub cmdReturn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdReturn.Click

        ' In edit mode, Return only closes the editor. Otherwise it saves a changed template
        ' choice to module settings and navigates back.
        If Not ddTemplates.Enabled Then
            tblEdit.Visible = False
            ddTemplates.Enabled = True
            txtCopy.Enabled = True
            cmdCopy.Enabled = True
            cmdEdit.Enabled = True
            cmdDelete.Enabled = True
        Else
            If Settings.ModuleSettings.Template <> ddTemplates.SelectedValue Then
                Settings.ModuleSettings.Template = ddTemplates.SelectedValue
                Settings.ModuleSettings.UpdateSettings()
            End If
            ' Passing False lets execution continue, so the zip cleanup below still runs.
            Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(), False)
        End If

        Dim f As String
        ' Every zip in the local templates root, from downloads or uploads, is removed; files that
        ' cannot be deleted are skipped silently.
        For Each f In Directory.GetFiles(Paths.GetMappedPath(TemplateType), "*.zip")
            Try
                File.Delete(f)
            Catch
            End Try
        Next

    End Sub

    Private Sub ContentCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs) Handles ContentCallBack.Callback

        ' Parameters come from the client script as the template value with its prefix, followed
        ' by the file path relative to that template.
        Dim templateName As String = e.Parameters(0)
        Dim templateFile As String = e.Parameters(1)

        ' The path is checked by GetTemplateFilePath, which throws for a file outside the
        ' template's folder.
        txtContent.Text = Common.Globals.GetAString(Common.Globals.ReadFile(GetTemplateFilePath(templateName, templateFile)))
        txtContent.Attributes.Add("onKeyPress", "Javascript:templateChanged(this.value)")
        txtContent.Attributes.Add("onChange", "Javascript:templateChanged(this.value)")

        ' Only the text box's markup is returned to the client, which is why its script attributes
        ' are set again here.
        txtContent.RenderControl(e.Output)

    End Sub

    Private Sub SaveCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs) Handles SaveCallBack.Callback

        Dim templateName As String = e.Parameters(0)
        Dim templateFile As String = e.Parameters(1)
        Dim content As String = e.Parameters(2)

        ' Overwrites the file with the edited text, using the same path check as loading.
        Common.Globals.SaveTextToFile(GetTemplateFilePath(templateName, templateFile), content)

    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Recursively adds files, each folder's own files before its subfolders. In relative mode the
    ''' base prefix is cut off, e.g. base "C:\T\Blue\" and file "C:\T\Blue\css\a.css" give
    ''' "css\a.css". The base must end with a separator.
    ''' </summary>
    Private Sub GetTemplateFileList(ByRef list As List(Of String), ByVal basepath As String, ByVal path As String, ByVal Fullpath As Boolean)

        Dim f As String
        For Each f In Directory.GetFiles(path, "*.*")
            If Fullpath Then
                list.Add(f)
            Else
                Dim relativePath As String
                relativePath = Mid(f, basepath.Length + 1)
                list.Add(relativePath)
            End If

        Next

        Dim d As String
        For Each d In Directory.GetDirectories(path)
            GetTemplateFileList(list, basepath, d, Fullpath)

        Next
    End Sub

    Private Sub AddFilesToDropdown(ByVal basepath As String, ByVal path As String)
        Dim files As New List(Of String)

        GetTemplateFileList(files, basepath, path, False)

        For Each file As String In files
            ddFile.Items.Add(New ListItem(file, file))
        Next

    End Sub

    Private Sub ReturnError(ByVal message As String)

        ' Replaces any earlier message rather than appending; Page_Load clears it on every
        ' request.
        lblError.Text = message & "<br />"

    End Sub

    Private Function IsValidFolderName(ByVal name As String) As Boolean
        ' Rejects empty names, names with characters not allowed in file names, anything that is
        ' not a bare final path part, and the "." and ".." entries, so the result is one folder
        ' directly under its parent.
        If String.IsNullOrEmpty(name) OrElse name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Return False
        End If
        Return name = Path.GetFileName(name) AndAlso name <> "." AndAlso name <> ".."
    End Function

    ''' <summary>
    ''' Strips the three-character prefix and resolves the name under the system Resources folder
    ''' for "[G]" or the local templates folder otherwise, always ending with a separator, e.g.
    ''' "[P]Blue" gives "&lt;local&gt;\Blue\".
    ''' </summary>
    Private Function GetTemplateMappedPath(ByVal templateName As String) As String

        Dim mappedPath As String
        If templateName.StartsWith("[G]") Then
            mappedPath = HttpContext.Current.Server.MapPath(DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/Resources/" & TemplateTypeName & "/")) & Mid(templateName, 4) & Path.DirectorySeparatorChar
        Else
            mappedPath = GetMappedPath(TemplateType) & Mid(templateName, 4) & Path.DirectorySeparatorChar
        End If
        Return mappedPath
    End Function

    Private Function GetTemplateFilePath(ByVal templateName As String, ByVal templateFile As String) As String

        Dim basePath As String
        If templateName.StartsWith("[G]") Then
            basePath = HttpContext.Current.Server.MapPath(DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/Resources/" & TemplateTypeName & "/"))
        Else
            basePath = GetMappedPath(TemplateType)
        End If
        ' Normalized so that it ends in exactly one separator, which makes the prefix comparisons
        ' below exact.
        basePath = Path.GetFullPath(basePath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar

        Dim templateFolder As String = Path.GetFullPath(GetTemplateMappedPath(templateName))
        Dim filePath As String = Path.GetFullPath(templateFolder & templateFile)

        ' Both paths are fully resolved first, so "..\" parts are already collapsed. The template
        ' folder must lie strictly inside the base and the file strictly inside the template
        ' folder. For example, "..\..\x.txt" resolves outside the folder and is rejected, and an
        ' empty name after the prefix makes the folder equal to the base and is rejected too.
        If Not templateFolder.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) OrElse templateFolder.Length <= basePath.Length _
            OrElse Not filePath.StartsWith(templateFolder, StringComparison.OrdinalIgnoreCase) OrElse filePath.Length <= templateFolder.Length Then
            Throw New ArgumentException("Invalid template file.", "templateFile")
        End If
        Return filePath
    End Function

#End Region

End Class

End Namespace
