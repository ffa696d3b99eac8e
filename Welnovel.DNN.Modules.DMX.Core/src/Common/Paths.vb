Imports System.IO

Namespace Common

    ''' <summary>
    ''' The module's folders. A portal's folders lie under its home directory in "DMX", the host's
    ''' (portal -1) under "Portals/_default/DMX". Without a portal id the current request's portal
    ''' is used, or the host when there is none.
    ''' </summary>
    Public Class Paths

        Public Enum PathTypes
            DMXRoot
            Upload
            UploadTemp
            Temp
            TempFiles
            TemporaryFiles
            Thumbnails
            Thumbnail
            Graveyard
            Recycling
            Log
            Menu
            Scripts
            ViewTemplates
        End Enum

        Private Shared Function FolderName(ByVal PathType As PathTypes) As String
            Select Case PathType
                Case PathTypes.DMXRoot : Return ""
                Case PathTypes.Temp, PathTypes.TempFiles, PathTypes.TemporaryFiles : Return "Temp"
                Case PathTypes.Thumbnails, PathTypes.Thumbnail : Return "Thumbnails"
                Case PathTypes.Graveyard, PathTypes.Recycling : Return "Graveyard"
                Case Else : Return PathType.ToString
            End Select
        End Function

        Private Shared Function CurrentPortalId() As Integer
            If System.Web.HttpContext.Current Is Nothing Then Return -1
            Dim ps As DotNetNuke.Entities.Portals.PortalSettings = Globals.GetPortalSettings()
            Return If(ps Is Nothing, -1, ps.PortalId)
        End Function

        ''' <summary>The folder on disk, created when missing, ending with a separator.</summary>
        Public Shared Function GetMappedPath(ByVal PathType As PathTypes) As String
            Return GetMappedPath(PathType, CurrentPortalId())
        End Function

        Public Shared Function GetMappedPath(ByVal PathType As PathTypes, ByVal PortalId As Integer) As String
            Dim root As String
            If PortalId < 0 Then
                root = Path.Combine(DotNetNuke.Common.Globals.ApplicationMapPath, "Portals", "_default", "DMX")
            Else
                root = Path.Combine(Settings.PortalSettings.GetPortalSettings(PortalId).HomeDirectoryMapPath, "DMX")
            End If
            Dim folder As String = Path.Combine(root, FolderName(PathType))
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            Return folder.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        End Function

        ''' <summary>The folder as a URL from the site root, ending with "/".</summary>
        Public Shared Function GetPath(ByVal PathType As PathTypes) As String
            Return GetPath(PathType, CurrentPortalId())
        End Function

        Public Shared Function GetPath(ByVal PathType As PathTypes, ByVal PortalId As Integer) As String
            Dim root As String
            If PortalId < 0 Then
                root = "~/Portals/_default/DMX/"
            Else
                root = Globals.EnsureEndsWith(Settings.PortalSettings.GetPortalSettings(PortalId).HomeDirectoryPath, "/") & "DMX/"
            End If
            Dim folder As String = FolderName(PathType)
            Return Urls.SiteUrl(root & If(folder = "", "", folder & "/"))
        End Function

        Public Shared ReadOnly Property HostLogMapPath() As String
            Get
                Return Path.Combine(DotNetNuke.Common.Globals.ApplicationMapPath, "Portals", "_default", "DMX", "Log")
            End Get
        End Property

        ''' <summary>The module's own folder on disk, without a trailing separator.</summary>
        Public Shared Function GetModuleMapPath() As String
            Return Path.Combine(DotNetNuke.Common.Globals.ApplicationMapPath, "DesktopModules", "Welnovel", "DMX")
        End Function

        ''' <summary>The download address of the module's web API.</summary>
        Public Shared Function DownloadPath(ByVal PortalId As Integer) As String
            Return Urls.SiteUrl(Globals.glbDownloadAspx)
        End Function

        ''' <summary>A download address with {0} for the tab id and {1} for the entry id.</summary>
        Public Shared Function DownloadPathPattern(ByVal PortalId As Integer) As String
            Return DownloadPath(PortalId) & "?PortalId=" & PortalId.ToString & "&TabId={0}&EntryId={1}"
        End Function

    End Class

End Namespace
