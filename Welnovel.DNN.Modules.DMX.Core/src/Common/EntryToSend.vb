' Decides which version of an entry a user may download and records the outcome in public fields
' for the caller. When a direct access key is given, it replaces the requested id. Unapproved or
' unpublished entries fall back to their approved or published version for users without approve
' or edit rights. ErrorCode stays -1 on success, becomes 404 when no entry is found, and becomes
' 401 when downloads are disabled or viewing is denied. With ParseOutputMethod set, it also fills
' MimeType, DownloadMethod and possibly RedirectUrl.
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.Services.Mail

Namespace Common
    Public Class EntryToSend
        Public MimeType As String = "", CanView As Boolean = False, CanApprove As Boolean = False, ErrorCode As Integer = -1, DownloadMethod As String = "", _
RedirectUrl As String = ""
        Public Entry As EntryInfo = Nothing
        Public Sub New(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal User As DMXUser, _
                       ByVal DirectAccessKey As String, ByVal ParseOutputMethod As Boolean, ByVal RequestedDownloadMethod As String)
            Dim directAccessGranted As Boolean = False
            If DirectAccessKey <> "" Then
                ' The key's result replaces EntryId even when it does not match, but only an id
                ' above -1 grants access regardless of view rights.
                EntryId = DirectAccessKeysController.DirectAccess(PortalId, DirectAccessKey)
                If EntryId > -1 Then directAccessGranted = True
            End If
            Entry = EntriesController.GetEntry(PortalId, EntryId)
            If Entry Is Nothing Then ErrorCode = 404 : Return
            If Not Entry.IsApproved AndAlso Not (Entry.CanApprove(User.UserID) Or User.IsSuperUser) Then
                Entry = EntriesController.GetApprovedEntry(PortalId, Entry.LastVersionId)
            End If
            If Entry IsNot Nothing AndAlso Not Entry.IsPublished AndAlso Not (Entry.CanEdit Or User.IsDocAdmin) Then
                Entry = EntriesController.GetPublishedAndApprovedEntry(PortalId, Entry.LastVersionId)
            End If
            If Entry Is Nothing Then ErrorCode = 404 : Return
            If ParseOutputMethod Then
                ' Without an extension, the type stays generic and DownloadMethod stays empty.
                MimeType = "application/octet-stream"
                If Not Entry.Extension Is Nothing Then
                    MimeType = Entry.Extension.MimeType
                    If RequestedDownloadMethod = "" Then
                        DownloadMethod = CStr(IIf(Entry.Extension.ViewByDefault, "inline", "attachment"))
                    Else
                        DownloadMethod = RequestedDownloadMethod
                    End If
                End If
                If Entry.Extension IsNot Nothing AndAlso Globals.GetAString(Entry.Extension.DownloadUrl) <> "" Then
                    If Entry.Extension.DownloadUrl.ToLower = "false" Then
                        ErrorCode = 401 : Return
                    ElseIf Not (Entry.Extension.DownloadUrl.ToLower.StartsWith("desktopmodules/welnovel/dmx/download.aspx") Or Entry.Extension.DownloadUrl.ToLower.StartsWith("desktopmodules/welnovel/dmx/api/entries/download")) Then
                        RedirectUrl = Entry.Extension.DownloadUrl
                        Return
                    End If
                End If
            End If
            CanView = Entry.CanView(User.UserID) Or User.IsSuperUser Or directAccessGranted
            If Not CanView Then ErrorCode = 401
        End Sub
    End Class
End Namespace
