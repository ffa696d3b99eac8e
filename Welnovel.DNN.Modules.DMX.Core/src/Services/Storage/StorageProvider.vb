' Defines the base for pluggable file storage back ends and the shared factories that pick and
' cache them. Public wrappers call the protected abstract store, retrieve and delete members, then
' record the returned key and provider ID on the entry. Retrieval and deletion are routed to
' whichever provider stored the file, identified by the entry's StorageProviderID. Instance
' resolves the provider configured for a portal, and InstanceByProviderId resolves one by ID; each
' keeps a shared dictionary mirrored into DataCache, and both are guarded by one lock. When
' storing fails on a provider whose ID is not 1, the wrappers can retry with the provider
' registered as "filestorageprovider".
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports WELNOVEL.DNN.MODULES.DMX.Common
Imports WELNOVEL.DNN.MODULES.DMX.Common.Internals
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports WELNOVEL.DNN.MODULES.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports System.IO

Namespace Services.Storage


  Public MustInherit Class StorageProvider

    ''' <summary>
    ''' Providers keyed by provider ID, filled by InstanceByProviderId and cached as
    ''' "StorageProviderList"; kept separate from the per-portal dictionary further down.
    ''' </summary>
    Private Shared objStorageProviders As Dictionary(Of Integer, StorageProvider)

    ''' <summary>
    ''' Serializes access to both shared dictionaries, which are plain Dictionary instances, so
    ''' concurrent callers do not modify them at the same time.
    ''' </summary>
    Private Shared ReadOnly objProvidersLock As New Object()

#Region "Abstract Methods"

    Public MustOverride Function VerifyFileLocation(ByVal portalId As Integer, ByVal location As String) As String ' This function is needed after upgrading from 4.22 to 4.23 to check if location field in database is in synch with the actual location of the file in storage.

