' Builds the module's management dashboard: a repeater of icon buttons, each linking to an admin
' sub-page through EditUrl. On the first load it adds the module CSS, then collects MgtButton
' entries according to the current DMX user's flags. The doc-admin, god-mode and superuser groups
' are checked independently, so a user with several flags gets every matching group in that order.
' Most titles and tooltips come from the shared Menu resource file, while the help and license
' entries use this control's own resource file. On postback the list is not rebuilt.
Imports DotNetNuke.Services.Localization

Namespace Admin
Partial Class ControlPanel
    Inherits DotNetNuke.Entities.Modules.PortalModuleBase

#Region "Private Members"

    ''' <summary>
    ''' Holds the icon folder URL once it has been resolved or set.
    ''' </summary>
    Private _imagePath As String
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' The first read resolves the app-relative 48-pixel icon folder under the module; an assigned
    ''' value overrides it, and assigning Nothing makes the next read resolve it again.
    ''' </summary>
    Public Property ImagePath() As String
        Get
            If _imagePath Is Nothing Then
                _imagePath = ResolveUrl("~/DesktopModules/Welnovel/DMX/images/icon48/")
            End If
            Return _imagePath
        End Get
        Set(value As String)
            _imagePath = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' One dashboard tile with a title, an icon key string, a target URL and a description; the
    ''' constructor sets all four fields.
    ''' </summary>
    Public Structure MgtButton

        Public Sub New(ByVal buttonTitle As String, ByVal buttonIcon As String, ByVal buttonUrl As String, ByVal buttonDescription As String)
            Me.Title = buttonTitle
            Me.Icon = buttonIcon
            Me.Url = buttonUrl
            Me.Description = buttonDescription
        End Sub

        Public Title As String
        Public Icon As String
        Public Url As String
        Public Description As String

    End Structure

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' The CSS is added only on the initial request, together with the button list.
            UI.Utilities.AddModuleCss(Page)

            ' Add MgtButtons 
            Dim mgtButtons As New List(Of MgtButton)

            ' A single user lookup supplies the three flags that choose the button groups.
            Dim currentUser = Security.DMXUser.GetCurrentUser
            ' Doc admins get ten buttons covering categories, attributes, RSS, notifications,
            ' extensions, file types, scripts, add-ons, recovery and adding to DNN.
            If currentUser.IsDocAdmin Then
                ' Each entry pairs the "<Key>5.Text" title with the "<Key>5.ToolTip" description
                ' from the Menu resource file, and EditUrl builds the link from the control key.
                mgtButtons.Add(New MgtButton(Localization.GetString("Categories5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-cabinet_48-png", EditUrl("Categories"), Localization.GetString("Categories5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                mgtButtons.Add(New MgtButton(Localization.GetString("Attributes5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-form_48-png", EditUrl("Attributes"), Localization.GetString("Attributes5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                mgtButtons.Add(New MgtButton(Localization.GetString("AdminRssSettings5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-rss_48-png", EditUrl("RssSettings"), Localization.GetString("AdminRssSettings5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                mgtButtons.Add(New MgtButton(Localization.GetString("Notifications5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-mail_48-png", EditUrl("Notifications"), Localization.GetString("Notifications5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                ' Extensions and FileTypes share the same icon key.
                mgtButtons.Add(New MgtButton(Localization.GetString("Extensions5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-product_finished_48-png", EditUrl("Extensions"), Localization.GetString("Extensions5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                mgtButtons.Add(New MgtButton(Localization.GetString("FileTypes5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-product_finished_48-png", EditUrl("FileTypes"), Localization.GetString("FileTypes5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                mgtButtons.Add(New MgtButton(Localization.GetString("RunScript5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-script_48-png", EditUrl("RunScript"), Localization.GetString("RunScript5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                mgtButtons.Add(New MgtButton(Localization.GetString("AdminAddonSettings5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-application_modules_48-png", EditUrl("AddonSettings"), Localization.GetString("AdminAddonSettings5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                mgtButtons.Add(New MgtButton(Localization.GetString("Recover5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-recycle_bin_reload_48-png", EditUrl("Recover"), Localization.GetString("Recover5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                mgtButtons.Add(New MgtButton(Localization.GetString("AddToDnn5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-48-dnn-png", EditUrl("AddToDnn"), Localization.GetString("AddToDnn5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
            End If
            ' God-mode users get four settings buttons: main options, search, storage and upload,
            ' appended after any doc-admin buttons.
            If currentUser.IsInGodMode Then
                mgtButtons.Add(New MgtButton(Localization.GetString("AdminMainOptions5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-boolean_field_48-png", EditUrl("MainOptions"), Localization.GetString("AdminMainOptions5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                mgtButtons.Add(New MgtButton(Localization.GetString("AdminSearchSettings5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-zoom_48-png", EditUrl("SearchSettings"), Localization.GetString("AdminSearchSettings5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                mgtButtons.Add(New MgtButton(Localization.GetString("AdminStorageSettings5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-safety_box_48-png", EditUrl("StorageSettings"), Localization.GetString("AdminStorageSettings5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                mgtButtons.Add(New MgtButton(Localization.GetString("AdminUploadSettings5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-world_upload_48-png", EditUrl("UploadSettings"), Localization.GetString("AdminUploadSettings5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
            End If
            ' Superusers get help, languages and license; help and license read "<Key>.Text" and
            ' "<Key>.Help" from LocalResourceFile instead of the Menu file.
            If currentUser.IsSuperUser Then
                mgtButtons.Add(New MgtButton(Localization.GetString("GetHelp.Text", LocalResourceFile), "dmxicon-is-help_48-png", EditUrl("GetHelp"), Localization.GetString("GetHelp.Help", LocalResourceFile)))
                mgtButtons.Add(New MgtButton(Localization.GetString("AdminLanguages5.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"), "dmxicon-is-world_48-png", EditUrl("Languages"), Localization.GetString("AdminLanguages5.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")))
                mgtButtons.Add(New MgtButton(Localization.GetString("License.Text", LocalResourceFile), "dmxicon-is-serial_number_48-png", EditUrl("License"), Localization.GetString("License.Help", LocalResourceFile)))
            End If

            ' A user with none of the three flags binds an empty list, so the repeater renders no
            ' buttons.
            rpButtons.DataSource = mgtButtons
            rpButtons.DataBind()
        End If

    End Sub

End Class
End Namespace
