Imports System.Net
Imports System.Text
Imports System.Threading.Tasks
Imports DotNetNuke.Entities.Users
Imports Newtonsoft.Json.Linq
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Mail
Imports Xunit

''' <summary>The API tests' portal (ServicePortal): its registered user may view the Inbox, a second one (Stranger) may not.</summary>
Public Class ApiPortal
    Inherits ServicePortal
    ''' <summary>
    ''' Second user with no grant on the Inbox, so the download test expects 401 for this user where
    ''' the Member gets the file.
    ''' </summary>
    Public ReadOnly Stranger As UserInfo

    Public Sub New()
        ' Twelve hex characters of a fresh Guid keep the username unique across runs against the
        ' same database.
        Stranger = NewUser("api-stranger-" & Guid.NewGuid.ToString("N").Substring(0, 12), False)
        ' Member gets only VIEW on the Inbox. That is why the permissions test expects CanView
        ' true and CanEdit false for Member.
        EntryPermissionController.AddUserPermission(PortalId, InboxId, "VIEW", Member.UserID)
    End Sub
End Class

''' <summary>The module's Web API through the routes the DNN stand-in maps (/DesktopModules/Welnovel/DMX/API/…).</summary>
Public Class ApiTests
    Implements IClassFixture(Of ApiPortal)

    ''' <summary>
    ''' Relative route prefix with no leading slash; each request path is built as Api followed by
    ''' the route.
    ''' </summary>
    Private Const Api As String = "DesktopModules/Welnovel/DMX/API/"
    Private ReadOnly _portal As ApiPortal

    Public Sub New(portal As ApiPortal)
        _portal = portal
    End Sub

    ''' <summary>
    ''' Every test's GET goes through here: an optional signed-in user, optional extra headers, and
    ''' the portal id always appended.
    ''' </summary>
    Private Function [Get](url As String, Optional user As UserInfo = Nothing, Optional headers As Dictionary(Of String, String) = Nothing) As SiteReply
        ' Nothing becomes an empty dictionary so a Cookie can be added; a dictionary the caller
        ' passes in gets its Cookie entry written into it.
        headers = If(headers, New Dictionary(Of String, String))
        ' The cookie comes from signing in on the shared ApiSite; with no user the request goes
        ' out anonymously.
        If user IsNot Nothing Then headers("Cookie") = ApiSite.Site.SignIn(user.Username)
        ' Joins PortalId with "&" when the URL already has a query, else with "?". For example,
        ' "Entries/Permissions?entryId=7" becomes "…?entryId=7&PortalId=3", while "Resources/Get"
        ' becomes "Resources/Get?PortalId=3".
        Return _portal.Send("GET", Api & url & If(url.Contains("?"), "&", "?") & "PortalId=" & _portal.PortalId, headers)
    End Function

    <Fact>
    Public Sub EntriesPermissionsAnswersTheUsersRightsOnAnEntry()
        ' Member's only right here is the VIEW granted in the fixture constructor.
        Dim viewer = JObject.Parse(Me.Get("Entries/Permissions?entryId=" & _portal.InboxId, _portal.Member).Text)
        Assert.Equal(_portal.InboxId, CInt(viewer("EntryId")))
        Assert.True(CBool(viewer("Permissions")("CanView")))
        Assert.False(CBool(viewer("Permissions")("CanEdit")))

        ' An anonymous caller still gets 200, with the rights answered as false rather than
        ' refused.
        Dim anonymous = Me.Get("Entries/Permissions?entryId=" & _portal.InboxId)
        Assert.Equal(200, anonymous.Status)
        Assert.False(CBool(JObject.Parse(anonymous.Text)("Permissions")("CanView")))

        ' Host has no grant in this fixture, yet CanEdit is expected true.
        Dim host = JObject.Parse(Me.Get("Entries/Permissions?entryId=" & _portal.InboxId, _portal.Host).Text)
        Assert.True(CBool(host("Permissions")("CanEdit")))
    End Sub

    <Fact>
    Public Sub ResourcesGetReturnsTheClientResources()
        Dim response = Me.Get("Resources/Get")
        Assert.True(response.Status = 200, response.Text)
        ' The body is a JSON string whose value is itself JSON. It is parsed twice: first to the
        ' outer string token, then that string to the object.
        Dim resources = JObject.Parse(JToken.Parse(response.Text).Value(Of String)())
        Assert.Equal("Done", CStr(resources("Done.Text")))
    End Sub

    ''' <summary>
    ''' Adds the file under the Inbox as Host, then grants VIEW on the new entry to Member alone.
    ''' Stranger therefore stays without rights on it.
    ''' </summary>
    Private Function StoredFile(name As String, content As Byte()) As Integer
        Dim entryId = ApiSite.Site.AddFile(_portal.PortalId, _portal.InboxId, name, content, _portal.Host.UserID)
        EntryPermissionController.AddUserPermission(_portal.PortalId, entryId, "VIEW", _portal.Member.UserID)
        Return entryId
    End Function

    <Fact>
    Public Sub EntriesDownloadSendsTheStoredFileToAViewerOnly()
        ' A fresh Guid in the content means the byte comparison can only pass on this run's file.
        Dim content = Encoding.UTF8.GetBytes("minutes " & Guid.NewGuid.ToString())
        Dim entryId = StoredFile("minutes.txt", content)

        Dim viewer = Me.Get("Entries/Download?EntryId=" & entryId, _portal.Member)
        Assert.True(viewer.Status = 200, viewer.Text)
        Assert.Equal(content, viewer.Body)
        Assert.Contains("minutes.txt", viewer.Headers("Content-Disposition"))

        ' Stranger and an anonymous caller both get 401; an id no entry has (Integer.MaxValue)
        ' gets 404 even for a viewer.
        Assert.Equal(401, Me.Get("Entries/Download?EntryId=" & entryId, _portal.Stranger).Status)
        Assert.Equal(401, Me.Get("Entries/Download?EntryId=" & entryId).Status)
        Assert.Equal(404, Me.Get("Entries/Download?EntryId=" & Integer.MaxValue, _portal.Member).Status)
    End Sub

    <Fact>
    Public Sub EntriesDownloadServesADirectAccessKeyAndByteRanges()
        Dim content = Encoding.UTF8.GetBytes("0123456789abcdef")
        Dim entryId = StoredFile("digits.txt", content)
        Dim key = Guid.NewGuid.ToString("N")
        ' Registers the key against the new entry; the download below presents only the key, with
        ' no signed-in user.
        DirectAccessKeysController.AddDirectAccessKey(New DirectAccessKeyInfo(_portal.PortalId, key, 5, "someone@example.com", entryId, Now.AddDays(1), -1))

        Dim byKey = Me.Get("Entries/Download?key=" & key)
        Assert.True(byKey.Status = 200, byKey.Text)
        Assert.Equal(content, byKey.Body)

        ' "bytes=10-13" is inclusive: four bytes at offsets 10 to 13 of the 16-byte
        ' "0123456789abcdef", i.e. "abcd". Content-Range reports "10-13/16".
        Dim range = Me.Get("Entries/Download?EntryId=" & entryId, _portal.Member, New Dictionary(Of String, String) From {{"Range", "bytes=10-13"}})
        Assert.Equal(206, range.Status)
        Assert.Equal("abcd", range.Text)
        Assert.Equal("bytes 10-13/16", range.Headers("Content-Range"))
    End Sub

    ' The licence server stand-in refuses every activation; a non-superuser never reaches it.
    <Fact>
    Public Sub ActivationAgainstTheRefusingLicenceServerLeavesTheLicenceUnactivated()
        ' Stays Nothing until the listener handles a request. The member check below relies on
        ' that to show no call went out.
        Dim asked As String = Nothing
        Using server As New HttpListener
            ' Listens on the port ApiSite wrote into DMX_LicenseServer, so the site's outgoing
            ' activation request lands here.
            server.Prefixes.Add("http://127.0.0.1:" & ApiSite.LicenseServerPort & "/")
            server.Start()
            ' The task answers exactly one request (a single GetContext). It sends back the JSON
            ' string "Activation refused", quoted so it parses as a string.
            Dim refusing = Task.Run(Sub()
                                        Dim context = server.GetContext()
                                        asked = context.Request.RawUrl
                                        Dim refusal = Encoding.UTF8.GetBytes("""Activation refused""")
                                        context.Response.OutputStream.Write(refusal, 0, refusal.Length)
                                        context.Response.Close()
                                    End Sub)
            ' Each call puts one random token both in the RequestVerificationToken header and in
            ' the __RequestVerificationToken cookie, beside the sign-in cookie.
            Dim activate = Function(user As UserInfo)
                               Dim token = Guid.NewGuid.ToString("N")
                               Return _portal.Send("POST", Api & "Activation/Activate?PortalId=" & _portal.PortalId,
                                   New Dictionary(Of String, String) From {{"Content-Type", "application/json"}, {"RequestVerificationToken", token},
                                       {"Cookie", ApiSite.Site.SignIn(user.Username) & "; __RequestVerificationToken=" & token}},
                                   Encoding.UTF8.GetBytes("{""Email"":""buyer@example.com"",""Invoice"":""INV-1""}"))
                           End Function

            ' Member is refused with 401, and asked is still Nothing: the site made no request to
            ' the listener.
            Assert.Equal(401, activate(_portal.Member).Status)
            Assert.Null(asked)
            Dim response = activate(_portal.Host)
            Assert.True(response.Status = 200, response.Text)
            ' Waits up to 30 seconds for the listener task to finish before reading asked, which
            ' that task writes.
            Assert.True(refusing.Wait(TimeSpan.FromSeconds(30)))
            ' Only a prefix is checked because the sk value is not fixed by the test.
            Assert.StartsWith("/DesktopModules/Welnovel/Licenses/API/Activation/Activate?dk=Welnovel&sc=DMX&sk=", asked)
            ' The call itself succeeds with 200; the refusal shows only as Activated false.
            Assert.False(CBool(JObject.Parse(response.Text)("Activated")))
        End Using
    End Sub

    ' A type in the site's bin that can't be loaded (its field's type is in an assembly that is not there,
    ' as a Lucene type whose loading failed before the application restarted) leaves the others' routes mapped.
    <Fact>
    Public Sub TheRoutesAreMappedBesideATypeThatCannotBeLoaded()
        ' A separate site, so the unloadable assembly never reaches the shared ApiSite's bin.
        Dim site = HostSite.Start("UnloadableTypeSite")
        Dim bin = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UnloadableTypeSite", "bin")
        ' Run-only access keeps GoneTypes in memory in this process; no file of it is ever
        ' written.
        Dim gone = AppDomain.CurrentDomain.DefineDynamicAssembly(New Reflection.AssemblyName("GoneTypes"), Reflection.Emit.AssemblyBuilderAccess.Run).DefineDynamicModule("GoneTypes") _
            .DefineType("Gone", Reflection.TypeAttributes.Public Or Reflection.TypeAttributes.Sealed, GetType(ValueType)).CreateType()
        ' Save access with the bin directory as target: BrokenTypes.dll is written where the site
        ' looks for its assemblies.
        Dim broken = AppDomain.CurrentDomain.DefineDynamicAssembly(New Reflection.AssemblyName("BrokenTypes"), Reflection.Emit.AssemblyBuilderAccess.Save, bin)
        Dim type = broken.DefineDynamicModule("BrokenTypes", "BrokenTypes.dll").DefineType("Broken", Reflection.TypeAttributes.Public)
        ' The public field's type lives in GoneTypes. Resolving Broken's fields therefore needs an
        ' assembly the bin does not have.
        type.DefineField("gone", gone, Reflection.FieldAttributes.Public)
        type.CreateType()
        ' CreateType must come before Save for the type to be in the written file.
        broken.Save("BrokenTypes.dll")

        ' The request is sent only after BrokenTypes.dll is in the bin; a 200 here means
        ' Resources/Get is still routed.
        Dim response = site.Send("GET", Api & "Resources/Get")
        Assert.True(response.Status = 200, response.Text)
    End Sub

End Class
