Imports System.IO
Imports Welnovel.DNN.Modules.DMX.Common
Imports Xunit

Public Class CorePathsTests

    <Fact>
    Public Sub HostFoldersLieUnderTheDefaultPortalAndTheirSynonymsShareOneFolder()
        ' Portal id -1 in the calls below selects the host folders, which the test expects under
        ' Portals/_default/DMX in the application's physical root.
        Dim root As String = Path.Combine(DotNetNuke.Common.Globals.ApplicationMapPath, "Portals", "_default", "DMX")
        Dim temp As String = Paths.GetMappedPath(Paths.PathTypes.Temp, -1)
        ' The mapped Temp path ends with a directory separator, while HostLogMapPath in a later
        ' check does not.
        Assert.Equal(Path.Combine(root, "Temp") & Path.DirectorySeparatorChar, temp)
        ' Asking for the mapped Temp path is expected to leave the folder present on disk.
        Assert.True(Directory.Exists(temp))
        ' TemporaryFiles and TempFiles must map to exactly the same string as Temp, trailing
        ' separator included.
        Assert.Equal(temp, Paths.GetMappedPath(Paths.PathTypes.TemporaryFiles, -1))
        Assert.Equal(temp, Paths.GetMappedPath(Paths.PathTypes.TempFiles, -1))
        Assert.Equal(Paths.GetMappedPath(Paths.PathTypes.Graveyard, -1), Paths.GetMappedPath(Paths.PathTypes.Recycling, -1))
        Assert.Equal(Path.Combine(root, "Log"), Paths.HostLogMapPath)
        Assert.Equal(DotNetNuke.Common.Globals.ApplicationPath & "/Portals/_default/DMX/Thumbnails/", Paths.GetPath(Paths.PathTypes.Thumbnail, -1))
    End Sub

    <Fact>
    Public Sub UrlsResolveTheApplicationRootAndKeepTheirQuery()
        Dim app As String = DotNetNuke.Common.Globals.ApplicationPath
        ' DownloadPathPattern already holds the portal id (3) and leaves two placeholders, filled
        ' here by String.Format with the tab id -1 and the entry id 12.
        Assert.Equal(app & "/DesktopModules/Welnovel/DMX/API/Entries/Download?PortalId=3&TabId=-1&EntryId=12",
                     String.Format(Paths.DownloadPathPattern(3), -1, 12))
        Assert.Equal(app & "/DesktopModules/Welnovel/DMX/Admin/x.aspx", Urls.PortalUrl("DesktopModules/Welnovel/DMX/Admin/x.aspx"))
        ' "/dnn" appears only once in the result, although both the alias and the relative URL
        ' carry it. In the next check an already absolute URL comes back unchanged, even with a
        ' different scheme.
        Assert.Equal("https://docs.example/dnn/Default.aspx?tabid=56",
                     Urls.GetFullNavigateUrl("/dnn", "docs.example/dnn", "https", "/dnn/Default.aspx?tabid=56"))
        Assert.Equal("http://other.example/x", Urls.GetFullNavigateUrl("", "docs.example", "https", "http://other.example/x"))
    End Sub

End Class
