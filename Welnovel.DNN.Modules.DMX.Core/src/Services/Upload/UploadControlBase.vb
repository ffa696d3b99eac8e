' UploadControl is a base web control that keeps a list of pending uploads, each pointing at a
' temporary file on disk. The list survives postbacks because it is written into view state as
' XML. StoreFiles moves each temporary file into the portal's storage provider and records the new
' entry id, while Cancel deletes the temporary files instead. UploadProvider hands out one upload
' provider per portal from a shared dictionary that is also kept in the DNN data cache. That
' provider is rebuilt whenever the portal's configured provider name changes.
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports System.Text
Imports System.Web
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Common.Utilities
Imports System.Web.UI
Imports Welnovel.DNN.Modules.DMX.Services.Thumbnails
Imports System.Xml
Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.Services.Storage


Namespace Services.Upload

#Region " Base Class "

    ''' <summary>
    ''' Subclasses add to Uploads and decide when to raise NextClicked, while this base persists the
    ''' list and the IsLocked flag.
    ''' </summary>
    Public MustInherit Class UploadControl
        Inherits UI.EntrySettingsBase

#Region " Events "
        Public Event NextClicked()

#End Region

        Public Overridable Sub ClickNext()
            RaiseEvent NextClicked()
        End Sub

#Region " Public Methods "

        Public Overrides Sub LoadSettings()
        End Sub

        ''' <summary>
        ''' Swaps in a fresh list and re-adds each upload only after it is stored. If StoreFile
        ''' fails, the thrown exception leaves Uploads holding only the uploads that were processed
        ''' before the failure.
        ''' </summary>
        Public Sub StoreFiles()
            Dim oldlist As List(Of Upload) = Uploads
            Uploads = New List(Of Upload)

            For Each AnUpload As Upload In oldlist
                Dim fInfo As New IO.FileInfo(AnUpload.UploadedFile)
                Dim size As Long = fInfo.Length
                AnUpload.FileSize = size
                ' Size and hash are read from the temporary file, so they must be taken before the
                ' file is deleted below.
                AnUpload.MD5Hash = Common.Hash.ComputeFileHash(AnUpload.UploadedFile)
                ' Keeps only the name part, so "C:\docs\report.pdf" becomes "report.pdf" before it
                ' is passed to the store.
                AnUpload.OriginalFilename = IO.Path.GetFileName(AnUpload.OriginalFilename)
                Dim newItem As New EntryInfo
                newItem.PortalId = PortalId
                ' The provider fills in Entry and StorageProviderID on newItem, and these are
                ' copied back onto the upload afterwards.
                If Not Storage.StorageProvider.Instance(PortalId).StoreFile(newItem, AnUpload.UploadedFile, AnUpload.OriginalFilename, True) Then
                    Logging.LoggingController.LogMessage(SimpleLogger.Level.Error, "Could Not Store File {0}", AnUpload.UploadedFile)
                    Throw New Exception("Could Not Store File")
                End If
                AnUpload.NewId = newItem.Entry
                AnUpload.StorageProviderID = newItem.StorageProviderID

                ' A failed delete of the temporary file is ignored, so a stored upload is never
                ' dropped from the list because of it.
                Try
                    IO.File.Delete(AnUpload.UploadedFile)
                Catch ex As Exception
                Finally
                End Try

                uploads.Add(AnUpload)
            Next
        End Sub

        Public Overridable Sub Cancel()
            ' Each upload gets its own Try, so one failing delete does not stop the others. If the
            ' file delete throws, that upload's thumbnails are not removed.
            For Each anUpload As Upload In uploads
                'Delete the file
                Try
                    IO.File.Delete(anUpload.UploadedFile)
                    ThumbnailController.RemoveAnyUploadedThumbnails(anUpload.UploadedFile)
                Catch ex As Exception
                Finally
                End Try
            Next
            uploads = New List(Of Upload)
        End Sub

        Public Overridable Sub Lock()
            IsLocked = True
        End Sub

        Public Overridable Sub Unlock()
            IsLocked = False
        End Sub

        Public Overrides Sub WriteToCurrentEntry(ByRef EntryToUpdate As EntryInfo)
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Starts with an empty list, so Uploads is not Nothing before view state is loaded.
        ''' </summary>
        Protected Sub New()
            uploads = New List(Of Upload)
            AllowMultiple = False
            IsLocked = False
            NextButtonClientId = ""
        End Sub

        Public Property Uploads As List(Of Upload)

        Public Property AllowMultiple As Boolean

        Public Property IsLocked As Boolean

        Public Property NextButtonClientId As String

        Public Overridable ReadOnly Property CanShowNext As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Reads slots 0 to 3 in the same order SaveViewState writes them. The fifth slot is
        ''' written as Nothing and never read.
        ''' </summary>
        Protected Overrides Sub LoadViewState(savedState As Object)
            If Not savedState Is Nothing Then
                Dim myState As Object() = DirectCast(savedState, Object())
                If myState(0) IsNot Nothing Then
                    MyBase.LoadViewState(myState(0))
                End If
                If myState(1) IsNot Nothing Then
                    ' Replaces the whole Uploads list with the copy saved in view state.
                    DeserializeUploads(CStr(myState(1)))
                End If
                If myState(2) IsNot Nothing Then
                    EntryType = myState(2)
                End If
                If myState(3) IsNot Nothing Then
                    IsLocked = myState(3)
                End If
            End If
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' The order of this array is a contract with LoadViewState: base state, uploads XML,
            ' EntryType, IsLocked.
            Return New Object() {MyBase.SaveViewState(), SerializeUploads(), EntryType, IsLocked, Nothing}
        End Function

        ''' <summary>
        ''' Writes one Upload element per item, each holding six child elements, all inside a single
        ''' Uploads root.
        ''' </summary>
        Private Function SerializeUploads() As String
            Dim tResult As New StringBuilder()
            Dim objStream As XmlWriter = XmlWriter.Create(tResult)
            objStream.WriteStartElement("Uploads")
            For Each anUpload As Upload In uploads
                objStream.WriteStartElement("Upload")
                objStream.WriteElementString("UploadedFile", anUpload.UploadedFile)
                objStream.WriteElementString("OriginalFilename", anUpload.OriginalFilename)
                objStream.WriteElementString("NewId", anUpload.NewId)
                objStream.WriteElementString("MD5Hash", anUpload.MD5Hash)
                objStream.WriteElementString("FileSize", anUpload.FileSize.ToString)
                objStream.WriteElementString("StorageProviderID", anUpload.StorageProviderID.ToString)
                objStream.WriteEndElement()
            Next
            objStream.WriteEndElement()
            ' Flush is needed so that the buffered XML actually reaches the StringBuilder before
            ' it is read.
            objStream.Flush()
            Return tResult.ToString
        End Function

        Private Sub DeserializeUploads(ByVal ser As String)
            uploads = New List(Of Upload)
            Dim objDoc As New XmlDocument
            ' With no resolver, LoadXml does not fetch external DTDs or entities named in the
            ' view-state string.
            objDoc.XmlResolver = Nothing
            objDoc.LoadXml(ser)
            For Each objnode As XmlNode In objDoc.SelectNodes("Uploads/Upload")
                Dim anUpload As New Upload
                anUpload.UploadedFile = objnode.SelectSingleNode("UploadedFile").InnerText
                anUpload.OriginalFilename = objnode.SelectSingleNode("OriginalFilename").InnerText
                anUpload.NewId = objnode.SelectSingleNode("NewId").InnerText
                anUpload.MD5Hash = objnode.SelectSingleNode("MD5Hash").InnerText
                ' FileSize and StorageProviderID are set from text through implicit conversion, so
                ' "2048" becomes 2048.
                anUpload.FileSize = objnode.SelectSingleNode("FileSize").InnerText
                anUpload.StorageProviderID = objnode.SelectSingleNode("StorageProviderID").InnerText
                uploads.Add(anUpload)
            Next
        End Sub
