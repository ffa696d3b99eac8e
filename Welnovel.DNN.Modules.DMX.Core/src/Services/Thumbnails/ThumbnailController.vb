Imports Welnovel.DNN.Modules.DMX.UI
Imports System.IO
Imports Welnovel.DNN.Modules.DMX.Common
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Entities.Modules
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Upload
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports DotNetNuke.Common
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Framework
Imports System.Web
Imports Welnovel.DNN.Modules.DMX.Framework.Providers
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Services.Scripts
Imports Welnovel.DNN.Modules.DMX.UI.Utilities

Namespace Services.Thumbnails
    ''' <summary>
    ''' Instance members serve the script and entry-processor interfaces; the shared members are
    ''' helpers that callers use without an instance.
    ''' </summary>
    Public Class ThumbnailController
        Implements IRunScript, IEntryProcessor

#Region "IRunScript Implementation"
        ''' <summary>
        ''' The Command parameter picks the action, compared in lower case; any other command falls
        ''' to Case Else and writes nothing.
        ''' </summary>
        Public Sub RunCode(ByRef portalSettings As DotNetNuke.Entities.Portals.PortalSettings, ByRef output As System.Web.HttpResponse, parameters As System.Collections.Specialized.NameValueCollection) Implements IRunScript.RunCode
            Dim cmd As String = parameters("Command").ToLower
            Select Case cmd
                Case "generatethumbnails"
                    WriteFeedbackLine(output, 0, String.Concat("Generating missing thumbnails for portal ", portalSettings.PortalName))
                    WriteFeedbackLine(output, 0, "Getting Thumbnail Processors")
                    Dim Processors As New Dictionary(Of String, String)
                    ' Loads the extensions whose names match the thumbnail-processor pattern; each
                    ' row gives a semicolon-separated EntryTypes list and the type name to
                    ' instantiate.
                    Dim dv As DataView = ExtensionController.GetExtensions(portalSettings.PortalId, portalSettings.AdministratorId, False, "", "EntryProcessor.Thumbnail.%")

                    For Each drv As DataRowView In dv
                        Dim EntryTypes As String = Common.Globals.GetAString(drv("EntryTypes"))
                        Dim ControlToLoad As String = CStr(drv("ControlToLoad"))
                        ' Empty segments, such as the one after a trailing ";", are skipped, and a
                        ' type already mapped keeps its first processor, so "File.Jpg;File.Png;"
                        ' adds two keys unless one is taken.
                        For Each et In EntryTypes.Split(";"c)
                            If Not String.IsNullOrEmpty(et) AndAlso Not Processors.ContainsKey(et) Then
                                Processors.Add(et, ControlToLoad)
                            End If
                        Next
                    Next
                    Dim Regenerate As Boolean = False
                    Dim evt As String = "generate"
                    ' CBool must be able to parse the value; evt tells processors whether to
                    ' rebuild existing thumbnails, and in ProcessEntry "regenerate" deletes the
                    ' old thumbnail before making a new one.
                    If Not String.IsNullOrEmpty(parameters("Regenerate")) AndAlso CBool(parameters("Regenerate")) Then
                        Regenerate = True
                        evt = "regenerate"
                    End If

                    ' 1 and 25 are the defaults kept when ReadValue does not supply StartRec or
                    ' PageSize; together they pick one page of entries.
                    Dim StartRec As Integer = 1
                    parameters.ReadValue("StartRec", StartRec)
                    WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Start Record: {0}", StartRec)

                    Dim PageSize As Integer = 25

                    parameters.ReadValue("PageSize", PageSize)

                    WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Page Size: {0}", PageSize)

                    Common.Settings.PortalSettings.GetPortalSettings(portalSettings.PortalId)
                    Dim Entries As List(Of EntryInfo) = EntriesController.GetEntriesByPortal(portalSettings.PortalId, True, PageSize, StartRec)
                    For Each entry In Entries
                        ' Hidden entries are skipped, which includes the hidden entries that hold
                        ' secure thumbnails; without Regenerate only entries with no thumbnail are
                        ' processed, and only when a processor exists for their type.
                        If Not entry.Hidden AndAlso (entry.Thumbnail = "" Or Regenerate) AndAlso Processors.ContainsKey(entry.EntryType) Then
                            Dim processor As String = Processors(entry.EntryType)
                            WriteFeedbackFormat(output, True, "Processing {0} (EntryId {1}) of type {2} with processor {3}", entry.Title, entry.EntryId, entry.EntryType, processor)
                            Try
                                ' CreateObject uses the type name as both type and cache key; a
                                ' type that does not implement IEntryProcessor fails the cast and
                                ' lands in the Catch below. The empty collection means the upload
                                ' events get no file to work on.
                                Dim result As String = DirectCast(DotNetNuke.Framework.Reflection.CreateObject(processor, processor), IEntryProcessor).ProcessEntry(entry, evt, New System.Collections.Specialized.NameValueCollection())

                                ' The result is whatever the processor returns, for
                                ' RegenerateThumbnail a new EntryId, a relative path or error
                                ' text, and it is shown in each case.
                                If result <> "" Then WriteFeedback(HttpContext.Current.Response, 1, result)
                            Catch ex As Exception
                                ' Only a failure marker is written; the exception itself is not
                                ' reported here.
                                WriteSuccessError(output, False)
                            End Try
                        End If
                    Next
                    ' A full page suggests more entries remain, so the next URL advances StartRec
                    ' by PageSize (1 and 25 give 26) and carries Regenerate and PageSize forward;
                    ' if exactly PageSize entries were left, the next run gets an empty page and
                    ' stops.
                    If Not output Is Nothing AndAlso Entries.Count = PageSize Then
                        Dim NextUrl As String = String.Format(DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/RunScriptExecute.aspx") & "?PortalId={0}&TabId={1}&ModuleId={2}&Script={3}&StartRec={4}&Regenerate={5}&PageSize={6}", portalSettings.PortalId, HttpUtility.UrlEncode(parameters("TabId")), HttpUtility.UrlEncode(parameters("ModuleId")), HttpUtility.UrlEncode(parameters("Script")), StartRec + PageSize, Regenerate.ToString, PageSize)
                        WriteFeedbackLine(output, 2, "<b>This page will refresh. Please dont't close the browser</b>")
                        ' The page reloads itself with the next URL, using 500 as the delay, so a
                        ' whole portal is processed one page per request.
                        WriteJSRefreshPage(output, 500, NextUrl)
                    End If

                Case "checkthumbnails"
                    WriteFeedbackLine(output, 0, String.Concat("Checking thumbnails for portal ", portalSettings.PortalName))
                    Dim StartRec As Integer = 1
                    parameters.ReadValue("StartRec", StartRec)
                    WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Start Record: {0}", StartRec)

                    Dim PageSize As Integer = 25

                    parameters.ReadValue("PageSize", PageSize)

                    WriteFeedbackFormat(HttpContext.Current.Response, 1, True, "Page Size: {0}", PageSize)

                    ' Stored relative thumbnail paths are appended directly to this mapped folder
                    ' path.
                    Dim ThumbPath As String = Paths.GetMappedPath(Paths.PathTypes.Thumbnails, portalSettings.PortalId)
                    Common.Settings.PortalSettings.GetPortalSettings(portalSettings.PortalId)
                    Dim Entries As List(Of EntryInfo) = EntriesController.GetEntriesByPortal(portalSettings.PortalId, True, PageSize, StartRec)
                    Dim NextUrl As String = ""
                    ' The next-page URL is built before the loop so the link can be written after
                    ' the results; unlike the generate branch this offers a manual link rather
                    ' than a refresh.
                    If Entries.Count >= PageSize Then
                        NextUrl = String.Format(DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/RunScriptExecute.aspx") & "?PortalId={0}&TabId={1}&ModuleId={2}&Script={3}&StartRec={4}&PageSize={5}", portalSettings.PortalId, HttpUtility.UrlEncode(parameters("TabId")), HttpUtility.UrlEncode(parameters("ModuleId")), HttpUtility.UrlEncode(parameters("Script")), StartRec + PageSize, PageSize)
                    End If
                    For Each entry In Entries
                        If Not entry.Hidden Then
                            ' The EntryId is zero-padded to five digits, so 42 prints as "00042",
                            ' followed by the entry's full path.
                            WriteFeedbackFormat(output, False, "{0:00000} {1} ", entry.EntryId, entry.FullPath(False, ""))
                            Try
                                ' Three cases: no thumbnail is reported neutrally, a path is
                                ' checked on disk, and a numeric value (a secure thumbnail entry)
                                ' is accepted without checking storage.
                                If entry.Thumbnail = "" Then
                                    WriteFeedback(output, True, "")
                                ElseIf Not IsNumeric(entry.Thumbnail) Then
                                    If File.Exists(ThumbPath & entry.Thumbnail) Then
                                        WriteSuccessError(output, True)
                                    Else
                                        WriteSuccessError(output, False, "thumbnail not found - removing")
                                        ' Clearing the value lets a later "generatethumbnails" run
                                        ' pick this entry up again, since that run targets empty
                                        ' thumbnails.
                                        entry.Thumbnail = ""
                                        EntriesController.UpdateEntry(entry, False, False, False, False)
                                    End If
                                Else
                                    WriteSuccessError(output, True)
                                End If
                            Catch ex As Exception
                                WriteSuccessError(output, False)
                                WriteFeedback(output, 1, ex)
                            End Try
                        End If
                    Next
                    If NextUrl <> "" Then
                        WriteFeedbackFormat(output, True, "<p><a href=""{0}"">Load the next set</a></p>", NextUrl)
                    End If
                Case Else
            End Select
        End Sub

#End Region

        ''' <summary>
        ''' Applies the single-path overload to every upload; a Nothing list does nothing.
        ''' </summary>
        Public Shared Sub RemoveAnyUploadedThumbnails(UploadedFiles As List(Of Upload.Upload))
            If Not UploadedFiles Is Nothing Then
                For Each uploadItem In UploadedFiles
                    RemoveAnyUploadedThumbnails(uploadItem.UploadedFile)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Deletes every file in the upload's folder whose name starts with the upload's file name,
        ''' so "a.pdf.tn.jpg" beside "a.pdf" goes while "a.pdf" itself is kept by the comparison;
        ''' delete errors are ignored.
        ''' </summary>
        Public Shared Sub RemoveAnyUploadedThumbnails(UploadedFilePath As String)
            For Each foundFile In Directory.GetFiles(Path.GetDirectoryName(UploadedFilePath), Path.GetFileName(UploadedFilePath) & "*.*")
                If foundFile <> UploadedFilePath Then
                    Try
                        File.Delete(foundFile)
                    Catch ex As Exception
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' Without an HTTP context the stored value comes back unchanged. A numeric value becomes a
        ''' download URL built from the portal's pattern with -1 and the EntryId; a path becomes a
        ''' web path under the thumbnails folder with backslashes turned into slashes.
        ''' </summary>
        Public Shared Function GetThumbnailUrl(PortalId As Integer, Thumbnail As String) As String
            If HttpContext.Current Is Nothing Then
                Return Thumbnail
            End If
            If IsNumeric(Thumbnail) Then
                Return String.Format(Paths.DownloadPathPattern(PortalId), -1, Thumbnail)
            Else
                Return Paths.GetPath(Paths.PathTypes.Thumbnails) & Thumbnail.Replace("\", "/")
            End If
        End Function

        ''' <summary>
        ''' Spreads thumbnails over subfolders: the first subfolder holding fewer than 500 files is
        ''' reused, otherwise a new randomly named one is created. The result is "folder/&lt;32 hex
        ''' digit GUID&gt;" with no extension, and callers append the size key and extension.
        ''' </summary>
        Public Shared Function GetNewThumbnailSlot(PortalId As Integer) As String
            Dim dir As New IO.DirectoryInfo(Paths.GetMappedPath(Paths.PathTypes.Thumbnails, PortalId))

            'search for a directory that doesn't have
            'more than 500 files
            Dim dirName As String = ""
            For Each subdir In dir.GetDirectories
                If subdir.GetFiles.Length < 500 Then
                    dirName = subdir.Name
                    Exit For
                End If
            Next

            'no directory to dump to, let's create one
            If dirName = "" Then
                dirName = Common.Globals.RandomString(5, 10)
                System.IO.Directory.CreateDirectory(dir.FullName & "/" & dirName)
            End If
            dirName = dirName & "/" & Guid.NewGuid.ToString("N")
            Return dirName
        End Function

        ''' <summary>
        ''' Builds the key from the portal's thumbnail width, height and type.
        ''' </summary>
        Public Shared Function SizeKey(settings As PortalSettings) As String
            Return SizeKey(settings.ThumbnailWidth, settings.ThumbnailHeight, settings.ThumbnailType)
        End Function

        ''' <summary>
        ''' Height comes before width, so width 120 and height 90 give "90x120x" followed by the
        ''' type; the key becomes part of file names and the Thumbnail value of secure thumbnail
        ''' entries.
        ''' </summary>
        Public Shared Function SizeKey(Width As Integer, Height As Integer, ImgType As ThumbnailType) As String
            Return String.Format("{0}x{1}x{2}", Height, Width, ImgType)
        End Function

        ''' <summary>
        ''' Clears the database record as well as the in-memory value.
        ''' </summary>
        Public Shared Sub DeleteEntryThumbnail(Entry As EntryInfo)
            DeleteEntryThumbnail(Entry, True)
        End Sub

        ''' <summary>
        ''' A numeric value hard-deletes the hidden entry holding the secure thumbnail; a path
        ''' deletes the file, ignoring errors. The entry's Thumbnail is always emptied in memory,
        ''' but the database only when UpdateRecord is True; an empty or Nothing value does nothing.
        ''' </summary>
        Public Shared Sub DeleteEntryThumbnail(Entry As EntryInfo, UpdateRecord As Boolean)
            If Not String.IsNullOrEmpty(Entry.Thumbnail) Then
                If IsNumeric(Entry.Thumbnail) Then
                    EntriesController.HardDeleteEntry(Entry.PortalId, Integer.Parse(Entry.Thumbnail), Nothing)
                Else
                    Try
                        System.IO.File.Delete(Paths.GetMappedPath(Paths.PathTypes.Thumbnails) & Entry.Thumbnail.Replace("\", "/"))
                    Catch ex As Exception
                    End Try
                End If
                Entry.Thumbnail = ""
                If UpdateRecord Then
                    DataProvider.Instance().SetEntryThumbnail(Entry.PortalId, Entry.EntryId, "")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns "" when thumbnails are disabled, the new value on success, or the exception
        ''' message with stack trace on failure, so a non-empty result is not proof of success.
        ''' </summary>
        Public Shared Function RegenerateThumbnail(Entry As EntryInfo) As String
            Dim settings As PortalSettings = PortalSettings.GetPortalSettings(Entry.PortalId)
            If Not settings.EnableThumbnails Then Return ""
            Try
                Dim img As Image = Nothing
                ' The source file comes from the storage provider, and its stream is disposed
                ' right after the Image is built.
                Using stream As IO.Stream = StorageProvider.Instance(Entry.PortalId).RetrieveFile(Entry)
                    img = New Image(stream)
                End Using

                ' In the secure branch the passed Entry is turned into the thumbnail entry itself:
                ' CollectionId keeps the original EntryId, AddEntry assigns a new EntryId, and
                ' SetEntryThumbnail links the original to it. After this call the caller's Entry
                ' object describes the hidden thumbnail, not the source.
                If settings.SecureThumbnails Then
                    Using ms As New MemoryStream()
                        img.ResizeImage(ms, settings.ThumbnailWidth, settings.ThumbnailHeight, settings.ThumbnailType, settings.ThumbnailFormat)
                        ' FileSize is set to the resized image's byte count before storing so the
                        ' new entry records the thumbnail's size.
                        Entry.FileSize = ms.Length
                        StorageProvider.Instance(Entry.PortalId).StoreFile(Entry, ms, Entry.OriginalFileName)
                    End Using
                    Entry.EntryType = settings.ThumbnailFormat
                    Entry.CollectionId = Entry.EntryId
                    Entry.Thumbnail = SizeKey(settings.ThumbnailWidth, settings.ThumbnailHeight, settings.ThumbnailType)
                    Entry.Hidden = True
                    Entry.LastVersionId = -1
                    Entry.EntryId = EntriesController.AddEntry(Entry)
                    DataProvider.Instance().SetEntryThumbnail(Entry.PortalId, Entry.CollectionId, Entry.EntryId.ToString)
                    Return Entry.EntryId.ToString
                Else
                    ' The file name becomes "folder/GUID.<size key><extension>", for example
                    ' ending in ".90x120x<type>.jpg" for a 120 by 90 JPEG setting.
                    Dim thumbname As String = GetNewThumbnailSlot(Entry.PortalId)
                    thumbname = thumbname & "." & SizeKey(settings)
                    Dim thumbnail As String = Paths.GetMappedPath(Paths.PathTypes.Thumbnails) & thumbname & GetThumbnailExtension(settings)

                    Using fs As New FileStream(thumbnail, FileMode.Create)
                        img.ResizeImage(fs, settings.ThumbnailWidth, settings.ThumbnailHeight, settings.ThumbnailType, settings.ThumbnailFormat)
                    End Using

                    ' The value saved to the record is the relative path with forward slashes,
                    ' which GetThumbnailUrl and DeleteEntryThumbnail later resolve against the
                    ' thumbnails folder.
                    thumbname = thumbname.Replace("\", "/") & GetThumbnailExtension(settings)

                    DataProvider.Instance().SetEntryThumbnail(Entry.PortalId, Entry.EntryId, thumbname)
                    Return thumbname
                End If

            Catch ex As Exception
                Return ex.Message & " " & ex.StackTrace
            End Try
        End Function


        ''' <summary>
        ''' The session ID names the custom thumbnail in the upload folder, the same name
        ''' ProcessUploadedThumbnails looks for, so both calls need the same session and an HTTP
        ''' context.
        ''' </summary>
        Public Shared Function SaveImageAsThumbnail(PortalId As Integer, file As IO.Stream) As String
            Dim destFile As String = Paths.GetMappedPath(Paths.PathTypes.Upload) & HttpContext.Current.Session.SessionID & ".custom.tn"
            Return SaveImageAsThumbnail(PortalId, file, destFile)
        End Function

        ''' <summary>
        ''' Resizes to the portal's thumbnail settings, writes to destFile plus the format's
        ''' extension, overwriting any existing file, and returns that full path; the input stream
        ''' is left open.
        ''' </summary>
        Public Shared Function SaveImageAsThumbnail(PortalId As Integer, file As IO.Stream, destFile As String) As String
            Dim settings As PortalSettings = PortalSettings.GetPortalSettings(PortalId)

            destFile = destFile & GetThumbnailExtension(settings)

            Dim img As New Image(file)

            Using fs As New FileStream(destFile, FileMode.Create)
                img.ResizeImage(fs, settings.ThumbnailWidth, settings.ThumbnailHeight, settings.ThumbnailType, settings.ThumbnailFormat)
            End Using

            Return destFile
        End Function

        Public Shared Function GetThumbnailOrigName(EntryOriginalFilename As String, ps As PortalSettings) As String
            Return EntryOriginalFilename & GetThumbnailExtension(ps)
        End Function

        ''' <summary>
        ''' Only the three listed format names get their own extension; any other value, including
        ''' Nothing, gives ".jpg".
        ''' </summary>
        Public Shared Function GetThumbnailExtension(ps As PortalSettings) As String
            Dim Extension As String
            Select Case ps.ThumbnailFormat
                Case "File.Gif"
                    Extension = ".gif"
                Case "File.Png"
                    Extension = ".png"
                Case "File.Tiff"
                    Extension = ".tiff"
                Case Else
                    Extension = ".jpg"
            End Select
            Return Extension
        End Function

        Public Shared Function ProcessUploadedThumbnails(entry As EntryInfo) As String
            Return ProcessUploadedThumbnails(entry, "")
        End Function


        ''' <summary>
        ''' A custom thumbnail from this session wins; otherwise
        ''' "&lt;uploadedFile&gt;.tn&lt;ext&gt;" from "afterupload" is used, and with neither it
        ''' returns "" without touching the entry. Every path ends by returning "".
        ''' </summary>
        Public Shared Function ProcessUploadedThumbnails(entry As EntryInfo, uploadedFile As String) As String
            Dim settings As PortalSettings = PortalSettings.GetPortalSettings(entry.PortalId)

            If Not settings.EnableThumbnails Then Return ""

            Dim IsCustom As Boolean = True
            Dim thumbnailFile As String = Paths.GetMappedPath(Paths.PathTypes.Upload) & HttpContext.Current.Session.SessionID & ".custom.tn" & GetThumbnailExtension(settings)

            If Not File.Exists(thumbnailFile) Then
                IsCustom = False
                If String.IsNullOrEmpty(uploadedFile) Then Return ""
                thumbnailFile = uploadedFile & ".tn" & GetThumbnailExtension(settings)
                If Not File.Exists(thumbnailFile) Then Return ""
            End If

            If Not File.Exists(thumbnailFile) Then Return ""

            ' An EntryId of -1 marks an entry not yet saved, which has no old thumbnail to remove;
            ' a saved entry's old thumbnail is deleted and its record cleared first.
            If entry.EntryId <> -1 AndAlso entry.Thumbnail <> "" Then
                DeleteEntryThumbnail(entry)
            End If
            ' As in RegenerateThumbnail, the secure branch mutates the passed entry into the
            ' hidden thumbnail entry, so the caller's entry afterwards carries the new EntryId.
            If settings.SecureThumbnails Then
                Dim fi As New FileInfo(thumbnailFile)
                entry.FileSize = fi.Length
                StorageProvider.Instance(entry.PortalId).StoreFile(entry, thumbnailFile, entry.OriginalFileName, True)
                entry.EntryType = settings.ThumbnailFormat
                entry.CollectionId = entry.EntryId
                entry.Thumbnail = SizeKey(settings.ThumbnailWidth, settings.ThumbnailHeight, settings.ThumbnailType)
                entry.Hidden = True
                entry.LastVersionId = -1
                entry.EntryId = EntriesController.AddEntry(entry)
                DataProvider.Instance().SetEntryThumbnail(entry.PortalId, entry.CollectionId, entry.EntryId.ToString)
            Else
                Dim thumbname As String = GetNewThumbnailSlot(entry.PortalId)
                thumbname = thumbname & "." & SizeKey(settings)
                ' ".c" marks thumbnails that came from a custom upload rather than from the
                ' uploaded file.
                If IsCustom Then thumbname &= ".c"

                ' Moving, not copying, consumes the source, so a later call in the same session
                ' will not find the custom thumbnail again.
                File.Move(thumbnailFile, Paths.GetMappedPath(Paths.PathTypes.Thumbnails) & thumbname & GetThumbnailExtension(settings))

                DataProvider.Instance().SetEntryThumbnail(entry.PortalId, entry.EntryId, thumbname.Replace("\", "/") & GetThumbnailExtension(settings))
            End If

            Return ""
        End Function

#Region "IEntryProcessor Implementation"
        ''' <summary>
        ''' EventName is compared in lower case; unknown events and "aftersubmit" return "".
        ''' </summary>
        Public Function ProcessEntry(Entry As EntryInfo, EventName As String, Parameters As System.Collections.Specialized.NameValueCollection) As String Implements IEntryProcessor.ProcessEntry
            Select Case EventName.ToLower
                Case "afterupload"
                    Dim f As String = Parameters("UploadedFile")
                    If String.IsNullOrEmpty(f) Then Return ""
                    If Not File.Exists(f) Then Return ""
                    Dim settings As PortalSettings = PortalSettings.GetPortalSettings(Entry.PortalId)
                    If Not settings.EnableThumbnails Then Return ""
                    Try
                        Dim thumb As String = f & ".tn"
                        ' The Using closes the source stream even though Return is inside it; on
                        ' success the full path of the new ".tn" file is returned, and any error
                        ' returns "".
                        Using file As New FileStream(f, FileMode.Open)
                            Return SaveImageAsThumbnail(Entry.PortalId, file, thumb)
                        End Using
                    Catch ex As Exception
                        Return ""
                    End Try
                Case "aftersubmit"
                    Return ""
                ' Imported entries are rebuilt the same way as an explicit regenerate, dropping
                ' any thumbnail they arrived with.
                Case "regenerate", "imported"
                    ' The record is cleared here, and RegenerateThumbnail writes the new value
                    ' straight after when it succeeds.
                    ThumbnailController.DeleteEntryThumbnail(Entry, True)
                    Return ThumbnailController.RegenerateThumbnail(Entry)

                Case "generate"
                    ' Leaves entries that already have a thumbnail untouched, even when this is
                    ' called outside the filtered RunCode loop.
                    If Entry.Thumbnail <> "" Then Return ""
                    Return ThumbnailController.RegenerateThumbnail(Entry)

                Case Else
                    Return ""
            End Select
        End Function


#End Region

    End Class
End Namespace
