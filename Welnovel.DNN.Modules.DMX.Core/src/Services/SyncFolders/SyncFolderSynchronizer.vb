Imports System
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Collections.Generic
Imports System.Web
Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Common.Windows.FileHandling
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Exceptions
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.UI.Utilities
Namespace Services.SyncFolders
''' -----------------------------------------------------------------------------
'''<summary>
''' This class syncs the files and folders between the source folder and the specified Collection.
'''</summary>
''' -----------------------------------------------------------------------------
Public Class SyncFolderSynchronizer

#Region " Private Members "

    ''' <summary>
    ''' The portalId of the portal we want to perform the synchronizing for
    ''' </summary>
    ''' <remarks></remarks>
    Private _portalId As Integer
    Public Property PortalId() As Integer
        Get
            Return _portalId
        End Get
        Set(ByVal Value As Integer)
            _portalId = Value
        End Set
    End Property

    ''' <summary>
    ''' The starttime of synchronization. Files modified before this time are not synced
    ''' </summary>
    ''' <remarks></remarks>
    Private _syncFrom As Date
    Public Property SyncFrom() As Date
        Get
            Return _syncFrom
        End Get
        Set(ByVal Value As Date)
            _syncFrom = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the endtime of synchronization. Files not modified before are ignored
    ''' </summary>
    ''' <remarks></remarks>
    Private _syncTo As Date
    Public Property SyncTo() As Date
        Get
            Return _syncTo
        End Get
        Set(ByVal Value As Date)
            _syncTo = Value
        End Set
    End Property

    ''' <summary>
    ''' This contains the settings on how to sync
    ''' </summary>
    ''' <remarks></remarks>
    Private _syncSettings As SyncFolderAttSettings
    Public Property SyncSettings() As SyncFolderAttSettings
        Get
            Return _syncSettings
        End Get
        Set(ByVal Value As SyncFolderAttSettings)
            _syncSettings = Value
        End Set
    End Property

    ''' <summary>
    ''' If true, subfolders are also synced
    ''' </summary>
    ''' <remarks></remarks>
    Private _recurse As Boolean = True
    Public Property Recurse() As Boolean
        Get
            Return _recurse
        End Get
        Set(ByVal Value As Boolean)
            _recurse = Value
        End Set
    End Property

    ''' <summary>
    ''' Provided logs can be used by the caller to write a history of all actions
    ''' </summary>
    ''' <remarks></remarks>
    Private _log As New StringBuilder
    Public Property Log() As StringBuilder
        Get
            Return _log
        End Get
        Set(ByVal Value As StringBuilder)
            _log = Value
        End Set
    End Property

    ''' <summary>
    ''' Tempfile to keep track of which src files and folders have been synced
    ''' </summary>
    ''' <remarks></remarks>
    Dim _tmpLogFile As String = ""
    ''' <summary>
    ''' Filled from the progress file only; lookups compare whole lines, so paths must match exactly
    ''' as they were written.
    ''' </summary>
    Private _previouslyHandledFiles As New List(Of String)

    ''' <summary>
    ''' The id of the portal administrator, used when logging the actions on entries.
    ''' </summary>
    ''' <remarks></remarks>
    Private _portalAdminId As Integer = 0

    ''' <summary>
    ''' This indicates that we need a full log or not
    ''' </summary>
    ''' <remarks></remarks>
    Private _verbose As Boolean = False
    Public Property Verbose() As Boolean
        Get
            Return _verbose
        End Get
        Set(ByVal Value As Boolean)
            _verbose = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the response stream where the caller can provide a stream for writingstatus messages during syncing.
    ''' </summary>
    ''' <remarks></remarks>
    Private _httpStream As HttpResponse
    Public Property HttpStream() As HttpResponse
        Get
            Return _httpStream
        End Get
        Set(ByVal Value As HttpResponse)
            _httpStream = Value
        End Set
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' LastSyncTime and SyncUntil set the change window; items changed at or after LastSyncTime and
    ''' before SyncUntil count as modified.
    ''' </summary>
    Public Sub New(ByVal PortalId As Integer, ByVal PortalAdminId As Integer, ByVal LastSyncTime As Date, ByVal SyncUntil As Date, ByVal SyncSettings As SyncFolderAttSettings)
        _portalId = PortalId
        _syncFrom = LastSyncTime
        _syncTo = SyncUntil
        _syncSettings = SyncSettings
        _portalAdminId = PortalAdminId
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Sync the src folder and the specified Collection.
    ''' </summary>
    ''' <remarks>Files and subfolders in both locations are checked and synced as needed.</remarks>
    Public Sub Run(ByVal SourceFolder As String, ByVal CollectionId As Integer, ByVal Recurse As Boolean)

        ' The format uses {1} before {0}; the arguments stay in folder, collection order.
        LoggingController.LogMessage(PortalId, LogApplications.SYNC, Nothing, SimpleLogger.Level.Info, "Start Synchronizing between CollectionId {1} and Folder '{0}'.", SourceFolder, CollectionId)

        _recurse = Recurse
        ' The file name carries today's date and the collection id, so only a run restarted on the
        ' same day for the same collection resumes from it; otherwise a fresh progress file is
        ' started.
        _tmpLogFile = Common.Paths.GetMappedPath(Common.Paths.PathTypes.TemporaryFiles, PortalId) & "_temp_" & Format(Now(), "yyyyMMdd") & "SyncFolderLog-" & CollectionId.ToString & ".resources"

        ' Progress file layout: the first line is the SyncTo of the run that created it, then one
        ' line per handled item, either a source path or "DMX-" followed by an entry id.
        If File.Exists(_tmpLogFile) Then
            LogMessage("Previous logfile found {0}.", False, Nothing, _tmpLogFile)
            Using sr As New StreamReader(_tmpLogFile)
                If sr.Peek >= 0 Then
                    ' Reusing the stored end time keeps a resumed run's window equal to the
                    ' interrupted one, so items this run already stamped at SyncTo minus one
                    ' second still fall inside it and are judged the same way.
                    SyncTo = Date.Parse(sr.ReadLine())
                    LogMessage("Logfile indicates we should sync to {0:u}.", False, Nothing, SyncTo)
                End If
                ' An empty file yields no end time and no handled items, so the run starts over
                ' with the SyncTo it was given.
                While sr.Peek >= 0
                    _previouslyHandledFiles.Add(sr.ReadLine())
                End While
                LogMessage("Logfile contained {0} previously processed files.", False, Nothing, _previouslyHandledFiles.Count)
            End Using
        Else
            Using sw As New StreamWriter(_tmpLogFile, True)
                ' Written as UTC in the "u" format so Date.Parse above can read it back.
                sw.WriteLine(SyncTo.ToUniversalTime.ToString("u"))
                sw.Flush()
            End Using
        End If

        ' Any exception escaping SyncFolder skips the delete below, so the progress file stays and
        ' the next run the same day skips what was already done.
        SyncFolder(SourceFolder, CollectionId)
        File.Delete(_tmpLogFile)
        LogMessage("End sync of folder {0}.", False, Nothing, SourceFolder)
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Sync Folder and its subfolders and specified Collection and its Subcollections
    ''' </summary>
    ''' <param name="SourceFolder"></param>
    ''' <param name="CollectionId"></param>
    ''' <remarks></remarks>
    Private Sub SyncFolder(ByVal SourceFolder As String, ByVal CollectionId As Integer)

        LogMessage("Start sync of folder {0} with Entry ID {1} from {2:u} to {3:u}.", False, Nothing, SourceFolder, CollectionId, SyncFrom, SyncTo)

        ' Build a list of all directories and files. Note we use their - original - file names as indexes.
        LogMessage("Get DMX Folder Contents", False, Nothing)
        ' Keyed by name, so source items are matched to entries purely by name, never by path or
        ' content.
        Dim dmxList As Dictionary(Of String, EntryInfo) = EntriesController.GetKeyedCollectionContents(PortalId, CollectionId)
        LogMessage("Got {0} entries in DMX Folder", False, Nothing, dmxList.Count)
        Dim recurseList As New Dictionary(Of Integer, String)
        Dim srcFolderList As New List(Of String)
        Dim srcFileList As New List(Of String)

        '
        ' The first step processes the src directories and files which are newer than the last sync time.
        '
        If SyncSettings.SyncResolution <> SyncFolderAttSettings.SyncFolderResolution.Export Then
            '
            ' First go through all folders.
            '
            LogMessage("STEP 1a: Check Folders", False, Nothing)


            ' Find new Folders
            For Each srcDir As String In LongPathDirectory.EnumerateDirectories(SourceFolder)
                Dim currentDir As String = LongPathDirectory.CurrentDirectoryName(srcDir)
                ' Paths handled in an earlier, interrupted run are skipped. A folder path is only
                ' recorded after its whole subtree finished, so a completed subfolder is not
                ' walked again.
                If _previouslyHandledFiles.Contains(srcDir) Then
                    Continue For
                End If

                Dim entryId As Integer = -1
                LogMessage("Looking up '{0}'", False, Nothing, srcDir)
                If dmxList.ContainsKey(currentDir) Then
                    entryId = dmxList(currentDir).EntryId
                    LogMessage("Found it", False, Nothing)
                Else
                    LogMessage("Src folder {0} found but not in DMX", False, Nothing, srcDir)
                    Select Case SyncSettings.SyncResolution
                        Case SyncFolderAttSettings.SyncFolderResolution.DMXLeading
                            '
                            ' We need to delete the folder.
                            '
                            Try
                                ' In DMXLeading the folder is deleted and entryId stays -1, so it
                                ' is not recursed into.
                                LongPathDirectory.Delete(srcDir)
                                LogMessage("Deleted '{0}'", True, Nothing, srcDir)
                            Catch exc As Exception
                                LogMessage("Could not delete '{0}'", True, exc, srcDir)
                            End Try

                        Case SyncFolderAttSettings.SyncFolderResolution.SourceLeading, SyncFolderAttSettings.SyncFolderResolution.CopyBothWays, SyncFolderAttSettings.SyncFolderResolution.Import
                            '
                            ' We need to create the folder.
                            '
                            entryId = EntriesController.MakeCollection(PortalId, CollectionId, currentDir, Nothing, True)
                            LoggingController.Log(_portalId, entryId, _portalAdminId, "SyncIn")
                            LogMessage("Created new folder '{0}' in DMX (EntryId={1})", True, Nothing, currentDir, entryId)

                    End Select
                End If
                'Add the folder to the list of processed folders
                srcFolderList.Add(currentDir)

                ' Add it to the folders we need to sync
                If entryId > -1 And Recurse And recurseList.ContainsKey(entryId) = False Then
                    recurseList.Add(entryId, srcDir)
                End If

            Next


            ' Go through all files
            '
            LogMessage("STEP 1b: Check Files", False, Nothing)
            ' Find new/changed Files
            For Each srcFile As String In LongPathDirectory.EnumerateFiles(SourceFolder)
                Dim currentFilename As String = LongPathFile.CurrentFileName(srcFile)
                If _previouslyHandledFiles.Contains(srcFile) Then
                    Continue For
                End If
                Select Case SyncSettings.SyncResolution
                    Case SyncFolderAttSettings.SyncFolderResolution.Import
                        LogMessage("Importing '{0}'", False, Nothing, srcFile)

                        ' Import moves every source file into DMX regardless of its change time;
                        ' the source copy is deleted afterwards.
                        If dmxList.ContainsKey(currentFilename) Then
                            ReplaceDMXWithSrc(srcFile, dmxList(currentFilename).EntryId, dmxList(currentFilename).Deleted)
                            DeleteSrcFile(srcFile)
                        Else
                            MoveSrcToDMX(srcFile, CollectionId)
                        End If

                    Case Else
                        Dim entryId As Integer = -1

                        LogMessage("Checking '{0}'", False, Nothing, srcFile)
                        ' Only files changed within the window are compared by hash; an unchanged
                        ' file that exists in DMX is left for step 2.
                        If FileWasModified(srcFile) Then
                            LogMessage("Modified file found: {0} (modified: {1:u})", False, Nothing, srcFile, LongPathFile.FileModificationDate(srcFile).ToUniversalTime)
                            If dmxList.ContainsKey(currentFilename) Then
                                'file is modified in src and found in DMX
                                Dim entry As EntryInfo = dmxList(currentFilename)
                                entryId = entry.EntryId
                                LogMessage("Found it as Entry ID {0}", False, Nothing, entryId)
                                Dim deleted As Boolean = dmxList(currentFilename).Deleted
                                Dim srcMD5 As String = Common.Hash.ComputeFileHash(srcFile)
                                Dim DMXMD5 As String = entry.MD5Hash
                                LogMessage("File found in DMX (EntryID {0}) for modified src file. Hash src is {1}, DMX is {2}.", False, Nothing, entryId, srcMD5, DMXMD5)
                                ' Equal hashes mean the contents already agree, so nothing is
                                ' copied even though the time changed.
                                If srcMD5 <> DMXMD5 Then
                                    'file is modified in src. Check if it is modified in both src and DMX
                                    If FileWasModified(entry.LastModified) Then
                                        LogMessage("DMX file was modified on {0:u}. We have a conflict.", False, Nothing, entry.LastModified.ToUniversalTime)
                                        Select Case SyncSettings.SyncResolution

                                            Case SyncFolderAttSettings.SyncFolderResolution.DMXLeading
                                                'src copy must be replaced with DMX copy
                                                ReplaceSrcWithDMX(entryId, entry.Entry, entry.StorageProviderID, srcFile)

                                            Case SyncFolderAttSettings.SyncFolderResolution.SourceLeading
                                                'DMX copy must be replaced with src copy
                                                ReplaceDMXWithSrc(srcFile, entryId, deleted)

                                            Case SyncFolderAttSettings.SyncFolderResolution.CopyBothWays
                                                'we should branch the file. We add the structureId to the filename for the src file
                                                SplitFile(SourceFolder, srcFile, CollectionId, entryId)

                                        End Select
                                    Else
                                        'file is not modified in DMX. Src file is always leading.
                                        LogMessage("Src file has been altered, DMX file has not.", False, Nothing)
                                        Select Case SyncSettings.SyncResolution
                                            Case SyncFolderAttSettings.SyncFolderResolution.DMXLeading
                                                ReplaceSrcWithDMX(entry.EntryId, entry.Entry, entry.StorageProviderID, srcFile)
                                            Case SyncFolderAttSettings.SyncFolderResolution.SourceLeading, SyncFolderAttSettings.SyncFolderResolution.CopyBothWays
                                                ReplaceDMXWithSrc(srcFile, entryId, deleted)
                                        End Select
                                    End If
                                End If
                                ' Entry not found in DMX
                            Else
                                LogMessage("Src file was not found in DMX", False, Nothing)
                                Select Case SyncSettings.SyncResolution
                                    Case SyncFolderAttSettings.SyncFolderResolution.DMXLeading
                                        DeleteSrcFile(srcFile)
                                    Case SyncFolderAttSettings.SyncFolderResolution.SourceLeading, SyncFolderAttSettings.SyncFolderResolution.CopyBothWays
                                        CopySrcToDMX(srcFile, CollectionId)
                                End Select
                            End If
                            ' Holds full paths; step 2 builds the same full path to see whether
                            ' the file was already handled here.
                            srcFileList.Add(srcFile)
                        ElseIf dmxList.ContainsKey(currentFilename) Then
                            LogMessage("Found", False, Nothing)
                        Else
                            LogMessage("Src file {0} was not modified and not found in DMX.", False, Nothing, srcFile)
                            Select Case SyncSettings.SyncResolution
                                ' In CopyBothWays an unchanged source file missing in DMX is taken
                                ' as removed in DMX, so it is removed on disk too.
                                Case SyncFolderAttSettings.SyncFolderResolution.DMXLeading, SyncFolderAttSettings.SyncFolderResolution.CopyBothWays
                                    DeleteSrcFile(srcFile)
                                Case SyncFolderAttSettings.SyncFolderResolution.SourceLeading
                                    CopySrcToDMX(srcFile, CollectionId)
                            End Select
                            srcFileList.Add(srcFile)
                        End If
                End Select
                ' Written right away so an interruption after this file does not redo it.
                LogResourceSynced(srcFile)
            Next
        End If

        '
        ' Then cycle through all DMX folders and files and check these against the ones in the src folder.
        '
        If SyncSettings.SyncResolution <> SyncFolderAttSettings.SyncFolderResolution.Import Then
            LogMessage("STEP 2: run through DMX folders and files and check with src", False, Nothing)
            For Each DMXEntry As EntryInfo In dmxList.Values
                ' Entries are recorded with a "DMX-" prefix to keep them apart from source paths
                ' in the same file.
                If _previouslyHandledFiles.Contains("DMX-" & DMXEntry.EntryId.ToString) Then
                    Continue For
                End If
                ' Names holding a directory part, or made only of dots and spaces, would make
                ' Path.Combine point somewhere other than a direct child of SourceFolder, so such
                ' entries are not touched. They are still recorded as handled so a resumed run
                ' skips them too.
                If (DMXEntry.EntryType.StartsWith("Collection") AndAlso Not IsNameWithinFolder(DMXEntry.Title)) _
                    OrElse (DMXEntry.EntryType.StartsWith("File") AndAlso Not IsNameWithinFolder(DMXEntry.OriginalFileName)) Then
                    LogMessage("Skipped EntryId {0}: its name does not denote an item inside folder {1}.", True, Nothing, DMXEntry.EntryId, SourceFolder)
                    LogResourceSynced(DMXEntry.EntryId)
                    Continue For
                End If
                If DMXEntry.EntryType.StartsWith("Collection") Then
                    '
                    ' DMX Folder
                    '
                    If Not srcFolderList.Contains(DMXEntry.Title) Then
                        ' Directory does not exist in src folder.
                        If Not LongPathDirectory.Exists(Path.Combine(SourceFolder, DMXEntry.Title)) Then
                            LogMessage("DMX folder {0} exists but not on src", False, Nothing, DMXEntry.Title)
                            Select Case SyncSettings.SyncResolution
                                Case SyncFolderAttSettings.SyncFolderResolution.DMXLeading, SyncFolderAttSettings.SyncFolderResolution.Export
                                    Try
                                        LongPathDirectory.Create(Path.Combine(SourceFolder, DMXEntry.Title))
                                        LoggingController.Log(_portalId, DMXEntry.EntryId, _portalAdminId, "SyncOut")
                                        LogMessage("Created folder '{0}'", True, Nothing, Path.Combine(SourceFolder, DMXEntry.Title))
                                    Catch exc As Exception
                                        LogMessage("Could not create '{0}'", True, exc, Path.Combine(SourceFolder, DMXEntry.Title))
                                    End Try
                                Case SyncFolderAttSettings.SyncFolderResolution.CopyBothWays
                                    ' Only a collection changed within the window is written out;
                                    ' an older one missing on disk is left alone.
                                    If (DMXEntry.LastModified > SyncFrom) Then
                                        Try
                                            LongPathDirectory.Create(Path.Combine(SourceFolder, DMXEntry.Title))
                                            LoggingController.Log(_portalId, DMXEntry.EntryId, _portalAdminId, "SyncOut")
                                            LogMessage("Created folder '{0}'", True, Nothing, Path.Combine(SourceFolder, DMXEntry.Title))
                                        Catch exc As Exception
                                            LogMessage("Could not create '{0}'", True, exc, Path.Combine(SourceFolder, DMXEntry.Title))
                                        End Try
                                    End If

                                Case SyncFolderAttSettings.SyncFolderResolution.SourceLeading
                                    '
                                    ' We need to delete the folder.
                                    '
                                    DMXEntry.HardDelete(Nothing)
                                    LogMessage("Deleted folder '{0}' in DMX (EntryId={1}) and all contents", True, Nothing, DMXEntry.Title, DMXEntry.EntryId)

                            End Select
                        End If

                        ' The collection is queued even when the disk folder exists, so its
                        ' contents are still compared.
                        If Recurse And recurseList.ContainsKey(DMXEntry.EntryId) = False AndAlso LongPathDirectory.Exists(Path.Combine(SourceFolder, DMXEntry.Title)) Then
                            ' But we do add the folder to be checked for files
                            recurseList.Add(DMXEntry.EntryId, Path.Combine(SourceFolder, DMXEntry.Title))
                        End If
                    End If
                ElseIf DMXEntry.EntryType.StartsWith("File") Then
                    '
                    ' DMX File
                    '
                    Dim srcFile As String = Path.Combine(SourceFolder, DMXEntry.OriginalFileName)
                    ' Files in srcFileList were already settled in step 1. In Export mode that
                    ' list is empty, so every file entry is handled here.
                    If Not srcFileList.Contains(srcFile) Then
                        ' File was not updated on src, but must we do something with the one in DMX?
                        '
                        If LongPathFile.Exists(srcFile) Then
                            LogMessage("File {0} exists both in DMX and src and was not modified on src.", False, Nothing, DMXEntry.OriginalFileName)
                            '
                            ' This file exists both in DMX and the src folder. Are they in sync?
                            '
                            If FileWasModified(DMXEntry.LastModified) Then
                                Dim srcMD5 As String = Common.Hash.ComputeFileHash(srcFile)
                                Dim DMXMD5 As String = DMXEntry.MD5Hash
                                LogMessage("File found in src for modified DMX file (EntryID {0}). Hash src is {1}, DMX is {2}.", False, Nothing, DMXEntry.EntryId, srcMD5, DMXMD5)
                                If srcMD5 <> DMXMD5 Then
                                    'file is modified in src. Check if it is modified in both src and DMX
                                    If FileWasModified(srcFile) Then

                                        Select Case SyncSettings.SyncResolution

                                            Case SyncFolderAttSettings.SyncFolderResolution.DMXLeading
                                                'src copy must be replaced with DMX copy
                                                ReplaceSrcWithDMX(DMXEntry.EntryId, DMXEntry.Entry, DMXEntry.StorageProviderID, srcFile)

                                            Case SyncFolderAttSettings.SyncFolderResolution.SourceLeading
                                                'DMX copy must be replaced with src copy
                                                ReplaceDMXWithSrc(srcFile, DMXEntry.EntryId, DMXEntry.Deleted)

                                            Case SyncFolderAttSettings.SyncFolderResolution.CopyBothWays
                                                'we should branch the file. We add the structureId to the filename for the src file
                                                SplitFile(SourceFolder, srcFile, CollectionId, DMXEntry.EntryId)
                                            Case SyncFolderAttSettings.SyncFolderResolution.Export

                                                MoveDMXToSrc(DMXEntry, SourceFolder)

                                        End Select
                                    Else
                                        'file is not modified in src. DMX File is always the leading.
                                        Select Case SyncSettings.SyncResolution
                                            Case SyncFolderAttSettings.SyncFolderResolution.DMXLeading
                                                ReplaceSrcWithDMX(DMXEntry.EntryId, DMXEntry.Entry, DMXEntry.StorageProviderID, srcFile)
                                            Case SyncFolderAttSettings.SyncFolderResolution.SourceLeading
                                                ReplaceDMXWithSrc(srcFile, DMXEntry.EntryId, DMXEntry.Deleted)
                                            Case SyncFolderAttSettings.SyncFolderResolution.CopyBothWays
                                                ReplaceSrcWithDMX(DMXEntry.EntryId, DMXEntry.Entry, DMXEntry.StorageProviderID, srcFile)
                                            Case SyncFolderAttSettings.SyncFolderResolution.Export
                                                MoveDMXToSrc(DMXEntry, SourceFolder)
                                        End Select
                                    End If
                                End If
                            End If
                        Else
                            '
                            ' Src file does not exist.
                            '
                            LogMessage("DMX file {0} (EntryId {1}) exists but not on src.", False, Nothing, DMXEntry.OriginalFileName, DMXEntry.EntryId)
                            Select Case SyncSettings.SyncResolution
                                Case SyncFolderAttSettings.SyncFolderResolution.DMXLeading
                                    CopyDMXToSrc(DMXEntry, SourceFolder)
                                Case SyncFolderAttSettings.SyncFolderResolution.CopyBothWays
                                    If FileWasModified(DMXEntry.LastModified) Then
                                        CopyDMXToSrc(DMXEntry, SourceFolder)
                                    Else
                                        ' The DMX file was not modified since the last sync, meaning that the user previously deleted the file on src. So delete it in DMX.
                                        DeleteDMXFile(DMXEntry)
                                    End If
                                Case SyncFolderAttSettings.SyncFolderResolution.SourceLeading
                                    DeleteDMXFile(DMXEntry)
                                Case SyncFolderAttSettings.SyncFolderResolution.Export
                                    MoveDMXToSrc(DMXEntry, SourceFolder)

                            End Select


                        End If
                    Else
                        ' File has been handled already (because it was modified on src)
                        '
                    End If

                End If
                ' Recorded after the entry is handled so a resumed run skips it.
                LogResourceSynced(DMXEntry.EntryId)

            Next
        End If

        '
        ' Dispose the list. It will be recreated in the recursed call.
        '
        dmxList = Nothing

        '
        ' Now do all subdirectories
        '
        LogMessage("Recursing on {0} subfolders.", False, Nothing, recurseList.Count)
        For Each subCollectionId As Integer In recurseList.Keys
            SyncFolder(recurseList(subCollectionId), subCollectionId)
        Next

        ' The folder and collection are only marked handled after all their subfolders finished,
        ' so an interruption deeper down causes the parent to be checked again on resume.
        LogResourceSynced(SourceFolder)
        LogResourceSynced(CollectionId)
    End Sub

    Private Function FileWasModified(ByVal srcFile As String) As Boolean
        LongPathFile.FileIsModified(srcFile, SyncFrom)
        LogMessage("File {0} was modified on " & SyncFrom.ToString, False, Nothing, srcFile, Date.Now.ToString)
        Return LongPathFile.FileIsModified(srcFile, SyncFrom)
    End Function


    Private Function FileWasModified(ByVal modificationTime As Date) As Boolean
        ' Half-open window: with SyncFrom 08:00 and SyncTo 12:00, a change at 08:00 counts and one
        ' at 12:00 does not.
        Return modificationTime >= SyncFrom And modificationTime < SyncTo
    End Function

    ''' <summary>
    ''' Checks that a file or folder name refers to an item directly inside the folder it is combined with.
    ''' </summary>
    Private Shared Function IsNameWithinFolder(ByVal name As String) As Boolean
        ' Null or empty passes; only the two cases below are refused.
        If String.IsNullOrEmpty(name) Then
            Return True
        End If
        ' Windows drops trailing dots and spaces, so a name like ".." or " . " would resolve to
        ' the folder itself or its parent.
        If name.TrimEnd(" "c, "."c).Length = 0 Then
            Return False
        End If
        ' A plain name survives GetFileName unchanged; "sub\a.txt" becomes "a.txt" and is refused.
        ' "." and ".." also survive GetFileName, which is why the trim check above is needed.
        Return String.Equals(Path.GetFileName(name), name, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' The file attributes of a recently changed file should be one second before now (or minus SyncToHours), otherwise the file will get picked up again in the next sync.
    ''' </summary>
    ''' <param name="srcFile"></param>
    ''' <remarks></remarks>
    Private Sub SetLastModified(ByVal srcFile As String)
        Dim fi As New FileInfo(srcFile)
        SetLastModified(fi)
    End Sub

    ''' <summary>
    ''' Written items get SyncTo minus one second: still inside this run's window, but before a
    ''' later run that starts at this SyncTo. With SyncTo 12:00:00 the stamp is 11:59:59.
    ''' </summary>
    Private Sub SetLastModified(ByVal srcFile As FileInfo)
        Try
            srcFile.LastAccessTimeUtc = SyncTo.ToUniversalTime.AddSeconds(-1)
            srcFile.LastWriteTimeUtc = SyncTo.ToUniversalTime.AddSeconds(-1)
            ' Creation time is only lowered, never raised, so it never ends up after the write
            ' time set above.
            If srcFile.CreationTimeUtc > SyncTo.ToUniversalTime Then
                srcFile.CreationTimeUtc = SyncTo.ToUniversalTime.AddSeconds(-1)
            End If
        Catch exc As Exception
            ' A failed stamp is only logged; the file may then look changed to the next run.
            LogMessage("Could not adjust time attributes on {0}", False, exc, srcFile.FullName)
        End Try
    End Sub

    Private Sub SetLastModified(ByVal EntryId As Integer)

        ' Entry times are compared without UTC conversion in FileWasModified(Date), so they are
        ' stamped the same way here.
        EntriesController.SetLastModified(PortalId, EntryId, SyncTo.AddSeconds(-1))
    End Sub


    ''' <summary>
    ''' Handles the copy of DMX to src folder.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CopyDMXToSrc(ByVal Entry As EntryInfo, ByVal srcDirectory As String)
        Try
            Dim fullFilename As String = Path.Combine(srcDirectory, Entry.OriginalFileName)
            StorageController.WriteFileToDisk(PortalId, Entry.Entry, Entry.StorageProviderID, fullFilename)
            SetLastModified(fullFilename)
            LoggingController.Log(_portalId, Entry.EntryId, _portalAdminId, "SyncOut")
            LogMessage("Created file '{0}' from EntryID {1}", True, Nothing, Path.Combine(srcDirectory, Entry.OriginalFileName), Entry.EntryId)
        Catch exc As Exception
            LogMessage("Could not create file '{0}' from EntryID {1}", True, exc, Path.Combine(srcDirectory, Entry.OriginalFileName), Entry.EntryId)
        End Try
    End Sub

    ''' <summary>
    ''' Called when we need to overwrite an existing file in src dir with the content of the dmx entryId
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReplaceSrcWithDMX(ByVal EntryId As Integer, ByVal DMXFileKey As String, ByVal StorageProviderID As Integer, ByVal Filename As String)

        Try
            ' A failed delete is only logged; the write below still runs. Errors from
            ' WriteFileToDisk onward are not caught here and end the whole run, leaving the
            ' progress file in place.
            File.Delete(Filename)
            LogMessage("Replaced '{0}'", True, Nothing, Filename)
            LoggingController.LogMessage(PortalId, LogApplications.SYNC, Nothing, SimpleLogger.Level.Info, "Replaced '{0}'", Filename)
        Catch exc As Exception
            LogMessage("Could not delete '{0}' to replace", True, exc, Filename)
        End Try
        StorageController.WriteFileToDisk(PortalId, DMXFileKey, StorageProviderID, Filename)
        ' Stamped so the rewritten file is not seen as a source change by the next run.
        SetLastModified(Filename)
        LoggingController.Log(_portalId, EntryId, _portalAdminId, "SyncOut")
    End Sub

    ''' <summary>
    ''' This is called to copy a file/folder from src to DMX.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CopySrcToDMX(ByVal srcFile As String, ByVal CollectionId As Integer)
        Try
            ' Opened read-only with shared read access so other readers of the file are not
            ' blocked during the upload.
            Using fs As System.IO.FileStream = LongPathFile.Open(srcFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                LogMessage("Filestream opened '{0}'", True, Nothing, srcFile)
                Dim filename As String = LongPathFile.CurrentFileName(srcFile)
                LogMessage("Filename :{0}", True, Nothing, filename)
                Dim NewEntryId As Integer = EntriesController.SimplifiedUpload(PortalId, CollectionId, fs, filename, Path.GetFileNameWithoutExtension(filename), Nothing, True)
                ' Stamped so the new entry is not seen as a DMX change by the next run.
                SetLastModified(NewEntryId)
                LoggingController.Log(_portalId, NewEntryId, _portalAdminId, "SyncIn")
                LogMessage("Imported '{0}' to DMX (EntryId={1})", True, Nothing, srcFile, NewEntryId)
            End Using
        Catch exc As Exception
            LogMessage("Could not copy '{0}' to DMX folder {1}" & exc.StackTrace, True, exc, srcFile, CollectionId.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' This file probably exists in its DMX version. We update the file in DMX with the new file
    ''' </summary>
    ''' <param name="srcFile">The file on src</param>
    ''' <param name="EntryId">The entryId of the DMX File</param>
    ''' <param name="Undelete">Determine if we must undelete the DMX File. We must do this if the file was marked as deleted after the last modification of the src file.</param>
    ''' <remarks></remarks>
    Private Sub ReplaceDMXWithSrc(ByVal srcFile As String, ByVal EntryId As Integer, ByVal Undelete As Boolean)
        Try
            Dim NewEntryId As Integer = -1
            Dim currentFilename As String = LongPathFile.CurrentFileName(srcFile)
            Using fs As FileStream = LongPathFile.Open(srcFile, FileMode.Open, FileAccess.Read)
                ' The returned id may differ from EntryId; everything below uses the returned one.
                NewEntryId = EntriesController.SimplifiedReplace(PortalId, EntryId, fs, currentFilename, Path.GetFileNameWithoutExtension(currentFilename), Nothing, True)
            End Using

            SetLastModified(NewEntryId)
            LoggingController.Log(_portalId, NewEntryId, _portalAdminId, "SyncIn")
            LogMessage("Created new version for '{0}' in DMX (EntryId={1})", True, Nothing, srcFile, NewEntryId)

            '
            'If the file was earlier deleted we need to undelete it
            '
            If Undelete Then
                DataProvider.Instance().SoftDeleteEntry(PortalId, NewEntryId, False)
                LoggingController.Log(_portalId, NewEntryId, _portalAdminId, "Undelete")
                LogMessage("Undeleted EntryId={0}", False, Nothing, NewEntryId)
            End If

        Catch exc As Exception
            LogMessage("Could not copy '{0}' over DMX entry {1}", True, exc, srcFile, EntryId.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' This is called to move a file from src to DMX and delete it on src.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MoveSrcToDMX(ByVal srcFile As String, ByVal CollectionId As Integer)
        Try
            Dim filename As String = LongPathFile.CurrentFileName(srcFile)
            Dim NewEntryId As Integer = -1
            Using fs As FileStream = LongPathFile.Open(srcFile, FileMode.Open, FileAccess.Read)
                NewEntryId = EntriesController.SimplifiedUpload(PortalId, CollectionId, fs, filename, Path.GetFileNameWithoutExtension(filename), Nothing, True)

                LogMessage("Imported '{0}' to DMX (EntryId={1})", True, Nothing, srcFile, NewEntryId)
            End Using
            ' The source file is only deleted after the upload returned; any error before this
            ' leaves it on disk.
            LongPathFile.Delete(srcFile)
        Catch exc As Exception
            LogMessage("Could not move '{0}' to DMX folder {1}", True, exc, srcFile, CollectionId.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' This is called to move a DMX file/directory to the Src directory and delete it from DMX
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MoveDMXToSrc(ByVal Entry As EntryInfo, ByVal srcDirectory As String)
        Try
            StorageController.WriteFileToDisk(PortalId, Entry.Entry, Entry.StorageProviderID, Path.Combine(srcDirectory, Entry.OriginalFileName))
            SetLastModified(Path.Combine(srcDirectory, Entry.OriginalFileName))
            LoggingController.Log(_portalId, Entry.EntryId, _portalAdminId, "SyncOut")
            LogMessage("Created file '{0}' from EntryID {1}", True, Nothing, Path.Combine(srcDirectory, Entry.OriginalFileName), Entry.EntryId)
            ' The entry is only removed after the disk copy was written and stamped; a failed
            ' write leaves the entry in place.
            Entry.HardDelete(Nothing)
            LogMessage("Hard Deleted EntryID {0}", True, Nothing, Entry.EntryId)


        Catch exc As Exception
            LogMessage("Could not create file '{0}' from EntryID {1}", True, exc, Path.Combine(srcDirectory, Entry.OriginalFileName), Entry.EntryId)
        End Try
    End Sub

    ''' <summary>
    ''' This file exists both in DMX and src but both contain different versions. We branch the file 
    ''' </summary>
    ''' <param name="srcFile"></param>
    ''' <param name="EntryId">The EntryId of the file in DMX</param>
    ''' <remarks></remarks>
    Private Sub SplitFile(ByVal srcDirectory As String, ByVal srcFile As String, ByVal CollectionId As Integer, ByVal EntryId As Integer)
        ' Both copies are kept under new names. If the extension holds ".docx", "report.docx"
        ' becomes "report [dmx].docx" for the DMX content and "report [src].docx" for the source
        ' content.
        Try
            LogMessage("Splitting '{0}'", True, Nothing, srcFile)

            Dim filenameNoExt As String = Path.GetFileNameWithoutExtension(LongPathFile.CurrentFileName(srcFile))
            Dim extension As String = LongPathFile.CurrentFileExtension(srcFile)
            'Rename the original DMX file to have "[dmx]" appended to its original name
            Dim dmxFilename As String = String.Concat(filenameNoExt, " [dmx]", extension)
            Dim srcFilename As String = String.Concat(filenameNoExt, " [src]", extension)

            ' Change the original filename (Title stays as it is) without reindexing since both files together will me modified.
            Dim Entry As EntryInfo = EntriesController.GetEntry(PortalId, EntryId, "", False, False)
            ' Only the original file name changes; the title stays.
            Entry.OriginalFileName = dmxFilename
            EntriesController.UpdateEntry(Entry, False, False, False, False)
            ' Stamped first so the renamed entry is not seen as a DMX change by the next run.
            SetLastModified(Entry.EntryId)
            ' Write the file fromDMX to the original location.
            Dim DMXSrcFilename As String = Path.Combine(srcDirectory, dmxFilename)
            StorageController.WriteFileToDisk(PortalId, Entry.Entry, Entry.StorageProviderID, DMXSrcFilename)
            SetLastModified(DMXSrcFilename)

            ' Get the src file.
            ' Change the original filename to have " [src" appended to the original name and store it in DMX
            Dim SrcFsFilename As String = Path.Combine(srcDirectory, srcFilename)
            ' The source file is moved, not copied, so the old name no longer exists on disk once
            ' both copies are written.
            File.Move(srcFile, SrcFsFilename)
            SetLastModified(SrcFsFilename)

            'Import the renamed src file into DMX
            Using fs As FileStream = New FileStream(Path.Combine(srcDirectory, srcFilename), FileMode.Open, FileAccess.Read)
                ' EntryId is reused for the new upload, so an error logged after this point names
                ' the new entry.
                EntryId = EntriesController.SimplifiedUpload(PortalId, CollectionId, fs, srcFilename, Path.GetFileNameWithoutExtension(srcFilename), Nothing, True)
                LoggingController.Log(_portalId, EntryId, _portalAdminId, "SyncIn")
                SetLastModified(EntryId)
            End Using
        Catch exc As Exception
            LogMessage("Error splitting {0} (entry {1})", True, exc, srcFile, EntryId)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the DMX entry.
    ''' </summary>
    ''' <param name="entry"></param>
    ''' <remarks></remarks>
    Private Sub DeleteDMXFile(ByVal entry As EntryInfo)
        Try
            entry.HardDelete(Nothing)
            LogMessage("Deleted '{0}' in DMX (EntryId={1})", True, Nothing, entry.Title, entry.EntryId)
        Catch exc As Exception
            LogMessage("Could not delete DMX entry '{0}'", True, exc, entry.EntryId)
        End Try
    End Sub

    ''' <summary>
    ''' Delete file on src
    ''' </summary>
    ''' <param name="srcFile"></param>
    ''' <remarks></remarks>
    Private Sub DeleteSrcFile(ByVal srcFile As String)
        Try
            LongPathFile.Delete(srcFile)
            LogMessage("Deleting '{0}'", True, Nothing, srcFile)
        Catch exc As Exception
            LogMessage("Could not delete '{0}'", True, exc, srcFile)
        End Try
    End Sub

    ''' <summary>
    ''' This method is used for logging. When verbose mode is turned on everything is logged. During unverbose only the scheduler log
    ''' </summary>
    ''' <param name="LogSchedule">When true the message is logged to the schedule log</param>
    ''' <param name="messageFormat"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Private Sub LogMessage(ByVal messageFormat As String, ByVal LogSchedule As Boolean, ByVal exc As Exception, ByVal ParamArray args() As Object)
        ' The caller's Log only receives schedule-level messages unless Verbose is set; the debug
        ' log below always gets every message.
        If LogSchedule Or Verbose Then
            Log.AppendFormat(messageFormat + vbCrLf, args)
        End If
        If Not HttpStream Is Nothing Then
            If (Verbose _
            Or LogSchedule) Then
                ' Feedback to the response also only goes out for schedule-level messages or in
                ' verbose mode.
                WriteFeedback(HttpStream, 0, HttpUtility.HtmlEncode(String.Format(messageFormat, args)) & "<br />", True)
            End If
        End If
        ' A message with an exception goes to the log at error level, all others at debug level.
        If exc Is Nothing Then
            LoggingController.LogMessage(PortalId, LogApplications.SYNC, Nothing, SimpleLogger.Level.Debug, messageFormat, args)
        Else
            LoggingController.LogMessage(PortalId, LogApplications.SYNC, exc, SimpleLogger.Level.Error, messageFormat, args)
        End If
    End Sub

    ''' <summary>
    ''' This method logs all resources that were previously synced to disk.
    ''' </summary>
    ''' <RECORDS>
    ''' When a resource was already synced it should not be synced again. This stream
    ''' is used for logging these resources.
    ''' </RECORDS>
    ''' 
    Private Sub LogResourceSynced(ByVal resource As String)
        ' The file is opened and closed for each line so every handled item is on disk at once,
        ' even if the run stops right after.
        Using sw As New StreamWriter(_tmpLogFile, True)
            sw.WriteLine(resource)
            sw.Flush()
        End Using
    End Sub


    Private Sub LogResourceSynced(ByVal entryid As Integer)
        Using sw As New StreamWriter(_tmpLogFile, True)
            sw.WriteLine("DMX-" & entryid.ToString)
            sw.Flush()
        End Using
    End Sub


#End Region

End Class
End Namespace