#Region " Store / Retrieve / Delete / Cleanup"

    ''' <summary>
    ''' Overload that reads the portal, stored key and provider ID from the entry.
    ''' </summary>
    Public Function RetrieveFile(ByVal Entry As EntryInfo) As Stream
      Return RetrieveFile(Entry.PortalId, Entry.Entry, Entry.StorageProviderID)
    End Function

    Public Function RetrieveFile(ByVal portalId As Integer, ByVal fileKey As String, ByVal ProviderID As Integer) As Stream

      'fileKey is Entry.Entry - for the Default Provider this is the physical path after the portal path (e.g (1-1-2010.docx), Amazon uses a Guid.

      If Me.ProviderID = ProviderID Then
        ' The file was stored by this provider, so the abstract overload handles it directly.
        Return RetrieveFile(portalId, fileKey)
      Else
        ' Otherwise the provider that stored the file is looked up by ID, so an entry saved
        ' through the disk fallback still resolves even though the portal is configured for
        ' another provider.
        Return StorageProvider.InstanceByProviderId(ProviderID).RetrieveFile(portalId, fileKey)
      End If

    End Function

    ''' <summary>
    ''' Loads the entry by ID and applies the graveyard-aware deletion below.
    ''' </summary>
    Public Sub DeleteFile(ByVal portalId As Integer, ByVal EntryId As Integer)

      Dim Entry As EntryInfo = EntriesController.GetEntry(portalId, EntryId)
      DeleteFile(portalId, Entry)

    End Sub

    ''' <summary>
    ''' When the portal uses a graveyard, the file content and the entry's XML are kept under a
    ''' shared base name before the stored file is removed; otherwise the file is removed directly.
    ''' The thumbnail is handled in both cases.
    ''' </summary>
    Public Sub DeleteFile(ByVal portalId As Integer, ByVal Entry As EntryInfo)

      Dim filebackupname As String = ""

      If PortalSettings.GetPortalSettings(portalId).UseGraveYard Then

        ' The base name is the graveyard path, the entry ID, a dash and a random string, e.g.
        ' entry 57 becomes <graveyard>57-<random>, so repeated deletions of one ID get separate
        ' names.
        filebackupname = StorageController.GetGraveyardPath(portalId) & Entry.EntryId.ToString() & "-" & Globals.RandomString(5, 10)

        If Entry.IsFile Then
          'Save the file into the graveyard
          Try

            ' The stored file is removed only when the copy reports a non-empty path. A failed
            ' copy or any exception leaves the file in storage and is only logged.
            If EntryUtils.SaveEntryToDisk(Entry, filebackupname & ".resources") <> "" Then
              'Continue delete if copying to graveyard was successful
              DeleteFileWithoutProtection(Entry.PortalId, Entry.Entry, Entry.StorageProviderID)
            End If

          Catch ex As Exception
            Exceptions.LogException(New Exception(String.Format("Could not find or delete file {0} in storage while cleaning up", Entry.Entry), ex))
          End Try
        End If


        ' The XML snapshot is written for every graveyard deletion, including entries that are not
        ' files, using the same base name with a .config extension.
        Globals.SaveTextToFile(filebackupname & ".config", Entry.ToXml(-2, Nothing, True, True, True, True))

      Else
        DeleteFileWithoutProtection(Entry.PortalId, Entry.Entry, Entry.StorageProviderID)
      End If

      'Delete thumbnail
      If Entry.Thumbnail <> "" AndAlso Entry.Thumbnail.EndsWith(".jpg") Then
        Try
          ' Only .jpg thumbnails are removed. Backslashes become forward slashes before the
          ' relative name is appended to the mapped thumbnail folder, and any failure is ignored.
          File.Delete(Paths.GetMappedPath(Paths.PathTypes.Thumbnails, portalId) & Entry.Thumbnail.Replace("\", "/"))
        Catch ex As Exception

        End Try
      End If

    End Sub

    ''' <summary>
    ''' Deletes from storage with no graveyard copy, routing to the provider identified by
    ''' storageProviderId the same way RetrieveFile does.
    ''' </summary>
    Public Sub DeleteFileWithoutProtection(ByVal portalId As Integer, ByVal fileKey As String, ByVal storageProviderId As Integer)

      If ProviderID = storageProviderId Then

        DeleteFile(portalId, fileKey)

      Else

        StorageProvider.InstanceByProviderId(storageProviderId).DeleteFile(portalId, fileKey)

      End If

    End Sub

    ''' <summary>
    ''' Overloads without fallbackToDisk pass True.
    ''' </summary>
    Public Function StoreFile(ByRef entry As EntryInfo, ByVal file As System.IO.Stream, ByVal originalFilename As String) As Boolean
      Return StoreFile(entry, file, originalFilename, True)
    End Function

    ''' <summary>
    ''' On success the returned key becomes entry.Entry and this provider's ID is recorded, which
    ''' later lets RetrieveFile and DeleteFileWithoutProtection route back here. An empty or Nothing
    ''' key means the store failed.
    ''' </summary>
    Public Function StoreFile(ByRef entry As EntryInfo, ByVal file As System.IO.Stream, ByVal originalFilename As String, ByVal fallbackToDisk As Boolean) As Boolean

      Dim retVal As String = StoreFile(entry.PortalId, file, originalFilename)
      If Not String.IsNullOrEmpty(retVal) Then
        entry.Entry = retVal
        entry.StorageProviderID = ProviderID
        Return True
      ElseIf ProviderID <> 1 And fallbackToDisk And file.CanSeek Then
        'switch to standard file provider
        file.Seek(0, SeekOrigin.Begin)
        ' A retry requires a seekable stream, since the first attempt may have read part of it.
        ' The stream is rewound and passed to a new instance of the "filestorageprovider"
        ' registration, whose ID is assigned before storing so the entry records it.
        Dim objProvider As ProviderInfo = ProvidersController.GetProviders(ProvidersController.ProviderType.StorageProvider)("filestorageprovider")
        Dim defaultProvider As StorageProvider = CType(DotNetNuke.Framework.Reflection.CreateObject(objProvider.Provider, objProvider.ProviderName), StorageProvider)
        defaultProvider.ProviderID = objProvider.ProviderID
        Return defaultProvider.StoreFile(entry, file, originalFilename)
      Else
        'no alternative
        Return False
      End If

    End Function

    Public Function StoreFile(ByRef entry As EntryInfo, ByRef postedFile As System.Web.HttpPostedFile) As Boolean
      Return StoreFile(entry, postedFile, True)
    End Function

    ''' <summary>
    ''' Same flow as the stream overload, but the posted file is retried without rewinding or a
    ''' CanSeek check.
    ''' </summary>
    Public Function StoreFile(ByRef entry As EntryInfo, ByRef postedFile As System.Web.HttpPostedFile, ByVal fallbackToDisk As Boolean) As Boolean

      Dim retVal As String = StoreFile(entry.PortalId, postedFile)
      If Not String.IsNullOrEmpty(retVal) Then
        entry.Entry = retVal
        entry.StorageProviderID = ProviderID
        Return True
      ElseIf ProviderID <> 1 And fallbackToDisk Then
        Dim objProvider As ProviderInfo = ProvidersController.GetProviders(ProvidersController.ProviderType.StorageProvider)("filestorageprovider")
        Dim defaultProvider As StorageProvider = CType(DotNetNuke.Framework.Reflection.CreateObject(objProvider.Provider, objProvider.ProviderName), StorageProvider)
        defaultProvider.ProviderID = objProvider.ProviderID
        Return defaultProvider.StoreFile(entry, postedFile)
      Else
        'no alternative
        Return False
      End If

    End Function

    ''' <summary>
    ''' moveFile is passed unchanged to the concrete provider and to the fallback.
    ''' </summary>
    Public Function StoreFile(ByRef entry As EntryInfo, ByVal filePath As String, ByVal originalFilename As String, ByVal moveFile As Boolean) As Boolean
      Return StoreFile(entry, filePath, originalFilename, moveFile, True)
    End Function

    Public Function StoreFile(ByRef entry As EntryInfo, ByVal filePath As String, ByVal originalFilename As String, ByVal moveFile As Boolean, ByVal fallbackToDisk As Boolean) As Boolean

      Dim retVal As String = StoreFile(entry.PortalId, filePath, originalFilename, moveFile)
      If Not String.IsNullOrEmpty(retVal) Then
        entry.Entry = retVal
        entry.StorageProviderID = ProviderID
        Return True
      ElseIf ProviderID <> 1 And fallbackToDisk Then
        Dim objProvider As ProviderInfo = ProvidersController.GetProviders(ProvidersController.ProviderType.StorageProvider)("filestorageprovider")
        Dim defaultProvider As StorageProvider = CType(DotNetNuke.Framework.Reflection.CreateObject(objProvider.Provider, objProvider.ProviderName), StorageProvider)
        defaultProvider.ProviderID = objProvider.ProviderID
        Return defaultProvider.StoreFile(entry, filePath, originalFilename, moveFile)
      Else
        'no alternative
        Return False
      End If

    End Function

