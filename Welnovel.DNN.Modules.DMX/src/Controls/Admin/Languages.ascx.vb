' Requires HOST permission and lets the user pick a locale, see its language packs, and download
' and install the selected packs on a background thread. Page_Load binds the locales, clears stale
' work files under the host DMX/Localization folder, and renders the locale's packs through an
' XSLT transform. The download handler checks the posted selections against the locale's valid
' pack URLs, writes them to a per-session install list and starts the installer. The feedback
' callback then streams the report file back to the browser.
#Region " Namespaces "
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Services.Localization
Imports DotNetNuke.Common
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI.Modules
Imports System.IO
Imports System.Threading
Imports System.Web
Imports System.Web.UI
#End Region

Namespace Controls.Admin
    Partial Class Languages
        Inherits Framework.AdminPanel

#Region " Properties "

        ''' <summary>
        ''' The session ID and today's date keep each user's report separate, so the download
        ''' handler and the feedback callback resolve the same file within one day.
        ''' </summary>
        Private ReadOnly Property ReportFile() As String
            Get
                Return String.Format("{0}DMX/Localization/Report-{1:yyyyMMdd}-{2}.resources", DotNetNuke.Common.Globals.HostMapPath, Now(), HttpContext.Current.Session.SessionID)
            End Get
        End Property

        ''' <summary>
        ''' This holds the packs queued for installation, one posted selection per line, and is
        ''' passed to the installer.
        ''' </summary>
        Private ReadOnly Property InstallList() As String
            Get
                Return String.Format("{0}DMX/Localization/Install-{1:yyyyMMdd}-{2}.resources", DotNetNuke.Common.Globals.HostMapPath, Now(), HttpContext.Current.Session.SessionID)
            End Get
        End Property

        Public Overrides ReadOnly Property RequiredPermission As String
            Get
                Return "HOST"
            End Get
        End Property

#End Region

