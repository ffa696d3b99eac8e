Imports System.Data.SqlClient
Imports DotNetNuke.Common.Utilities
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' The provider tests' own portals: a DNN portal row found by name, or added once (the schema's
''' trigger gives it the module's rows), so repeated runs reuse it.
''' </summary>
Friend Module ProviderTestPortal

    Public Function PortalIdOf(ByVal name As String) As Integer
        Dim found As Object = SqlHelper.ExecuteScalar(Config.GetConnectionString(), CommandType.Text,
            "SELECT PortalID FROM dbo.Portals WHERE PortalName = @name", New SqlParameter("@name", name))
        If found IsNot Nothing AndAlso Not IsDBNull(found) Then Return CInt(found)
        Return CInt(SqlHelper.ExecuteScalar(Config.GetConnectionString(), CommandType.Text,
            "INSERT INTO dbo.Portals (PortalName, HomeDirectory) VALUES (@name, @home) RETURNING PortalID",
            New SqlParameter("@name", name), New SqlParameter("@home", "Portals/" & name.Replace(" ", "") & "/")))
    End Function

End Module
