Namespace Services.Logging
''' <summary>
''' Operation names passed to LoggingController.Log. A constant's name does not always match its
''' value: UnDelete holds "Undelete".
''' </summary>
Public Class LogTypes
    ''' <summary>
    ''' Each value goes unchanged as the Operation argument of LoggingController.Log, which hands it
    ''' to the logging provider and also to the audit email. Editing a value therefore changes what
    ''' both of them receive.
    ''' </summary>
    Public Const Add As String = "Add"
    Public Const Edit As String = "Edit"
    Public Const Download As String = "Download"
    Public Const Delete As String = "Delete"
    Public Const HardDelete As String = "HardDelete"
    Public Const UnDelete As String = "Undelete"
    Public Const Approve As String = "Approve"
    Public Const Move As String = "Move"
    Public Const Import As String = "Import"
    Public Const Subscribe As String = "Subscribe"
    Public Const Unsubscribe As String = "Unsubscribe"
    Public Const Lock As String = "Lock"
    Public Const Unlock As String = "Unlock"
    Public Const MailMe As String = "MailMe"
    Public Const Synchronize As String = "Synchronize"
    Public Const SyncIn As String = "SyncIn"
    Public Const SyncOut As String = "SyncOut"
    ''' <summary>
    ''' Mailing and receiving each have separate document and link values, so each of these pairs
    ''' records two distinct operations.
    ''' </summary>
    Public Const MailDoc As String = "MailDoc"
    Public Const MailLink As String = "MailLink"
    Public Const ReceiveDoc As String = "ReceiveDoc"
    Public Const ReceiveLink As String = "ReceiveLink"
End Class
End Namespace
