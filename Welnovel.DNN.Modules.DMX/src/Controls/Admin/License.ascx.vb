' Sets up a host-level admin panel that shows a license screen: on Init it registers the DNN
' services framework, the license-screen script and Bootstrap CSS, and its return button navigates
' back to the tab. Foo fills in the shared License property and sends it, encrypted, to the
' LicenseQuery web service. Any error text, including the service's reply, ends up in a local
' licenseKey string.
Imports System.Web.UI.WebControls

Imports Welnovel.DNN.Modules.DMX.Framework

Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Instrumentation
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Installer.Packages
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Web.Client
Imports DotNetNuke.Web.Client.ClientResourceManagement

Namespace Controls.Admin

    Partial Class License
        Inherits AdminPanel

        ''' <summary>
        ''' Each instance of the control starts with its own new License object, which Foo fills in
        ''' before encrypting it.
        ''' </summary>
        Public Property License As Core8.Services.Licensing.License = New Core8.Services.Licensing.License

        Public Overrides ReadOnly Property RequiredPermission As String
            Get
                Return "HOST"
            End Get
        End Property

        ''' <summary>
        ''' Runs during Init so the framework, script and stylesheet are registered before the page
        ''' renders.
        ''' </summary>
        Private Sub License_Init(sender As Object, e As EventArgs) Handles Me.Init

            ' Cookie support (not that important, but DNN recommends it).

            AddDnnServicesFrameWork()
            AddScript("dmx.licensescreen")

            ' CSS.

            AddBootstrapCss()

        End Sub

        ''' <summary>
        ''' Passing False lets the request finish normally instead of ending the response on the
        ''' spot.
        ''' </summary>
        Private Sub cmdReturn_Click(sender As Object, e As EventArgs) Handles cmdReturn.Click

            ' Redirect to Module Administration.

            Response.Redirect(NavigateURL(TabId), False)

        End Sub

        Private Sub Foo()

            Dim licenseKey As String

            Try
                ' The selector is a fixed literal, so the web-service branch is the one taken.
                Select Case "requestactivationwebservice".ToLower

                    Case "requestactivationwebservice"

                        Dim ws As New LicenseQuery.LicenseQuery
                        Dim resp As String = ""
                        Try
                            With License
                                .Email = ""
                                .Invoice = ""
                                ' Email and Invoice are blanked on the shared License before its
                                ' encrypted string is sent along with the two fixed identifiers.
                                resp = ws.RequestActivationKeyFromServerKey(License.ToEncryptedString, "Welnovel", "DMX")
                                licenseKey = ""
                                licenseKey = licenseKey.Replace(vbNewLine, "<br />")
                            End With
                        Catch ex As Exception
                            ' If the call itself throws, resp is still the empty string it started
                            ' as, so only the exception message carries information.
                            licenseKey = "ERROR: " & ex.Message & "<br />REQUEST RESPONSE: " & resp
                        End Try

                    Case Else

                End Select
            Catch ex As Exception
                ' Uses the localized Callback.Error template, with the message as the first
                ' placeholder and the stack trace as the second.
                licenseKey = String.Format(Localization.GetString("Callback.Error", LocalResourceFile), ex.Message, ex.StackTrace)
            End Try

        End Sub

    End Class
End Namespace
