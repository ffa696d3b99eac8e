Imports System.Web
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Collections.Generic
Imports System.Text
Imports System.Configuration
Imports Amazon
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Framework
Imports DotNetNuke.Framework.Providers
Imports DotNetNuke.Services.Exceptions
Imports Amazon.S3.Model
Imports Welnovel.DNN.Modules.DMX.Services.Scripts
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports Welnovel.DNN.Modules.DMX.UI
Imports System.Web.Hosting
Imports System.Web.Compilation
Imports Welnovel.DNN.Modules.DMX.Common.StringExtensions
Imports System.Collections.Specialized
Imports Welnovel.DNN.Modules.DMX.Common.CollectionReadExtensions

Namespace Services.Storage.S3StorageProvider

Public Class S3StorageProvider
    Inherits StorageProvider
    Implements IRunScript

#Region " Private Members "

    Private Const ProviderType As String = "dmxstorage"

    Private _providerConfiguration As ProviderConfiguration = ProviderConfiguration.GetProviderConfiguration(ProviderType)

    'Cached clients per portal, accessed via the GetService(portalId) property
    Private Services As New Dictionary(Of Integer, S3.AmazonS3Client)

    ''' <summary>
    ''' This stays -1 until an id is assigned through ProviderID.
    ''' </summary>
    Private _providerId As Integer = -1

#End Region

    ''' <summary>
    ''' Gets cached or new instance of the S3 client for specific portal
    ''' </summary>
    Private ReadOnly Property GetService(ByVal portalId As Integer) As S3.AmazonS3Client
        Get

            ' One client is built per portal on first use and reused for the lifetime of this
            ' provider instance. Later changes to that portal's settings are not picked up by an
            ' existing client.
            If Not Me.Services.ContainsKey(portalId) Then
                Dim settings As ProviderSettings = ProviderSettings.GetProviderSettings(portalId)
                ' The Amazon path needs only the keys and the region. S3-compatible services also
                ' take the service URL, the scheme and path-style addressing from the settings.
                If settings.UseAmazon Then
                    Me.Services(portalId) = New S3.AmazonS3Client(settings.AccessKeyId, settings.SecretAccessKey, settings.Region)
                Else
                    Dim bc As New Runtime.BasicAWSCredentials(settings.AccessKeyId, settings.SecretAccessKey)
                    Dim c As New S3.AmazonS3Config
                    c.RegionEndpoint = settings.Region
                    c.ServiceURL = settings.ServiceUrl
                    c.UseHttp = settings.ServiceUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase)
                    c.ForcePathStyle = settings.ForcePathStyle
                    ' The signing region is overridden only when a custom region is set; otherwise
                    ' the region endpoint is used.
                    If Not String.IsNullOrEmpty(settings.CustomRegion) Then
                        c.AuthenticationRegion = settings.CustomRegion
                    End If
                    Me.Services(portalId) = New S3.AmazonS3Client(bc, c)
                End If
            End If


            Return Me.Services(portalId)
        End Get
    End Property

    ''' <summary>
    ''' The key layout is "file_" + the "yyyyMMdd_HHmmss_" local-time stamp + the URL-encoded base
    ''' name + "_" + a random string + the original extension. ParseFilenameFromKey depends on this
    ''' layout, so both must change together.
    ''' </summary>
    Private Function GetNewFileName(ByVal originalFilename As String) As String
        'This name forms part of an URL and the "+" sign for spaces
        'might conflict with URL conventions. Hence the UrlEncode with "_" instead
        Return "file_" & Format(Now, "yyyyMMdd_HHmmss_") & HttpUtility.UrlEncode(Path.GetFileNameWithoutExtension(originalFilename)) & "_" & Globals.RandomString(3, 6) & Path.GetExtension(originalFilename)
    End Function

    ''' <summary>
    ''' Reverses GetNewFileName on a "bucket|key" value to recover the file name. For example, a key
    ''' whose name part is "report_&lt;random&gt;.pdf" gives "report.pdf".
    ''' </summary>
    Private Function ParseFilenameFromKey(ByVal fileKey As String) As String
        ' IndexOf is zero-based and Mid is one-based, so adding 2 starts just after the pipe.
        ' Without a pipe, IndexOf gives -1 and Mid starts at 1, keeping the whole key.
        fileKey = Mid(fileKey, fileKey.IndexOf("|"c) + 2)
        ' The generated name starts with "file_" (5 characters) and the "yyyyMMdd_HHmmss_" stamp
        ' (16 characters). Mid from position 22 skips exactly those 21 characters and leaves
        ' "<encoded name>_<random>.<ext>".
        Dim strippedname = Mid(fileKey, 22)
        ' This cuts at the last underscore, so the name may contain underscores as long as the
        ' random suffix follows the last one. With no underscore, Left receives -1 and throws, and
        ' CopyFile catches that and returns Nothing. The result keeps the URL-encoded form stored
        ' in the key.
        Dim original = Left(strippedname, strippedname.LastIndexOf("_"c))
        Return original & Path.GetExtension(fileKey)
    End Function

    ''' <summary>
    ''' Returns a file stream for this entry.
    ''' </summary>
    ''' <param name="portalId">The portal Id</param>
    ''' <param name="fileKey">The file Key</param>
    ''' <returns>A file stream on success, null otherwise</returns>
    ''' <remarks></remarks>
    Public Overrides Function RetrieveFile(ByVal portalId As Integer, ByVal fileKey As String) As Stream
        Try
            ' The bucket comes from the stored key, not from the current settings, so a file is
            ' read from the bucket it was written to. The log message below names the configured
            ' bucket, which can differ.
            Dim ba As New BucketAccess(fileKey)

            Dim s3Request As New GetObjectRequest With {.BucketName = ba.BucketName, .Key = ba.FileKey}
            ' Failures are logged and turned into Nothing, so callers must check for it.
            Return GetService(portalId).GetObject(s3Request).ResponseStream
        Catch ex As Exception
            Exceptions.LogException(ex)
            LoggingController.LogMessage(portalId, ex, SimpleLogger.Level.ERROR, "File Retrieval Failed for file {0} in bucket {1}", fileKey, ProviderSettings.GetProviderSettings(portalId).BucketName)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Copy File to new file
    ''' </summary>
    ''' <param name="portalId">The portal Id</param>
    ''' <param name="fileKey">The file Key</param>
    ''' <returns>New fileKey if success, Nothing otherwise</returns>
    ''' <remarks></remarks>
    Public Overrides Function CopyFile(ByVal portalId As Integer, ByVal fileKey As String) As String

        Try
            Dim ba As New BucketAccess(fileKey)
            Dim newFileName As String = ParseFilenameFromKey(fileKey)
            ' The copy gets a fresh timestamp and random suffix, so it is written under a new key
            ' rather than over the source.
            Dim newKey As String = GetNewFileName(newFileName)

            ' Timeout is read as seconds: a setting of 300 gives TimeSpan(0, 0, 300), which is
            ' five minutes.
            Dim s3CopyObjectRequest As New CopyObjectRequest With {.SourceBucket = ba.BucketName, .Timeout = New TimeSpan(0, 0, ProviderSettings.GetProviderSettings(portalId).Timeout), _
                                .SourceKey = ba.FileKey, .DestinationBucket = ba.BucketName, .DestinationKey = newKey}
            GetService(portalId).CopyObject(s3CopyObjectRequest)

            ' The returned value has the same "bucket|key" form that BucketAccess splits, naming
            ' the source's bucket that the copy is written to.
            Return ba.BucketName & "|" & newKey
        Catch ex As Exception
            Exceptions.LogException(ex)
            LoggingController.LogMessage(portalId, ex, SimpleLogger.Level.ERROR, "File Copy Failed for file {0} in bucket {1}", fileKey, ProviderSettings.GetProviderSettings(portalId).BucketName)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Save a file stream to the das.
    ''' </summary>
    ''' <param name="portalId">The portal Id</param>
    ''' <param name="file">A file stream.</param>
    ''' <param name="originalFilename">The original file name</param>
    ''' <returns>The file Key to be used onwards.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function StoreFile(ByVal portalId As Integer, ByVal file As Stream, ByVal originalFilename As String) As String
        Dim s3Config = ProviderSettings.GetProviderSettings(portalId)

        ' A seekable stream that a caller has already read from is rewound so the whole content is
        ' uploaded. A non-seekable stream is sent from its current position.
        If file.CanSeek AndAlso file.Position <> 0 Then
            file.Seek(0, SeekOrigin.Begin)
        End If

        Try
            Dim newFileKey As String = GetNewFileName(originalFilename)

            Dim s3Request As New PutObjectRequest
            s3Request.BucketName = s3Config.BucketName
            s3Request.Key = newFileKey
            s3Request.InputStream = file
            s3Request.Timeout = New TimeSpan(0, 0, s3Config.Timeout)
            s3Request.UseChunkEncoding = s3Config.UseChunkEncoding
            ' With SSE on, S3 encrypts the object at rest with AES-256, and reads need no extra
            ' setting for this method.
            If s3Config.SSE Then
                s3Request.ServerSideEncryptionMethod = S3.ServerSideEncryptionMethod.AES256
            End If

            GetService(portalId).PutObject(s3Request)

            ' On failure, Nothing is returned instead of a key and the exception is only logged.
            Return s3Config.BucketName & "|" & newFileKey
        Catch ex As Exception
            Exceptions.LogException(ex)
            LoggingController.LogMessage(portalId, ex, SimpleLogger.Level.ERROR, "File Storage Failed for file {0} in bucket {1}", originalFilename, s3Config.BucketName)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Store file from tempory location to storage location and optionally delete the temp file
    ''' </summary>
    ''' <param name="portalId">The portal Id</param>
    ''' <param name="filePath">The physical path name of the file to be copied</param>
    ''' <param name="originalFilename">The original filename</param>
    ''' <param name="moveFile">move or copy the file</param>
    ''' <returns>The  file Key to be used onwards.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function StoreFile(ByVal portalId As Integer, ByVal filePath As String, ByVal originalFilename As String, ByVal moveFile As Boolean) As String
        Dim s3Config = ProviderSettings.GetProviderSettings(portalId)

        Try
            Dim newFileKey As String = GetNewFileName(originalFilename)

            Dim s3Request As New PutObjectRequest
            s3Request.BucketName = s3Config.BucketName
            s3Request.Key = newFileKey
            ' The SDK reads the upload from the physical file itself.
            s3Request.FilePath = filePath
            s3Request.Timeout = New TimeSpan(0, 0, s3Config.Timeout)
            s3Request.UseChunkEncoding = s3Config.UseChunkEncoding
            If s3Config.SSE Then
                s3Request.ServerSideEncryptionMethod = S3.ServerSideEncryptionMethod.AES256
            End If

            GetService(portalId).PutObject(s3Request)

            Return s3Config.BucketName & "|" & newFileKey
        Catch ex As Exception
            Exceptions.LogException(ex)
            LoggingController.LogMessage(portalId, ex, SimpleLogger.Level.ERROR, "File Storage Failed for file {0} in bucket {1}", originalFilename, s3Config.BucketName)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Save the posted file to the storage.
    ''' </summary>
    ''' <param name="portalId">The portal Id</param>
    ''' <param name="postedFile">The posted file</param>
    ''' <returns>The file Key to be used onwards.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function StoreFile(ByVal portalId As Integer, ByRef postedFile As HttpPostedFile) As String
        Dim s3Config = ProviderSettings.GetProviderSettings(portalId)

        Try
            Dim newFileKey As String = GetNewFileName(postedFile.FileName)

            Dim s3Request As New PutObjectRequest
            s3Request.BucketName = s3Config.BucketName
            s3Request.Key = newFileKey
            s3Request.InputStream = postedFile.InputStream
            s3Request.Timeout = New TimeSpan(0, 0, s3Config.Timeout)
            s3Request.UseChunkEncoding = s3Config.UseChunkEncoding
            If s3Config.SSE Then
                s3Request.ServerSideEncryptionMethod = S3.ServerSideEncryptionMethod.[AES256]
            End If

            GetService(portalId).PutObject(s3Request)

            Return s3Config.BucketName & "|" & newFileKey
        Catch ex As Exception
            Exceptions.LogException(ex)
            LoggingController.LogMessage(portalId, ex, SimpleLogger.Level.ERROR, "File Storage Failed for file {0} in bucket {1}", postedFile.FileName, s3Config.BucketName)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verify the integrity of the file stored in a location
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>This function should return the reason why the file integrity is bad</remarks>
    Public Overrides Function VerifyFileLocation(ByVal portalId As Integer, ByVal location As String) As String
        ' Not totally implemented or tested, so nothing happens for now.
        Return "Not Implemented"
    End Function


    ''' <summary>
    ''' Removes the file from storage.
    ''' </summary>
    ''' <param name="portalId">The portal Id</param>
    ''' <param name="fileKey">The file Key</param>
    ''' <remarks></remarks>
    Protected Overrides Sub DeleteFile(ByVal portalId As Integer, ByVal fileKey As String)
        Try
            Dim ba As New BucketAccess(fileKey)

            Dim s3Request As New DeleteObjectRequest() With {.BucketName = ba.BucketName, .Key = ba.FileKey}

            GetService(portalId).DeleteObject(s3Request)
        Catch ex As Exception
            Exceptions.LogException(ex)
            Dim s3Config = ProviderSettings.GetProviderSettings(portalId)
            LoggingController.LogMessage(portalId, ex, SimpleLogger.Level.ERROR, "File Delete Failed for file {0} in bucket {1}", fileKey, s3Config.BucketName)
        End Try

    End Sub

    ''' <summary>
    ''' Performs any schedule cleanup functions
    ''' </summary>
    ''' <remarks>Inheriting classes should override this method if any cleanup needs to be performed (like removing temp files etc)</remarks>
    Public Overrides Sub ScheduledCleanup(ByVal portalId As Integer)

    End Sub


    ''' <summary>
    ''' Streams from RetrieveFile come straight from the S3 response, so seeking is not offered.
    ''' </summary>
    Public Overrides ReadOnly Property SupportSeeks As Boolean
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Determines if the storage provider supports a redirection mechanism
    ''' </summary>
    ''' <remarks>S3 has a redirection mechanism, so it is supported unless it is set to NONE</remarks>
    Public Overrides Function SupportsDirectLinks(ByVal portalId As Integer) As Boolean
        ' Any value other than exactly "NONE" counts as supported, including empty or unknown
        ' values, which RetrieveDirectLink turns into unsigned links.
        Return (ProviderSettings.GetProviderSettings(portalId).RedirectionMechanism <> "NONE")
    End Function

    ''' <summary>
    ''' Directlys the links.
    ''' </summary>
    ''' <param name="portalId">The portal Id</param>
    ''' <param name="fileKey">The file Key</param>
    ''' <returns>The URL of the direct link</returns>
    ''' <remarks></remarks>
    Public Overrides Function RetrieveDirectLink(ByVal portalId As Integer, ByVal fileKey As String, ByVal fileName As String, ByVal mimeType As String) As String
        Dim s3Config = ProviderSettings.GetProviderSettings(portalId)
        Dim redirectionMechanism As String = s3Config.RedirectionMechanism

        ' Matching is case-sensitive. Only "NONE" and "SECURE" are recognised, and every other
        ' value gets an unsigned URL.
        Select Case redirectionMechanism
            Case "NONE"
                ' An empty string means no direct link is available.
                Return ""
            Case "SECURE"
                Dim ba As New BucketAccess(fileKey)

                Dim responseOverrides As New ResponseHeaderOverrides
                ' The signed response-header overrides force a download with the given file name
                ' and MIME type, whatever metadata the stored object has.
                responseOverrides.ContentDisposition = "attachment; filename=""" & fileName.ToIso_8859_1 & """"
                responseOverrides.ContentType = mimeType

                ' The URL is valid for RedirectTimeout minutes; a setting of 10 gives a link that
                ' expires ten minutes after it is created. The bucket and the key come from the
                ' composite key, as in RetrieveFile.
                Dim s3Request As New GetPreSignedUrlRequest With {.BucketName = ba.BucketName, .Expires = Now.AddMinutes(s3Config.RedirectTimeout), .Key = ba.FileKey, .Protocol = If(Not s3Config.UseAmazon AndAlso s3Config.ServiceUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase), S3.Protocol.HTTP, S3.Protocol.HTTPS), .ResponseHeaderOverrides = responseOverrides, .Verb = S3.HttpVerb.GET}

                Return GetService(portalId).GetPreSignedURL(s3Request)
            Case Else
                ' UNSECURE
                Dim s3Domain As String = "s3.amazonaws.com"
                Dim ba As New BucketAccess(fileKey)
                Return String.Format("http://{1}.{0}/{2}", s3Domain, ba.BucketName, ba.FileKey)
        End Select

    End Function

    Private Class BucketAccess

        ' Public Properties
        Public BucketName As String = ""
        Public FileKey As String = ""

        ''' <summary>
        ''' A composite key is "bucket|key", split at the first pipe. Without a pipe, both fields
        ''' stay empty strings rather than Nothing.
        ''' </summary>
        Public Sub New(ByVal compositeFileKey As String)
            Dim index As Integer = compositeFileKey.IndexOf("|"c)
            If index >= 0 Then
                BucketName = Left(compositeFileKey, index)
                FileKey = Mid(compositeFileKey, index + 2)
            End If
        End Sub

    End Class

#Region "Scripthost interactions"

    ''' <summary>
    ''' One database entry of this provider: its id plus the bucket and key split from the stored
    ''' composite key.
    ''' </summary>
    Private Structure DmxItem
        Public EntryId As Integer
        Public Bucket As String
        Public Key As String
    End Structure

#End Region

    ''' <summary>
    ''' Gets or sets the ID of this instance of the provider.
    ''' </summary>
    Public Overrides Property ProviderID As Integer
        Get
            Return _providerId
        End Get
        Set(ByVal Value As Integer)
            _providerId = Value
        End Set
    End Property

    ''' <summary>
    ''' This name appears in the drop down box when user selects storage providers.
    ''' </summary>
    Public Overrides ReadOnly Property ProviderName As String
        Get
            Return "S3StorageProvider"
        End Get
    End Property

    Public Sub RunCode(ByRef portalSettings As PortalSettings, ByRef output As HttpResponse, parameters As NameValueCollection) Implements IRunScript.RunCode

        Dim portalId = portalSettings.PortalId
        Dim s3Config = ProviderSettings.GetProviderSettings(portalId)

        ' A request without a "Command" parameter fails here. "check" is the only command handled,
        ' and any other value does nothing.
        Dim command = parameters("Command").ToLower()

        Select Case command

            Case "check"
                UI.Utilities.WriteFeedbackFormat(output, 0, True, "<strong>Checking S3 stored files in portal {0}</strong>", portalSettings.PortalName)

                ' This returns before any temp file is created or any request is sent.
                If s3Config.AccessKeyId.Trim = "" Or s3Config.SecretAccessKey.Trim = "" Then
                    UI.Utilities.WriteSuccessError(output, False, "No S3 credentials stored for this portal. Check storage settings.")
                    Return
                End If

                Dim deleteOrphans As Boolean = False
                parameters.ReadValue("deleteorphans", deleteOrphans)

                If deleteOrphans Then
                    UI.Utilities.WriteFeedbackFormat(output, 0, True, "<strong>Deleting orphaned files in S3</strong>")
                End If

                ' The bucket listing is written to a dated temp file in the scripts folder, which
                ' is removed at the end of the check.
                Dim bucketListFile As String = Paths.GetMappedPath(Paths.PathTypes.Scripts) & "_temp_" & Format(Now, "yyyyMMdd") & "_bucketlist.config"
                ' The portal's client (GetService): Amazon's, or the S3-compatible endpoint of the settings.
                Dim service As S3.AmazonS3Client = GetService(portalId)

                UI.Utilities.WriteFeedbackFormat(output, 1, True, "Retrieving contents of bucket {0}", s3Config.BucketName)
                Dim allItems As New List(Of String)

                Dim pageCount = 0

                Using bucketListWriter As New StreamWriter(bucketListFile)

                    Dim request = New S3.Model.ListObjectsRequest() With {.BucketName = s3Config.BucketName}

                    ' ListObjects returns at most 1000 keys per call. While the response is
                    ' truncated, the next call continues from the marker.
                    Do
                        Dim response = service.ListObjects(request)

                        pageCount += 1
                        UI.Utilities.WriteFeedbackFormat(output, 1, True, "Retrieved set {0}", pageCount)

                        For Each s3File In response.S3Objects
                            bucketListWriter.WriteLine(s3File.Key)
                            allItems.Add(s3File.Key)
                        Next

                        If response.IsTruncated Then
                            request.Marker = response.NextMarker
                        Else
                            request = Nothing
                        End If
                    Loop While request IsNot Nothing
                End Using

                UI.Utilities.WriteFeedbackFormat(output, 1, True, "Found {0} items in bucket", allItems.Count)

                ' Get a list of all files in the db for this portal and this storageprovider
                UI.Utilities.WriteFeedbackFormat(output, 1, True, "Getting file list from portal {0}", portalSettings.PortalName)

                Dim allPortalItems As New List(Of DmxItem)

                Dim portalListFile As String = Paths.GetMappedPath(Paths.PathTypes.Scripts) & "_temp_" & Format(Now, "yyyyMMdd") & "_portallist.config"
                ' The database query is limited to entries stored with this provider, looked up by
                ' its lower-cased name.
                Dim providerId = ProvidersController.GetProviders(ProvidersController.ProviderType.StorageProvider).Item(Me.ProviderName.ToLower()).ProviderID
                Using portalListWriter As New StreamWriter(portalListFile)
                    Using dr As IDataReader = DataProvider.Instance().GetEntriesByPortal(portalSettings.PortalId, -1, True, -1, False, False, False, False, False, True, "", "WHERE e.StorageProviderId=" & providerId.ToString, "")
                        While dr.Read()
                            Dim entryId = CType(dr("EntryId"), Integer)
                            Dim fileKey = CType(dr("Entry"), String)

                            Dim ba As New BucketAccess(fileKey)

                            allPortalItems.Add(New DmxItem With {.Bucket = ba.BucketName, .Key = ba.FileKey, .EntryId = entryId})
                        End While
                    End Using
                End Using

                UI.Utilities.WriteFeedbackFormat(output, 1, True, "Found {0} items in portal", allPortalItems.Count)

                ' Finally the comparison
                UI.Utilities.WriteFeedbackLine(output, 1, "Comparing DMX to S3")

                'implemeted Key Enumeration and Paging according to 
                'https://docs.aws.amazon.com/AmazonS3/latest/userguide/ListingKeysUsingAPIs.html

                Dim foundInDMX As New List(Of String)

                For Each item In allPortalItems

                    ' Entries pointing at another bucket are neither compared nor added to
                    ' foundInDMX, since their keys cannot appear in this bucket's listing.
                    If Not item.Bucket = s3Config.BucketName Then
                        UI.Utilities.WriteFeedbackFormat(output, 1, True, "{0} (EntryId {1}) appears to be in another bucket ({2}) than the configured bucket for this portal. Skipping comparison.", item.Key, item.EntryId, item.Bucket)
                        Continue For
                    End If

                    ' Keys are compared exactly and case-sensitively, as S3 keys are.
                    If Not allItems.Contains(item.Key) Then
                        UI.Utilities.WriteFeedbackFormat(output, 1, True, "{0} (EntryId {1}) is missing from the bucket!", item.Key, item.EntryId)
                        ' FileKey could have been stored beforehand with one of the HttpServerUtility Encoding methods (dmx legacy)
                        ' So we check those one by one
                        Dim legacyKey As String
                        ' HttpServerUtility.UrlEncode Method is included here for legacy reasons, you should not be using this for S3 keys, as a slash / will not be encoded.
                        legacyKey = HttpUtility.UrlEncode(item.Key)
                        ' If the key has nothing to encode, the encoded form equals the key that
                        ' was just found missing, so this branch is skipped.
                        If allItems.Contains(legacyKey) Then

                            ' File keys stored by UploadController now use PathUtils.Instance.FormatFolderPath(directoryName) 
                            ' When they are uploaded. This fact is only matters for migrating extension to a different server and/or
                            ' turning on WebSiteVirtualRoot setting.
                            ' This code corrects FileKeys stored with HttpUtility.UrlEncode to match what PathUtils.Instance.FormatFolderPath(directoryName)
                            ' would have generated.

                            UI.Utilities.WriteFeedbackFormat(output, 1, False, "But it is stored as {0}. So we need to repair this.", legacyKey)
                            ' copy to folder name correct with PathUtils.Instance.FormatFolderPath(directoryName)
                            Dim cpReq As New CopyObjectRequest() With {.DestinationBucket = item.Bucket, .DestinationKey = item.Key, .SourceBucket = item.Bucket, .SourceKey = legacyKey}
                            ' The old object is deleted only after the copy succeeds, so a failed
                            ' copy leaves it in place.
                            Try
                                service.CopyObject(cpReq)
                                ' delete old version
                                Dim delReq As New DeleteObjectRequest() With {.BucketName = item.Bucket, .Key = legacyKey}
                                service.DeleteObject(delReq)
                                UI.Utilities.WriteSuccessError(output, True)
                            Catch ex As Exception
                                UI.Utilities.WriteSuccessError(output, False)
                                UI.Utilities.WriteFeedback(output, 1, ex)
                                foundInDMX.Add(legacyKey)
                            End Try
                        End If


                        ' Both the encoded and the decoded form are tried for the same entry, so
                        ' either legacy form is repaired.
                        legacyKey = HttpUtility.UrlDecode(item.Key)
                        If allItems.Contains(legacyKey) Then

                            ' For version of PacMan Hotfix v9.66 (which we had to revert on Jan 4. 2022)
                            ' FileKeys that were stored with PathUtils.Instance.FormatFolderPath(directoryName) 
                            ' could have been changed to HttpUtility.UrlDecode() when the hotfix was applied.
                            ' This fact is only matters for downgrade/migrating extension to a different server with
                            ' turning on WebSiteVirtualRoot setting. Therefore all non-ascii keys should be encoded with HttpUtility.UrlEncode.
                            ' Long story extra short: once you applied hotfix v9.66, you should no longer downgrade AND re-apply it!

                            UI.Utilities.WriteFeedbackFormat(output, 1, False, "But it is stored as {0}. So we need to repair this.", legacyKey)
                            ' copy to folder name correct with PathUtils.Instance.FormatFolderPath(directoryName)
                            Dim cpReq As New CopyObjectRequest() With {.DestinationBucket = item.Bucket, .DestinationKey = item.Key, .SourceBucket = item.Bucket, .SourceKey = legacyKey}
                            Try
                                service.CopyObject(cpReq)
                                ' delete old version
                                Dim delReq As New DeleteObjectRequest() With {.BucketName = item.Bucket, .Key = legacyKey}
                                service.DeleteObject(delReq)
                                UI.Utilities.WriteSuccessError(output, True)
                            Catch ex As Exception
                                UI.Utilities.WriteSuccessError(output, False)
                                UI.Utilities.WriteFeedback(output, 1, ex)
                                foundInDMX.Add(legacyKey)
                            End Try
                        End If


                    Else
                        ' Keys found as stored are recorded as known, as is an old key whose
                        ' repair failed above. The listing was taken before any repair, so a
                        ' repaired copy is not in allItems and cannot be deleted as an orphan. The
                        ' old key it lists was already deleted by the repair.
                        foundInDMX.Add(item.Key)
                    End If

                Next

                UI.Utilities.WriteFeedbackLine(output, 1, "Finished comparing DMX to S3")

                If deleteOrphans Then

                    UI.Utilities.WriteFeedbackLine(output, 1, "Checking for S3 orphans")
                    'send remaining s3 items as orphans
                    For Each item In allItems
                        ' Every listed key without a matching entry of this provider in this
                        ' portal is deleted. That includes files of other portals or applications
                        ' that share the bucket.
                        If Not foundInDMX.Contains(item) Then
                            UI.Utilities.WriteFeedbackFormat(output, 1, False, "Item {0} has no entry in DMX. Deleting: ", item)
                            Try
                                Dim request = New DeleteObjectRequest() With {.BucketName = s3Config.BucketName, .Key = item}
                                service.DeleteObject(request)
                                UI.Utilities.WriteSuccessError(output, True)
                            Catch ex As Exception
                                UI.Utilities.WriteSuccessError(output, False, ex.Message)
                            End Try
                        End If
                    Next

                Else

                    ' The link repeats the current request with "&DeleteOrphans=True" appended,
                    ' which assumes the URL already carries a query string. The href is
                    ' attribute-encoded.
                    output.Write("<br><br><strong>Click here to <a href='" & HttpUtility.HtmlAttributeEncode(HttpContext.Current.Request.Url.PathAndQuery & "&DeleteOrphans=True") & "'>delete any orphans from S3</a>. Note you cannot undo this operation! Do not do this if this bucket is shared with another portal or is used for other purposes!!</strong><br><br>")
                End If

                ' The temp files are removed only when the check reaches this point.
                If File.Exists(bucketListFile) Then
                    File.Delete(bucketListFile)
                End If
                If File.Exists(portalListFile) Then
                    File.Delete(portalListFile)
                End If

        End Select

    End Sub

End Class
End Namespace
