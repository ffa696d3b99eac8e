Imports System.Xml.Serialization
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities
Imports DotNetNuke.Common.Utilities
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.Services.Versions
Imports Welnovel.DNN.Modules.DMX.Services.Workflow
Imports DotNetNuke.Entities
Imports System.Web.Services
Imports Welnovel.DNN.Modules.DMX.Webservice
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Data.DataProvider
Imports System.IO
Imports Welnovel.DNN.Modules.DMX.Services.Licensing
Imports System.Security
Imports DotNetNuke.Security
Imports DotNetNuke.Security.Membership
Imports System.Web
Imports System.Web.Services.Protocols

Namespace Webservice
    ''' <summary>
    ''' ASMX service over the DMX entry store. Each web method first calls Authenticate, which
    ''' validates the Credentials SOAP header and sets the portal, user and locale fields that the
    ''' rest of the method reads. ASMX creates a new instance for every request, so these fields
    ''' hold one caller's state for one call.
    ''' </summary>
    <WebService(Namespace:="http://docs.example/dmx", Description:="This service allows access to the core methods of Document Exchange")>
    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
    <System.ComponentModel.ToolboxItem(False)>
    Public Class Service
        Inherits System.Web.Services.WebService

#Region "Private Members"
        ''' <summary>
        ''' Stays -1 until Authenticate sees an approved, non-locked-out user; every data and
        ''' permission call passes this value as the portal.
        ''' </summary>
        Private _portalId As Integer = -1
        ''' <summary>
        ''' Set only when ValidateUser returns a user. Web methods read _user.UserID right after
        ''' Authenticate, so they depend on it having returned normally.
        ''' </summary>
        Private _user As Security.DMXUser = Nothing
        ''' <summary>
        ''' Locale passed to data and entry queries: the user's preferred locale, or the portal
        ''' default when the profile gives an empty string.
        ''' </summary>
        Private _locale As String = "en-US"
        ''' <summary>
        ''' Overwritten by Authenticate with the portal's DefaultLanguage before it is used as the
        ''' fallback for _locale.
        ''' </summary>
        Private _defaultLocale As String = "en-US"
        ''' <summary>
        ''' Shared by the missing-header case and LOGIN_FAILURE, so a caller cannot tell which of
        ''' the two rejected the request.
        ''' </summary>
        Private Const LoginErrorMessage As String = "Login failed. Invalid credentials supplied to the web service method."
#End Region

#Region "SOAP Header"
        ''' <summary>
        ''' Filled by ASMX from the SOAP header named in each method's SoapHeader("Credentials")
        ''' attribute; Authenticate reads its PortalId, Username and Password.
        ''' </summary>
        Public Credentials As LoginCredentials
#End Region

