Imports System.IO
Imports System.Net
Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Xunit
Imports S3Settings = Welnovel.DNN.Modules.DMX.Services.Storage.S3StorageProvider.ProviderSettings
Imports PortalSettings = Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings

''' <summary>
''' The S3 provider as the portal's storage provider, against the S3 stand-in that build.sh starts
''' (moto_server on 127.0.0.1:5055) through its ServiceUrl and path-style settings.
''' </summary>
Public Class ProviderS3StorageTests

    Private Const Endpoint As String = "http://127.0.0.1:5055"
    ''' <summary>
    ''' Read once per test instance; xUnit builds a new instance for each test, so the constructor's
    ''' settings are written again before every test.
    ''' </summary>
    Private ReadOnly _portalId As Integer = PortalIdOf("Provider Tests S3")

    ''' <summary>
    ''' Runs before every test: switches the portal's storage provider to S3 and turns UseGraveYard
    ''' off, saving both before any provider instance is taken.
    ''' </summary>
    Public Sub New()
        Dim portal As PortalSettings = PortalSettings.GetPortalSettings(_portalId)
        portal.StorageProvider = "S3StorageProvider"
        portal.UseGraveYard = False
        portal.UpdateSettings()
    End Sub

    ''' <summary>
    ''' Points the S3 settings at the local endpoint; path-style puts the bucket in the URL path,
    ''' which the link check expecting Endpoint/bucket/file_ relies on.
    ''' </summary>
    Private Sub UseBucket(ByVal bucket As String)
        Dim settings As S3Settings = S3Settings.GetProviderSettings(_portalId)
        settings.UseAmazon = False
        settings.ServiceUrl = Endpoint
        settings.ForcePathStyle = True
        settings.AccessKeyId = "testing"
        settings.SecretAccessKey = "testing"
        settings.BucketName = bucket
        settings.UpdateSettings()
    End Sub

    ''' <summary>
    ''' StoreFile fills in the given entry itself, so callers read its StorageProviderID and Entry
    ''' key from the returned object.
    ''' </summary>
    Private Function Store(ByVal text As String) As EntryInfo
        Dim entry As New EntryInfo With {.PortalId = _portalId, .EntryType = "File", .OriginalFileName = "notes.txt",
                                         .Permissions = New EntryPermissionCollection()}
        ' The bytes are UTF-8 so the ReadToEnd checks compare the same text.
        Using content As New MemoryStream(Encoding.UTF8.GetBytes(text))
            Assert.True(StorageProvider.Instance(_portalId).StoreFile(entry, content, "notes.txt"))
        End Using
        Return entry
    End Function

    <Fact>
    Public Sub StoresAndRetrievesAFileInTheBucket()
        ' Buckets are created with a bare HTTP PUT before the provider is pointed at them; the
        ' response is closed to release the connection.
        Dim request As WebRequest = WebRequest.Create(Endpoint & "/dmx-provider-tests")
        request.Method = "PUT"
        request.GetResponse().Close()
        UseBucket("dmx-provider-tests")

        Dim entry As EntryInfo = Store("stored in the bucket")
        Assert.Equal(2, entry.StorageProviderID)
        ' The stored key is the bucket name, a pipe, then an object key beginning file_.
        Assert.StartsWith("dmx-provider-tests|file_", entry.Entry)
        Using reader As New StreamReader(StorageProvider.Instance(_portalId).RetrieveFile(entry))
            Assert.Equal("stored in the bucket", reader.ReadToEnd())
        End Using
        ' The signed link names the endpoint's own scheme (http here) and serves the stored bytes.
        Dim link As String = StorageProvider.Instance(_portalId).RetrieveDirectLink(_portalId, entry.Entry, "notes.txt", "text/plain")
        Assert.StartsWith(Endpoint & "/dmx-provider-tests/file_", link)
        Assert.Equal("stored in the bucket", New WebClient().DownloadString(link))
        StorageProvider.Instance(_portalId).DeleteFile(_portalId, entry)
        ' After deletion RetrieveFile returns Nothing instead of throwing.
        Assert.Null(StorageProvider.Instance(_portalId).RetrieveFile(entry))

        ' Amazon's own link stays https.
        Dim settings As S3Settings = S3Settings.GetProviderSettings(_portalId)
        settings.UseAmazon = True
        settings.UpdateSettings()
        ' With UseAmazon on, the link is https even though ServiceUrl is still the http endpoint.
        Assert.StartsWith("https://", New S3StorageProvider.S3StorageProvider().RetrieveDirectLink(_portalId, entry.Entry, "notes.txt", "text/plain"))
    End Sub

    <Fact>
    Public Sub LinksAndCopiesAFileInTheBucketItWasStoredIn()
        For Each bucket In {"/dmx-provider-tests", "/dmx-provider-other"}
            Dim request As WebRequest = WebRequest.Create(Endpoint & bucket)
            request.Method = "PUT"
            request.GetResponse().Close()
        Next
        UseBucket("dmx-provider-tests")
        Dim entry As EntryInfo = Store("stored before the bucket changed")
        ' The settings now name the other bucket, yet the link and the copy below still reach the
        ' first, so the bucket is taken from the entry's key.
        UseBucket("dmx-provider-other")

        Dim link As String = StorageProvider.Instance(_portalId).RetrieveDirectLink(_portalId, entry.Entry, "notes.txt", "text/plain")
        Assert.Equal("stored before the bucket changed", New WebClient().DownloadString(link))
        ' The copy is written beside the file, and its key names that bucket.
        Dim copy As String = StorageProvider.Instance(_portalId).CopyFile(_portalId, entry.Entry)
        Assert.StartsWith("dmx-provider-tests|", copy)
        Using reader As New StreamReader(StorageProvider.Instance(_portalId).RetrieveFile(_portalId, copy))
            Assert.Equal("stored before the bucket changed", reader.ReadToEnd())
        End Using
        StorageProvider.Instance(_portalId).DeleteFile(_portalId, entry)
    End Sub

    <Fact>
    Public Sub FallsBackToTheFileProviderWhenTheBucketRefusesTheFile()
        ' This bucket is never created, so storing to S3 fails.
        UseBucket("dmx-no-such-bucket")
        Dim upload As String = Path.GetTempFileName()
        File.WriteAllText(upload, "kept on disk")
        Dim entry As New EntryInfo With {.PortalId = _portalId, .EntryType = "File", .OriginalFileName = "notes.txt",
                                         .Permissions = New EntryPermissionCollection()}
        ' Stores from a path with the last argument True; afterwards the upload file is expected
        ' to be gone and the entry to carry provider id 1, where the S3 test expects 2.
        Assert.True(StorageProvider.Instance(_portalId).StoreFile(entry, upload, "notes.txt", True))
        Assert.Equal(1, entry.StorageProviderID)
        Assert.False(File.Exists(upload))
        Using reader As New StreamReader(StorageProvider.Instance(_portalId).RetrieveFile(entry))
            Assert.Equal("kept on disk", reader.ReadToEnd())
        End Using
        ' Deleted through the same Instance call as in the S3 tests, here for an entry whose
        ' provider id is 1.
        StorageProvider.Instance(_portalId).DeleteFile(_portalId, entry)
    End Sub

End Class
