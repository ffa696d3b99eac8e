' Stores files as rows of a varbinary table in the DNN database and streams them back. Writing
' goes through SqlStreamWriter, which inserts a row for the first block of bytes and appends each
' later block with an UPDATE. All of those commands run inside one transaction opened and
' committed by the StoreFile overloads. Reading goes through SqlStreamReader, which pulls bytes
' from a sequential-access SqlDataReader and owns that reader and its connection. Table and
' procedure names are prefixed with the database owner and object qualifier read in the provider's
' constructor, and each stored file is identified by its integer BlobId in string form.
Imports System.IO
Imports System.Web
Imports Welnovel.DNN.Modules.DMX.Common
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Framework.Providers
Imports DotNetNuke.Services.Localization
Imports System.Data.SqlClient
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports ComponentArt.Web.UI
Imports Microsoft.ApplicationBlocks.Data

Namespace Services.Storage.SqlStorageProvider

    ''' <summary>
    ''' A write-only stream that turns the bytes it receives into one row of DMX_Repository. The
    ''' first block creates the row and later blocks are appended to it. Callers must set
    ''' InsertCommand, UpdateCommand and PortalId before writing. The commands carry the connection
    ''' and transaction, so the writer never opens, commits or closes anything itself.
    ''' </summary>
    Public Class SqlStreamWriter
        Inherits Stream

#Region "Properties"

        Public Property InsertCommand As SqlCommand

        Public Property UpdateCommand As SqlCommand

        ''' <summary>
        ''' Stays -1 until the first block has been inserted, so a caller that still sees -1 after
        ''' writing knows no Write call happened.
        ''' </summary>
        Public Property NewId As Integer = -1

        Public Property PortalId As Integer = -1

#End Region

