' Maps a WebDAV request path to a hierarchy item for the server engine. Root and dmxdav.axd paths
' answer OPTIONS and PROPFIND with a folder item and return Nothing for other methods. Otherwise a
' "path" query value overrides the request path, the portal subdirectory's dmxdav.axd maps to the
' same folder, and any other path is looked up as a DMX entry and wrapped by DavItem.Factory.
' Nothing means not found, including after any exception.
Imports System.Web
Imports System.Web.WebDAV.Server

Namespace Welnovel.DNN.Modules.DMX.WebDAV
Class DavEngine
    Inherits Engine

    Public Overrides Function GetHierarchyItem(ByVal path As String) As System.Web.WebDAV.Server.IHierarchyItem
        ' This method is called first in The Web Folders process.

        ' Return value:
        '   Receives the information about the item (file or folder).
        '   Return NULL if the item was not found.

        Dim result As String = String.Empty
        Try
            ' Trailing slashes are removed, so "/" becomes "" and "/dmxdav.axd/" matches the check
            ' below.
            path = path.TrimEnd("/"c)
            If path = "/" Or path = "" Then
                Select Case Context.Request.HttpMethod.ToUpper()
                    Case "OPTIONS", "PROPFIND"
                        result = ("Handling OPTIONS")
                        Return New DavFolderItem("")
                    Case Else
                        Return Nothing
                End Select

            End If

            If path.ToLower() = "/dmxdav.axd" Then
                Select Case Context.Request.HttpMethod.ToUpper()
                    Case "OPTIONS", "PROPFIND"
                        result = "Handling OPTIONS"
                        Return New DavFolderItem("dmxdav.axd")
                    Case Else
                        Return Nothing
                End Select
            End If

            If PortalSettings Is Nothing Then
                result = "No portal settings"
                Return Nothing
            End If
            ' The query value replaces the path as given, without the trailing-slash trim above.
            Dim davRoot As String = Context.Request.QueryString("path")
            If davRoot IsNot Nothing Then
                result = "from QueryString instead of " + path
                path = davRoot
            End If
            ' The comparison ignores case and outer slashes. For example, subdirectory "/dnn/"
            ' gives "dnn/dmxdav.axd", which a path "/dnn/dmxdav.axd" matches.
            If String.Compare(path.Trim("/"c), (Commons.GetSubdirectory() + "dmxdav.axd").Trim("/"c), True) = 0 Then
                result += " Root"
                Return New DavFolderItem("dmxdav.axd")
            End If

            Dim entry As Welnovel.DNN.Modules.DMX.Entities.Entries.EntryInfo
            ' If the lookup with the current user's id throws, it is retried with user id -1.
            Try
                entry = Welnovel.DNN.Modules.DMX.Entities.Entries.EntriesController.GetEntryByDavPath(PortalSettings.PortalId, DotNetNuke.Framework.ServiceLocator(Of DotNetNuke.Entities.Users.IUserController, DotNetNuke.Entities.Users.UserController).Instance.GetCurrentUserInfo().UserID, path)
            Catch ex As Exception
                entry = Welnovel.DNN.Modules.DMX.Entities.Entries.EntriesController.GetEntryByDavPath(PortalSettings.PortalId, -1, path)
            End Try
            If entry IsNot Nothing Then
                result &= " Returning " & entry.Title
                Return DavItem.Factory(entry, Nothing)
            End If

            result &= " Not found"
            Return Nothing
        Catch ex As Exception
            result = "Exception: " & ex.Message
            DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Both properties are read afresh from the current request on each access.
    ''' </summary>
    Friend ReadOnly Property Context() As HttpContext
        Get
            Return HttpContext.Current
        End Get
    End Property

    Friend ReadOnly Property PortalSettings() As DotNetNuke.Entities.Portals.PortalSettings
        Get
            Return DotNetNuke.Framework.ServiceLocator(Of DotNetNuke.Entities.Portals.IPortalController, DotNetNuke.Entities.Portals.PortalController).Instance.GetCurrentPortalSettings()
        End Get
    End Property
End Class
End Namespace
