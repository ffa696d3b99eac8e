' Runs an admin page for activating a license by hand: the user picks a trial or enters account
' and invoice, gets a server ID string, pastes in an activation key and submits it. The page
' object is rebuilt on every request, so License starts fresh each time, and the handlers copy the
' account and invoice from the text boxes before each use. Steps must go in order: generating a
' server ID enables the key box and upload button, and an upload attempt disables them again. The
' tab ID read at Init is used only by the return button.
Imports DotNetNuke
Imports DotNetNuke.Entities
Imports DotNetNuke.Framework
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Common.CollectionReadExtensions
Imports Welnovel.DNN.Modules.DMX.Services.Licensing

Namespace Controls.Admin

    Partial Class LicenseManualCall
        Inherits PageBase

#Region " Params "

        ''' <summary>
        ''' Backing field for License; it stays Nothing until the property is first read.
        ''' </summary>
        Private _license As Services.Licensing.License = Nothing
        ''' <summary>
        ''' Target tab for the return redirect; -1 until Init reads the TabId request parameter.
        ''' </summary>
        Private _tabID As Integer = -1

        ''' <summary>
        ''' Creates an empty License on first read, so callers never get Nothing unless Nothing is
        ''' assigned through the setter.
        ''' </summary>
        Public Property License() As Services.Licensing.License
            Get
                If _license Is Nothing Then
                    _license = New Services.Licensing.License
                End If
                Return _license
            End Get
            Set(value As Services.Licensing.License)
                _license = value
            End Set
        End Property

#End Region

#Region "Localization"

        Public ReadOnly Property LocalResourceFile() As String
            Get
                Return "DesktopModules/Welnovel/DMX/Admin/App_LocalResources/LicenseManualCall.aspx"
            End Get
        End Property


#End Region

        ''' <summary>
        ''' Init runs before Load, so _tabID is read before any control event fires.
        ''' </summary>
        Private Sub LicenseManualCall_Init(sender As Object, e As EventArgs) Handles Me.Init
            With Request.Params
                .ReadValue("TabId", _tabID)
            End With
        End Sub

        Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

            ' Sets the form only on the first request; on postbacks the controls keep their posted
            ' state.
            If Not IsPostBack Then
                ' The invoice value "TRIAL" marks a trial license; the account box is blanked and
                ' both boxes are locked.
                If License.Invoice = "TRIAL" Then
                    chkTrialLicense.Checked = True
                    txtAccount.Text = ""
                    txtInvoice.Text = "TRIAL"

                    txtAccount.Enabled = False
                    txtInvoice.Enabled = False
                Else
                    txtAccount.Text = License.Email
                    txtInvoice.Text = License.Invoice

                    txtAccount.Enabled = True
                    txtInvoice.Enabled = True
                End If

                ' No key can be entered or uploaded until a server ID has been generated.
                txtActivationKey.Enabled = False
                cmdUpload.Enabled = False
            End If
            ' Label texts are set on every request, postbacks included, from the resource file in
            ' LocalResourceFile.
            lblHelp.Text = Localization.GetString("DirectEntry.Help", LocalResourceFile)

            plStatusT.Text = Localization.GetString("plStatus.Text", LocalResourceFile)
            plStatusH.Text = Localization.GetString("plStatus.Help", LocalResourceFile)

            plTrialLicenseT.Text = Localization.GetString("plTrialLicense.Text", LocalResourceFile)
            plTrialLicenseH.Text = Localization.GetString("plTrialLicense.Help", LocalResourceFile)

            plAccountT.Text = Localization.GetString("plAccount.Text", LocalResourceFile)
            plAccountH.Text = Localization.GetString("plAccount.Help", LocalResourceFile)

            plInvoiceT.Text = Localization.GetString("plInvoice.Text", LocalResourceFile)
            plInvoiceH.Text = Localization.GetString("plInvoice.Help", LocalResourceFile)

            cmdGenerateServerKey.Text = Localization.GetString("cmdGenerateServerKey", LocalResourceFile)

            plServerIdT.Text = Localization.GetString("plServerId.Text", LocalResourceFile)
            plServerIdH.Text = Localization.GetString("plServerId.Help", LocalResourceFile)

            plActivationKeyT.Text = Localization.GetString("plActivationKey.Text", LocalResourceFile)
            plActivationKeyH.Text = Localization.GetString("plActivationKey.Help", LocalResourceFile)

            cmdUpload.Text = Localization.GetString("cmdUpload", LocalResourceFile)

            cmdReturn.Text = Localization.GetString("cmdReturn", LocalResourceFile)

        End Sub

        ''' <summary>
        ''' Gives the same field states as the first load, following the checkbox state instead of
        ''' the stored invoice.
        ''' </summary>
        Private Sub chkTrialLicense_CheckedChanged(sender As Object, e As EventArgs) Handles chkTrialLicense.CheckedChanged
            If chkTrialLicense.Checked Then
                txtAccount.Text = ""
                txtInvoice.Text = "TRIAL"

                txtAccount.Enabled = False
                txtInvoice.Enabled = False
            Else
                txtAccount.Text = License.Email
                txtInvoice.Text = License.Invoice

                txtAccount.Enabled = True
                txtInvoice.Enabled = True
            End If
        End Sub

        Private Sub cmdReturn_Click(sender As Object, e As EventArgs) Handles cmdReturn.Click
            ' Passing False means the response is not ended at this point, so the rest of the
            ' request still runs.
            Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(_tabID), False)
        End Sub

        Private Sub cmdGenerateServerKey_Click(sender As Object, e As EventArgs) Handles cmdGenerateServerKey.Click
            License.Email = txtAccount.Text.Trim
            License.Invoice = txtInvoice.Text.Trim

            ' The server ID shown is built from the License after the trimmed account and invoice
            ' are copied in; any old key is cleared.
            txtServerId.Text = License.ToEncryptedString()
            txtActivationKey.Text = ""
            txtActivationKey.Enabled = True
            cmdUpload.Enabled = True
        End Sub

        Private Sub cmdUpload_Click(sender As Object, e As EventArgs) Handles cmdUpload.Click
            ' Locks the key box and upload button before parsing, so a new server ID must be
            ' generated before another try, even if the upload fails.
            txtActivationKey.Enabled = False
            cmdUpload.Enabled = False

            Try
                License.Email = txtAccount.Text.Trim
                License.Invoice = txtInvoice.Text.Trim
                Dim key = txtActivationKey.Text.Trim()
                Dim info = ""
                LicenseController.ParseKeyIntoLicense(License, info, key)
                ' Shows the text held in info after the call, with CRLF breaks turned into HTML
                ' line breaks.
                lblReport.Text = info.Replace(vbCrLf, "<br />")
            Catch ex As Exception
                ' Any exception during the copy or the parse is shown as its message instead of
                ' being thrown again.
                lblReport.Text = "ERROR: " & ex.Message
            End Try

        End Sub

    End Class

End Namespace
