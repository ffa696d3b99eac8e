' Presents a DMX file entry as a WebDAV resource. SaveFromStream uploads content and is gated by
' EditResponse; WriteToStream sends the stored file and is gated by CanView. Size and MIME type
' come from the entry itself. A false result from the EntriesController upload or download call
' becomes Conflict, and exceptions become ExceptionResponse.
Imports System
Imports System.IO
Imports System.Web.WebDAV
Imports System.Web.WebDAV.Server
Imports System.Web.WebDAV.Server.Response
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Framework

Namespace Welnovel.DNN.Modules.DMX.WebDAV

    Class DavResourceItem
        Inherits DavItem
        Implements IResource

#Region " Constructor "

        Friend Sub New(ByVal Entry As EntryInfo, ByVal Parent As DavItem)
            MyBase.New(Entry, Parent)
        End Sub

#End Region

        Public Function SaveFromStream(ByVal stream As Stream, ByVal contentType As String) As WebDAVResponse Implements IResource.SaveFromStream

            Dim response As WebDAVResponse = EditResponse()
            If response Is Nothing Then
                Try
                    ' An empty body returns OK without uploading, so the stored content and any
                    ' deleted state stay as they were. A stream that cannot report its Length
                    ' throws, and the Catch turns that into ExceptionResponse.
                    If stream.Length = 0 Then
                        response = New OkResponse
                    Else
                        If EntriesController.UploadEntry(Entry, UserId, stream, Entry.OriginalFileName) Then
                            ' After a successful upload into a deleted entry, Delete(False) is
                            ' called and the change is logged as "Undelete".
                            If Entry.Deleted Then
                                Entry.Delete(False)
                                Services.Logging.LoggingController.Log(PortalId, Entry.EntryId, UserId, "Undelete")
                            End If
                            response = New OkResponse
                        Else
                            response = New ConflictResponse
                        End If
                    End If
                Catch ex As Exception
                    response = ExceptionResponse(ex)
                End Try
            End If
            Return response

        End Function

#Region " IResource Interface "

        Public ReadOnly Property ContentLength() As Long Implements IResource.ContentLength
            Get
                Return Entry.FileSize
            End Get
        End Property

        Public ReadOnly Property ContentType() As String Implements IResource.ContentType
            Get
                Return MimeType(Entry.EntryType)
            End Get
        End Property

        Public Function WriteToStream(ByVal output As Stream, ByVal startIndex As Long, ByVal maxCount As Long) As WebDAVResponse Implements IResource.WriteToStream
            Dim response As WebDAVResponse
            If Not CanView Then
                response = New AccessDeniedResponse
            Else
                Try
                    ' Sends the entry through DownloadEntry, which decides what is written to the
                    ' output.
                    If EntriesController.DownloadEntry(Entry, UserId, output) Then
                        response = New OkResponse
                    Else
                        response = New ConflictResponse
                    End If
                Catch ex As Exception
                    response = ExceptionResponse(ex)
                End Try
            End If
            Return response
        End Function

        ''' <summary>
        ''' Looks up the extension record for the entry type in this portal; an unknown type yields
        ''' an empty MIME type.
        ''' </summary>
        Private Function MimeType(entryType As String) As String
            Dim extension As ExtensionInfo = ExtensionController.GetExtension(entryType, PortalId)
            If extension IsNot Nothing Then
                Return extension.MimeType
            End If
            Return String.Empty
        End Function

#End Region

    End Class

End Namespace
