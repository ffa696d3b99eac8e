' Presents a DMX collection entry as a WebDAV folder that can list its children, create subfolders
' and files, and reserve a name with a lock. Each create method first calls AddResponse and goes
' on only when it returns Nothing; any other result is returned unchanged. Name lookups go through
' Child, which reads the lazily cached Children list. New entries are built by NewEntry or
' NewCollection, stored through EntriesController and logged as "Add". Exceptions in CreateFolder
' and CreateResource become ExceptionResponse results rather than propagating.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Web
Imports System.Web.WebDAV
Imports System.Web.WebDAV.Server
Imports System.Web.WebDAV.Server.Response
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Services

Namespace Welnovel.DNN.Modules.DMX.WebDAV

    Class DavFolderItem
        Inherits DavItem
        Implements IFolder, IFolderLock

#Region " Member Variables "

        ''' <summary>
        ''' Filled on the first Children read and never rebuilt, so entries this instance adds
        ''' afterwards are not seen by later Child lookups on the same object.
        ''' </summary>
        Private _children As List(Of DavItem) = Nothing

#End Region

#Region " Constructor "

        Friend Sub New(ByVal Entry As EntryInfo, ByVal Parent As DavItem)
            MyBase.New(Entry, Parent)
        End Sub

        ''' <summary>
        ''' Builds an in-memory collection with EntryId 0, no parent, the given title and the
        ''' current time, without storing anything.
        ''' </summary>
        Friend Sub New(ByVal name As String)
            MyBase.New(New EntryInfo, Nothing)
            Entry.EntryType = "Collection"
            Entry.EntryId = 0
            Entry.Title = name
            Entry.Created = Now
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Nothing means the edit may go ahead. Without CanEdit the result is Locked if the item is
        ''' locked and AccessDenied otherwise. With CanEdit, a lock held by another user gives
        ''' Locked, while a lock held by the current user returns Nothing without checking EDIT
        ''' permission. An unlocked item still needs the EDIT entry permission.
        ''' </summary>
        Private Function CheckPermissions() As WebDAVResponse
            Dim response As WebDAVResponse = Nothing
            If Not CanEdit Then
                If IsLocked Then
                    response = New System.Web.WebDAV.Server.Response.LockedResponse
                Else
                    response = New AccessDeniedResponse
                End If
            ElseIf IsLocked Then
                If Entry.LockedBy <> UserId Then
                    response = New System.Web.WebDAV.Server.Response.LockedResponse
                End If
            ElseIf Not Security.Permissions.EntryPermissionController.HasEntryPermission(PortalId, Entry.EntryId, DefaultPermissionTypes.EDIT, UserId) Then
                response = New AccessDeniedResponse
            End If
            Return response
        End Function

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Compares the name case-insensitively against each child's DavName(True) and returns the
        ''' first match, or Nothing. Reading Children here loads the cache if it is empty.
        ''' </summary>
        Friend Function Child(ByVal name As String) As DavItem
            For Each item As DavItem In Children
                If String.Compare(item.Entry.DavName(True), name, True) = 0 Then
                    Return item
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Stores a new file entry under this collection. For "report.pdf" the title is "report",
        ''' the type is looked up from ".pdf", and the original file name stays "report.pdf". The
        ''' entry is approved unless this folder's permissions contain the APPROVE key. It starts
        ''' unlocked (LockedBy -1) at version 0 and keeps as many versions as the portal setting
        ''' allows.
        ''' </summary>
        Protected Function NewEntry(name As String) As EntryInfo
            Dim returnValue As New EntryInfo
            With returnValue
                .Author = DisplayName
                .CollectionId = EntryId
                .Deleted = False
                .EntryType = Globals.GetFileType(PortalId, IO.Path.GetExtension(name))
                .Created = Now
                .IsApproved = Not Permissions.ContainsPermissionKey(DefaultPermissionTypes.APPROVE)
                .LockedBy = -1
                .LockedUntil = Now
                .OriginalFileName = name
                .Owner = UserId
                .Permissions = Security.Permissions.EntryPermissionController.GetDefaultEntryChildPermissions(PortalId, Entry, .EntryType)
                .PortalId = PortalId
                .Title = IO.Path.GetFileNameWithoutExtension(name)
                .Version = 0
                .VersionsToKeep = Common.Settings.PortalSettings.GetPortalSettings(PortalId).Versions
            End With
            EntriesController.AddEntry(returnValue)
            ' Logs the EntryId as it stands on the object once AddEntry has returned.
            Services.Logging.LoggingController.Log(PortalId, returnValue.EntryId, UserId, "Add")
            Return returnValue
        End Function

        ''' <summary>
        ''' Same pattern as NewEntry for a subcollection: the type is "Collection", the full name is
        ''' the title and the version is 1. No lock fields or version limit are set.
        ''' </summary>
        Protected Function NewCollection(name As String) As EntryInfo
            Dim returnValue As New EntryInfo
            With returnValue
                .Author = DisplayName
                .CollectionId = EntryId
                .Deleted = False
                .EntryType = "Collection"
                .Created = Now
                .IsApproved = Not Permissions.ContainsPermissionKey(DefaultPermissionTypes.APPROVE)
                .Owner = UserId
                .Permissions = Security.Permissions.EntryPermissionController.GetDefaultEntryChildPermissions(PortalId, Entry, .EntryType)
                .PortalId = PortalId
                .Title = name
                .Version = 1
            End With
            EntriesController.AddEntry(returnValue)
            Services.Logging.LoggingController.Log(PortalId, returnValue.EntryId, UserId, "Add")
            Return returnValue
        End Function

#End Region

#Region " IFolder Interface "

        Public ReadOnly Property Children() As IHierarchyItem() Implements IFolder.Children
            Get
                If _children Is Nothing Then
                    _children = New List(Of DavItem)
                    ' Loads the contents of this collection for the current user in a single call;
                    ' each result is wrapped by Factory with this folder as parent.
                    Dim itemList As List(Of EntryInfo) = EntriesController.GetCollectionContents(PortalId, EntryId, UserId, False, "")
                    For Each item As EntryInfo In itemList
                        _children.Add(Factory(item, Me))
                    Next
                End If
                ' Returns a fresh array copy each time, so callers cannot change the cache through
                ' it.
                Return _children.ToArray
            End Get
        End Property

        ''' <summary>
        ''' If the name is free a collection is created. A non-folder with the same name gives
        ''' Conflict. An existing folder without EDIT permission gives AccessDenied. Otherwise the
        ''' existing folder's LastVersionId is set to its own EntryId, the entry is updated, and
        ''' Created is still reported.
        ''' </summary>
        Public Function CreateFolder(ByVal name As String) As WebDAVResponse Implements IFolder.CreateFolder

            Dim response As WebDAVResponse = AddResponse()
            If response Is Nothing Then
                Try
                    Dim item As DavItem = Child(name)
                    ' A placeholder only: every branch below replaces it.
                    response = New CreatedResponse
                    If item Is Nothing Then
                        NewCollection(name)
                        response = New CreatedResponse
                    ElseIf Not (TypeOf item Is DavFolderItem) Then
                        response = New ConflictResponse
                    ElseIf Not Security.Permissions.EntryPermissionController.HasEntryPermission(PortalId, item.Entry.EntryId, DefaultPermissionTypes.EDIT, UserId) Then
                        response = New AccessDeniedResponse()
                    Else
                        With item.Entry
                            .LastVersionId = .EntryId
                        End With
                        EntriesController.UpdateEntry(item.Entry)
                        response = New CreatedResponse
                    End If
                Catch ex As Exception
                    response = ExceptionResponse(ex)
                End Try
            End If
            Return response

        End Function

        ''' <summary>
        ''' Decides which resource receives the stream. A missing name gets a new entry. An existing
        ''' deleted resource is hard-deleted and recreated when the portal's WebDavHardDelete
        ''' setting is on; any other existing resource is overwritten. A folder with the same name
        ''' gives Conflict.
        ''' </summary>
        Public Function CreateResource(ByVal name As String, ByVal stream As Stream, ByVal contentType As String) As WebDAVResponse Implements IFolder.CreateResource

            Dim response As WebDAVResponse = AddResponse()
            If response Is Nothing Then
                Try
                    Dim item As DavItem = Child(name)
                    Dim resource As DavResourceItem = Nothing
                    If item Is Nothing Then
                        resource = New DavResourceItem(NewEntry(name), Me)
                    ElseIf TypeOf item Is DavResourceItem Then
                        If item.Deleted AndAlso Common.Settings.PortalSettings.GetPortalSettings(Entry.PortalId).WebDavHardDelete Then
                            item.Entry.HardDelete(Nothing)
                            resource = New DavResourceItem(NewEntry(name), Me)
                        Else
                            resource = item
                        End If
                    Else
                        response = New ConflictResponse
                    End If
                    If resource IsNot Nothing Then
                        response = resource.SaveFromStream(stream, contentType)
                        ' Any successful save, including an overwrite, is reported as Created;
                        ' failures pass through from SaveFromStream unchanged.
                        If response.IsSuccess Then
                            response = New CreatedResponse
                        End If
                    End If
                Catch ex As Exception
                    response = ExceptionResponse(ex)
                End Try
            End If
            Return response

        End Function

        ''' <summary>
        ''' Stores a new entry through NewEntry, clears its EntryType on the in-memory object only
        ''' after it has been stored, and then locks it. An existing name gives Conflict. Unlike the
        ''' other create methods, exceptions here are not caught.
        ''' </summary>
        Public Function CreateLockNull(ByVal newItemName As String, ByRef lockInfo As LockInfo) As WebDAVResponse Implements IFolderLock.CreateLockNull
            Dim response As WebDAVResponse = AddResponse()
            If response Is Nothing Then
                If Child(newItemName) Is Nothing Then
                    Dim resource As New DavResourceItem(NewEntry(newItemName), Me)
                    resource.Entry.EntryType = String.Empty
                    response = resource.Lock(lockInfo)
                Else
                    response = New ConflictResponse
                End If
            End If
            Return response
        End Function

#End Region

    End Class

End Namespace
