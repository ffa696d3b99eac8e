' Lets a host-level administrator view and edit the site's web.config: the request execution
' timeout, the IIS 6 and IIS 7 upload size limits, and on/off switches for the WebDAV and
' ContentAdvisor components. The XML document is loaded once per request in Init and shared by
' every handler. PreRender fills the text boxes from it, Update writes only the values that were
' edited, and each toggle button flips one component and saves at once.
Imports Welnovel.DNN.Modules.DMX.Common.WebConfig
Imports Welnovel.DNN.Modules.DMX.Framework

Imports DotNetNuke.Common.Globals
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Localization

Imports System.ComponentModel
Imports System.Web.UI.WebControls
Imports System.Xml

Namespace Admin
    Partial Public Class WebConfig
        Inherits AdminPanel

#Region "Private Members"

        ''' <summary>
        ''' Loaded in Page_Init, so it is set before Load, the click handlers and PreRender use it;
        ''' edits reach disk only through Config.Save.
        ''' </summary>
        Private _webConfig As XmlDocument

#End Region

#Region "Properties"

        Public Overrides ReadOnly Property RequiredPermission() As String
            Get
                Return "HOST"
            End Get
        End Property
#End Region

#Region "Event Handlers"

        Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
            _webConfig = Config.Load()
        End Sub

        Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

            If Not IsPostBack Then

                cmdCancel.NavigateUrl = NavigateURL(TabId)

                ' The WebDAV toggles are disabled and a notice is shown whenever the membership
                ' provider does not allow password retrieval.
                If Not DotNetNuke.Security.Membership.MembershipProviderConfig.PasswordRetrievalEnabled Then
                    cmdToggleWebDAVIIS6.Enabled = False
                    cmdToggleWebDAVIIS7.Enabled = False
                    lblNoWebDAV.Visible = True
                End If

            End If

        End Sub

        ''' <summary>
        ''' Runs after the click handlers, so the boxes show the values now held in _webConfig,
        ''' including any just written, and any text the user typed is replaced.
        ''' </summary>
        Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            txtExecutionTimeout.Text = ExecutionTimeoutStatus()
            txtMaxUploadIIS6.Text = MaxUploadStatusIIS6()
            txtMaxUploadIIS7.Text = MaxUploadStatusIIS7()
        End Sub

        Private Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUpdate.Click

            Dim changed As Boolean = False ' no need to save configuration if nothing changed

            ' An empty box leaves the setting alone, and so does a box that still equals the
            ' current value, so only edited fields mark the document changed.
            If txtExecutionTimeout.Text.Trim() <> "" Then
                Dim timeoutSeconds As Integer
                Dim currentTimeout As String = ExecutionTimeoutStatus()

                If txtExecutionTimeout.Text.Trim() <> currentTimeout Then
                    ' Non-numeric input returns at once: nothing is saved, including edits made by
                    ' earlier blocks, and no redirect happens.
                    If Not Integer.TryParse(txtExecutionTimeout.Text.Trim(), timeoutSeconds) Then Return
                    ' Writes under the full configuration/system.web path, while the status
                    ' readers find httpRuntime with a // search at any depth.
                    Dim rtNode As XmlNode = Common.WebConfig.GetOrCreateNode(_webConfig, "configuration/system.web/httpRuntime")
                    Common.WebConfig.SetOrCreateAttribute(rtNode, "executionTimeout", timeoutSeconds.ToString())
                    changed = True
                End If

            End If

            If txtMaxUploadIIS6.Text.Trim() <> "" Then
                Dim maxUploadBytes As Int64
                Dim currentMaxUploadIIS6 As String = MaxUploadStatusIIS6()

                ' The comparison is against the rounded-down megabyte figure, so a stored 5000 KB
                ' shows as 4, and leaving 4 in the box writes nothing.
                If txtMaxUploadIIS6.Text.Trim() <> currentMaxUploadIIS6 Then
                    If Not Int64.TryParse(txtMaxUploadIIS6.Text.Trim(), maxUploadBytes) Then Return
                    ' The box is in megabytes and maxRequestLength is in kilobytes, so 10 is
                    ' stored as 10240. Text that is not a whole number saves nothing.
                    maxUploadBytes = maxUploadBytes * 1024

                    Dim rtNode As XmlNode = Common.WebConfig.GetOrCreateNode(_webConfig, "configuration/system.web/httpRuntime")
                    Common.WebConfig.SetOrCreateAttribute(rtNode, "maxRequestLength", maxUploadBytes.ToString())
                    ' The disk threshold is given the same kilobyte value as the request limit.
                    Common.WebConfig.SetOrCreateAttribute(rtNode, "requestLengthDiskThreshold", maxUploadBytes.ToString())
                    changed = True
                End If

            End If

            If txtMaxUploadIIS7.Text.Trim() <> "" Then
                Dim maxUploadBytes As Int64
                Dim currentMaxUploadIIS7 As String = MaxUploadStatusIIS7()

                If txtMaxUploadIIS7.Text.Trim() <> currentMaxUploadIIS7 Then
                    If Not Int64.TryParse(txtMaxUploadIIS7.Text.Trim(), maxUploadBytes) Then Return
                    ' IIS 7's maxAllowedContentLength is in bytes, so 30 MB becomes 30 × 1024 ×
                    ' 1024 = 31457280.
                    maxUploadBytes = maxUploadBytes * 1024 * 1024

                    Dim rlNode As XmlNode = Common.WebConfig.GetOrCreateNode(_webConfig, "configuration/system.webServer/security/requestFiltering/requestLimits")
                    Common.WebConfig.SetOrCreateAttribute(rlNode, "maxAllowedContentLength", maxUploadBytes.ToString())
                    changed = True
                End If

            End If


            ' Redirect is passed False, so the response is not ended here and the rest of the page
            ' lifecycle still runs.
            If changed Then Config.Save(_webConfig)
            Response.Redirect(NavigateURL(TabId), False)

        End Sub

        ''' <summary>
        ''' Each toggle flips one component for one IIS version and saves straight away, with no
        ''' change check and no redirect.
        ''' </summary>
        Private Sub cmdToggleCAIIS6_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdToggleCAIIS6.Click
            ToggleComponent(_webConfig, Components.ContentAdvisor, "6")
            Config.Save(_webConfig)
        End Sub

        Private Sub cmdToggleCAIIS7_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdToggleCAIIS7.Click
            ToggleComponent(_webConfig, Components.ContentAdvisor, "7")
            Config.Save(_webConfig)
        End Sub

        Private Sub cmdToggleWebDAVIIS6_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdToggleWebDAVIIS6.Click
            ToggleComponent(_webConfig, Components.WebDAV, "6")
            Config.Save(_webConfig)
        End Sub

        Private Sub cmdToggleWebDAVIIS7_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdToggleWebDAVIIS7.Click
            ToggleComponent(_webConfig, Components.WebDAV, "7")
            Config.Save(_webConfig)
        End Sub


