' Carries an entry's fields across the web service as a flat object of simple properties, and
' converts it to and from the EntryInfo entity. ToEntryInfo and FromEntryInfo copy each property
' declared here one to one by name, with no validation or transformation, so callers can switch
' between the two types freely. Property initializers supply the values a DTO keeps when a caller
' or deserializer leaves a property unset.
Imports Welnovel.DNN.Modules.DMX.Entities.Entries

Namespace Webservice
Public Class EntryInfoDTO

    ''' <summary>
    ''' EntryId, LastVersionId, LockedBy, Owner, PortalId and VersionsToKeep start at -1, while
    ''' CollectionId and StorageProviderID start at 0. Code that receives a DTO without these set
    ''' sees those values and passes them on unchanged through ToEntryInfo.
    ''' </summary>
    Public Property EntryId As Integer = -1
    Public Property Author As String = ""
    Public Property CollectionId As Integer = 0
    Public Property Deleted As Boolean = False
    Public Property Entry As String = ""
    Public Property EntryType As String = "File"
    Public Property FileSize As Long = 0
    Public Property InheritAttributes As Boolean = True
    ''' <summary>
    ''' Now is evaluated each time an instance is constructed. Created, LastModified and LockedUntil
    ''' of an unfilled DTO therefore hold that instance's local construction time, not a shared
    ''' fixed value.
    ''' </summary>
    Public Property Created As DateTime = Now
    Public Property IsApproved As Boolean = True
    Public Property Keywords As String = ""
    Public Property LastModified As DateTime = Now
    Public Property LastVersionId As Integer = -1
    Public Property LockedBy As Integer = -1
    Public Property LockedUntil As DateTime = Now
    Public Property LockKey As Guid = Guid.Empty
    Public Property MD5Hash As String = ""
    Public Property OriginalFileName As String = ""
    Public Property Owner As Integer = -1
    Public Property Path As String = "0;"
    Public Property PermissionsOnlyByAdmin As Boolean = False
    Public Property PortalId As Integer = -1
    Public Property State As String = ""
    Public Property Version As Integer = 1
    Public Property WorkflowId As String = ""
    Public Property Title As String = ""
    Public Property VersionsToKeep As Integer = -1
    Public Property Remarks As String = ""
    Public Property StorageProviderID As Integer = 0
    Public Property Thumbnail As String = ""
    Public Property Hidden As Boolean = False
    ''' <summary>
    ''' PublishFrom and PublishTo have no initializer, so unlike the other date properties they
    ''' default to DateTime.MinValue when left unset.
    ''' </summary>
    Public Property PublishFrom As DateTime
    Public Property PublishTo As DateTime

    ''' <summary>
    ''' Builds a new EntryInfo with an object initializer. The assignment order differs from the
    ''' declaration order, which is harmless because each assignment only reads a property of Me. A
    ''' property added to this class has to be added both here and in FromEntryInfo; otherwise it is
    ''' silently dropped and the target keeps its own default.
    ''' </summary>
    Public Function ToEntryInfo() As EntryInfo
        Return New EntryInfo With {
            .EntryId = Me.EntryId,
            .Author = Me.Author,
            .CollectionId = Me.CollectionId,
            .Deleted = Me.Deleted,
            .Entry = Me.Entry,
            .EntryType = Me.EntryType,
            .FileSize = Me.FileSize,
            .InheritAttributes = Me.InheritAttributes,
            .Created = Me.Created,
            .IsApproved = Me.IsApproved,
            .Keywords = Me.Keywords,
            .LastModified = Me.LastModified,
            .LastVersionId = Me.LastVersionId,
            .LockedBy = Me.LockedBy,
            .LockedUntil = Me.LockedUntil,
            .LockKey = Me.LockKey,
            .MD5Hash = Me.MD5Hash,
            .OriginalFileName = Me.OriginalFileName,
            .Owner = Me.Owner,
            .Path = Me.Path,
            .PermissionsOnlyByAdmin = Me.PermissionsOnlyByAdmin,
            .PortalId = Me.PortalId,
            .State = Me.State,
            .Version = Me.Version,
            .WorkflowId = Me.WorkflowId,
            .PublishFrom = Me.PublishFrom,
            .PublishTo = Me.PublishTo,
            .Title = Me.Title,
            .VersionsToKeep = Me.VersionsToKeep,
            .Remarks = Me.Remarks,
            .StorageProviderID = Me.StorageProviderID,
            .Thumbnail = Me.Thumbnail,
            .Hidden = Me.Hidden
        }
    End Function

    ''' <summary>
    ''' Reverse of ToEntryInfo, covering the same set of properties. The entry argument must not be
    ''' Nothing, because the first member access on it would throw a NullReferenceException.
    ''' </summary>
    Public Shared Function FromEntryInfo(ByVal entry As EntryInfo) As EntryInfoDTO
        Return New EntryInfoDTO With {
            .EntryId = entry.EntryId,
            .Author = entry.Author,
            .CollectionId = entry.CollectionId,
            .Deleted = entry.Deleted,
            .Entry = entry.Entry,
            .EntryType = entry.EntryType,
            .FileSize = entry.FileSize,
            .InheritAttributes = entry.InheritAttributes,
            .Created = entry.Created,
            .IsApproved = entry.IsApproved,
            .Keywords = entry.Keywords,
            .LastModified = entry.LastModified,
            .LastVersionId = entry.LastVersionId,
            .LockedBy = entry.LockedBy,
            .LockedUntil = entry.LockedUntil,
            .LockKey = entry.LockKey,
            .MD5Hash = entry.MD5Hash,
            .OriginalFileName = entry.OriginalFileName,
            .Owner = entry.Owner,
            .Path = entry.Path,
            .PermissionsOnlyByAdmin = entry.PermissionsOnlyByAdmin,
            .PortalId = entry.PortalId,
            .State = entry.State,
            .Version = entry.Version,
            .WorkflowId = entry.WorkflowId,
            .PublishFrom = entry.PublishFrom,
            .PublishTo = entry.PublishTo,
            .Title = entry.Title,
            .VersionsToKeep = entry.VersionsToKeep,
            .Remarks = entry.Remarks,
            .StorageProviderID = entry.StorageProviderID,
            .Thumbnail = entry.Thumbnail,
            .Hidden = entry.Hidden
        }
    End Function

End Class
End Namespace
