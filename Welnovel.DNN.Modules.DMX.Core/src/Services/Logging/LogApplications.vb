' Holds the names of the log application categories as Shared string fields. They are plain fields
' rather than constants, so any code can reassign them at run time.
Imports Welnovel.DNN.Modules.DMX.Data

Namespace Services.Logging

    Public Class LogApplications
        Public Shared DMX As String = "DMX"
        Public Shared SEARCH As String = "SEARCH"
        Public Shared NOTIFICATION As String = "NOTIFICATION"
        Public Shared SQL As String = "SQL"
        Public Shared SYNC As String = "SYNC"
    End Class
End Namespace
