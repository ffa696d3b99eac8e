Imports System.Web.WebDAV.Server
Imports System.Web.WebDAV.Server.Response
Imports DotNetNuke.Services.Exceptions
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Services.Licensing

Namespace Welnovel.DNN.Modules.DMX.WebDAV
''' <summary>
''' Exposes a document-exchange entry (EntryInfo) to the WebDAV server as a hierarchy item that also
''' supports locking. Factory chooses the folder or resource subclass from the entry, and every
''' member then reads and changes that one entry plus a parent that is resolved lazily. Each
''' operation first asks AddResponse or EditResponse, which return Nothing when the current user may
''' proceed or a ready refusal otherwise, and does its work only on Nothing. Exceptions during work
''' are logged and turned into a 500 by ExceptionResponse. Lock and RefreshLock both go through
''' LockEntry, keyed by a GUID token stored on the entry.
''' </summary>
Friend Class DavItem
    Implements IHierarchyItem
    Implements ILock

#Region "Constructors and Factory"

    ''' <summary>
    ''' A Nothing entry yields Nothing instead of an item; otherwise IsCollection picks the folder
    ''' or resource subclass, both built with the same entry and parent.
    ''' </summary>
    Public Shared Function Factory(ByVal Entry As EntryInfo, ByVal Parent As DavItem) As DavItem
        If Entry Is Nothing Then
            Return Nothing
        ElseIf Entry.IsCollection Then
            Return New DavFolderItem(Entry, Parent)
        Else
            Return New DavResourceItem(Entry, Parent)
        End If
    End Function

    ''' <summary>
    ''' Parent may be Nothing; ParentDav then resolves it on first use.
    ''' </summary>
    Public Sub New(ByVal Entry As EntryInfo, ByVal Parent As DavItem)
        _entry = Entry
        _parent = Parent
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The license check runs on every read, before the permission test. Entry id 0 is handled
    ''' apart: only a doc admin may add there; any other entry asks its own CanAdd for the current
    ''' user.
    ''' </summary>
    Public ReadOnly Property CanAdd() As Boolean
        Get
            LicenseController.CheckLicense()
            If Entry.EntryId = 0 Then
                Return (New DMXUser).IsDocAdmin
            Else
                Return Entry.CanAdd(UserId)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as CanAdd, but with the entry's edit check.
    ''' </summary>
    Public ReadOnly Property CanEdit() As Boolean
        Get
            LicenseController.CheckLicense()
            If Entry.EntryId = 0 Then
                Return (New DMXUser).IsDocAdmin
            Else
                Return Entry.CanEdit(UserId)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike CanAdd and CanEdit there is no license check, and entry id 0 is always viewable, so
    ''' GetProperties on it never answers access denied.
    ''' </summary>
    Public ReadOnly Property CanView() As Boolean
        Get
            If Entry.EntryId = 0 Then
                Return True
            Else
                Return Entry.CanView(UserId)
            End If
        End Get
    End Property

    Public ReadOnly Property Deleted() As Boolean
        Get
            Return Entry.Deleted
        End Get
    End Property

    Public ReadOnly Property Entry() As EntryInfo
        Get
            Return _entry
        End Get
    End Property
    ''' <summary>
    ''' Set once in the constructor; renames, attribute changes and lock data are applied to this
    ''' instance in place before the controllers save it.
    ''' </summary>
    Private _entry As EntryInfo

    Public ReadOnly Property EntryId() As Integer
        Get
            Return _entry.EntryId
        End Get
    End Property

    Public ReadOnly Property IsApproved() As Boolean
        Get
            Return Entry.IsApproved
        End Get
    End Property

    Public ReadOnly Property IsCollection() As Boolean
        Get
            Return Entry.IsCollection
        End Get
    End Property

    Public ReadOnly Property Permissions() As Security.Permissions.EntryPermissionCollection
        Get
            Return Entry.Permissions
        End Get
    End Property

    Public ReadOnly Property IsLocked() As Boolean
        Get
            Return Entry.IsLocked
        End Get
    End Property

    ''' <summary>
    ''' Resolved lazily and cached in _parent. For example, CollectionId 7 loads entry 7 and wraps
    ''' it through Factory. A top-level entry with a title gets a folder named "dmxdav.axd", and the
    ''' entry titled "dmxdav.axd" itself gets a folder with an empty name above it. A top-level
    ''' entry with an empty title leaves _parent Nothing, so the lookup is repeated on every read.
    ''' </summary>
    Public ReadOnly Property ParentDav() As DavItem
        Get
            If _parent Is Nothing Then
                If Entry.CollectionId > 0 Then
                    ' Passing Nothing as parent lets the loaded parent resolve its own parent the
                    ' same way when asked.
                    _parent = Factory(GetEntry(Entry.CollectionId), Nothing)
                ElseIf Not String.IsNullOrEmpty(Entry.Title) Then
                    If Entry.Title = "dmxdav.axd" Then
                        _parent = New DavFolderItem(String.Empty)
                    Else
                        _parent = New DavFolderItem("dmxdav.axd")
                    End If
                End If
            End If
            Return _parent
        End Get
    End Property
    Private _parent As DavItem

    ''' <summary>
    ''' Shared and read from the current portal settings; -1 when there are none.
    ''' </summary>
    Public Shared ReadOnly Property PortalId() As Integer
        Get
            Dim ps As DotNetNuke.Entities.Portals.PortalSettings = DotNetNuke.Entities.Portals.PortalController.Instance.GetCurrentPortalSettings
            If ps IsNot Nothing Then
                Return ps.PortalId
            Else
                Return -1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Read on every access instead of cached, so each check uses whoever is the current user at
    ''' call time.
    ''' </summary>
    Protected ReadOnly Property UserId() As Integer
        Get
            Return DotNetNuke.Entities.Users.UserController.Instance.GetCurrentUserInfo.UserID
        End Get
    End Property

    Protected ReadOnly Property UserName() As String
        Get
            Return DotNetNuke.Entities.Users.UserController.Instance.GetCurrentUserInfo.Username
        End Get
    End Property

    Protected ReadOnly Property DisplayName() As String
        Get
            Return DotNetNuke.Entities.Users.UserController.Instance.GetCurrentUserInfo.DisplayName
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Loads by id within the current portal; the meaning of the empty string and the two True
    ''' flags lies in EntriesController.
    ''' </summary>
    Protected Function GetEntry(ByVal EntryId As Integer) As EntryInfo
        Return EntriesController.GetEntry(PortalId, EntryId, "", True, True)
    End Function

    ''' <summary>
    ''' Callers treat Nothing as permission to go ahead and any other value as the final answer.
    ''' </summary>
    Protected Function AddResponse() As WebDAVResponse
        Dim response As WebDAVResponse = Nothing

        If Not CanAdd Then
            response = New AccessDeniedResponse
        End If

        Return response
    End Function

    ''' <summary>
    ''' Without edit rights, a locked entry answers Locked rather than access denied. With edit
    ''' rights a lock still blocks unless the current user holds it: for an entry locked by user 5,
    ''' user 5 gets Nothing and user 9 gets LockedResponse.
    ''' </summary>
    Protected Function EditResponse() As WebDAVResponse
        Dim response As WebDAVResponse = Nothing

        If Not CanEdit Then
            If IsLocked Then
                response = New LockedResponse
            Else
                response = New AccessDeniedResponse
            End If
        ElseIf IsLocked AndAlso Entry.LockedBy <> UserId Then
            response = New LockedResponse
        End If

        Return response
    End Function

    ''' <summary>
    ''' Logs through the DNN exception service, then answers status 500 with the exception message.
    ''' </summary>
    Protected Function ExceptionResponse(ByVal ex As Exception) As WebDAVResponse
        Exceptions.LogException(ex)
        Return New WebDAVResponse(500, "Error: " + ex.Message)
    End Function

