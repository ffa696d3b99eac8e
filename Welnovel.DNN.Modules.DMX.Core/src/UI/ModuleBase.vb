' Supplies a shared base for the module's DotNetNuke user controls, exposing per-request context
' such as settings, the current user, locale, query and document type, each created on first read
' and kept in a private field. Page_Init sets the application path and registers jQuery, optional
' Bootstrap files and the page guide script. RequestFixedXml reads that path, so it belongs after
' Init. UserXml, XslParams and RequestFixedXml build XML and parameter strings and store them in
' the DotNetNuke data cache under keys made from portal, user, tab and request values. Render
' appends license notices for one dispatch control, and DetailsBase adds an entry ID, which can
' come from a node ID, and loads the entry when it is first read.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml

Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Services
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Licensing
Imports Welnovel.DNN.Modules.DMX.Common.Settings

Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Lists
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Log.EventLog
Imports DotNetNuke.Security
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.FileSystem
Imports DotNetNuke.Framework.JavaScriptLibraries
Imports DotNetNuke.Web.Client

Namespace UI
''' -----------------------------------------------------------------------------
''' <summary>
''' The ModuleBase class provides an encapsulation of the relevant DMX properties
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public MustInherit Class ModuleBase
    Inherits DotNetNuke.Entities.Modules.PortalModuleBase

    Private _license As License
    Private _settings As Settings
    Private _query As Framework.Query
    ''' <summary>
    ''' Nothing means not yet read; Locale fills it from the thread culture on first access.
    ''' </summary>
    Private _locale As String = Nothing
    Private _userXml As String = Nothing
    Private _requestFixedXml As String = Nothing
    ''' <summary>
    ''' Set only in Page_Init and Nothing before that; AppPath and the Host element of
    ''' RequestFixedXml pass it through unchanged.
    ''' </summary>
    Private _appPath As String = Nothing
    Private _user As DMXUser = Nothing
    ''' <summary>
    ''' One-letter document type code; an empty or Nothing value makes the DocType getter look it up
    ''' again.
    ''' </summary>
    Private _docType As String = Nothing
    ''' <summary>
    ''' An empty string marks the download base URL as not yet resolved; DownloadUrl fills it once
    ''' per instance.
    ''' </summary>
    Private _downloadPath As String = ""
    Private ReadOnly _logger As DotNetNuke.Instrumentation.ILog = DotNetNuke.Instrumentation.LoggerSource.Instance.GetLogger("DMX")
    ''' <summary>
    ''' Replaced on every XslParams read, either from the cache or by a fresh build, so it holds
    ''' only the last dictionary returned.
    ''' </summary>
    Private _xslParams As Dictionary(Of String, String)

    ''' <summary>
    ''' Writes a fixed string into application state each time an instance is created, so it needs
    ''' HttpContext.Current to be available during construction.
    ''' </summary>
    Sub New()
        'Emergency measures because of licensing issue at ComponentArt
        System.Web.HttpContext.Current.Application("ComponentArtWebUI_WelnovelKey") = "This edition of ComponentArt Web.UI is licensed for Welnovel products only."
    End Sub
