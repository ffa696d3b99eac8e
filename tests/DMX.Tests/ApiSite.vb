''' <summary>
''' The site the Web API tests call (HostSite): the module's routes the DNN stand-in's ServicesModule maps,
''' with the licence server's address (setting DMX_LicenseServer) at a port on this machine.
''' </summary>
Public Class ApiSite

    Public Shared ReadOnly LicenseServerPort As Integer = FreePort()
    Private Shared _site As HostSite

    Public Shared ReadOnly Property Site As HostSite
        Get
            SyncLock GetType(ApiSite)
                If _site Is Nothing Then
                    _site = HostSite.Start("ApiSite", appSettings:=New Dictionary(Of String, String) From {{"DMX_LicenseServer", "http://127.0.0.1:" & LicenseServerPort}})
                End If
                Return _site
            End SyncLock
        End Get
    End Property

    Friend Shared Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

End Class