#Region "Overrides"

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub Flush()
            'Do nothing
        End Sub


        Public Overrides ReadOnly Property Length() As Long
            Get
                Throw New NotImplementedException
            End Get
        End Property

        ''' <summary>
        ''' Counts the bytes passed to Write rather than marking a seek location; setting it back to
        ''' 0 would make the next Write insert a new row.
        ''' </summary>
        Private _Position As Long
        Public Overrides Property Position() As Long
            Get
                Return _Position
            End Get
            Set(ByVal value As Long)
                _Position = value
            End Set
        End Property

        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            Throw New NotImplementedException
        End Function

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
            Throw New NotImplementedException
        End Function

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Each call becomes one database round trip. For example, a first call with 8040 bytes
        ''' inserts a row and sets NewId, say to 17; a second call with 500 bytes runs the UPDATE
        ''' for BlobId 17 and leaves Position at 8540.
        ''' </summary>
        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            Dim bytes() As Byte = buffer

            ' The parameter value takes a whole array, so a partial slice is copied out; for
            ' instance, offset 0 and count 100 of an 8040-byte buffer becomes a new 100-byte
            ' array.
            If offset <> 0 OrElse count <> buffer.Length Then
                bytes = New Byte(count - 1) {}
                System.Array.Copy(buffer, offset, bytes, 0, count)
            End If

            ' Position 0 marks the first block. If InsertCommand is not set, the first block goes
            ' to UpdateCommand with NewId still -1.
            If Position = 0 AndAlso Not InsertCommand Is Nothing Then
                InsertCommand.Parameters("@data").Value = bytes
                InsertCommand.Parameters("@PortalId").Value = PortalId
                ' ExecuteScalar returns the SCOPE_IDENTITY value of the inserted row, which every
                ' later UPDATE targets.
                NewId = CInt(InsertCommand.ExecuteScalar())
            Else
                UpdateCommand.Parameters("@BlobId").Value = NewId
                UpdateCommand.Parameters("@data").Value = bytes
                ' In SQL Server, .write with a NULL offset appends @data to the end of the
                ' existing value.
                UpdateCommand.ExecuteNonQuery()
            End If
            Position += count
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' A forward-only read stream over one varbinary column of the current row of a SqlDataReader.
    ''' It takes ownership of the reader and disposes it when the stream is disposed.
    ''' </summary>
    Public Class SqlStreamReader
        Inherits Stream

        Private reader As SqlDataReader
        Private columnIndex As Integer

        Public Sub New(ByVal reader As SqlDataReader, ByVal columnIndex As Integer)
            Me.reader = reader
            Me.columnIndex = columnIndex
        End Sub

        ''' <summary>
        ''' Byte offset within the column for the next GetBytes call; it only moves forward, which
        ''' sequential access requires.
        ''' </summary>
        Private m_position As Long

        Public Overrides Property Position() As Long
            Get
                Return m_position
            End Get
            Set(ByVal value As Long)
                Throw New NotImplementedException
            End Set
        End Property

        ''' <summary>
        ''' GetBytes copies up to count bytes from the column, starting at m_position, into buffer
        ''' at offset and returns how many it copied. At the end of the value it returns 0, which
        ''' signals end of stream. For example, a 10000-byte blob read with count 8040 gives 8040,
        ''' then 1960, then 0.
        ''' </summary>
        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            ' Returns bytes read

            Dim bytesRead As Long = reader.GetBytes(columnIndex, m_position, buffer, offset, count)
            m_position += bytesRead

            Return CInt(bytesRead)
        End Function

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub Flush()
            Throw New NotImplementedException
        End Sub

        Public Overrides ReadOnly Property Length() As Long
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
            Throw New NotImplementedException
        End Function

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotImplementedException
        End Sub

        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Disposing the reader also closes its connection when it was opened with
        ''' CommandBehavior.CloseConnection, as RetrieveFile does; clearing reader makes a second
        ''' Dispose do nothing.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso Not reader Is Nothing Then
                reader.Dispose()
                reader = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' The constructor ignores the portal id and UpdateSettings does no work, so saving through
    ''' Settings stores nothing.
    ''' </summary>
    Public Class ProviderSettings

        Public Sub New(ByVal PortalId As Integer)

        End Sub

        Public Sub UpdateSettings()

        End Sub

    End Class

    ''' <summary>
    ''' Module settings control for this provider; it creates a ProviderSettings for the current
    ''' portal on Init and forwards saves to it.
    ''' </summary>
    Public Class Settings
        Inherits ModuleSettingsBase

#Region "Base Method Implementations"

        Private _settings As ProviderSettings

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Page_Init runs when the control is initialized
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            _settings = New ProviderSettings(PortalId)
            ' Resources are looked up in a file named Settings, in the local resource directory
            ' beneath the control's own folder.
            LocalResourceFile = TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/Settings"
        End Sub

        Public Overrides Sub LoadSettings()

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' UpdateSettings saves the modified settings to the Database
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Overrides Sub UpdateSettings()
            _settings.UpdateSettings()
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Storage provider that keeps each file as one row in the DMX_Repository table of the DNN
    ''' database, using the connection and naming settings of the configured SqlDataProvider. File
    ''' keys are the row's BlobId as a string.
    ''' </summary>
    Public Class SqlStorageProvider
        Inherits StorageProvider

#Region "Constructors"
        ''' <summary>
        ''' Prefers the connection string from the DNN config and falls back to the provider's
        ''' connectionString attribute when that is empty. Any failure here is rethrown, wrapped in
        ''' an exception saying the SqlDataProvider is required.
        ''' </summary>
        Public Sub New()
            Try
                Dim objProvider As Provider = CType(ProviderConfiguration.GetProviderConfiguration("data").Providers("SqlDataProvider"), Provider)
                _connectionString = DotNetNuke.Common.Utilities.Config.GetConnectionString()
                If _connectionString = "" Then
                    _connectionString = objProvider.Attributes("connectionString")
                End If
                _providerPath = objProvider.Attributes("providerPath")
                _objectQualifier = objProvider.Attributes("objectQualifier")
                ' A trailing underscore is added when missing so the qualifier can be prefixed
                ' directly to object names; "dnn" becomes "dnn_", giving dnn_DMX_Repository.
                If _objectQualifier <> "" And _objectQualifier.EndsWith("_") = False Then
                    _objectQualifier += "_"
                End If
                _databaseOwner = objProvider.Attributes("databaseOwner")
                ' A trailing dot is added in the same way, so owner "dbo" with qualifier "dnn_"
                ' yields dbo.dnn_DMX_Repository.
                If _databaseOwner <> "" And _databaseOwner.EndsWith(".") = False Then
                    _databaseOwner += "."
                End If
            Catch ex As Exception
                Throw New Exception("You must use the SqlDataProvider in DNN to use this storage provider", ex)
            End Try
        End Sub
#End Region

#Region "Constants"
        Const ProviderType As String = "dmxstorage"
#End Region

#Region "Private Members"
        Private _connectionString As String
        Private _providerPath As String
        Private _objectQualifier As String
        Private _databaseOwner As String
        ''' <summary>
        ''' Stays -1 until the host assigns ProviderID.
        ''' </summary>
        Private _providerId As Integer = -1
