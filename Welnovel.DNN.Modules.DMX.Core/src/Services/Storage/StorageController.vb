Imports System.IO
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Entries

Namespace Services.Storage

    ''' <summary>Shortcuts to the storage providers for whole files.</summary>
    Public Class StorageController

        ''' <summary>The entry's file, read through the provider that stored it.</summary>
        Public Shared Function RetrieveFile(ByVal Entry As EntryInfo) As Stream
            Return StorageProvider.Instance(Entry.PortalId).RetrieveFile(Entry)
        End Function

        ''' <summary>Copies a stored file to fileName on disk (replacing it) and returns fileName.</summary>
        Public Shared Function WriteFileToDisk(ByVal PortalId As Integer, ByVal fileKey As String, ByVal ProviderId As Integer, ByVal fileName As String) As String
            Using source As Stream = StorageProvider.Instance(PortalId).RetrieveFile(PortalId, fileKey, ProviderId)
                Using target As New FileStream(fileName, FileMode.Create, FileAccess.Write)
                    Common.Globals.CopyBigStream(source, target)
                End Using
            End Using
            Return fileName
        End Function

        ''' <summary>The folder where deleted files of the portal are kept, ending with a separator.</summary>
        Public Shared Function GetGraveyardPath(ByVal PortalId As Integer) As String
            Return Paths.GetMappedPath(Paths.PathTypes.Graveyard, PortalId)
        End Function

    End Class

End Namespace