#Region " Page events "

        Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            ' Feedback callbacks only need the report text, so page setup is skipped for them.
            If cbFeedBack.IsCallback Then Return
            cmdDownload.Enabled = True
            trLanguagePacks.Visible = True
            ddLocale.Enabled = True
            If IsPostBack = False Then
                ddLocale.DataSource = DotNetNuke.Services.Localization.LocaleController.Instance.GetLocales(PortalId).Values
                ddLocale.DataBind()

                Try
                    ' FindByValue returns Nothing when the current culture is not a portal locale;
                    ' the exception is swallowed and the default selection stays.
                    ddLocale.Items.FindByValue(Thread.CurrentThread.CurrentCulture.Name).Selected = True
                Catch ex As Exception
                End Try
                If Not Directory.Exists(DotNetNuke.Common.Globals.HostMapPath & "DMX/Localization") Then
                    Directory.CreateDirectory(DotNetNuke.Common.Globals.HostMapPath & "DMX/Localization")
                End If
                If File.Exists(ReportFile) Then File.Delete(ReportFile)
                If File.Exists(InstallList) Then File.Delete(InstallList)

                For Each fle As String In Directory.GetFiles(DotNetNuke.Common.Globals.HostMapPath & "DMX/Localization", "PackData*.*")
                    ' Because the stamp is yyyyMMdd, string order follows date order. A file
                    ' stamped two days ago sorts below yesterday's prefix and is deleted.
                    ' Yesterday's and today's names sort above it and are kept, because an equal
                    ' prefix followed by more characters compares greater.
                    If fle < (String.Format("{0}DMX/Localization/PackData-{1:yyyyMMdd}", DotNetNuke.Common.Globals.HostMapPath, Now.AddDays(-1))) Then
                        File.Delete(fle)
                    End If
                Next

                For Each fle As String In Directory.GetFiles(DotNetNuke.Common.Globals.HostMapPath & "DMX/Localization", "Install*.*")
                    If fle < (String.Format("{0}DMX/Localization/Install-{1:yyyyMMdd}", DotNetNuke.Common.Globals.HostMapPath, Now.AddDays(-1))) Then
                        File.Delete(fle)
                    End If
                Next

            End If

            ' Packs are listed only for a locale other than the system locale.
            If ddLocale.SelectedValue <> DotNetNuke.Services.Localization.Localization.SystemLocale Then
                Dim LangPacks As New LanguagePacks(ddLocale.SelectedValue)
                trLanguagePacks.ModuleConfiguration = ModuleConfiguration
                trLanguagePacks.TransformFile = Server.MapPath(ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/LanguagePacks.xslt"))
                trLanguagePacks.Source = LangPacks.OuterXml
                ViewState.Add("Packs", LangPacks.OuterXml)
            End If
        End Sub

#End Region

#Region " Control events "

        Private Sub cmdReturn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdReturn.Click
            Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(), False)
        End Sub


        Private Sub cmdDownload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDownload.Click
            If File.Exists(ReportFile) Then File.Delete(ReportFile)
            ' The report path passed here is the same file the feedback callback reads.
            Dim installer As New PackInstaller(InstallList, ReportFile, Urls.CorrectUrl(ResolveUrl("~/Install/Install.aspx?mode=installresources")))

            If (Request.Params("SelectedDownloads") IsNot Nothing) Then
                ' Items are comma-separated and each starts with a pack URL followed by
                ' pipe-separated parts. For example, "a|x,b|y" gives "a|x" and "b|y", which are
                ' checked by "a" and "b".
                Dim lookups As String() = Request.Params("SelectedDownloads").Split(New Char() {","c})

                ' Valid URLs are rebuilt on the server for the selected locale, so only URLs it
                ' offers are accepted, whatever was posted.
                Dim availablePacks As New LanguagePacks(ddLocale.SelectedValue)
                Dim downloads As New List(Of String)
                For Each lookupPack As String In lookups
                    Dim downloadPack As String() = lookupPack.Split("|"c)
                    If availablePacks.ValidPackUrls.Contains(downloadPack(0)) Then
                        downloads.Add(lookupPack)
                        installer.LogFormat("Added {0} to download list", downloadPack(0))
                    End If
                Next
                If downloads.Count = 0 Then
                    installer.Log("No valid packs found to download")
                    Exit Sub
                End If
                installer.Log("Proceeding to download. One moment please ...")
                cmdDownload.Enabled = False
                trLanguagePacks.Visible = False
                ddLocale.Enabled = False
                Dim feedbackContent As New ComponentArt.Web.UI.CallBackContent
                ' The panel is seeded with the current report text, with line breaks turned into
                ' HTML breaks.
                feedbackContent.Controls.Add(New LiteralControl(String.Format("<pre>{0}</pre>", Common.Globals.ReadFile(ReportFile).Replace(vbCrLf, "<br />"))))
                cbFeedBack.Content = feedbackContent
                ' The list is overwritten, not appended, and it is closed before the thread
                ' starts.
                Using tw As New StreamWriter(InstallList, False)
                    For Each download As String In downloads
                        tw.WriteLine(download)
                    Next
                End Using

                ' A background thread lets the request return at once and does not keep the
                ' process alive.
                Dim packThread As New Thread(New ThreadStart(AddressOf installer.InstallPackages))
                packThread.IsBackground = True
                packThread.Start()
            Else
                installer.Log("No packs selected to download")
                Exit Sub
            End If
        End Sub

        Private Sub cbFeedBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs) Handles cbFeedBack.Callback

            ' Nothing is written until the report file exists, so early polls return empty output.
            If File.Exists(ReportFile) Then
                e.Output.Write("<pre>")
                e.Output.Write(Common.Globals.ReadFile(ReportFile).Replace(vbCrLf, "<br />"))
                e.Output.Write("</pre>")
            End If
        End Sub

#End Region

    End Class
End Namespace
