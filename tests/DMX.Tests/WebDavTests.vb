Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security
Imports Xunit

''' <summary>The repository as a network drive: DavHandler on dmxdav.axd, signed in with Basic over HTTPS.</summary>
Public Class WebDavTests
    Implements IClassFixture(Of WebDavFixture)

    ''' <summary>
    ''' One fixture serves every test here, so entries added earlier stay in Shared; each test uses
    ''' its own title.
    ''' </summary>
    Private ReadOnly site As WebDavFixture

    Public Sub New(fixture As WebDavFixture)
        site = fixture
    End Sub

    ''' <summary>
    ''' Adds title.pdf inside Shared that Readers may view and edit, and returns its id.
    ''' </summary>
    Private Function Document(title As String) As Integer
        Return site.AddItem(title, title & ".pdf", site.SharedId, DefaultPermissionTypes.VIEW, DefaultPermissionTypes.EDIT)
    End Function

    ''' <summary>
    ''' Reads the entry afresh on each call, so assertions see what the request saved; after a
    ''' delete it yields Nothing.
    ''' </summary>
    Private Function Stored(id As Integer) As EntryInfo
        Return EntriesController.GetEntry(site.PortalId, id)
    End Function

    <Fact>
    Public Sub PropfindDepthOneOnTheRootListsFoldersAndFiles()
        ' Depth 1 lists the root's direct children: the fixture's Shared folder, whose href ends
        ' in a slash, and Report.pdf beside it.
        Dim reply = site.Send("PROPFIND", "/dmxdav.axd/", headers:={"Depth", "1"})
        Assert.Equal(207, reply.Status)
        Assert.Contains("<d:href>/dmxdav.axd/Shared/</d:href>", reply.Text)
        ' The fragment is matched whole, so the 200 propstat must follow the href directly with
        ' getcontentlength first; 100 is the number AddItem passes for each entry.
        Assert.Contains("<d:href>/dmxdav.axd/Report.pdf</d:href><d:propstat><d:status>HTTP/1.1 200 OK</d:status><d:prop><d:getcontentlength>100</d:getcontentlength>", reply.Text)
    End Sub

    ' A client sends PROPFIND with an empty propfind body: it gets the properties back, as when it asks for all of them.
    <Fact>
    Public Sub PropfindWithAnEmptyPropfindBodyListsAllProperties()
        Dim reply = site.Send("PROPFIND", "/dmxdav.axd/Report.pdf", "<?xml version=""1.0""?><d:propfind xmlns:d=""DAV:""/>", headers:={"Depth", "0"})
        Assert.Equal(207, reply.Status)
        Assert.Contains("<d:href>/dmxdav.axd/Report.pdf</d:href><d:propstat><d:status>HTTP/1.1 200 OK</d:status><d:prop><d:getcontentlength>100</d:getcontentlength>", reply.Text)
    End Sub

    <Fact>
    Public Sub MkcolCreatesAFolder()
        ' Readers may add to Shared, so MKCOL gives 201 and PROPFIND then finds the folder; a
        ' parent that does not exist gives 409.
        Assert.Equal(201, site.Send("MKCOL", "/dmxdav.axd/Shared/Plans").Status)
        Assert.Equal(207, site.Send("PROPFIND", "/dmxdav.axd/Shared/Plans", headers:={"Depth", "0"}).Status)
        Assert.Equal(409, site.Send("MKCOL", "/dmxdav.axd/Shared/Missing/Plans").Status)
    End Sub

    <Fact>
    Public Sub PutStoresAFileThatGetAndACopyReturn()
        ' PUT of a new name inside Shared creates a document, and GET must hand back the exact
        ' body sent.
        Assert.Equal(201, site.Send("PUT", "/dmxdav.axd/Shared/notes.txt", "first floor, second floor").Status)
        Dim reply = site.Send("GET", "/dmxdav.axd/Shared/notes.txt")
        Assert.Equal(200, reply.Status)
        Assert.Equal("first floor, second floor", reply.Text)

        ' Destination here is a bare path with an encoded space; the copy is then fetched under
        ' the same encoded name.
        Assert.Equal(201, site.Send("COPY", "/dmxdav.axd/Shared/notes.txt", headers:={"Destination", "/dmxdav.axd/Shared/notes%20copy.txt"}).Status)
        Assert.Equal("first floor, second floor", site.Send("GET", "/dmxdav.axd/Shared/notes%20copy.txt").Text)
    End Sub

    <Fact>
    Public Sub LockThenUnlock()
        Dim id = Document("Minutes")
        Dim reply = site.Send("LOCK", "/dmxdav.axd/Shared/Minutes.pdf",
                              "<?xml version=""1.0""?><d:lockinfo xmlns:d=""DAV:""><d:lockscope><d:exclusive/></d:lockscope><d:locktype><d:write/></d:locktype></d:lockinfo>")
        Assert.Equal(200, reply.Status)
        Assert.True(Stored(id).IsLocked)
        ' The token is the entry's stored LockKey wrapped as an opaquelocktoken URI in angle
        ' brackets, read after the lock was saved.
        Assert.Equal("<opaquelocktoken:" & Stored(id).LockKey.ToString() & ">", reply.Headers("Lock-Token"))

        ' UNLOCK sends back exactly the header LOCK returned, and 204 with the stored flag cleared
        ' shows the token matched.
        Assert.Equal(204, site.Send("UNLOCK", "/dmxdav.axd/Shared/Minutes.pdf", headers:={"Lock-Token", reply.Headers("Lock-Token")}).Status)
        Assert.False(Stored(id).IsLocked)
    End Sub

    <Fact>
    Public Sub MoveRenames()
        Dim id = Document("Draft")
        Dim reply = site.Send("MOVE", "/dmxdav.axd/Shared/Draft.pdf", headers:={"Destination", "https://localhost:" & site.Port & "/dmxdav.axd/Shared/Final.pdf"})
        Assert.Equal(200, reply.Status)
        ' The new title is the destination's last segment without its .pdf extension; Destination
        ' here is a full URL with host and port.
        Assert.Equal("Final", Stored(id).Title)
        ' A rename that changes only the case of the name.
        Assert.Equal(200, site.Send("MOVE", "/dmxdav.axd/Shared/Final.pdf", headers:={"Destination", "https://localhost:" & site.Port & "/dmxdav.axd/Shared/final.pdf"}).Status)
        Assert.Equal("final", Stored(id).Title)
    End Sub

    ' The folder takes additions, but the document itself is only viewable: renaming it is refused.
    <Fact>
    Public Sub MoveOfADocumentWithoutEditRightsIsRefused()
        Dim id = site.AddItem("Contract", "Contract.pdf", site.SharedId, DefaultPermissionTypes.VIEW)
        Dim reply = site.Send("MOVE", "/dmxdav.axd/Shared/Contract.pdf", headers:={"Destination", "https://localhost:" & site.Port & "/dmxdav.axd/Shared/Void.pdf"})
        Assert.Equal(401, reply.Status)
        Assert.Equal("Contract", Stored(id).Title)
    End Sub

    <Fact>
    Public Sub DeleteRemoves()
        Dim id = Document("Obsolete")
        Assert.Equal(204, site.Send("DELETE", "/dmxdav.axd/Shared/Obsolete.pdf").Status)
        ' The fresh read finding nothing shows the entry left the store, and PROPFIND then answers
        ' 404.
        Assert.Null(Stored(id))
        Assert.Equal(404, site.Send("PROPFIND", "/dmxdav.axd/Shared/Obsolete.pdf", headers:={"Depth", "0"}).Status)
    End Sub

    <Fact>
    Public Sub ProppatchStoresTheKeywordsAndACustomProperty()
        Dim id = Document("Budget")
        ' x:Keywords, though in the test namespace rather than DAV:, lands on the entry's Keywords
        ' field, while Colour is kept as a custom property.
        Assert.Equal(207, site.Send("PROPPATCH", "/dmxdav.axd/Shared/Budget.pdf", "<?xml version=""1.0""?><d:propertyupdate xmlns:d=""DAV:"" xmlns:x=""urn:test""><d:set><d:prop>" &
                                    "<x:Keywords>costs</x:Keywords><x:Colour>green</x:Colour></d:prop></d:set></d:propertyupdate>").Status)
        Assert.Equal("costs", Stored(id).Keywords)
        Dim reply = site.Send("PROPFIND", "/dmxdav.axd/Shared/Budget.pdf", "<?xml version=""1.0""?><d:propfind xmlns:d=""DAV:"" xmlns:x=""urn:test""><d:prop><x:Colour/></d:prop></d:propfind>", headers:={"Depth", "0"})
        Assert.Contains("<Colour xmlns=""urn:test"">green</Colour>", reply.Text)
    End Sub

    <Fact>
    Public Sub ARequestWithoutCredentialsGetsABasicChallenge()
        ' signedIn False leaves out the Authorization header, so the handler must answer with a
        ' 401 and a Basic challenge.
        Dim reply = site.Send("PROPFIND", "/dmxdav.axd/", signedIn:=False, headers:={"Depth", "0"})
        Assert.Equal(401, reply.Status)
        Assert.StartsWith("Basic realm=", reply.Headers("WWW-Authenticate"))
    End Sub

End Class
