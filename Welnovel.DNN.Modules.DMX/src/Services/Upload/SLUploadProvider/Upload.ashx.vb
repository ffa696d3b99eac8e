Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Security
Imports DotNetNuke.Security.Roles
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.UI
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.Business

Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Threading

Imports DotNetNuke.Services.FileSystem
Imports System.ComponentModel
Imports VB = Microsoft.VisualBasic

Namespace Services.Upload.SLUploadProvider

    ''' <summary>
    ''' Upload page control that reads the hidden field of uploaded files on postback. It turns each
    ''' entry into an Upload record in Uploads and sets EntryType from what was collected.
    ''' </summary>
    Public Class Upload
        Inherits Global.Welnovel.DNN.Modules.DMX.Services.Upload.UploadControl

        Protected WithEvents uploader As UploadControl
        Protected WithEvents hidUploadedFiles As TextBox

        Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init

            ' Builds the local resource path from this control's template directory and hands it
            ' to the child uploader so both read the same strings; it runs in Init so it is in
            ' place before Load.
            LocalResourceFile = TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/Upload"
            uploader.LocalResourceFile = LocalResourceFile

        End Sub
        Private Sub Page_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

            ' On the first request there are no files to collect, so the control only turns off
            ' multi-select when multiple uploads are not allowed.
            If Not IsPostBack Then
                If Not AllowMultiple Then
                    uploader.MultiSelect = False
                End If
                Return
            End If

            ' With no entries the method stops here, which also keeps Uploads(0) further down from
            ' being read on an empty list.
            If hidUploadedFiles.Text = "" Then Return
            ' Mid from position 2 drops the leading separator before splitting on "|", e.g.
            ' "|abc,report.pdf|def,photo.jpg" gives "abc,report.pdf" and "def,photo.jpg".
            Dim fileNames = Mid(hidUploadedFiles.Text, 2).Split("|"c)
            For Each fileName As String In fileNames
                Dim uploadInfo As New Global.Welnovel.DNN.Modules.DMX.Services.Upload.Upload()
                ' The text after the first comma is the original name: in "abc,report.pdf" IndexOf
                ' gives 3, and the 1-based Mid from 5 yields "report.pdf".
                uploadInfo.OriginalFilename = Mid(fileName, fileName.IndexOf(","c) + 2)
                ' The part before the comma is reduced to a bare file name and placed in the
                ' portal upload folder with ".resources" added, so "abc" becomes UploadMapPath &
                ' "abc.resources".
                uploadInfo.UploadedFile = Settings.PortalSettings.UploadMapPath & Path.GetFileName(Left(fileName, fileName.IndexOf(","c))) & ".resources"
                Uploads.Add(uploadInfo)
            Next
            ' Several files are filed under the generic "File" type, while a single file takes the
            ' type that GetFileType maps from its extension.
            If Uploads.Count > 1 Then
                EntryType = "File"
            Else
                EntryType = Global.Welnovel.DNN.Modules.DMX.Common.Globals.GetFileType(PortalId, Path.GetExtension(Uploads(0).OriginalFilename))
            End If
            ' Clearing the field stops a later postback from adding the same files again.
            hidUploadedFiles.Text = ""

        End Sub

        ''' <summary>
        ''' Return the ID for the next button control that the user should click when they are finished uploading.
        ''' </summary>
        Public ReadOnly Property NextButtonId As String
            Get
                ' Any exception from NextButtonClientId is swallowed, and the property returns an
                ' empty string instead.
                Try
                    Return NextButtonClientId
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property
    End Class

    ''' <summary>
    ''' IAsyncResult for an asynchronous HTTP call. It carries the context and state, and stays
    ''' incomplete until CompleteCall marks it done and runs the callback.
    ''' </summary>
    Public Class UploaderControl2AsyncResult
        Implements IAsyncResult
#Region "Private Members"
        Private _context As HttpContext
        Private _cb As AsyncCallback
        Private _state As Object
        Private _event As Threading.ManualResetEvent
        Private _completed As Boolean = False
        Private _lock As New Object()
#End Region

#Region "Constructor"
        Public Sub New(ByVal context As HttpContext, ByVal cb As AsyncCallback, ByVal state As Object)
            Me._context = context
            Me._cb = cb
            Me._state = state
        End Sub
#End Region

#Region "Implementation of IAsyncResult"
        Public ReadOnly Property AsyncState() As Object Implements IAsyncResult.AsyncState
            Get
                Return _state
            End Get
        End Property

        ''' <summary>
        ''' The wait handle is made lazily under the lock, starting in the IsCompleted state, so a
        ''' handle requested after completion is already signaled.
        ''' </summary>
        Public ReadOnly Property AsyncWaitHandle() As System.Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
            Get
                SyncLock _lock
                    If _event Is Nothing Then
                        _event = New Threading.ManualResetEvent(IsCompleted)
                    End If
                    Return _event
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property CompletedSynchronously() As Boolean Implements IAsyncResult.CompletedSynchronously
            Get
                ' Always False, because completion is reported only through CompleteCall.
                Return False
            End Get
        End Property

        Public ReadOnly Property IsCompleted() As Boolean Implements IAsyncResult.IsCompleted
            Get
                Return _completed
            End Get
        End Property
#End Region

        Public ReadOnly Property Context() As HttpContext
            Get
                Return _context
            End Get
        End Property

        ''' <summary>
        ''' Error slot that callers set and read; nothing in this class assigns it.
        ''' </summary>
        Private _Exception As Exception
        Public Property Exception As Exception
            Get
                Return _Exception
            End Get
            Set(value As Exception)
                _Exception = value
            End Set
        End Property

        ''' <summary>
        ''' The flag and the event are updated under the same lock as AsyncWaitHandle, so a handle
        ''' made at the same time either starts signaled or is Set here; the callback runs
        ''' afterwards, outside the lock, and sees IsCompleted as True.
        ''' </summary>
        Public Sub CompleteCall()
            SyncLock _lock
                _completed = True
                If _event IsNot Nothing Then
                    _event.[Set]()
                End If
            End SyncLock
            _cb(Me)
        End Sub

    End Class

End Namespace