#End Region

#Region "IHierarchyItem Interface"

    ''' <summary>
    ''' Both timestamps are converted to UTC before they reach the WebDAV stack.
    ''' </summary>
    Public ReadOnly Property Created() As Date Implements Web.WebDAV.Server.IHierarchyItem.Created
        Get
            Return Entry.Created.ToUniversalTime
        End Get
    End Property

    Public ReadOnly Property Modified() As Date Implements Web.WebDAV.Server.IHierarchyItem.Modified
        Get
            Return Entry.LastModified.ToUniversalTime
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements Web.WebDAV.Server.IHierarchyItem.Name
        Get
            Return Entry.DavName(True)
        End Get
    End Property

    ''' <summary>
    ''' Nothing wherever ParentDav could not resolve a parent, for example when the parent
    ''' collection fails to load.
    ''' </summary>
    Public ReadOnly Property Parent() As Web.WebDAV.Server.IFolder Implements Web.WebDAV.Server.IHierarchyItem.Parent
        Get
            Return CType(ParentDav, Web.WebDAV.Server.IFolder)
        End Get
    End Property

    ''' <summary>
    ''' Shared by CopyTo and MoveTo. Checks run in this order: a missing target folder gives
    ''' Conflict, lacking ADD permission on the target gives access denied, and a move must also
    ''' pass EditResponse on the source.
    ''' </summary>
    Private Function MoveCopy(ByVal folder As DavFolderItem, ByVal destName As String, ByVal deep As Boolean, ByVal copy As Boolean) As WebDAVResponse
        Dim response As WebDAVResponse = Nothing

        If folder Is Nothing Then
            response = New ConflictResponse
        ElseIf Not EntryPermissionController.HasEntryPermission(PortalId, folder.EntryId, DefaultPermissionTypes.ADD, UserId) Then
            response = New AccessDeniedResponse
        ElseIf Not copy Then
            response = EditResponse()
        End If

        If response Is Nothing Then
            Try
                ' A copy, or a move into another folder, first renames the entry in memory to
                ' destName, then copies or moves it into the target; a False result from the
                ' controller becomes Conflict.
                If _entry.CollectionId <> folder.EntryId Or copy Then
                    Entry.DavRenameEntry(destName)
                    If EntriesController.CopyOrMoveEntry(PortalId, UserId, Entry, folder.Entry, copy, "", True) Then
                        response = New CreatedResponse
                    Else
                        response = New ConflictResponse
                    End If
                Else
                    ' A move within the same folder is a pure rename, done only when destName is
                    ' non-empty and differs case-sensitively from the current name, so "a.doc" to
                    ' "A.doc" counts as a change. It is logged as "Move" and saved.
                    If Not String.IsNullOrEmpty(destName) AndAlso String.Compare(destName, Entry.DavName(False), False) <> 0 Then
                        Entry.DavRenameEntry(destName)
                        LoggingController.Log(PortalId, _entry.EntryId, UserId, "Move")
                        EntriesController.UpdateEntry(Entry)
                        response = New OkResponse
                    End If
                End If
            Catch ex As Exception
                ' Any exception from rename, copy, move or save becomes a logged 500.
                response = ExceptionResponse(ex)
            End Try
        End If

        Return response
    End Function

    Public Function CopyTo(ByVal folder As Web.WebDAV.Server.IFolder, ByVal destName As String, ByVal deep As Boolean) As Web.WebDAV.Server.Response.WebDAVResponse Implements Web.WebDAV.Server.IHierarchyItem.CopyTo
        ' CType throws InvalidCastException when the folder is some other IFolder implementation;
        ' a Nothing folder passes through and MoveCopy answers Conflict.
        Return MoveCopy(CType(folder, DavFolderItem), destName, deep, True)
    End Function

    Public Function MoveTo(ByVal folder As Web.WebDAV.Server.IFolder, ByVal destName As String) As Web.WebDAV.Server.Response.WebDAVResponse Implements Web.WebDAV.Server.IHierarchyItem.MoveTo
        ' Moves always pass deep as True.
        Return MoveCopy(CType(folder, DavFolderItem), destName, True, False)
    End Function

    Public Function Delete() As Web.WebDAV.Server.Response.WebDAVResponse Implements Web.WebDAV.Server.IHierarchyItem.Delete
        ' Deleting needs edit rights and no foreign lock. The portal's WebDavHardDelete setting
        ' picks HardDelete or EntriesController.DeleteEntry; both answer 204 on success.
        Dim response As WebDAVResponse = EditResponse()

        If response Is Nothing Then
            Try
                If Common.Settings.PortalSettings.GetPortalSettings(Entry.PortalId).WebDavHardDelete Then
                    Entry.HardDelete(Nothing)
                Else
                    EntriesController.DeleteEntry(Entry)
                End If
                response = New NoContentResponse
            Catch ex As Exception
                response = ExceptionResponse(ex)
            End Try
        End If

        Return response
    End Function

    Public Function GetProperties(ByRef props As List(Of [Property])) As Web.WebDAV.Server.Response.WebDAVResponse Implements Web.WebDAV.Server.IHierarchyItem.GetProperties
        ' When props is Nothing, a new list is built with one property per custom attribute, named
        ' after the attribute and namespaced by its Addon. Otherwise each requested property is
        ' filled in place.
        If Not CanView Then
            Return New AccessDeniedResponse
        Else
            If props Is Nothing Then
                Dim Ret As New List(Of [Property])
                Dim NewProp As [Property]
                For Each attrib As Entities.Attributes.EntryAttributeInfo In Entry.CustomAttributes
                    NewProp = New [Property]
                    NewProp.Name = attrib.Attribute.AttributeName
                    NewProp.Value = attrib.Value
                    NewProp.Namespace = attrib.Attribute.Addon
                    Ret.Add(NewProp)
                Next
                props = Ret
            Else
                For Each prop As [Property] In props
                    Select Case prop.Name
                        Case "name"
                            prop.Value = Entry.Title
                        Case "parentname"
                            ' The root gets an empty name, top-level entries get the fixed text
                            ' "Document Exchange", and others get their parent collection's title,
                            ' left unset if that entry cannot be loaded.
                            If Entry.EntryId = 0 Then
                                prop.Value = ""
                            ElseIf Entry.CollectionId = 0 Then
                                prop.Value = "Document Exchange"
                            Else
                                Dim tmpEntry As Entities.Entries.EntryInfo = EntriesController.GetEntry(PortalId, Entry.CollectionId, "", False, False)
                                If tmpEntry IsNot Nothing Then
                                    prop.Value = tmpEntry.Title
                                End If
                            End If
                        Case "href"
                            'done by the stack already
                        Case "ishidden"
                            prop.Value = "0"
                        Case "isreadonly"
                            prop.Value = "0"
                        Case "contentclass"
                            'done by the stack already
                        Case "getcontentlanguage"
                            ' Taken from the current thread culture and lowercased, so "en-US"
                            ' becomes "en-us".
                            prop.Value = Threading.Thread.CurrentThread.CurrentCulture.Name.ToLower
                        Case "lastaccessed"
                            'done by the stack already
                        Case "iscollection"
                            ' Decided by the EntryType prefix, not by IsCollection.
                            If Entry.EntryType.StartsWith("Collection") Then
                                prop.Value = "1"
                            Else
                                prop.Value = "0"
                            End If
                        Case "isstructureddocument"
                            'done by the stack already
                        Case "defaultdocument"
                            'done by the stack already
                        Case "isroot"
                            If Entry.EntryId = 0 Then
                                prop.Value = "1"
                            Else
                                prop.Value = "0"
                            End If
                        Case Else
                            ' The plain attribute name is tried first, then the "WebDAV_" prefixed
                            ' name under which UpdateProperties stores custom properties.
                            Dim attrib As Entities.Attributes.EntryAttributeInfo = If(Entry.GetAttribute(prop.Name, prop.Namespace), Entry.GetAttribute("WebDAV_" & prop.Name, prop.Namespace))
                            If attrib IsNot Nothing Then
                                prop.Value = attrib.Value
                            End If
                    End Select
                Next
            End If
            Return New OkResponse
        End If
    End Function

    Public Function UpdateProperties(ByVal setProps As System.Collections.Generic.List(Of Web.WebDAV.Server.Property), ByVal delProps As System.Collections.Generic.List(Of Web.WebDAV.Server.Property)) As Web.WebDAV.Server.Response.WebDAVResponse Implements Web.WebDAV.Server.IHierarchyItem.UpdateProperties
        ' Needs edit rights and no foreign lock. Changes are applied to the entry in memory and
        ' saved once at the end; every set or removed property is answered OK whichever branch
        ' handled it.
        Dim editCheck As WebDAVResponse = EditResponse()
        If editCheck IsNot Nothing Then
            Return editCheck
        End If

        Dim response As New MultipropResponse
        If setProps IsNot Nothing Then
            For i As Integer = 0 To setProps.Count - 1
                Dim propName As String = setProps(i).Name.ToLower
                Select Case propName
                    Case "win32creationtime", "srt_creationtime"
                        Try
                            ' An unparseable date is swallowed, leaving Created unchanged, yet the
                            ' property still reports OK.
                            Entry.Created = CDate(setProps(i).Value)
                        Catch
                        End Try
                    Case "win32lastaccesstime", "win32lastmodifiedtime", "srt_modifiedtime", "srt_proptimestamp", "win32lastaccesstime", "win32fileattributes"
                        'Automatically updated
                    Case "author"
                        ' Empty author or title values are ignored so those fields are never
                        ' cleared here; keywords accept an empty value.
                        If Not String.IsNullOrEmpty(setProps(i).Value) Then
                            Entry.Author = setProps(i).Value
                        End If
                    Case "title"
                        If Not String.IsNullOrEmpty(setProps(i).Value) Then
                            Entry.Title = setProps(i).Value
                        End If
                    Case "keywords"
                        Entry.Keywords = setProps(i).Value
                    Case Else
                        ' The prefix test uses the lowercased name, but the attribute is stored
                        ' under the original-case name with "WebDAV_" in front; names starting
                        ' with "srt_" or "win32" are not stored at all.
                        If Not (propName.StartsWith("srt_") Or propName.StartsWith("win32")) Then
                            Entry.SetAttribute("WebDAV_" & setProps(i).Name, setProps(i).Namespace, setProps(i).Value, True)
                        End If
                End Select
                response.AddResponses(New PropResponse(setProps(i), New OkResponse))
            Next
        End If
        If delProps IsNot Nothing Then
            For i As Integer = 0 To delProps.Count - 1
                ' Both the plain and the "WebDAV_" prefixed attribute are removed, so whichever
                ' form GetProperties would find is cleared.
                Entry.DeleteAttribute(delProps(i).Name, delProps(i).Namespace)
                Entry.DeleteAttribute("WebDAV_" & delProps(i).Name, delProps(i).Namespace)
                response.AddResponses(New PropResponse(delProps(i), New OkResponse))
            Next
        End If
        ' The single save for all property changes; the flag meanings lie in EntriesController.
        EntriesController.UpdateEntry(Entry, False, False, True, False)
        Return response
    End Function