#End Region

    ''' <summary>
    ''' Abstract members implemented by each concrete provider. The protected store overloads return
    ''' the new file key, and an empty result signals failure to the public wrappers.
    ''' </summary>
    Public MustOverride Function CopyFile(ByVal portalId As Integer, ByVal fileKey As String) As String

    Protected MustOverride Function StoreFile(ByVal portalId As Integer, ByVal file As Stream, ByVal originalFilename As String) As String

    Protected MustOverride Function StoreFile(ByVal portalId As Integer, ByRef postedFile As System.Web.HttpPostedFile) As String

    Protected MustOverride Function StoreFile(ByVal portalId As Integer, ByVal filePath As String, ByVal originalFilename As String, ByVal moveFile As Boolean) As String

    Public MustOverride Function RetrieveFile(ByVal portalId As Integer, ByVal fileKey As String) As Stream

    Public MustOverride Function RetrieveDirectLink(ByVal portalId As Integer, ByVal fileKey As String, ByVal fileName As String, ByVal mimeType As String) As String

    ''' <summary>
    ''' Protected, so callers go through DeleteFile(portalId, Entry) or DeleteFileWithoutProtection,
    ''' which choose the correct provider.
    ''' </summary>
    Protected MustOverride Sub DeleteFile(ByVal portalId As Integer, ByVal fileKey As String)

    Public MustOverride Sub ScheduledCleanup(ByVal portalId As Integer)

    Public MustOverride Function SupportsDirectLinks(ByVal portalId As Integer) As Boolean

#End Region

#Region "Properties"

    ''' <summary>
    ''' Settable because the factories assign the registered provider ID after creating an instance
    ''' by reflection.
    ''' </summary>
    Public MustOverride Property ProviderID() As Integer

    Public MustOverride ReadOnly Property ProviderName() As String

    Public MustOverride ReadOnly Property SupportSeeks() As Boolean

#End Region