#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Uses the Boolean's text, True or False, as the resource key, so the resource file needs
        ''' entries for both.
        ''' </summary>
        Public Function GetStatusString(ByVal Aspect As String, ByVal IISVersion As Integer) As String
            Return Localization.GetString(GetStatus(Aspect, IISVersion).ToString(), LocalResourceFile)
        End Function

        Public Function GetStatus(ByVal Aspect As String, ByVal IISVersion As Integer) As Boolean
            Dim result As Boolean

            ' Aspect is lowercased and joined to the version, so ("WebDAV", 7) matches "webdav7";
            ' any other pair, such as version 8, reports False.
            Select Case Aspect.ToLower() & IISVersion.ToString()
                Case "webdav6"
                    result = IsPresent(_webConfig, Components.WebDAV, "6")
                Case "ca6"
                    result = IsPresent(_webConfig, Components.ContentAdvisor, "6")
                Case "webdav7"
                    result = IsPresent(_webConfig, Components.WebDAV, "7")
                Case "ca7"
                    result = IsPresent(_webConfig, Components.ContentAdvisor, "7")
                Case Else
                    result = False
            End Select

            Return result

        End Function

        Public Function ExecutionTimeoutStatus() As String
            ' Returns an empty string when the element or attribute is absent, so the box shows
            ' blank.
            Dim exeNode As XmlNode = _webConfig.SelectSingleNode("//system.web/httpRuntime")
            If (Not exeNode Is Nothing) AndAlso exeNode.Attributes("executionTimeout") IsNot Nothing Then
                Return exeNode.Attributes("executionTimeout").InnerText
            End If
            Return ""
        End Function

        Public Function MaxUploadStatusIIS6() As String
            Dim exeNode As XmlNode = _webConfig.SelectSingleNode("//system.web/httpRuntime")
            If (Not exeNode Is Nothing) AndAlso exeNode.Attributes("maxRequestLength") IsNot Nothing Then
                ' Stored kilobytes are divided by 1024 and floored to whole megabytes: 10240 gives
                ' 10 and 5000 gives 4. Int64.Parse throws if the attribute is not a number.
                Return (Int(Int64.Parse(exeNode.Attributes("maxRequestLength").InnerText) / 1024)).ToString()
            End If
            Return ""
        End Function

        Public Function MaxUploadStatusIIS7() As String
            Dim exeNode As XmlNode = _webConfig.SelectSingleNode("//system.webServer/security/requestFiltering/requestLimits")
            If (Not exeNode Is Nothing) AndAlso exeNode.Attributes("maxAllowedContentLength") IsNot Nothing Then
                ' Bytes are floored to whole megabytes, so 31457280 gives 30.
                Return (Int(Int64.Parse(exeNode.Attributes("maxAllowedContentLength").InnerText) / (1024 * 1024))).ToString()
            End If
            Return ""
        End Function


#End Region

    End Class
End Namespace