#End Region

    End Class

    Public MustInherit Class UploadProvider

#Region " Shared/Static Methods "

        ' singleton reference to the instantiated object 
        Private Shared objProviders As Dictionary(Of Integer, UploadProvider) = Nothing
        Private Shared ReadOnly objProvidersLock As New Object

        ' return the provider
        Shared Function Instance(ByVal PortalId As Integer) As UploadProvider
          SyncLock objProvidersLock
            ' initialize the provider if necessary
            If objProviders Is Nothing Then
                Try
                    ' Uses the dictionary in the data cache when there is one. A missing or
                    ' failing cache read falls through to a new empty dictionary.
                    objProviders = DataCache.GetCache("UploadProviders")
                Catch ex As Exception
                End Try
                If objProviders Is Nothing Then
                    objProviders = New Dictionary(Of Integer, UploadProvider)
                End If
            End If
            If Not objProviders.ContainsKey(PortalId) Then
                objProviders.Add(PortalId, GetProvider(PortalId))
            End If

            If Not objProviders.ContainsKey(PortalId) Then
                objProviders(PortalId) = GetProvider(PortalId)
                DataCache.SetCache("UploadProviders", objProviders)
            End If
            ' If the portal setting has since changed, for example to a different provider name,
            ' the cached instance is replaced and the cache updated.
            If objProviders(PortalId).ProviderName <> Common.Settings.PortalSettings.GetPortalSettings(PortalId).UploadProvider Then
                objProviders(PortalId) = GetProvider(PortalId)
                DataCache.SetCache("UploadProviders", objProviders)
            End If
            Return objProviders(PortalId)
          End SyncLock
        End Function

        ''' <summary>
        ''' Looks up the configured name, in lower case, in the registered upload providers and
        ''' creates it by reflection under the cache key "dmxuploadprovider_" plus the name.
        ''' </summary>
        Private Shared Function GetProvider(PortalId As Integer) As UploadProvider
            Dim objProvider As UploadProvider = Nothing
            Dim ProviderName As String = Common.Settings.PortalSettings.GetPortalSettings(PortalId).UploadProvider
            Try
                objProvider = DotNetNuke.Framework.Reflection.CreateObject(Framework.ProvidersController.GetProviders(Framework.ProvidersController.ProviderType.UploadProvider)(ProviderName.ToLower).Provider, "dmxuploadprovider_" + ProviderName)
            Catch ex As Exception
                Exceptions.LogException(New Exception("Can't find upload provider " + ProviderName.ToLower, ex))
                ' On failure the exception is logged and that cache key is cleared before falling
                ' back.
                DataCache.RemoveCache("dmxuploadprovider_" + ProviderName)
            End Try
            If objProvider Is Nothing Then
                Dim DefaultProvider = Framework.ProvidersController.GetProviders(Framework.ProvidersController.ProviderType.UploadProvider)("aspnetuploadprovider")
                ' Falls back to the ASP.NET upload provider type, but still under the cache key
                ' built from the requested name.
                objProvider = DotNetNuke.Framework.Reflection.CreateObject("Welnovel.DNN.Modules.DMX.Services.Upload.AspnetUploadProvider.AspnetUploadProvider, WELNOVEL.DNN.MODULES.DMX", "dmxuploadprovider_" + ProviderName)
            End If
            Return objProvider
        End Function

#End Region

        ''' <summary>
        ''' Each concrete provider supplies these values. ProviderName is what Instance compares
        ''' against the portal setting.
        ''' </summary>
        Public MustOverride ReadOnly Property UploadControl As String
        Public MustOverride ReadOnly Property SettingsControl As String
        Public MustOverride ReadOnly Property SupportsMultipleFileUpload As Boolean
        Public MustOverride ReadOnly Property ProviderName As String


    End Class

#End Region

End Namespace