#Region "Public Shared Methods"

    ''' <summary>
    ''' Providers keyed by portal ID, filled by Instance and cached as "StorageProviders".
    ''' </summary>
    Private Shared objProviders As Dictionary(Of Integer, StorageProvider) = Nothing

    ' return the provider
    Private Shared Function GetProvider(ByVal PortalId As Integer) As StorageProvider
      ' Read the configuration specific information for the current Provider
      Dim objStorageProvider As StorageProvider = Nothing
      ' The portal's configured provider name is lowercased to look up its registration.
      Dim providerName As String = PortalSettings.GetPortalSettings(PortalId).StorageProvider
      Try
        Dim objProvider As ProviderInfo = ProvidersController.GetProviders(ProvidersController.ProviderType.StorageProvider)(providerName.ToLower())
        ' The second argument to CreateObject is a cache key built from the provider name. On
        ' failure that key is removed so a later call resolves the type again instead of reusing a
        ' cached entry.
        objStorageProvider = CType(DotNetNuke.Framework.Reflection.CreateObject(objProvider.Provider, "dmxstorageprovider_" & providerName), StorageProvider)
        objStorageProvider.ProviderID = objProvider.ProviderID
      Catch ex As Exception
        Exceptions.LogException(New Exception("Can't find storage provider " & providerName.ToLower(), ex))
        DataCache.RemoveCache("dmxstorageprovider_" & providerName)
      End Try

      ' If the configured provider could not be created, the file storage provider class is
      ' instantiated by its fixed type name and given the ID registered as "filestorageprovider".
      If objStorageProvider Is Nothing Then
        '  use default provider
        Dim objProvider As ProviderInfo = ProvidersController.GetProviders(ProvidersController.ProviderType.StorageProvider)("filestorageprovider")
        objStorageProvider = CType(DotNetNuke.Framework.Reflection.CreateObject("Welnovel.DNN.Modules.DMX.Services.Storage.FileStorageProvider.FileStorageProvider, WELNOVEL.DNN.MODULES.DMX", _
         "dmxstorageprovider_" & providerName), StorageProvider)
        objStorageProvider.ProviderID = objProvider.ProviderID
      End If

      Return objStorageProvider
    End Function

    ''' <summary>
    ''' Returns the provider for a portal, building it on first use. It is rebuilt when the cached
    ''' instance's ProviderName no longer equals the portal's StorageProvider setting, e.g. after
    ''' the portal switches providers.
    ''' </summary>
    Public Shared Function Instance(ByVal PortalId As Integer) As StorageProvider

      Dim objProvider As StorageProvider

      SyncLock objProvidersLock
      ' get cached providers
      If objProviders Is Nothing Then
        Try
          ' A failed or mistyped cache read is ignored, and an empty dictionary is used instead.
          objProviders = CType(DataCache.GetCache("StorageProviders"), Dictionary(Of Integer, StorageProvider))
        Catch ex As Exception

        End Try
        If objProviders Is Nothing Then
          ' cache providers
          objProviders = New Dictionary(Of Integer, StorageProvider)
        End If
      End If

      ' check if instance already present
      If Not objProviders.ContainsKey(PortalId) Then
        ' After each change the dictionary is written back to DataCache, where a later load of the
        ' shared field will find it.
        Try
          ' create instance of storage provider
          objProviders(PortalId) = GetProvider(PortalId)

          ' save provider list to cache
          DataCache.SetCache("StorageProviders", objProviders)
        Catch ex As Exception
          Exceptions.LogException(ex)
        End Try
      ElseIf objProviders(PortalId).ProviderName <> PortalSettings.GetPortalSettings(PortalId).StorageProvider Then
        Try
          ' update instance of storage provider
          objProviders(PortalId) = GetProvider(PortalId)

          ' save provider list to cache
          DataCache.SetCache("StorageProviders", objProviders)
        Catch ex As Exception
          Exceptions.LogException(ex)
        End Try
      End If

      Return objProviders(PortalId)
      End SyncLock

    End Function

    ''' <summary>
    ''' Returns a provider by registered ID, creating and caching it on first use. It is used to
    ''' route reads and deletes to the provider that stored a file.
    ''' </summary>
    Public Shared Function InstanceByProviderId(ByVal ProviderId As Integer) As StorageProvider
      SyncLock objProvidersLock

      'read list of storage providers from cache
      If objStorageProviders Is Nothing Then
        Try
          objStorageProviders = CType(DataCache.GetCache("StorageProviderList"), Dictionary(Of Integer, StorageProvider))
        Catch ex As Exception

        End Try
        If objStorageProviders Is Nothing Then
          'create providerlist if not present
          objStorageProviders = New Dictionary(Of Integer, StorageProvider)
        End If
      End If

      Try
        If Not objStorageProviders.ContainsKey(ProviderId) Then
          ' provider not yet in the list
          Dim objProvider As ProviderInfo = ProvidersController.GetProvider(ProviderId)
          ' The instance is created with the registration's ProviderName as CreateObject's cache
          ' key.
          objStorageProviders.Add(ProviderId, CType(DotNetNuke.Framework.Reflection.CreateObject(objProvider.Provider, objProvider.ProviderName), StorageProvider))
          ' save provider list to cache
          DataCache.SetCache("StorageProviderList", objStorageProviders)
        End If

        Return objStorageProviders(ProviderId)
      Catch ex As Exception
        ' If the lookup or caching throws, a new instance is created outside the dictionary and
        ' returned uncached. An exception at this point propagates to the caller.
        Dim objProvider As ProviderInfo = ProvidersController.GetProvider(ProviderId)
        Return CType(DotNetNuke.Framework.Reflection.CreateObject(objProvider.Provider, objProvider.ProviderName), StorageProvider)
      End Try
      End SyncLock

    End Function


#End Region

#Region "Protected Members"

    ''' <summary>
    ''' Protected constructor; the factories above create concrete subclasses through reflection.
    ''' </summary>
    Protected Sub New()
    End Sub

#End Region

  End Class

End Namespace
