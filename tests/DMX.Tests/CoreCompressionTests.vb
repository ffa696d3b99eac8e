Imports System.IO
Imports System.IO.Compression
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Xunit

''' <summary>
''' The class belongs to the xUnit "Database" collection, so it receives the shared DatabaseFixture
''' and does not run in parallel with the other classes in that collection. Only the last two tests
''' touch the database.
''' </summary>
<Collection("Database")>
Public Class CoreCompressionTests
    Implements IDisposable

    ''' <summary>
    ''' NewFolder records every folder it creates here so Dispose can remove it. xUnit builds a new
    ''' instance for each test, so the list only ever holds one test's folders.
    ''' </summary>
    Private ReadOnly _folders As New List(Of String)
    Private ReadOnly db As DatabaseFixture

    Public Sub New(fixture As DatabaseFixture)
        db = fixture
    End Sub

    ''' <summary>
    ''' Each call returns a fresh, empty folder under the system temp path. The folder is named with
    ''' a GUID in "N" form, so parallel tests and repeated runs never collide.
    ''' </summary>
    Private Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "dmxcore-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        _folders.Add(folder)
        Return folder
    End Function

    ''' <summary>
    ''' xUnit calls Dispose after each test. Folders are deleted with their contents, and the Exists
    ''' check skips any folder that is already gone.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each folder As String In _folders
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
    End Sub

    <Fact>
    Public Sub AZippedFolderUnzipsToTheSameTree()
        ' The tree has one root file and one file in a subfolder, so the round trip has to keep
        ' relative paths, not just file names.
        Dim source As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(source, "css"))
        File.WriteAllText(Path.Combine(source, "View.resources"), "<xsl/>")
        File.WriteAllText(Path.Combine(source, "css", "view.css"), "a{}")
        ' The archive lives in a folder of its own, outside the source, so zipping the source
        ' cannot pick up the archive while it is being written.
        Dim zipFile As String = Path.Combine(NewFolder(), "template.zip")

        Compression.ZipUpDirectory(zipFile, source)
        Dim target As String = NewFolder()
        ' With these arguments the archive is expected to be gone after unzipping (checked last).
        ' The refused archive in the next test is expected to remain.
        Compression.UnzipFile(zipFile, target, True, False)

        Assert.Equal("<xsl/>", File.ReadAllText(Path.Combine(target, "View.resources")))
        Assert.Equal("a{}", File.ReadAllText(Path.Combine(target, "css", "view.css")))
        Assert.False(File.Exists(zipFile))
    End Sub

    <Fact>
    Public Sub AnEntryLeavingTheTargetFolderIsRefusedAndTheZipKept()
        ' The archive is written by hand with ZipArchive because the entry "../escaped.txt" points
        ' one level above whatever folder it is unpacked into.
        Dim zipFile As String = Path.Combine(NewFolder(), "evil.zip")
        Using zip As New ZipArchive(File.Create(zipFile), ZipArchiveMode.Create)
            Using w As New StreamWriter(zip.CreateEntry("../escaped.txt").Open())
                w.Write("x")
            End Using
        End Using
        Dim target As String = NewFolder()

        ' Any exception type passes. The two checks after it require that nothing reached the
        ' target's parent folder and that the archive survived the failure.
        Assert.ThrowsAny(Of Exception)(Sub() Compression.UnzipFile(zipFile, target, True, False))
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(target), "escaped.txt")))
        Assert.True(File.Exists(zipFile))
    End Sub

    ' Checked against the host's allowed extensions (txt among them, as the example's seed and ServicePortal
    ' set them), a folder and a .txt file unzip, a file whose extension only begins one (.tx) is refused.
    <Fact>
    Public Sub AnExtensionThatOnlyBeginsAnAllowedOneIsRefused()
        ' ON CONFLICT DO NOTHING leaves an existing FileExtensions row as it is, so running the
        ' tests again does not fail on this insert.
        DatabaseFixture.Scalar("INSERT INTO dbo.HostSettings (SettingName, SettingValue) VALUES ('FileExtensions', 'txt,zip,pdf,png') ON CONFLICT DO NOTHING RETURNING 0")
        ' One target folder serves both passes of the loop, so the final checks see what each
        ' archive left behind.
        Dim target As String = NewFolder()
        For Each name In {"agenda.txt", "agenda.tx"}
            Dim zipFile As String = Path.Combine(NewFolder(), "papers.zip")
            Using zip As New ZipArchive(File.Create(zipFile), ZipArchiveMode.Create)
                zip.CreateEntry("papers/")
                Using w As New StreamWriter(zip.CreateEntry("papers/" & name).Open())
                    w.Write("x")
                End Using
            End Using
            ' These calls pass True as the last argument, where the other tests pass False.
            ' "agenda.txt" must unpack, and "agenda.tx" must throw even though "tx" is the start
            ' of "txt".
            If name = "agenda.txt" Then
                Compression.UnzipFile(zipFile, target, True, True)
            Else
                Assert.ThrowsAny(Of Exception)(Sub() Compression.UnzipFile(zipFile, target, True, True))
            End If
        Next
        ' Both checks look in the same folder: the allowed file arrived there, and the refused
        ' file did not.
        Assert.True(File.Exists(Path.Combine(target, "papers", "agenda.txt")))
        Assert.False(File.Exists(Path.Combine(target, "papers", "agenda.tx")))
    End Sub

    ' A list zipped with user id -2 (no per-entry permission check) holds the file, here for the current
    ' user of no request (a visitor) and a file given to All Users.
    <Fact>
    Public Sub AListZippedWithoutThePermissionCheckHoldsTheFile()
        ' StoreFile runs before AddEntry, and AddEntry takes its fields from the same e. Whatever
        ' StoreFile sets on e is therefore saved with the new row.
        Dim e As New EntryInfo With {.PortalId = db.PortalId, .Title = "agenda", .OriginalFileName = "agenda.txt", .EntryType = "File", .Owner = db.OwnerId,
                                     .IsApproved = True, .Version = 1, .Created = Now, .LockedBy = -1, .LockedUntil = Now}
        Assert.True(StorageProvider.Instance(db.PortalId).StoreFile(e, New MemoryStream(Text.Encoding.UTF8.GetBytes("items")), "agenda.txt"))
        ' AddEntry returns the new entry id, which the permission and the zip list below both use.
        Dim id = DataProvider.Instance().AddEntry(e.PortalId, e.Author, 0, e.Created, e.Deleted, e.Entry, e.EntryType, e.FileSize, e.Hidden, e.InheritAttributes, e.IsApproved, e.Keywords, -1, e.LockedBy, e.LockedUntil,
                                                  e.LockKey, e.MD5Hash, e.OriginalFileName, e.Owner, e.PermissionsOnlyByAdmin, e.Remarks, e.State, e.StorageProviderID, e.Thumbnail, e.Title, e.Version, e.VersionsToKeep, e.WorkflowId, e.PublishFrom, e.PublishTo)
        EntryPermissionController.AddRolePermission(db.PortalId, id, "VIEW", -1)
        ' The stream is declared as Stream for the ZipUp call and cast back to MemoryStream
        ' afterwards to read its bytes.
        Dim zip As Stream = New MemoryStream

        Compression.ZipUp(db.PortalId, -2, New List(Of Integer) From {id}, False, zip)

        ' ToArray copies the whole buffer whatever the stream's position is. The archive therefore
        ' reads from offset 0 even if ZipUp left the original stream at its end.
        Using archive As New ZipArchive(New MemoryStream(CType(zip, MemoryStream).ToArray()))
            ' The entry is looked up by the original file name at the archive root. GetEntry gives
            ' Nothing for any other name, and the test then fails on Open.
            Assert.Equal("items", New StreamReader(archive.GetEntry("agenda.txt").Open()).ReadToEnd())
        End Using
    End Sub

End Class
