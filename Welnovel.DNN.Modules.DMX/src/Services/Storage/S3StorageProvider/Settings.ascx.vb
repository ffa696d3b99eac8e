' Edits one portal's S3 storage settings and can test or create a bucket using the values
' currently on the form. Page_Init builds the ProviderSettings object for the portal, and both
' LoadSettings and UpdateSettings go through it: LoadSettings fills the controls from it, and
' UpdateSettings copies the controls back and persists them. Both buttons build their client
' through GetService from the unsaved fields, so a test reflects edits that have not been saved
' yet. The panel of non-Amazon options is shown only while the Amazon checkbox is clear.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DotNetNuke
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization

Imports Amazon
Imports Amazon.Runtime
Imports Amazon.S3
Imports Amazon.S3.Model

Namespace Services.Storage.S3StorageProvider
Partial Public Class Settings
	Inherits DotNetNuke.Entities.Modules.ModuleSettingsBase

	#Region " Private Members "

	''' <summary>
	''' Created per request in Page_Init and shared by LoadSettings and UpdateSettings, so it must
	''' exist before either runs.
	''' </summary>
	Private _settings As ProviderSettings

	#End Region

	#Region " Event Handlers "

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Page_Init runs when the control is initialised
	''' </summary>
	''' -----------------------------------------------------------------------------
	Private Sub Page_Init( sender As Object,  e As EventArgs) Handles Me.Init

		_settings = new ProviderSettings(PortalId)

		' Points localisation at this control's own Settings resource file, which the "Success"
		' lookups in the button handlers rely on.
		LocalResourceFile = TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/Settings"

	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Page_Load runs when the control is loaded
	''' </summary>
	''' -----------------------------------------------------------------------------
	Protected Sub Page_Load( sender As Object,  e As EventArgs) Handles Me.Load
		' On postback, panel visibility follows the checkbox as submitted. On first load,
		' LoadSettings sets it from the stored value instead.
		If IsPostBack Then
			pnlNotAmazon.Visible = (chkUseAmazon.Checked = False)
		End If
	End Sub

	#End Region

	#Region "Event Handlers"

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' cmdTest_Click runs when the test button has been clicked
	''' </summary>
	''' -----------------------------------------------------------------------------
	Private Sub cmdTest_Click( sender As Object,  e As EventArgs) Handles cmdTest.Click
    Try
      Dim service As IAmazonS3 = GetService()


      Dim response As ListBucketsResponse

      Dim request = New ListBucketsRequest()
      response = service.ListBuckets(request)

      ' Only an exact match on the trimmed name counts. If no bucket matches, nothing is written
      ' and lblResponse keeps its previous text.
      Dim testBucket As S3Bucket = response.Buckets.Find(Function(x) x.BucketName = txtBucketName.Text.Trim)
      If testBucket IsNot Nothing Then
        Dim putRequest As New PutObjectRequest
        putRequest.BucketName = txtBucketName.Text.Trim
        ' The put and the delete use the same fixed key, so the test leaves no object behind when
        ' both succeed.
        putRequest.Key = "DMX_Test"
        putRequest.ContentBody = "Testing this from DMX"
        ' Uses the chunk-encoding option from the form so the test exercises the same upload
        ' setting that will be stored.
        putRequest.UseChunkEncoding = chkUseChunkEncoding.Checked
        service.PutObject(putRequest)
        Dim deleteRequest As New DeleteObjectRequest
        deleteRequest.BucketName = txtBucketName.Text.Trim
        deleteRequest.Key = "DMX_Test"
        service.DeleteObject(deleteRequest)
        lblResponse.Text = DotNetNuke.Services.Localization.Localization.GetString("Success", LocalResourceFile)
      End If
    Catch ex As Exception
      ' Any failure, such as wrong keys, an unreachable endpoint or a denied request, is logged
      ' and its message shown rather than raised.
      Exceptions.LogException(ex)
      lblResponse.Text = ex.Message
    End Try
  End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' cmdCreate_Click runs when the create button has been clicked
	''' </summary>
	''' -----------------------------------------------------------------------------
	Private Sub cmdCreate_Click( sender As Object,  e As EventArgs) Handles cmdCreate.Click
    Try
      Dim service As IAmazonS3 = GetService()

      Dim request As New PutBucketRequest
      ' The bucket is created under the trimmed name with the client built from the unsaved form
      ' values.
      request.BucketName = txtBucketName.Text.Trim
      service.PutBucket(request)
      lblResponse.Text = DotNetNuke.Services.Localization.Localization.GetString("Success", LocalResourceFile)
    Catch ex As Exception
      Exceptions.LogException(ex)
      lblResponse.Text = ex.Message
    End Try
  End Sub

	#End Region

	#Region "Private Methods"

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' GetService returns the appropriate IAmazonS3 service
	''' </summary>
	''' -----------------------------------------------------------------------------
	Private Function GetService() As IAmazonS3

    Dim s3Service As IAmazonS3

		' In Amazon mode, the region is found by matching the dropdown value against each
		' endpoint's SystemName, the value LoadSettings filled the list with.
		If chkUseAmazon.Checked = True Then
			s3Service = New AmazonS3Client(txtAccessKeyId.Text.Trim(), txtSecretAccessKey.Text.Trim(), RegionEndpoint.EnumerableAllRegions.FirstOrDefault(Function(r) r.SystemName = ddRegion.SelectedValue))
		Else

			' Otherwise the client targets an S3-compatible endpoint described by the service URL
			' and the options below.
			Dim credentials As BasicAWSCredentials = New BasicAWSCredentials(txtAccessKeyId.Text.Trim(), txtSecretAccessKey.Text.Trim())

			Dim config As AmazonS3Config = New AmazonS3Config()
			config.RegionEndpoint = RegionEndpoint.EnumerableAllRegions.FirstOrDefault(Function(r) r.SystemName = ddRegion.SelectedValue)
			' A blank custom region leaves the signing region at the config's default.
			If Not String.IsNullOrEmpty(txtCustomRegion.Text.Trim()) Then
					config.AuthenticationRegion = txtCustomRegion.Text.Trim()
			End If

			config.UseHttp = txtServiceUrl.Text.StartsWith("http://", StringComparison.OrdinalIgnoreCase)
			config.ServiceURL = txtServiceUrl.Text.Trim()

			' Path-style addressing puts the bucket in the URL path instead of the host name.
			config.ForcePathStyle = chkForcePathStyle.Checked

			s3Service = New AmazonS3Client(credentials, config)

		End If

    Return s3Service
  End Function

	#End Region

	#Region " Base Method Implementations "

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' LoadSettings loads the settings from the Database and displays them
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public Overrides Sub LoadSettings()

		' Rebuilt on every load with DisplayName as the text and SystemName as the value, so the
		' saved region is matched by SystemName below.
		ddRegion.Items.Clear()

    For Each region As RegionEndpoint In RegionEndpoint.EnumerableAllRegions
      ddRegion.Items.Add(New ListItem(region.DisplayName, region.SystemName))
    Next

		txtAccessKeyId.Text = _settings.AccessKeyId
    txtSecretAccessKey.Text = _settings.SecretAccessKey

    ' If the stored region is Nothing or not in the list, the exception is swallowed and the
    ' dropdown keeps its default selection.
    Try : ddRegion.Items.FindByValue(_settings.Region.SystemName).Selected = True : Catch ex As Exception : End Try

    txtBucketName.Text = _settings.BucketName

    ' As with the region, an unknown or empty stored mechanism is silently ignored.
    Try : ddRedirectionMechanism.Items.FindByValue(_settings.RedirectionMechanism).Selected = True : Catch ex As Exception : End Try
    txtTimeout.Text = _settings.Timeout.ToString()
    txtRedirectTimeout.Text = _settings.RedirectTimeout.ToString()

    chkSSE.Checked = _settings.SSE

    chkUseAmazon.Checked = _settings.UseAmazon
    txtServiceUrl.Text = _settings.ServiceUrl
    txtCustomRegion.Text = _settings.CustomRegion
    chkForcePathStyle.Checked = _settings.ForcePathStyle
    chkUseChunkEncoding.Checked = _settings.UseChunkEncoding

    pnlNotAmazon.Visible = (_settings.UseAmazon = False)

  End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' UpdateSettings saves the modified settings to the Database
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public Overrides Sub UpdateSettings()
    _settings.AccessKeyId = txtAccessKeyId.Text.Trim
    _settings.SecretAccessKey = txtSecretAccessKey.Text.Trim
    ' Stores the endpoint object. It is Nothing if no endpoint's SystemName matches the selection.
    _settings.Region = RegionEndpoint.EnumerableAllRegions.FirstOrDefault(Function(r) r.SystemName = ddRegion.SelectedValue)
    _settings.BucketName = txtBucketName.Text.Trim

    _settings.RedirectionMechanism = ddRedirectionMechanism.SelectedValue

    ' Text that is not an integer, such as "abc", makes the parse throw. The exception is
    ' swallowed, so the value loaded earlier is kept.
    Try : _settings.Timeout = Integer.Parse(txtTimeout.Text.Trim) : Catch ex As Exception : End Try
    Try : _settings.RedirectTimeout = Integer.Parse(txtRedirectTimeout.Text.Trim) : Catch ex As Exception : End Try

    _settings.SSE = chkSSE.Checked

    _settings.UseAmazon = chkUseAmazon.Checked
    _settings.ServiceUrl = txtServiceUrl.Text.Trim
    _settings.CustomRegion = txtCustomRegion.Text.Trim
    _settings.ForcePathStyle = chkForcePathStyle.Checked
    _settings.UseChunkEncoding = chkUseChunkEncoding.Checked

    ' Nothing reaches storage until this call, after every field has been copied.
    _settings.UpdateSettings()
  End Sub

	#End Region

End Class
End Namespace