#Region "Web Methods"

        ''' <summary>
        ''' Turns the exception-based Authenticate into a Boolean. Any failure, including an invalid
        ''' license, ends up as False.
        ''' </summary>
        <WebMethod(Description:="Return true if the user can log into the service, otherwise false."),
         SoapHeader("Credentials")>
        Public Function Login() As Boolean
            Dim blnValid As Boolean
            Try
                ' Authenticate signals failure only by throwing, so reaching the next line means
                ' the caller was accepted.
                Authenticate()
                blnValid = True
            Catch ex As Exception
                blnValid = False
            End Try
            Return blnValid
        End Function

        <WebMethod(Description:="Gets a list of all folders in the portal's DMX."),
         SoapHeader("Credentials")>
        Public Function GetPortalCollectionlist() As DataSet
            Authenticate()
            ' The data provider's reader is converted in one step into a DataSet; the user id and
            ' locale are passed so the provider can shape the list for this caller.
            Return DotNetNuke.Common.Globals.ConvertDataReaderToDataSet(DataProvider.Instance().GetAllPortalCollections(_portalId, _user.UserID, _locale))
        End Function

        <WebMethod(Description:="Gets a list of all entries under a particular collection."),
         SoapHeader("Credentials")>
        Public Function GetCollectionContents(parentEntryId As Integer, RecurseSubdirectories As Boolean) As DataSet
            Authenticate()
            ' Starts as Nothing because AddCollectionToTable receives it ByRef: the first query's
            ' table is copied into it, and nested collections then append to that same table.
            Dim results As DataTable = Nothing
            AddCollectionToTable(results, parentEntryId, RecurseSubdirectories)
            ' Names the table inside the returned DataSet, which is what a SOAP client sees as the
            ' table's name.
            results.TableName = "CollectionContents"
            Dim ds As New DataSet()
            ds.Tables.Add(results)
            Return ds
        End Function

        <WebMethod(Description:="Downloads an entry. Returns Byte array if entry is found and user has VIEW rights. Else nothing is returned."),
         SoapHeader("Credentials")>
        Public Function DownloadEntry(EntryId As Integer, ChunkSize As Integer, ChunkNumber As Integer) As Byte()
            Authenticate()
            Dim result As Byte()
            ' VB's Or evaluates both sides, so the VIEW permission query runs even for superusers.
            ' A superuser passes whatever the permission says.
            If Security.Permissions.EntryPermissionController.HasEntryPermission(_portalId, EntryId, DefaultPermissionTypes.VIEW, _user.UserID) Or _user.IsSuperUser Then
                Dim objEntryInfo As Entries.EntryInfo
                objEntryInfo = EntriesController.GetEntry(_portalId, EntryId, _locale, False, False)
                Using DownloadStream As Stream = StorageProvider.Instance(_portalId).RetrieveFile(objEntryInfo)
                    ' A positive ChunkSize selects chunked reading with a zero-based ChunkNumber.
                    ' With ChunkSize 1000 and ChunkNumber 2, the offset is 2000, and the stream is
                    ' positioned there before reading.
                    If ChunkSize > 0 Then
                        Dim offset As Integer = ChunkNumber * ChunkSize
                        DownloadStream.Seek(offset, SeekOrigin.Begin)
                        ' Bytes to read are the smaller of what remains past the offset (plus one)
                        ' and ChunkSize. For an entry of 2500 bytes at offset 2000 this is
                        ' min(501, 1000) = 501; earlier chunks give ChunkSize.
                        Dim length As Long = Math.Min(Common.Globals.GetEntryLength(objEntryInfo, DownloadStream) - offset + 1, ChunkSize)
                        ' The buffer is always ChunkSize long, so a short final chunk comes back
                        ' padded with zeros after the bytes read; a client needs the entry's size
                        ' to trim it.
                        Dim buffer(ChunkSize - 1) As Byte
                        DownloadStream.Read(buffer, 0, Math.Min(buffer.Length, length))
                        result = buffer
                    Else
                        ' The upper bound is length minus one, so the array holds exactly the
                        ' entry's length in bytes. An empty entry gives an upper bound of -1 and
                        ' therefore a zero-length array.
                        Dim buffer(CInt(Common.Globals.GetEntryLength(objEntryInfo, DownloadStream) - 1)) As Byte
                        DownloadStream.Read(buffer, 0, buffer.Length)
                        result = buffer
                    End If
                End Using
            Else
                ' A missing VIEW right yields Nothing instead of an exception, so the client gets
                ' an empty result rather than a SOAP fault.
                result = Nothing
            End If

            Return result
        End Function

        <WebMethod(Description:="(Recursively) deletes and entry."),
         SoapHeader("Credentials")>
        Public Sub SimpleDeleteEntry(EntryId As Integer, HardDelete As Boolean)
            Authenticate()
            Dim objEntryInfo As Entries.EntryInfo = EntriesController.GetEntry(_portalId, EntryId)
            If objEntryInfo Is Nothing Then Throw New Exception("Entry not found.")
            ' Precedence makes this read: not the latest version, OR no edit right, OR (locked AND
            ' caller is not the owner), OR already deleted. Any of these raises a
            ' SecurityException before anything is changed.
            If Not (objEntryInfo.EntryId = objEntryInfo.LastVersionId) Or
                Not objEntryInfo.CanEdit(_user.UserID) Or
                objEntryInfo.IsLocked And Not objEntryInfo.Owner = _user.UserID Or
                objEntryInfo.Deleted Then Throw New System.Security.SecurityException("Cannot edit entry.")

            ' HardDelete removes the entry through HardDeleteEntry; otherwise only its delete
            ' status is changed, so the entry remains recoverable.
            If HardDelete Then
                EntriesController.HardDeleteEntry(_portalId, EntryId, _user)
            Else
                EntriesController.ChangeDeleteStatus(0, _user, objEntryInfo, EntriesController.DeleteAction.Delete)
            End If

        End Sub

        <WebMethod(Description:="Creates a subcollection in DMX into given collection. Any information is taken from contextual information."),
         SoapHeader("Credentials")>
        Public Function SimpleCreateCollection(CollectionId As Integer, CollectionName As String) As Integer
            Authenticate()
            ' Adding needs the ADD right on the target collection, or superuser status; the check
            ' runs before the parent is even loaded.
            If Not (Security.Permissions.EntryPermissionController.HasEntryPermission(_portalId, CollectionId, DefaultPermissionTypes.ADD, _user.UserID) Or
                _user.IsSuperUser) Then Throw New System.Security.SecurityException("Cannot add to collection.")

            ' The parent collection is loaded only to take its permissions and its approval rule
            ' for the new child.
            Dim baseEntryInfo As Entries.EntryInfo = EntriesController.GetEntry(_portalId, CollectionId)
            Dim objEntryInfo As New Entries.EntryInfo()
            With objEntryInfo
                .Author = _user.DisplayName
                .CollectionId = CollectionId
                .Deleted = False
                .EntryType = "Collection"
                .Created = Now()
                ' The new entry is approved at once only when the parent's permissions contain no
                ' APPROVE key. Where an approval permission exists, it starts unapproved.
                .IsApproved = Not baseEntryInfo.Permissions.ContainsPermissionKey(DefaultPermissionTypes.APPROVE)
                .Owner = _user.UserID
                .Permissions = baseEntryInfo.Permissions
                .PortalId = _portalId
                .Title = CollectionName
                .Version = 1
            End With
            ' Stored first; its EntryId is then read for the search index, the log entry and the
            ' return value, so this order must be kept.
            Entries.EntriesController.AddEntry(objEntryInfo)
            SearchProvider.Instance(_portalId).AddDocument(objEntryInfo)
            LoggingController.Log(_portalId, objEntryInfo.EntryId, _user.UserID, "Add")
            Return objEntryInfo.EntryId
        End Function

        ''' <summary>
        ''' Returns -1 when no bytes were sent; otherwise returns the new entry's id. Unlike the
        ''' other upload methods, it does not check the filename for invalid characters.
        ''' </summary>
        <WebMethod(Description:="Uploads an entry to DMX into given collection. Any information is taken from contextual information."),
         SoapHeader("Credentials")>
        Public Function SimpleUploadNewEntry(CollectionId As Integer, File() As Byte, OriginalFilename As String) As Integer
            Authenticate()
            If File Is Nothing Then
                Return -1
            Else
                If Not (Security.Permissions.EntryPermissionController.HasEntryPermission(_portalId, CollectionId, DefaultPermissionTypes.ADD, _user.UserID) Or
                    _user.IsSuperUser) Then Throw New System.Security.SecurityException("Cannot add to collection.")
                Dim strAction As String = "Add"
                Dim baseEntryInfo As Entries.EntryInfo = EntriesController.GetEntry(_portalId, CollectionId)
                ' Create new EntryInfo Object

                Dim objEntryInfo As New Entries.EntryInfo()
                With objEntryInfo
                    .Author = _user.DisplayName
                    .CollectionId = CollectionId
                    .Deleted = False
                    ' The entry type is chosen from the file's extension through the portal's
                    ' file-type mapping, not sent by the caller.
                    .EntryType = Common.Globals.GetFileType(_portalId, Path.GetExtension(OriginalFilename))
                    .Created = Now()
                    .IsApproved = Not baseEntryInfo.Permissions.ContainsPermissionKey(DefaultPermissionTypes.APPROVE)
                    .Owner = _user.UserID
                    .Permissions = baseEntryInfo.Permissions
                    .PortalId = _portalId
                    ' Title from Original Filename without extension
                    .Title = Path.GetFileNameWithoutExtension(OriginalFilename)
                    .Version = 1
                End With
                ' The bytes are first written to a uniquely named temporary file under the
                ' portal's upload folder, because StoreFile takes a file path.
                Dim portalSettings As New Settings.PortalSettings(_portalId)
                Dim strFileName As String = portalSettings.UploadMapPath + OriginalFilename
                Dim strOnlyFileName As String = Path.GetFileNameWithoutExtension(strFileName)
                Dim strExtension As String = Path.GetExtension(strFileName)

                ' The counter starts at 1, so the temporary name always carries a suffix. For
                ' "report.pdf", when report_1.pdf already exists, the file written is
                ' report_2.pdf.
                Dim intCount As Integer = 1
                Do While System.IO.File.Exists(portalSettings.UploadMapPath + strOnlyFileName + "_" + intCount.ToString() + strExtension)
                    intCount = intCount + 1
                Loop

                strFileName = portalSettings.UploadMapPath + strOnlyFileName + "_" + intCount.ToString() + strExtension
                ' The write buffer size is set to the upload's length; the stream is closed in
                ' Finally so the storage provider and the hash can open the file afterwards.
                Dim fs As FileStream = System.IO.File.Create(portalSettings.UploadMapPath + strOnlyFileName + "_" + intCount.ToString() + strExtension, CInt(File.Length))
                Try
                    fs.Write(File, 0, CInt(File.Length))
                Finally
                    fs.Close()
                End Try

                With objEntryInfo
                    ' Size, hash and original name are filled in only if the storage provider
                    ' accepted the temporary file; otherwise an exception ends the upload before
                    ' the entry is saved.
                    If StorageProvider.Instance(_portalId).StoreFile(objEntryInfo, strFileName, strFileName, False) Then
                        .FileSize = File.Length()
                        ' The hash is read from the temporary file, so it has to be computed
                        ' before that file is deleted below.
                        .MD5Hash = Hash.ComputeFileHash(strFileName)
                        .OriginalFileName = OriginalFilename
                        ' LockedBy -1 with LockedUntil set to now leaves the new entry unlocked.
                        .LockedBy = -1
                        .LockedUntil = Now()
                        .Owner = _user.UserID
                    Else
                        Throw New Exception("Could Not Store File")
                    End If
                End With

                ' try to delete the original file
                Try
                    ' The temporary copy is no longer needed once stored; a failed delete is
                    ' ignored and the upload still succeeds.
                    System.IO.File.Delete(strFileName)
                Catch ex As Exception
                    ' delete failed, silently continuing
                End Try

                ' Database, then search index, then the "Add" log entry, in the same order as for
                ' collections.
                Entries.EntriesController.AddEntry(objEntryInfo)
                SearchProvider.Instance(_portalId).AddDocument(objEntryInfo)
                LoggingController.Log(_portalId, objEntryInfo.EntryId, _user.UserID, strAction)

                Return objEntryInfo.EntryId
            End If

        End Function

        <WebMethod(Description:="Uploads an entry to DMX into given collection. Any information is taken from contextual information."),
         SoapHeader("Credentials")>
        Public Function SimpleUploadNewVersion(EntryId As Integer, File() As Byte, OriginalFilename As String) As Integer
            Authenticate()
            If File Is Nothing Then Throw New Exception("No file was uploaded.")
            ' The filename is checked before any entry is loaded or any file is written.
            If Common.Globals.ContainsInvalidChars(OriginalFilename) Then
                Throw New Exception("Invalid characters in filename.")
            End If

            Dim objEntryInfo As Entries.EntryInfo = EntriesController.GetEntry(_portalId, EntryId)
            If objEntryInfo Is Nothing Then Throw New Exception("Entry not found.")
            ' Same edit rule as for deletion: only the latest, editable, non-deleted entry that is
            ' unlocked or owned by the caller may get a new version.
            If Not (objEntryInfo.EntryId = objEntryInfo.LastVersionId) Or
                Not objEntryInfo.CanEdit(_user.UserID) Or
                objEntryInfo.IsLocked And Not objEntryInfo.Owner = _user.UserID Or
                objEntryInfo.Deleted Then Throw New System.Security.SecurityException("Cannot edit entry.")

            ' The current state is backed up first, and the value BackupEntry returns becomes this
            ' entry's Version; RemoveOldVersions then prunes stored versions for the entry.
            objEntryInfo.Version = EntriesController.BackupEntry(_portalId, objEntryInfo.EntryId)
            EntriesController.RemoveOldVersions(objEntryInfo)

            Dim strAction As String = "Edit"
            ' The containing collection is loaded so that the approval rule below follows its
            ' current permissions.
            Dim baseEntryInfo As EntryInfo = EntriesController.GetEntry(_portalId, objEntryInfo.CollectionId)
            Dim portalSettings As New Settings.PortalSettings(_portalId)
            Dim strFileName As String = portalSettings.UploadMapPath + OriginalFilename
            Dim strOnlyFileName As String = Path.GetFileNameWithoutExtension(strFileName)
            Dim strExtension As String = Path.GetExtension(strFileName)

            Dim intCount As Integer = 1
            Do While System.IO.File.Exists(portalSettings.UploadMapPath + strOnlyFileName + "_" + intCount.ToString() + strExtension)
                intCount = intCount + 1
            Loop

            strFileName = portalSettings.UploadMapPath + strOnlyFileName + "_" + intCount.ToString() + strExtension
            Dim fs As FileStream = System.IO.File.Create(portalSettings.UploadMapPath + strOnlyFileName + "_" + intCount.ToString() + strExtension, CInt(File.Length))
            Try
                fs.Write(File, 0, CInt(File.Length))
            Finally
                fs.Close()
            End Try

            ' A new version counts as newly created, and its type follows the new file's
            ' extension, which may differ from the old one.
            With objEntryInfo
                .Created = Now
                .EntryType = Common.Globals.GetFileType(_portalId, Path.GetExtension(OriginalFilename))

                If StorageProvider.Instance(_portalId).StoreFile(objEntryInfo, strFileName, strFileName, False) Then
                    .FileSize = File.Length()
                    .MD5Hash = Hash.ComputeFileHash(strFileName)
                    .OriginalFileName = OriginalFilename
                    .LockedBy = -1
                    .LockedUntil = Now()
                Else
                    Throw New Exception("Could Not Store File")
                End If

                ' Approval is recomputed on every new version, so an entry in a collection with an
                ' APPROVE permission becomes unapproved again.
                .IsApproved = Not baseEntryInfo.Permissions.ContainsPermissionKey(DefaultPermissionTypes.APPROVE)
            End With

            ' try to delete the original file
            Try
                System.IO.File.Delete(strFileName)
            Catch ex As Exception
                ' delete failed, silently continuing
            End Try

            ' For updates the search index is modified before the database row is updated; the add
            ' paths do the reverse.
            SearchProvider.Instance(_portalId).ModifyDocument(objEntryInfo)
            EntriesController.UpdateEntry(objEntryInfo)
            LoggingController.Log(_portalId, objEntryInfo.EntryId, _user.UserID, strAction)
            Return objEntryInfo.EntryId

        End Function

        ''' <summary>
        ''' An EntryId of -1 in the DTO means "add", checked against the ADD right on its
        ''' CollectionId; any other id means "edit", checked with CanEdit on the entry built from
        ''' the DTO.
        ''' </summary>
        <WebMethod(Description:="Uploads an entry. If it is a new entry the CollectionId must at least be specified in the EntryInfo."),
         SoapHeader("Credentials")>
        Public Function UploadEntry(Entry As EntryInfoDTO, File() As Byte, OriginalFilename As String) As Integer
            Authenticate()
            If File Is Nothing Then Throw New Exception("No file was uploaded.")
            If Common.Globals.ContainsInvalidChars(OriginalFilename) Then
                Throw New Exception("Invalid characters in filename.")
            End If

            Dim strAction As String = "Edit"
            ' The portal always comes from the authenticated caller and never from the DTO.
            Dim objEntryInfo As Entries.EntryInfo = Entry.ToEntryInfo
            objEntryInfo.PortalId = _portalId
            If (Entry.EntryId = -1) Then
                If Not (Security.Permissions.EntryPermissionController.HasEntryPermission(_portalId, Entry.CollectionId, DefaultPermissionTypes.ADD, _user.UserID) Or _user.IsSuperUser = True) Then
                    Throw New System.Security.SecurityException("Cannot add to collection.")
                End If
                strAction = "Add"
            Else
                If Not objEntryInfo.CanEdit(_user.UserID) Then Throw New System.Security.SecurityException("Cannot edit entry.")
                ' Edits back up the existing entry and prune old versions before the file is
                ' written, just as SimpleUploadNewVersion does.
                objEntryInfo.Version = EntriesController.BackupEntry(_portalId, Entry.EntryId)
                EntriesController.RemoveOldVersions(objEntryInfo)
            End If

            ' The collection is taken from the DTO's CollectionId and used only for the approval
            ' rule.
            Dim baseEntryInfo As Entries.EntryInfo = EntriesController.GetEntry(_portalId, Entry.CollectionId)

            Dim portalSettings As New Settings.PortalSettings(_portalId)
            Dim strFileName As String = portalSettings.UploadMapPath + OriginalFilename
            Dim strOnlyFileName As String = Path.GetFileNameWithoutExtension(strFileName)
            Dim strExtension As String = Path.GetExtension(strFileName)

            Dim intCount As Integer = 1
            Do While System.IO.File.Exists(portalSettings.UploadMapPath + strOnlyFileName + "_" + intCount.ToString() + strExtension)
                intCount = intCount + 1
            Loop

            strFileName = portalSettings.UploadMapPath + strOnlyFileName + "_" + intCount.ToString() + strExtension
            Dim fs As FileStream = System.IO.File.Create(portalSettings.UploadMapPath + strOnlyFileName + "_" + intCount.ToString() + strExtension, CInt(File.Length))
            Try
                fs.Write(File, 0, CInt(File.Length))
            Finally
                fs.Close()
            End Try

            objEntryInfo.Created = Now
            With objEntryInfo
                ' Storing the file
                If Not StorageProvider.Instance(_portalId).StoreFile(objEntryInfo, strFileName, strFileName, False) Then
                    Throw New Exception("Could Not Store File")
                End If
                ' Type, size, hash and name are set only after StoreFile succeeded; a failure
                ' throws before any of them are changed.
                .EntryType = Common.Globals.GetFileType(_portalId, Path.GetExtension(OriginalFilename))
                .FileSize = File.Length
                .MD5Hash = Hash.ComputeFileHash(strFileName)
                .OriginalFileName = OriginalFilename
                .LockedBy = -1
                .LockedUntil = Now()
                .IsApproved = Not baseEntryInfo.Permissions.ContainsPermissionKey(DefaultPermissionTypes.APPROVE)
            End With

            ' try to delete the original file
            Try
                System.IO.File.Delete(strFileName)
            Catch ex As Exception
                ' delete failed, silently continuing
            End Try

            ' The strAction chosen during the permission check decides between adding and
            ' updating, and the same string is written to the log.
            If strAction = "Add" Then
                Entries.EntriesController.AddEntry(objEntryInfo)
                SearchProvider.Instance(_portalId).AddDocument(objEntryInfo)
            Else
                SearchProvider.Instance(_portalId).ModifyDocument(objEntryInfo)
                EntriesController.UpdateEntry(objEntryInfo)
            End If
            LoggingController.Log(_portalId, objEntryInfo.EntryId, _user.UserID, strAction)
            Return objEntryInfo.EntryId
        End Function

        <WebMethod(Description:="Gets an entry in DMX."),
         SoapHeader("Credentials")>
        Public Function GetEntry(EntryId As Integer) As EntryInfoDTO
            Authenticate()
            ' The entry is loaded in the caller's locale and converted into the DTO that is sent
            ' back over SOAP.
            Return EntryInfoDTO.FromEntryInfo(EntriesController.GetEntry(_portalId, EntryId, _locale))
        End Function

        <WebMethod(Description:="Creates or updates an entry in DMX without uploading content."),
         SoapHeader("Credentials")>
        Public Function SetEntry(Entry As EntryInfoDTO) As Integer
            Authenticate()
            Dim objEntryInfo As Entries.EntryInfo = Entry.ToEntryInfo
            objEntryInfo.PortalId = _portalId
            Dim strAction As String = "Edit"
            If Entry.EntryId = -1 Then
                If Not (Security.Permissions.EntryPermissionController.HasEntryPermission(_portalId, Entry.CollectionId, DefaultPermissionTypes.ADD, _user.UserID) Or _user.IsSuperUser = True) Then
                    Throw New System.Security.SecurityException("Cannot add to collection.")
                End If
                strAction = "Add"
            ElseIf Not objEntryInfo.CanEdit(_user.UserID) Then
                Throw New System.Security.SecurityException("Cannot edit entry.")
            End If

            If strAction = "Add" Then
                Entries.EntriesController.AddEntry(objEntryInfo)
                SearchProvider.Instance(_portalId).AddDocument(objEntryInfo)
            Else
                SearchProvider.Instance(_portalId).ModifyDocument(objEntryInfo)
                Entries.EntriesController.UpdateEntry(objEntryInfo, False, False, False, False)
            End If
            LoggingController.Log(_portalId, objEntryInfo.EntryId, _user.UserID, strAction)
            Return objEntryInfo.EntryId
        End Function

        <WebMethod(Description:="Copies or moves an entry in DMX"),
         SoapHeader("Credentials")>
        Public Function CopyOrMoveEntry(EntryId As Integer, TargetParentId As Integer, Copy As Boolean) As Boolean
            Authenticate()
            ' Delegates entirely, passing the caller's id and locale; the Boolean returned is the
            ' controller's result.
            Return EntriesController.CopyOrMoveEntry(_portalId, _user.UserID, EntryId, TargetParentId, Copy, _locale)
        End Function

        <WebMethod(Description:="Locks an entry in DMX"),
         SoapHeader("Credentials")>
        Public Function LockEntry(Entry As EntryInfoDTO, LockKey As System.Guid, LockDuration As System.TimeSpan) As Boolean
            Authenticate()
            Dim retval As Boolean
            Dim objEntry As Entries.EntryInfo = Entry.ToEntryInfo
            ' A positive LockDuration locks the entry under LockKey. Zero or a negative duration
            ' unlocks it instead, and the caller's document-admin flag is passed along to the
            ' unlock.
            If LockDuration.TotalSeconds() > 0 Then
                retval = EntriesController.LockEntry(_portalId, _user.UserID, objEntry, LockDuration, LockKey)
            Else
                retval = EntriesController.UnlockEntry(_portalId, _user.UserID, _user.IsDocAdmin, objEntry, LockKey)
            End If
            Return retval


        End Function

#End Region

#Region "Private Methods"
        ''' <summary>
        ''' Depth-first: each collection's rows are added before its sub-collections are visited.
        ''' ByRef lets the first call's copied table become the caller's results.
        ''' </summary>
        Private Sub AddCollectionToTable(ByRef results As DataTable, CollectionId As Integer, Recurse As Boolean)
            Dim objDataTable As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetCollectionContents(_portalId, CollectionId, _user.UserID, False, _locale, True))
            If results Is Nothing Then
                ' Copy takes both the schema and the rows of the first query, so later tables must
                ' match these column names.
                results = objDataTable.Copy
            Else
                For Each row As DataRow In objDataTable.Rows
                    Dim newRow As DataRow = results.NewRow
                    For Each column As DataColumn In objDataTable.Columns
                        ' Values are copied by column name. A column in a later query that results
                        ' lacks would make this assignment fail.
                        newRow(column.ColumnName) = row(column.ColumnName)
                    Next
                    results.Rows.Add(newRow)
                Next
            End If
            If Recurse Then
                For Each row As DataRow In objDataTable.Rows
                    ' Only rows whose EntryType starts with "Collection" are descended into. With
                    ' A containing B containing a file, the rows come in the order A's children,
                    ' then B's children.
                    If CType(row("EntryType"), String).StartsWith("Collection") Then
                        AddCollectionToTable(results, CInt(row("EntryId")), Recurse)
                    End If
                Next
            End If

        End Sub

        Private Sub Authenticate()

            ' The license is checked before the credentials, so an invalid license rejects even
            ' valid users, with the license's status message.
            If Not LicenseController.GetCurrentLicense.IsValid Then
                Throw New System.Security.SecurityException(LicenseController.GetCurrentLicense.StatusMessage)
            End If

            ' OrElse stops at the first missing part, so a request without a header never reaches
            ' Credentials.Password. A PortalId of -1 counts as missing.
            If Credentials Is Nothing OrElse Credentials.Password Is Nothing OrElse Credentials.Username Is Nothing OrElse Credentials.PortalId = -1 Then
                Throw New System.Security.SecurityException(LoginErrorMessage)
            Else
                Dim userstatus As UserLoginStatus
                ' The portal named in the header supplies the default language and the portal name
                ' used for validation and login.
                Dim _portalInfo As Portals.PortalInfo = (New Portals.PortalController).GetPortal(Credentials.PortalId)

                _defaultLocale = _portalInfo.DefaultLanguage
                Dim _userController As New Users.UserController
                Dim ipAddress As String = ""

                ' The client address defaults to an empty string when the request has none; it is
                ' passed to validation and login.
                If (Not (System.Web.HttpContext.Current.Request.UserHostAddress) Is Nothing) Then
                    ipAddress = System.Web.HttpContext.Current.Request.UserHostAddress
                End If

                ' userstatus is filled in by ValidateUser and is read only when no user comes
                ' back. The verification code is passed as an empty string.
                Dim _userInfo As Users.UserInfo = Users.UserController.ValidateUser(Credentials.PortalId, Credentials.Username, Credentials.Password, "", _portalInfo.PortalName, ipAddress, userstatus)

                If _userInfo Is Nothing Then
                    ' Unapproved and locked-out users get their own messages; a plain failure
                    ' reuses the generic login message.
                    Select Case userstatus
                        Case UserLoginStatus.LOGIN_USERNOTAPPROVED
                            Throw New System.Security.SecurityException("User not approved")
                        Case UserLoginStatus.LOGIN_USERLOCKEDOUT
                            Throw New System.Security.SecurityException("User locked out")
                        Case UserLoginStatus.LOGIN_FAILURE
                            Throw New System.Security.SecurityException(LoginErrorMessage)
                    End Select
                Else
                    ' A valid user is also logged in to the portal, and then wrapped in DMXUser
                    ' for the permission checks done by the web methods.
                    Users.UserController.UserLogin(Credentials.PortalId, _userInfo, _portalInfo.PortalName, ipAddress, True)
                    _user = New Security.DMXUser(_userInfo)
                    ' An empty preferred locale falls back to the portal's default language that
                    ' was read above.
                    _locale = Common.Globals.GetAString(_userInfo.Profile.PreferredLocale)
                    If _locale = "" Then
                        _locale = _defaultLocale
                    End If
                End If


                If Not _userInfo Is Nothing Then
                    ' _portalId takes the header's value only for approved, non-locked-out users,
                    ' so the web methods run against that portal only after this check.
                    If _userInfo.Membership.Approved AndAlso Not _userInfo.Membership.LockedOut Then

                        _portalId = Credentials.PortalId
                    End If
                End If
            End If

        End Sub

#End Region

    End Class

End Namespace