#End Region

#Region "ILock Interface"

    ''' <summary>
    ''' On a locked entry only a matching token may proceed, which is how a refresh by the holder
    ''' passes; an unlocked entry needs edit rights. After a successful lock, lockInfo is rewritten
    ''' with the user name and with the duration and key read back from the entry.
    ''' </summary>
    Protected Function LockEntry(ByRef lockInfo As LockInfo, ByVal token As System.Guid) As WebDAVResponse
        Dim response As WebDAVResponse = Nothing

        If IsLocked Then
            If Entry.LockKey <> token Then
                response = New NotAllowedResponse
            End If
        ElseIf Not CanEdit Then
            response = New AccessDeniedResponse
        End If

        If response Is Nothing Then
            ' The client's timeout is taken as a number of seconds.
            If EntriesController.LockEntry(PortalId, UserId, Entry, TimeSpan.FromSeconds(lockInfo.Timeout), token) Then
                lockInfo.Owner = UserName
                lockInfo.Timeout = Entry.LockDuration.TotalSeconds
                lockInfo.Token = Entry.LockKey.ToString
                response = New OkResponse
            Else
                response = New NotAllowedResponse
            End If
        End If

        Return response
    End Function

    Public ReadOnly Property ActiveLocks() As LockInfo() Implements ILock.ActiveLocks
        Get
            Dim lockInfos As New List(Of LockInfo)
            If IsLocked Then
                Dim ui As DotNetNuke.Entities.Users.UserInfo = DotNetNuke.Entities.Users.UserController.GetUserById(PortalId, Entry.LockedBy)
                Dim lockInfo As New LockInfo
                lockInfo.Deep = False
                If ui IsNot Nothing Then
                    lockInfo.Owner = ui.DisplayName
                End If
                lockInfo.Shared = False
                lockInfo.Timeout = CLng(Entry.LockedUntil.Subtract(Now).TotalSeconds)
                lockInfo.Token = Entry.LockKey.ToString
                lockInfos.Add(lockInfo)
            End If
            Return lockInfos.ToArray
        End Get
    End Property

    Public Function Lock(ByRef lockInfo As LockInfo) As WebDAVResponse Implements ILock.Lock
        ' A new lock gets a fresh random token.
        Return LockEntry(lockInfo, Guid.NewGuid)
    End Function

    Public Function RefreshLock(ByRef lockInfo As LockInfo) As WebDAVResponse Implements ILock.RefreshLock
        ' A refresh reuses the client's token so LockEntry's match decides; a token not in GUID
        ' form makes the Guid constructor throw.
        Return LockEntry(lockInfo, New Guid(lockInfo.Token))
    End Function

    Public Function Unlock(ByVal lockToken As String) As WebDAVResponse Implements ILock.Unlock
        ' The token is compared with the stored key before the lock state is checked, so a
        ' matching key on an entry that is no longer locked still answers 204.
        Dim response As WebDAVResponse = Nothing

        If Not Entry.LockKey.Equals(New Guid(lockToken)) Then
            response = New NotAllowedResponse
        ElseIf Not IsLocked Then
            response = New NoContentResponse
        Else
            If EntriesController.UnlockEntry(PortalId, UserId, False, Entry, New Guid(lockToken)) Then
                response = New NoContentResponse
            Else
                response = New NotAllowedResponse
            End If
        End If

        Return response
    End Function

#End Region

End Class
End Namespace
