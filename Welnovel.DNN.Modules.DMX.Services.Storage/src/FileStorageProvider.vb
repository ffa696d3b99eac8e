Imports System.IO
Imports System.Web
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Framework
Imports DotNetNuke.Framework
Imports DotNetNuke.Entities
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports System.Collections.Specialized
Imports Welnovel.DNN.Modules.DMX.Business
Imports System.Collections.Generic

Public Class FileStorageProvider
    Inherits StorageProvider

    Private Const ProviderType As String = "dmxstorage"

    ''' <summary>
    ''' Configuration of the "dmxstorage" provider section, read once per instance as the object is
    ''' built.
    ''' </summary>
    Private _providerConfiguration As Providers.ProviderConfiguration = Providers.ProviderConfiguration.GetProviderConfiguration(ProviderType)

    Private Const _fileBasePathPattern As String = "[HOMEDIRECTORY]\DMX\"

    ''' <summary>
    ''' Absolute, backslash-terminated base folder per portal, keyed by PortalId; the table is also
    ''' kept in DataCache under "FileBasePaths", so other instances reuse it.
    ''' </summary>
    Private _fileBasePaths As Hashtable

    ''' <summary>
    ''' The default-provider lookup is wrapped in a Try, so a missing or bad provider entry does not
    ''' stop construction.
    ''' </summary>
    Public Sub New()

        ' Read the configuration specific information for this provider
        Try
            Dim objProvider As Providers.Provider = _providerConfiguration.Providers(_providerConfiguration.DefaultProvider)
        Catch ex As Exception
        End Try

    End Sub

    Public ReadOnly Property FileBasePathPattern() As String
        Get
            Return _fileBasePathPattern
        End Get
    End Property

    ''' <summary>
    ''' Default property, so callers can write provider(portalId) to get the folder that every
    ''' FileKey is relative to.
    ''' </summary>
    Default Public ReadOnly Property FileBasePath(ByVal PortalId As Integer) As String
        Get
            If _fileBasePaths Is Nothing Then
                Try
                    ' DataCache returns an Object that is assigned straight to the Hashtable; any
                    ' failure just leaves the field Nothing, and a new table is made below.
                    _fileBasePaths = DataCache.GetCache("FileBasePaths")
                Catch : End Try
            End If

            If _fileBasePaths Is Nothing Then
                _fileBasePaths = New Hashtable
            End If

            ' Cache miss: build the path from portal settings, then store it so later calls skip
            ' this work.
            If _fileBasePaths(PortalId) Is Nothing Then
                Dim basePath As String = String.Empty
                Dim portalSettings As Settings.PortalSettings = Settings.PortalSettings.GetPortalSettings(PortalId)

                ' A portal-level FileDirectory overrides the default pattern; either value may
                ' hold [HOMEDIRECTORY] and [PORTALID] tokens.
                If Not portalSettings.FileDirectory = "" Then
                    basePath = portalSettings.FileDirectory
                Else
                    basePath = _fileBasePathPattern
                End If

                If basePath.Contains("[HOMEDIRECTORY]") Then
                    Dim portalCtrl As New Portals.PortalController
                    Dim portal As Portals.PortalInfo = portalCtrl.GetPortal(PortalId)
                    basePath = basePath.Replace("[HOMEDIRECTORY]", portal.HomeDirectory)
                End If

                ' Example: with no FileDirectory and a home directory of Portals/0, the path
                ' becomes Portals/0\DMX\ and then Portals\0\DMX\ once slashes are turned into
                ' backslashes.
                basePath = basePath.Replace("[PORTALID]", PortalId.ToString)
                basePath = basePath.Replace("/", "\")
                ' A path with a drive letter is kept as it is; anything else is placed under the
                ' web application root, and Path.Combine returns a rooted second argument
                ' unchanged.
                If Not basePath.Contains(":\") Then
                    basePath = Path.Combine(Global.DotNetNuke.Common.Globals.ApplicationMapPath, basePath)
                End If

                ' The trailing backslash matters because callers join this value to keys by plain
                ' string concatenation.
                If Not basePath.EndsWith("\") Then
                    basePath &= "\"
                End If

                'set the cache of the Hashtable
                SyncLock _fileBasePaths.SyncRoot
                    _fileBasePaths(PortalId) = basePath
                End SyncLock
                ' The whole table is written back to the cache, so paths computed for other
                ' portals are shared too.
                DataCache.SetCache("FileBasePaths", _fileBasePaths)
            End If
            Return _fileBasePaths(PortalId)
        End Get
    End Property

    ''' <summary>
    ''' Builds a name from the current time, a random part and a counter; the counter starts at 0
    ''' and rises until no file with that name exists in Directory.
    ''' </summary>
    Private Function GetNewFileName(ByVal Directory As String, ByVal OriginalExtension As String, ByVal ChangeFileExtension As Boolean) As String
        Dim randomString As String = "file_" & Format(Now, "yyyyMMdd_HHmmss_") & Common.Globals.RandomString(3, 6) & "_"

        Dim c As Integer = 0
        ' When ChangeFileExtension is True, every stored file gets glbExtension instead of the
        ' uploaded file's own extension.
        Dim extension As String = glbExtension
        If ChangeFileExtension = False Then
            extension = OriginalExtension
        End If

        ' GetDirectoryName of Directory joined with the name is Directory itself, so this creates
        ' the target folder on first use; in a new folder the counter stays 0.
        If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(Path.Combine(Directory, randomString))) Then

            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(Path.Combine(Directory, randomString)))
        Else
            Do While File.Exists(Path.Combine(Directory, randomString) & c.ToString & extension)
                c += 1
            Loop
        End If

        Return randomString & c.ToString & extension
    End Function

    Public Overrides Sub ArchiveFile(ByVal PortalId As Integer, ByVal Location As String, ByVal FileKey As String)
        'not implemented
    End Sub

    Public Overrides Function RetrieveFile(ByVal PortalId As Integer, ByVal FileKey As String, Optional ByVal FromArchive As Boolean = False) As System.IO.Stream
        ' The caller owns the returned stream and must dispose it; the file stays readable by
        ' others while it is open.
        Return New FileStream(Path.Combine(Me.FileBasePath(PortalId), FileKey), FileMode.Open, FileAccess.Read, FileShare.Read)
    End Function

    Public Overrides Function CopyFile(ByVal PortalId As Integer, ByVal FileKey As String, Optional ByVal FromArchive As Boolean = False) As String
        Return "Not Implemented"
    End Function

    Public Overrides Function StoreFile(ByVal PortalId As Integer, ByVal File As Stream, ByVal OriginalFilename As String) As String
        Dim portalSettings As Settings.PortalSettings = Settings.PortalSettings.GetPortalSettings(PortalId)

        ' A backslash in a .NET custom format string escapes the next character, so it is swapped
        ' for "_" before formatting and restored afterwards. A setting of yyyy\MM yields a
        ' year\month subfolder, and any literal "_" in the setting also becomes a folder
        ' separator.
        Dim SubDirPath As String = IIf(portalSettings.SubDirString = "", "", Now.ToString(portalSettings.SubDirString.Replace("\", "_")).Replace("_", "\"))
        Dim filePath As String = Me.FileBasePath(PortalId) & SubDirPath.Replace("/", "\")
        ' The name is unique only inside filePath at the time of the check; the returned key is
        ' SubDirPath plus this name.
        Dim randomString As String = GetNewFileName(filePath, Path.GetExtension(OriginalFilename), portalSettings.ChangeFileExtensions)

        Using OutStream As Stream = System.IO.File.Create(Path.Combine(filePath, randomString))
            Dim intStoreSize As Integer
            Dim bytStore() As Byte
            Dim intReadSize As Integer

            ' The input is rewound, so it must be seekable, and its whole content is copied
            ' whatever position the caller left it at.
            File.Seek(0, SeekOrigin.Begin)
            intStoreSize = 25000
            ReDim bytStore(intStoreSize)

            ' Copies in 25000-byte chunks; the final read returns 0, writes nothing, and ends the
            ' loop.
            Do
                intReadSize = File.Read(bytStore, 0, intStoreSize)
                OutStream.Write(bytStore, 0, intReadSize)
                If intReadSize <= 0 Then
                    Exit Do
                End If
            Loop
        End Using

        ' Clears read-only, hidden or other attributes the new file may have picked up.
        IO.File.SetAttributes(IO.Path.Combine(filePath, randomString), IO.FileAttributes.Normal)

        Return SubDirPath & randomString
    End Function

    Public Overrides Function StoreFile(ByVal PortalId As Integer, ByVal FilePath As String, ByVal OriginalFilename As String, ByVal MoveFile As Boolean) As String
        Dim portalSettings As Settings.PortalSettings = Settings.PortalSettings.GetPortalSettings(PortalId)

        Dim SubDirPath As String = IIf(portalSettings.SubDirString = "", "", Now.ToString(portalSettings.SubDirString.Replace("\", "_")).Replace("_", "\"))
        Dim destPath As String = Me.FileBasePath(PortalId) & SubDirPath.Replace("/", "\")
        Dim randomString As String = GetNewFileName(destPath, Path.GetExtension(OriginalFilename), portalSettings.ChangeFileExtensions)

        ' The copy is done before any delete, so the source file is never lost when the copy
        ' fails.
        Common.Globals.CopyBigFile(FilePath, Path.Combine(destPath, randomString))
        Try : IO.File.SetAttributes(IO.Path.Combine(destPath, randomString), IO.FileAttributes.Normal) : Catch : End Try
        If MoveFile Then
            ' A failed delete is ignored, so with MoveFile set the source can still remain after a
            ' successful store.
            Try : File.Delete(FilePath) : Catch ex As Exception : End Try
        End If

        Return SubDirPath & randomString
    End Function

    ''' <summary>
    ''' Same naming and subfolder rules as the other overloads, but the extension comes from the
    ''' posted file's own name.
    ''' </summary>
    Public Overrides Function StoreFile(ByVal PortalId As Integer, ByRef PostedFile As System.Web.HttpPostedFile) As String
        Dim portalSettings As Settings.PortalSettings = Settings.PortalSettings.GetPortalSettings(PortalId)

        Dim SubDirPath As String = IIf(portalSettings.SubDirString = "", "", Now.ToString(portalSettings.SubDirString.Replace("\", "_")).Replace("_", "\"))
        Dim filePath As String = Me.FileBasePath(PortalId) & SubDirPath.Replace("/", "\")
        Dim randomString As String = GetNewFileName(filePath, Path.GetExtension(PostedFile.FileName), portalSettings.ChangeFileExtensions)

        PostedFile.SaveAs(Path.Combine(filePath, randomString))
        Return SubDirPath & randomString
    End Function

    ''' <summary>
    ''' Returns "Success" only if a test.txt can be written to Location and then deleted; otherwise
    ''' Nothing. Location is joined by concatenation, so it needs a trailing separator.
    ''' </summary>
    Public Overrides Function VerifyFileLocation(ByVal PortalId As Integer, ByVal Location As String) As String
        Dim FileWriter As StreamWriter = Nothing
        Dim valid As Boolean = True

        Try
            FileWriter = New StreamWriter(Location & "test.txt")
            FileWriter.WriteLine("Testing")
            FileWriter.Flush()
        Catch ex As Exception
            valid = False
        Finally
            If FileWriter IsNot Nothing Then
                FileWriter.Close()
            End If

            Try
                File.Delete(Location & "test.txt")
            Catch ex As Exception
                valid = False
            End Try
        End Try

        If valid Then
            Return "Success"
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Sub DeleteFile(ByVal PortalId As Integer, ByVal FileKey As String)
        Try
            ' Errors are swallowed, so a missing file or a locked file both return without notice.
            File.Delete(Path.Combine(Me.FileBasePath(PortalId), FileKey))
        Catch
        End Try
    End Sub

    Public Overrides Sub ScheduledCleanup()
        'not implemented
    End Sub
End Class

Public Class FileStorageScripts
    Implements IRunScript

    ''' <summary>
    ''' Runs a maintenance command on every entry of the portal; the Command parameter is required,
    ''' and any value other than the two cases does nothing.
    ''' </summary>
    Public Sub RunCode(ByRef PortalSettings As Portals.PortalSettings, ByRef output As Web.HttpResponse, ByVal parameters As System.Collections.Specialized.NameValueCollection) Implements Framework.IRunScript.RunCode
        Dim fstorage As New FileStorageProvider
        Dim fileBasePath As String = fstorage.FileBasePath(PortalSettings.PortalId)
        Dim command As String = parameters("Command").ToLower
        Select Case command
            Case "originalextensions"
                UI.Utilities.WriteFeedbackLine(output, 2, "Setting file extensions to original for portal " & PortalSettings.PortalName)
                Dim entries As List(Of EntryInfo) = EntriesController.GetEntriesByPortal(PortalSettings.PortalId, True)
                Dim oext As String
                Dim ext As String
                For Each entry As EntryInfo In entries
                    Try
                        If entry.EntryType.StartsWith("File") Then
                            ext = entry.OriginalFileName
                            ' Mid is 1-based and LastIndexOf is 0-based, so the result starts at
                            ' the dot: for "report.pdf" the index is 6 and Mid(s, 7) gives ".pdf".
                            ' A name with no dot gives Mid(s, 0), which throws and is reported by
                            ' the outer Catch.
                            ext = Mid(ext, ext.LastIndexOf(".") + 1)
                            oext = entry.Entry
                            oext = Mid(oext, oext.LastIndexOf(".") + 1)
                            ' The comparison ignores case, so .PDF and .pdf count as equal and the
                            ' file is not renamed.
                            If (String.Compare(oext, ext, True) = 0) Then
                                UI.Utilities.WriteFeedbackLine(output, 3, "No need to rename " & entry.Title)
                            Else
                                UI.Utilities.WriteFeedback(output, 3, "Renaming " & entry.Entry & " to " & ext)
                                Try
                                    ' fname drops the dot and the old extension, and ext keeps its
                                    ' dot, so file_abc_0.tmp with original report.pdf becomes
                                    ' file_abc_0.pdf.
                                    Dim fname As String = Left(entry.Entry, entry.Entry.LastIndexOf("."))
                                    ' The file is moved first, and the entry's key is updated only
                                    ' after the move succeeds.
                                    File.Move(fileBasePath & entry.Entry, fileBasePath & fname & ext)
                                    entry.Entry = fname & ext
                                    EntriesController.UpdateEntry(entry, False, False, False, False)
                                    UI.Utilities.WriteSuccessError(output, True)
                                Catch ex As Exception
                                    UI.Utilities.WriteSuccessError(output, False)
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                        UI.Utilities.WriteFeedbackLine(output, 3, "Encountered error on EntryId " & entry.EntryId)
                    End Try
                Next
            Case "renameextensions"
                UI.Utilities.WriteFeedbackLine(output, 2, "Renaming file extensions for portal " & PortalSettings.PortalName)
                Dim entries As List(Of EntryInfo) = EntriesController.GetEntriesByPortal(PortalSettings.PortalId, True)
                Dim oext As String
                Dim ext As String
                For Each entry As EntryInfo In entries
                    Try
                        If entry.EntryType.StartsWith("File") Then
                            oext = entry.Entry
                            ext = Mid(oext, oext.LastIndexOf(".") + 1)
                            ' Entries whose stored name already ends in glbExtension, in any case,
                            ' are left as they are.
                            If (String.Compare(ext, glbExtension, True) = 0) Then
                                UI.Utilities.WriteFeedbackLine(output, 3, "No need to rename " & entry.Title)
                            Else
                                UI.Utilities.WriteFeedback(output, 3, "Renaming " & entry.Entry & " to " & glbExtension)
                                Try
                                    ' oext still holds the full stored name here, so fname is that
                                    ' name without its last extension.
                                    Dim fname As String = Left(oext, oext.LastIndexOf("."))
                                    File.Move(fileBasePath & entry.Entry, fileBasePath & fname & glbExtension)
                                    entry.Entry = fname & glbExtension
                                    EntriesController.UpdateEntry(entry, False, False, False, False)
                                    UI.Utilities.WriteSuccessError(output, True)
                                Catch ex As Exception
                                    UI.Utilities.WriteSuccessError(output, False)
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                        UI.Utilities.WriteFeedbackLine(output, 3, "Encountered error on EntryId " & entry.EntryId)
                    End Try
                Next
        End Select
    End Sub
End Class