#Region "Public Properties"
    ''' <summary>
    ''' The getter reads through the ModuleConfiguration override below, so a nested control reports
    ''' its host module's ID; the setter writes only the base ModuleId, which this getter does not
    ''' read.
    ''' </summary>
    Public Overloads Property ModuleId() As Integer
        Get
            Return ModuleConfiguration.ModuleID
        End Get
        Set(value As Integer)
            MyBase.ModuleId = value
        End Set
    End Property
    Public Property Query() As Framework.Query
        Get
            ' Built from the request, portal settings, current user and module settings; because
            ' User and Settings are lazy too, the first Query read may also create them.
            If _query Is Nothing Then _query = New Framework.Query(Request, PortalSettings, User, Settings.ModuleSettings)
            Return _query
        End Get
        Set(value As Framework.Query)
            _query = value
        End Set
    End Property

    Private _PageGuideBlurb As String = Nothing
    ''' <summary>
    ''' Loads the page guide script that matches the running DotNetNuke major version, puts
    ''' localized text in place of its two placeholder tokens and caches the result per portal and
    ''' locale. The instance field keeps it too, so later reads skip the cache lookup.
    ''' </summary>
    Public ReadOnly Property PageGuideBlurb As String
        Get
            If _PageGuideBlurb Is Nothing Then
                ' For example, portal 0 with locale en-US gives the key "PGBlurb0-en-US".
                Dim CacheKey As String = "PGBlurb" & PortalSettings.PortalId.ToString & "-" & Locale
                _PageGuideBlurb = CStr(DataCache.GetCache(CacheKey))

                If _PageGuideBlurb Is Nothing Then
                    ' Major version 6 gets its own script; every other major version, 7 and later
                    ' included, uses the dnn7 file.
                    Select Case DotNetNuke.Application.DotNetNukeContext.Current.Application.Version.Major
                        Case 6
                            _PageGuideBlurb = Common.Globals.ReadFile(Common.Paths.GetModuleMapPath() & "/js/pageguide.dnn6.js")
                        Case Else
                            _PageGuideBlurb = Common.Globals.ReadFile(Common.Paths.GetModuleMapPath() & "/js/pageguide.dnn7.js")
                    End Select

                    ' Replace is plain text substitution, so every occurrence of the token in the
                    ' script is swapped for the localized value.
                    _PageGuideBlurb = _PageGuideBlurb.Replace("pageguide_close_value", Localization.GetString("pageguide_close_value", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"))
                    _PageGuideBlurb = _PageGuideBlurb.Replace("pageguide_toggle_value", Localization.GetString("pageguide_toggle_value", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"))

                    DataCache.SetCache(CacheKey, _PageGuideBlurb)
                End If
            End If
            Return _PageGuideBlurb
        End Get
    End Property

    ''' <summary>
    ''' Built from PortalId and ModuleId on first read; ModuleId comes from ModuleConfiguration, so
    ''' this depends on the configuration being resolvable from this control or its parents.
    ''' </summary>
    Public Property Settings() As Settings
        Get
            If _settings Is Nothing Then _settings = New Settings(PortalId, ModuleId)
            Return _settings
        End Get
        Set(value As Settings)
            _settings = value
        End Set
    End Property
    ''' <summary>
    ''' Fetched once per instance; assigning a value replaces it for later reads by XslParams,
    ''' UserXml, UserId and, if not yet built, Query.
    ''' </summary>
    Public Property User() As DMXUser
        Get
            If _user Is Nothing Then
                _user = DMXUser.GetCurrentUser()
            End If
            Return _user
        End Get
        Set(value As DMXUser)
            _user = value
        End Set
    End Property
    ''' <summary>
    ''' Not kept in a field; each read calls GetPortalInfo again.
    ''' </summary>
    Public ReadOnly Property Portal() As PortalInfo
        Get
            Return Welnovel.DNN.Modules.DMX.Common.Globals.GetPortalInfo(Me.PortalId)
        End Get
    End Property
    ''' <summary>
    ''' Taken from the thread culture on first read, e.g. "en-US"; a culture change later in the
    ''' same request is not picked up.
    ''' </summary>
    Public ReadOnly Property Locale() As String
        Get
            If _locale Is Nothing Then
                _locale = Threading.Thread.CurrentThread.CurrentCulture.Name
            End If
            Return _locale
        End Get
    End Property
    ''' <summary>
    ''' Builds the string parameters handed to stylesheets for the current user, reusing the cached
    ''' dictionary when one exists.
    ''' </summary>
    Public ReadOnly Property XslParams() As Dictionary(Of String, String)
        Get
            ' The parameters are cached per portal and username, so role or permission changes show only once
            ' this entry is rebuilt.
            Dim cacheKey As String = "UserXsl" + PortalId.ToString + "-" + User.Username.ToString()
            _xslParams = CType(DataCache.GetCache(cacheKey), Dictionary(Of String, String))
            If _xslParams Is Nothing Then
                _xslParams = New Dictionary(Of String, String)
                _xslParams.Add("IsDocAdmin", User.IsDocAdmin.ToString())
                ' This IsAdmin carries IsInGodMode, whereas the IsAdmin attribute in UserXml
                ' carries IsDocAdmin.
                _xslParams.Add("IsAdmin", User.IsInGodMode.ToString())

                ' Each permission is wrapped in pipes, e.g. permissions A and B give "|A||B|", so
                ' a stylesheet can test membership by searching for "|A|" without partial matches.
                Dim appPerms As New Text.StringBuilder
                For Each permValue As String In User.ApplicationPermissions
                    appPerms.AppendFormat("|{0}|", permValue)
                Next
                _xslParams.Add("AppPerms", appPerms.ToString())

                DataCache.SetCache(cacheKey, _xslParams)
            End If
            Return _xslParams
        End Get
    End Property
    ''' <summary>
    ''' Assembles a UserInfo element with escaped user attributes, a Roles list and fragments from
    ''' add-ons that support request XML, then caches the finished string.
    ''' </summary>
    Public ReadOnly Property UserXml() As String
        Get
            ' The cache key holds the portal and username, so the XML is reused across requests
            ' for that name within a portal.
            Dim cacheKey As String = "UserXml" + PortalId.ToString + "-" + User.Username.ToString()
            _userXml = CType(DataCache.GetCache(cacheKey), String)
            If _userXml Is Nothing Then
                _userXml = "<UserInfo"
                _userXml &= " DisplayName=""" & Common.Globals.XmlSafeValue(User.DisplayName) & """"
                _userXml &= " Email=""" & Common.Globals.XmlSafeValue(User.Email) & """"
                ' Written without escaping because it is an integer.
                _userXml &= " UserID=""" + UserId.ToString + """"
                _userXml &= " Username=""" & Common.Globals.XmlSafeValue(User.Username) & """"
                _userXml &= " IsAdmin=""" & User.IsDocAdmin & """"
                _userXml &= " CanUseWebDAV=""" & User.CanUseWebDAV & """"
                _userXml &= " IsSuperUser=""" + User.IsSuperUser.ToString + """>"
                _userXml &= "<Roles>"
                ' now do the Roles (and Perms ?)
                Try
                    For Each role As UserRoleInfo In DotNetNuke.Security.Roles.RoleProvider.Instance().GetUserRoles(User, True)
                        _userXml &= "<Role>" & Common.Globals.XmlSafeValue(role.RoleName) & "</Role>"
                    Next
                Catch ex As Exception
                End Try
                _userXml &= "</Roles>"
                ' Each add-on with a controller type name is created by reflection; one that fails
                ' adds an error element and a log entry instead of stopping the loop, so the
                ' remaining add-ons still contribute.
                For Each addon As AddonInfo In AddonsController.GetAddonsWithFeature(AddonsController.AddonFeatures.SupportsRequestXml)
                    If Not String.IsNullOrEmpty(addon.Controller) Then
                        Try
                            Dim xml As IRequestXml = DotNetNuke.Framework.Reflection.CreateObject(addon.Controller, addon.Controller)
                            _userXml &= xml.UserXml(User)
                        Catch ex As Exception
                            _userXml &= "<error controller=""" & addon.Controller & """ message=""" & Common.Globals.XmlSafeValue(ex.Message) & """ />"
                            LoggingController.LogMessage(PortalId, ex, Services.Logging.SimpleLogger.Level.[Error], "Can't create addon User XML")
                        End Try
                    End If
                Next
                _userXml &= "</UserInfo>"

                DataCache.SetCache(cacheKey, _userXml)
            End If

            Return _userXml
        End Get
    End Property
    ''' <summary>
    ''' Returns the user XML followed by the shared request XML: module and portal settings XML,
    ''' add-on settings fragments, tab ID, tab and default URLs, and Host and Portal elements.
    ''' </summary>
    Public ReadOnly Property RequestFixedXml() As String
        Get
            ' The field is filled once per instance and reused afterwards, while UserXml is looked
            ' up again on each read.
            If _requestFixedXml Is Nothing Then

                ' The key holds the alias, tab, module, locale, scheme and port, e.g. alias portal1,
                ' tab 56, module 7, locale en-US, http and port 80 give "FixedXmlportal1-56-7-en-US-http-80".
                Dim cacheKey As String = "FixedXml" + PortalSettings.PortalAlias.HTTPAlias + "-" + TabId.ToString + "-" + ModuleId.ToString + "-" + Locale + "-" + Request.Url.Scheme + "-" + Request.Url.Port.ToString
                _requestFixedXml = CType(DataCache.GetCache(cacheKey), String)
                If _requestFixedXml Is Nothing Then
                    ' First get the XML as defined in the Settings page (done by admins, so cachable)
                    _requestFixedXml = Settings.ModuleSettings.Xml & Settings.PortalSettings(True)

                    ' Same reflection pattern as in UserXml, but each add-on is asked for settings
                    ' XML for this portal and tab.
                    For Each addon As AddonInfo In AddonsController.GetAddonsWithFeature(AddonsController.AddonFeatures.SupportsRequestXml)
                        If Not String.IsNullOrEmpty(addon.Controller) Then
                            Try
                                Dim xml As IRequestXml = DotNetNuke.Framework.Reflection.CreateObject(addon.Controller, addon.Controller)
                                _requestFixedXml &= xml.SettingsXml(PortalId, TabId)
                            Catch ex As Exception
                                _requestFixedXml &= "<error controller=""" & addon.Controller & """ message=""" & Common.Globals.XmlSafeValue(ex.Message) & """ />"
                                LoggingController.LogMessage(PortalId, ex, Services.Logging.SimpleLogger.Level.[Error], "Can't create addon fixed XML")
                            End Try
                        End If
                    Next

                    '<TabId> & <tabUrl> & <host> & <portal> are also added here & cachable, but 
                    '    - not unique per user (cacheable for each user alike)
                    _requestFixedXml &= "<TabId>" & TabId.ToString & "</TabId>"

                    ' Full URL of the current tab, built from the application path, portal alias,
                    ' request scheme and the tab's navigate URL.
                    Dim tabUrl As String = Common.Urls.GetFullNavigateUrl(DotNetNuke.Common.Globals.ApplicationPath, PortalSettings.PortalAlias.HTTPAlias, Request.Url.Scheme, DotNetNuke.Common.Globals.NavigateURL(TabId))
                    ' Connector is "&amp;" when the URL already has a query string and "?"
                    ' otherwise. It is escaped because it goes into an XML attribute, e.g.
                    ' "/Default.aspx?tabid=56" gives "&amp;".
                    _requestFixedXml = _requestFixedXml & String.Format("<TabUrl DocType=""{0}"" Connector=""{1}"">{2}</TabUrl>", DocType, CStr(IIf(tabUrl.Contains("?"), "&amp;", "?")), Common.Globals.XmlSafeValue(tabUrl))

                    ' Same construction for the tab configured as the default in portal settings;
                    ' its Connector follows the TabUrl rule.
                    Dim DefURL As String = Common.Urls.GetFullNavigateUrl(DotNetNuke.Common.Globals.ApplicationPath, PortalSettings.PortalAlias.HTTPAlias, Request.Url.Scheme, DotNetNuke.Common.Globals.NavigateURL(Settings.PortalSettings.DefaultDMXTabID))
                    _requestFixedXml &= "<DefaultUrl Connector=""" & IIf(DefURL.Contains("?"), "&amp;", "?") & """>" & Common.Globals.XmlSafeValue(DefURL) & "</DefaultUrl>"

                    _requestFixedXml = _requestFixedXml & "<Host"
                    ' Concatenating a Nothing AppPath yields an empty Path attribute, which
                    ' happens if this is read before Page_Init.
                    _requestFixedXml = _requestFixedXml & " Path=""" & AppPath & """"
                    _requestFixedXml = _requestFixedXml & " Scheme=""" & Request.Url.Scheme & """"
                    ' Port 80 is written as an empty string and any other port with a leading
                    ' colon, e.g. 8080 gives ":8080" and 443 gives ":443", so templates can append
                    ' it directly after the host name.
                    If Request.Url.Port = 80 Then
                        _requestFixedXml = _requestFixedXml & " Port=""" & """"
                    Else
                        _requestFixedXml = _requestFixedXml & " Port="":" & Request.Url.Port.ToString & """"
                    End If
                    _requestFixedXml = _requestFixedXml & " UseFriendlyUrls=""" & Common.Globals.GetDotNetNukeHostSetting("UseFriendlyUrls") & """"
                    _requestFixedXml = _requestFixedXml & " DMXVersion=""" & ModuleConfiguration.DesktopModule.Version & """"
                    _requestFixedXml = _requestFixedXml & ">" & Request.Url.Host & "</Host>"

                    _requestFixedXml = _requestFixedXml & "<Portal"
                    _requestFixedXml = _requestFixedXml & " Scheme=""" & Request.Url.Scheme & """"
                    ' Same port rule as the Host element.
                    If Request.Url.Port = 80 Then
                        _requestFixedXml = _requestFixedXml & " Port=""" & """"
                    Else
                        _requestFixedXml = _requestFixedXml & " Port="":" & Request.Url.Port.ToString & """"
                    End If
                    _requestFixedXml = _requestFixedXml & ">" & PortalSettings.PortalAlias.HTTPAlias & "</Portal>"

                    DataCache.SetCache(cacheKey, _requestFixedXml)
                End If
            End If

            ' The fixed part is cached per alias, tab, module, locale, scheme and port and is shared by every user, so
            ' nothing user-specific may be added to it. User data comes only from UserXml, which
            ' is cached per portal and username and always placed first.
            Return UserXml & _requestFixedXml
        End Get
    End Property

    ''' <summary>
    ''' After Page_Init this always ends with a slash, e.g. "/" or "/site/"; before Init it is
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property AppPath() As String
        Get
            Return _appPath
        End Get
    End Property

    Public ReadOnly Property ModulePath() As String
        Get
            'slashes and starting slash will be added in skins and events
            Return "~/DesktopModules/Welnovel/DMX"
        End Get
    End Property

    ''' <summary>
    ''' Derived from User rather than the base control, so assigning User also changes this value.
    ''' </summary>
    Public ReadOnly Property UserId() As Integer
        Get
            Return User.UserID
        End Get
    End Property
    ''' <summary>
    ''' When the base has no configuration, it is taken from the parent control or, failing that,
    ''' the grandparent, if either is a PortalModuleBase. It is stored in the base, so the search
    ''' runs only until one is found.
    ''' </summary>
    Public Overloads Property ModuleConfiguration As ModuleInfo
        Get
            If MyBase.ModuleConfiguration Is Nothing Then
                Dim parentBaseModule As PortalModuleBase = TryCast(Parent, PortalModuleBase)
                If Not parentBaseModule Is Nothing Then
                    MyBase.ModuleConfiguration = parentBaseModule.ModuleConfiguration
                Else
                    ' this may be a module within a module
                    parentBaseModule = TryCast(Parent.Parent, PortalModuleBase)
                    If Not parentBaseModule Is Nothing Then
                        MyBase.ModuleConfiguration = parentBaseModule.ModuleConfiguration
                    End If
                End If
            End If
            Return MyBase.ModuleConfiguration
        End Get
        Set(value As ModuleInfo)
            MyBase.ModuleConfiguration() = value
        End Set
    End Property

    ''' <summary>
    ''' Resolves the tab's document type code. A "U" from Utilities.GetDocType makes it inspect the
    ''' skin's skinDocType literal: XHTML strict gives "S", other XHTML gives "T" and anything else
    ''' gives "L". The result is saved back for the tab, and if the literal is missing, "U" itself
    ''' is saved and returned.
    ''' </summary>
    Public Property DocType() As String
        Get
            If String.IsNullOrEmpty(_docType) Then
                _docType = Utilities.GetDocType(TabId)
                If _docType = "U" Then
                    Dim docCtrl As Control = Page.FindControl("skinDocType")
                    If Not docCtrl Is Nothing Then
                        ' Lowercased, so the checks ignore case; e.g. a transitional XHTML doctype
                        ' contains "xhtml" but not "strict" and yields "T".
                        Dim docTypeText As String = (CType(docCtrl, Literal)).Text.ToLower()
                        If docTypeText.IndexOf("xhtml") > -1 Then
                            If docTypeText.IndexOf("strict") > -1 Then
                                _docType = "S"
                            Else
                                _docType = "T"
                            End If
                        Else
                            _docType = "L"
                        End If
                    End If
                    Utilities.SetDocType(TabId, _docType)
                End If
            End If

            Return _docType
        End Get
        Set(value As String)
            _docType = value
        End Set
    End Property
#End Region

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        _appPath = DotNetNuke.Common.Globals.ApplicationPath
        ' Ensures a trailing slash, e.g. "/site" becomes "/site/".
        If Not _appPath.EndsWith("/") Then _appPath = _appPath & "/"

        ' Stores a marker in session on the first request of a session; later requests leave it
        ' unchanged.
        If Session("dmx") Is Nothing Then Session("dmx") = 1

        JavaScript.RequestRegistration(CommonJs.jQuery)

        ' Bootstrap stuff, based on Settings.ModuleSettings.ServeBootstrap
        If Settings.ModuleSettings.ServeBootstrap Then
            AddBootstrapCss()
            AddBootstrapJs()
        End If
        ' Now add PageGuide
        If Settings.PortalSettings.UsePageGuide Then
            ' The script include is registered under a fixed key, so several module instances on
            ' one page add it only once.
            Page.ClientScript.RegisterClientScriptInclude("PageGuide", ResolveUrl("~/DesktopModules/Welnovel/DMX/js/pageguide.min.js"))
            DotNetNuke.UI.Utilities.ClientAPI.RegisterClientScriptBlock(Page, "DMXPageGuide", "<script type=""text/javascript"">" & PageGuideBlurb & "</script>")
        End If
    End Sub


    ''' <summary>
    ''' Renders the control first, then appends license notices after its output, only for the
    ''' dispatch control type.
    ''' </summary>
    Protected Overrides Sub Render(output As HtmlTextWriter)
        MyBase.Render(output)

        ' Compares the runtime type name that ASP.NET generates from the .ascx path, so only the
        ' dispatch user control gets notices.
        If Me.GetType().ToString().ToLower() = "asp.desktopmodules_welnovel_dmx_dispatch_ascx" Then
            Dim license As License = LicenseController.GetCurrentLicense()
            ' Checks run in order: not activated, then an exceeded service shown to god-mode
            ' users, then temporary license expiry and finally the trial banner.
            If Not license.Activated Then
                output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">THIS MODULE IS NOT (YET) ACTIVATED</p>")
                Exit Sub
            Else
                ' And evaluates all three operands, so User is loaded even when the license is
                ' fine.
                If license.IsValid And license.ServiceExceeded And User.IsInGodMode Then
                    output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">" + license.StatusMessage + "</p>")
                Else
                    If license.TemporaryLicense Then
                        ' CInt rounds the remaining days, e.g. 13.6 days gives 14 and no
                        ' near-expiry notice, while 13.4 gives 13 and a notice for god-mode users.
                        Dim days As Integer = CInt(license.ExpiresDate.Subtract(Now()).TotalDays)
                        ' A negative count means expired and is shown to everyone; fewer than 14
                        ' days warns only god-mode users; otherwise a trial license shows the
                        ' trial banner.
                        If days < 0 Then
                            output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">The (temporary) license for Document Exchange has expired.</p>")
                            output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">Go to <a href=""http://www.docexchange.example/Clients/MyLicenses/tabid/132/Default.aspx"">your licenses page on www.docexchange.example</a> to check the status of your licenses and to renew this license. Log in using the account you received when you first bought this product. If you have any questions contact us on <a href=""mailto:info@docexchange.example"">info@docexchange.example</a>.</p>")
                            Exit Sub
                        ElseIf days < 14 AndAlso User.IsInGodMode Then
                            output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">The (temporary) license for Document Exchange expires in " + days.ToString + " days.</p>")
                            output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">Go to <a href=""http://www.docexchange.example/Clients/MyLicenses/tabid/132/Default.aspx"">your licenses page on www.docexchange.example</a> to check the status of your licenses and to renew this license. Log in using the account you received when you first bought this product. If you have any questions contact us on <a href=""mailto:info@docexchange.example"">info@docexchange.example</a>.</p>")
                            Exit Sub
                        ElseIf license.IsTrialLicense Then
                            output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">TRIAL VERSION</p>")
                            output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">Visit <a href=""http://www.docexchange.example/Buy/tabid/170/Default.aspx"">www.docexchange.example</a> to buy a license for this product. If you have any questions contact us on <a href=""mailto:info@docexchange.example"">info@docexchange.example</a>.</p>")
                        End If
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Resolves the API download path once per instance and appends the IDs, e.g. portal 0, tab 56
    ''' and entry 12 give "...Download?PortalId=0&amp;TabId=56&amp;EntryId=12".
    ''' </summary>
    Public Function DownloadUrl(EntryId As Integer) As String
        If _downloadPath = "" Then
            _downloadPath = ResolveUrl("~/DesktopModules/Welnovel/DMX/API/Entries/Download")
        End If
        Return _downloadPath & String.Format("?PortalId={0}&TabId={1}&EntryId={2}", PortalId, TabId, EntryId)
    End Function

    ''' <summary>
    ''' Asks the DotNetNuke services framework to add anti-forgery and AJAX script support to the
    ''' page, for client-side calls to web API services.
    ''' </summary>
    Public Sub AddDnnServicesFrameWork()
        DotNetNuke.Framework.ServiceLocator(Of DotNetNuke.Framework.IServicesFramework, DotNetNuke.Framework.ServicesFramework).Instance.RequestAjaxAntiForgerySupport()
        DotNetNuke.Framework.ServiceLocator(Of DotNetNuke.Framework.IServicesFramework, DotNetNuke.Framework.ServicesFramework).Instance.RequestAjaxScriptSupport()
    End Sub

    ''' <summary>
    ''' Registers the bundled Bootstrap stylesheet with a name and version, so the client resource
    ''' manager can treat other registrations of the same library as one.
    ''' </summary>
    Public Sub AddBootstrapCss()
        AddCss("bootstrap.min.css", "bootstrap", "3.4.1")
    End Sub

    Public Sub AddCss(cssFile As String, name As String, version As String)
        ' Files resolve under the module's css folder with priority 70 and no provider name.
        ClientResourceManagement.ClientResourceManager.RegisterStyleSheet(Page, String.Format("~/DesktopModules/Welnovel/DMX/css/{0}", cssFile), 70, "", name, version)
    End Sub

    Public Sub AddCss(cssFile As String)
        ClientResourceManagement.ClientResourceManager.RegisterStyleSheet(Page, String.Format("~/DesktopModules/Welnovel/DMX/css/{0}", cssFile))
    End Sub

    Public Sub AddBootstrapJs()
        AddScript("bootstrap.min.js", "bootstrap", "3.4.1")
    End Sub

    ''' <summary>
    ''' Takes a base name without extension and appends ".js", e.g. "grid" becomes ModulePath &amp;
    ''' "/js/grid.js".
    ''' </summary>
    Public Sub AddScript(name As String)
        ClientResourceManagement.ClientResourceManager.RegisterScript(Page, String.Format(ModulePath & "/js/{0}.js", name), 70)
    End Sub

    ''' <summary>
    ''' Unlike the one-argument overload, scriptName must include its extension.
    ''' </summary>
    Public Sub AddScript(scriptName As String, key As String, version As String)
        ClientResourceManagement.ClientResourceManager.RegisterScript(Page, String.Format(ModulePath & "/js/{0}", scriptName), 70, "", key, version)
    End Sub

End Class


''' <summary>
''' Adds the entry shown in detail views: an entry ID set directly or through a tree node ID, and
''' the entry record loaded on demand.
''' </summary>
Public Class DetailsBase
    Inherits ModuleBase

    ''' <summary>
    ''' -1 means no entry; Entry returns Nothing while it stays -1.
    ''' </summary>
    Private _entryId As Integer = -1
    Private _entry As EntryInfo = Nothing
    Private _nodeId As String

    Public Property EntryId() As Integer
        Get
            Return _entryId
        End Get
        Set(value As Integer)
            _entryId = value
        End Set
    End Property

    Public Property NodeId() As String
        Get
            Return _nodeId
        End Get
        Set(value As String)
            _nodeId = value
            ' Node IDs made of "ent" plus a number set EntryId, e.g. "ent42" gives 42 because Mid
            ' is 1-based and position 4 skips the prefix. Other IDs leave EntryId unchanged, and a
            ' non-numeric suffix makes Integer.Parse throw.
            If _nodeId.StartsWith("ent") Then
                _entryId = Integer.Parse(Mid(_nodeId, 4))
            End If
        End Set
    End Property

    Public Property Entry() As EntryInfo
        Get
            ' The entry is fetched only while none is held; changing EntryId after a load does not
            ' reload it.
            If _entry Is Nothing And _entryId > -1 Then _entry = EntriesController.GetEntry(PortalId, EntryId)
            Return _entry
        End Get
        Set(value As EntryInfo)
            _entry = value
        End Set
    End Property
End Class
End Namespace