#End Region

        Public ReadOnly Property ConnectionString As String
            Get
                Return _connectionString
            End Get
        End Property

        Public ReadOnly Property ProviderPath As String
            Get
                Return _providerPath
            End Get
        End Property

        Public ReadOnly Property ObjectQualifier As String
            Get
                Return _objectQualifier
            End Get
        End Property

        Public ReadOnly Property DatabaseOwner As String
            Get
                Return _databaseOwner
            End Get
        End Property

        ''' <summary>
        ''' Returns a connection that is already open; the caller owns it and must dispose it,
        ''' either directly or through a reader opened with CloseConnection.
        ''' </summary>
        Private Function GetConnection() As SqlConnection

            Dim builder As New SqlConnectionStringBuilder(ConnectionString)
            builder.Pooling = True
            Dim conn As New SqlConnection(builder.ConnectionString)
            conn.Open()
            Return conn

        End Function

#Region "Overrides"

        ''' <summary>
        ''' Returns a stream over the stored bytes, or Nothing when no row matches both the portal
        ''' and the BlobId, so a key from another portal is not found. The returned stream owns the
        ''' open connection, and the caller must dispose it.
        ''' </summary>
        Public Overrides Function RetrieveFile(ByVal portalId As Integer, ByVal fileKey As String) As Stream

            Dim conn As SqlConnection = GetConnection()
            Try
                Dim cmd As SqlCommand = New SqlCommand( _
                    String.Format("SELECT [Blob] FROM {0}{1}DMX_Repository WHERE PortalId=@PortalId AND BlobId=@BlobId", _
                    DatabaseOwner, ObjectQualifier), conn)

                Dim portalIdParam As New SqlParameter("PortalId", SqlDbType.Int, -1)
                portalIdParam.Value = portalId
                cmd.Parameters.Add(portalIdParam)

                Dim blobIdParam As New SqlParameter("BlobId", SqlDbType.Int, -1)
                ' A non-numeric key throws here; the Finally block still disposes the connection,
                ' and the exception reaches the caller.
                blobIdParam.Value = Integer.Parse(fileKey)
                cmd.Parameters.Add(blobIdParam)

                ' SequentialAccess lets the blob be read in chunks without loading it whole, and
                ' CloseConnection ties the connection's lifetime to the reader.
                Dim reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess Or CommandBehavior.CloseConnection)
                If reader.Read Then
                    Dim streamReader As New SqlStreamReader(reader, 0)
                    ' Clearing conn keeps the Finally block from closing the connection that the
                    ' returned reader still needs.
                    conn = Nothing
                    Return streamReader
                Else
                    reader.Dispose()
                    ' Disposing the reader already closed the connection through CloseConnection,
                    ' so conn is cleared to skip a second dispose.
                    conn = Nothing
                    Return Nothing
                End If

            Finally
                If Not conn Is Nothing Then conn.Dispose()
            End Try

        End Function

        Public Overrides Function CopyFile(ByVal portalId As Integer, ByVal fileKey As String) As String
            Return "Not Implemented"
        End Function

        ''' <summary>
        ''' Sets target by reference and returns the same value, so an assignment can be used inside
        ''' an expression.
        ''' </summary>
        Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
            target = value
            Return value
        End Function

        ''' <summary>
        ''' All three StoreFile overloads share one flow. Open a connection and transaction, pipe
        ''' the source through a BufferedStream into a SqlStreamWriter that inserts and then
        ''' appends, and commit. Then read DATALENGTH of the stored blob and compare it with the
        ''' expected length. The BlobId is returned as a string, or an empty string when any step
        ''' throws, nothing was written, or the lengths differ.
        ''' </summary>
        Protected Overrides Function StoreFile(ByVal portalId As Integer, ByVal file As Stream, _
                                               ByVal originalFilename As String) As String

            ' For a stream that cannot seek, streamLen stays -1 until the copy, and is then set to
            ' the number of bytes written.
            Dim streamLen As Long = -1
            Dim copyLen As Long = 0
            ' A seekable source is copied from its beginning whatever its current position, and
            ' its Length gives the expected size up front.
            If file.CanSeek Then
                If file.Position <> 0 Then
                    file.Seek(0, SeekOrigin.Begin)
                End If
                streamLen = file.Length
            End If

            Dim blobId As Integer = -1

            Try
                Using conn As SqlConnection = GetConnection()

                    Using trans As SqlTransaction = conn.BeginTransaction()

                        Dim insertCommand As New SqlCommand( _
                            String.Format("INSERT INTO {0}{1}DMX_Repository ([Blob], [PortalId]) values (@data, @PortalId); select SCOPE_IDENTITY();", _
                                          DatabaseOwner, ObjectQualifier), conn, trans)
                        insertCommand.Parameters.Add("@data", SqlDbType.VarBinary, -1)
                        insertCommand.Parameters.Add("@PortalId", SqlDbType.Int, portalId)


                        Dim updateCommand As New SqlCommand( _
                            String.Format("UPDATE {0}{1}DMX_Repository SET Blob.write (@data, NULL, NULL) WHERE BlobId=@BlobId;", _
                                          DatabaseOwner, ObjectQualifier), conn, trans)
                        updateCommand.Parameters.Add("@data", SqlDbType.VarBinary, -1)
                        updateCommand.Parameters.Add("@BlobId", SqlDbType.Int, 256)

                        Using writer As New SqlStreamWriter With {.InsertCommand = insertCommand,
                                                                  .UpdateCommand = updateCommand,
                                                                  .PortalId = portalId}
                            ' The 8040-byte buffer gathers the source's writes into blocks, so
                            ' each insert or update carries a block rather than many small
                            ' fragments.
                            Using bstream As Stream = New BufferedStream(writer, 8040) 'this is the most efficient size for writing to sql server
                                Globals.CopyBigStream(file, bstream, 8040)
                            End Using
                            ' The BufferedStream must be disposed first: that flushes its last
                            ' partial block into the writer, so NewId and Position are read only
                            ' after every byte has reached the database.
                            blobId = writer.NewId
                            ' For a non-seekable source, the expected length is the count of bytes
                            ' the writer received, so the later check compares the database length
                            ' with what was sent.
                            If streamLen = -1 Then
                                streamLen = writer.Position
                            End If
                        End Using

                        ' Commit happens only after the writer finishes; if copying throws, the
                        ' Using block disposes the uncommitted transaction and the Catch below
                        ' turns the result into an empty string.
                        trans.Commit()

                    End Using

                    ' Runs after the commit, on the same connection but outside the transaction,
                    ' and asks the database how many bytes the stored blob holds.
                    Dim getLenCmd As New SqlCommand( _
                        String.Format("SELECT DATALENGTH([Blob]) FROM {0}{1}DMX_Repository WHERE PortalId=@PortalId AND BlobId=@BlobId", _
                        DatabaseOwner, ObjectQualifier), conn)

                    Dim portalIdParam As New SqlParameter("PortalId", SqlDbType.Int, -1)
                    portalIdParam.Value = portalId
                    getLenCmd.Parameters.Add(portalIdParam)

                    Dim blobIdParam As New SqlParameter("BlobId", SqlDbType.Int, -1)
                    blobIdParam.Value = blobId
                    getLenCmd.Parameters.Add(blobIdParam)

                    ' Example: a 20000-byte source stored in blocks of 8040, 8040 and 3920 gives
                    ' DATALENGTH 20000, which matches streamLen, so the BlobId is returned.
                    copyLen = CType(getLenCmd.ExecuteScalar(), Long)

                End Using
            Catch ex As Exception
                ' Any failure, whether in the insert, an update, the commit or the length query,
                ' is reported as blobId -1.
                blobId = -1
            End Try

            ' When the writer never received a Write call, blobId is still -1 here, so that case
            ' also returns an empty string.
            If blobId = -1 Or copyLen <> streamLen Then
                Return ""
            End If
            Return blobId.ToString()

        End Function

        Protected Overrides Function StoreFile(ByVal portalId As Integer, ByVal filePath As String, _
                                               ByVal originalFilename As String, ByVal moveFile As Boolean) As String

            ' The expected length is taken from the file on disk before it is read. This line is
            ' outside the Try, so a missing file throws to the caller instead of producing an
            ' empty result.
            Dim streamLen As Long = New FileInfo(filePath).Length
            Dim copyLen As Long = 0

            Dim blobId As Integer = -1

            Try
                Using conn As SqlConnection = GetConnection()

                    Using trans As SqlTransaction = conn.BeginTransaction()

                        Dim insertCommand As New SqlCommand( _
                            String.Format("INSERT INTO {0}{1}DMX_Repository ([Blob], [PortalId]) values (@data, @PortalId); select SCOPE_IDENTITY();", _
                                          DatabaseOwner, ObjectQualifier), conn, trans)
                        insertCommand.Parameters.Add("@data", SqlDbType.VarBinary, -1)
                        insertCommand.Parameters.Add("@PortalId", SqlDbType.Int, portalId)


                        Dim updateCommand As New SqlCommand( _
                            String.Format("UPDATE {0}{1}DMX_Repository SET Blob.write (@data, NULL, NULL) WHERE BlobId=@BlobId;", _
                                          DatabaseOwner, ObjectQualifier), conn, trans)
                        updateCommand.Parameters.Add("@data", SqlDbType.VarBinary, -1)
                        updateCommand.Parameters.Add("@BlobId", SqlDbType.Int, 256)

                        Using writer As New SqlStreamWriter With {.InsertCommand = insertCommand,
                                                                  .UpdateCommand = updateCommand,
                                                                  .PortalId = portalId}
                            Using bstream As Stream = New BufferedStream(writer, 8040)
                                ' The file is opened inside the buffered stream's Using block, so
                                ' it is closed and the last block flushed before NewId is read.
                                Using file As FileStream = System.IO.File.OpenRead(filePath)
                                    Globals.CopyBigStream(file, bstream, 8040)
                                End Using
                            End Using
                            blobId = writer.NewId
                        End Using

                        trans.Commit()

                    End Using

                    Dim getLenCmd As New SqlCommand( _
                            String.Format("SELECT DATALENGTH([Blob]) FROM {0}{1}DMX_Repository WHERE PortalId=@PortalId AND BlobId=@BlobId", _
                            DatabaseOwner, ObjectQualifier), conn)

                    Dim portalIdParam As New SqlParameter("PortalId", SqlDbType.Int, -1)
                    portalIdParam.Value = portalId
                    getLenCmd.Parameters.Add(portalIdParam)

                    Dim blobIdParam As New SqlParameter("BlobId", SqlDbType.Int, -1)
                    blobIdParam.Value = blobId
                    getLenCmd.Parameters.Add(blobIdParam)

                    copyLen = CType(getLenCmd.ExecuteScalar(), Long)

                End Using
            Catch ex As Exception
                ' As in the stream overload, any failure in the database steps becomes an empty
                ' result rather than an exception.
                blobId = -1
            End Try

            If blobId = -1 Or copyLen <> streamLen Then
                Return ""
            End If
            Return blobId.ToString()

        End Function


        ''' <summary>
        ''' Save the posted file to the provider location, using the unique id provided, and return the full path
        ''' </summary>
        ''' <param name="portalId">Portal id</param>
        ''' <param name="postedFile">File to save</param>
        ''' <returns>The id assigned by provider or empty string to prevent saving the file to the Users Web store</returns>
        ''' <remarks></remarks>
        Protected Overrides Function StoreFile(ByVal portalId As Integer, ByRef postedFile As HttpPostedFile) As String

            ' The expected length is the size declared for the upload, and InputStream is not
            ' rewound before copying, so the check compares that size with what the copy actually
            ' stored.
            Dim streamLen As Long = postedFile.ContentLength
            Dim copyLen As Long = 0

            Dim blobId As Integer = -1
            Try
                Using conn As SqlConnection = GetConnection()

                    Using trans As SqlTransaction = conn.BeginTransaction()

                        Dim insertCommand As New SqlCommand( _
                            String.Format("INSERT INTO {0}{1}DMX_Repository ([Blob], [PortalId]) values (@data, @PortalId); select SCOPE_IDENTITY();", _
                                          DatabaseOwner, ObjectQualifier), conn, trans)
                        insertCommand.Parameters.Add("@data", SqlDbType.VarBinary, -1)
                        insertCommand.Parameters.Add("@PortalId", SqlDbType.Int, portalId)


                        Dim updateCommand As New SqlCommand( _
                            String.Format("UPDATE {0}{1}DMX_Repository SET Blob.write (@data, NULL, NULL) WHERE BlobId=@BlobId;", _
                                          DatabaseOwner, ObjectQualifier), conn, trans)
                        updateCommand.Parameters.Add("@data", SqlDbType.VarBinary, -1)
                        updateCommand.Parameters.Add("@BlobId", SqlDbType.Int, 256)

                        Using writer As New SqlStreamWriter With {.InsertCommand = insertCommand,
                                                                  .UpdateCommand = updateCommand,
                                                                  .PortalId = portalId}
                            Using bstream As Stream = New BufferedStream(writer, 8040)
                                Globals.CopyBigStream(postedFile.InputStream, bstream, 8040)
                            End Using
                            blobId = writer.NewId
                        End Using

                        trans.Commit()

                    End Using

                    Dim getLenCmd As New SqlCommand( _
                            String.Format("SELECT DATALENGTH([Blob]) FROM {0}{1}DMX_Repository WHERE PortalId=@PortalId AND BlobId=@BlobId", _
                            DatabaseOwner, ObjectQualifier), conn)

                    Dim portalIdParam As New SqlParameter("PortalId", SqlDbType.Int, -1)
                    portalIdParam.Value = portalId
                    getLenCmd.Parameters.Add(portalIdParam)

                    Dim blobIdParam As New SqlParameter("BlobId", SqlDbType.Int, -1)
                    blobIdParam.Value = blobId
                    getLenCmd.Parameters.Add(blobIdParam)

                    copyLen = CType(getLenCmd.ExecuteScalar(), Long)

                End Using
            Catch ex As Exception
                blobId = -1
            End Try

            ' A failure, an empty upload or a size mismatch all return an empty string, which per
            ' the summary keeps the file out of the Users Web store.
            If blobId = -1 Or copyLen <> streamLen Then
                Return ""
            End If
            Return blobId.ToString()

        End Function

        ''' <summary>
        ''' Reports success for any portal and location, since storage here does not depend on a
        ''' file location.
        ''' </summary>
        Public Overrides Function VerifyFileLocation(portalId As Integer, location As String) As String
            Return "Success"
        End Function

        ''' <summary>
        ''' The stored procedure gets only the BlobId, not the portal id. A non-numeric key or any
        ''' database error is swallowed, so the caller is never told whether a row was removed.
        ''' </summary>
        Protected Overrides Sub DeleteFile(ByVal portalId As Integer, ByVal fileKey As String)
            Try
                Dim blobId As Integer = Integer.Parse(fileKey)
                SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner & ObjectQualifier & "DMX_DeleteFromRepository", blobId)
            Catch ex As Exception
            End Try
        End Sub

        Public Overrides Sub ScheduledCleanup(ByVal portalId As Integer)

        End Sub

        ''' <summary>
        ''' Matches SqlStreamReader, whose CanSeek is false and whose Seek throws.
        ''' </summary>
        Public Overrides ReadOnly Property SupportSeeks As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Files are served only as streams from RetrieveFile, and RetrieveDirectLink returns an
        ''' empty string for every key.
        ''' </summary>
        Public Overrides Function SupportsDirectLinks(ByVal portalId As Integer) As Boolean
            Return False
        End Function

        Public Overrides Function RetrieveDirectLink(ByVal portalId As Integer, ByVal fileKey As String, _
                                                     ByVal fileName As String, ByVal mimeType As String) As String
            Return ""
        End Function

        Public Overrides Property ProviderID() As Integer

            Get
                Return _providerId
            End Get
            Set(ByVal value As Integer)
                _providerId = value
            End Set
        End Property

        ''' <summary>
        ''' The name is fixed and does not depend on configuration.
        ''' </summary>
        Public Overrides ReadOnly Property ProviderName() As String

            Get
                Return "SqlStorageProvider"
            End Get

        End Property
#End Region

    End Class

End Namespace
