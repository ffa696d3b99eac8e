' Keeps a per-portal list of selected entry ids in the ASP.NET session, under the key "ClipBoard"
' plus the portal id. GetClipBoard loads the list or builds an empty one. Add and Remove change
' the list in memory, and Save must then be called to write the object back into the session. Ids
' are kept as a comma-terminated string such as "5,7,", and ToXml turns that into a semicolon list
' for the entries controller. ModeCopy is only stored and returned here.
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports System.Web

Namespace Common

''' <summary>
''' Marked serializable so that session state which serializes its values can store the object.
''' </summary>
<Serializable()> _
Public Class ClipBoard
    Private _portalId As Integer = -1
    Private _entryIds As String = ""
    Private _modeCopy As Boolean = True

    Public Sub New(ByVal PortalId As Integer)
        _portalId = PortalId
    End Sub
    Public Sub New(ByVal PortalId As Integer, ByVal EntryIdList As String)
        _portalId = PortalId
        _entryIds = EntryIdList
    End Sub
    Public Shared Function GetClipBoard(ByVal PortalId As Integer) As ClipBoard
        Dim c As ClipBoard = Nothing
        Try
            ' A missing or wrongly typed session value is swallowed and treated as empty, and the
            ' new clipboard is not stored until Save runs.
            c = CType(HttpContext.Current.Session("ClipBoard" + PortalId.ToString), ClipBoard)
        Catch
        End Try
        If c Is Nothing Then c = New ClipBoard(PortalId)
        Return c
    End Function
    Public Sub Save()
        HttpContext.Current.Session("ClipBoard" + _portalId.ToString) = Me
    End Sub
    Public Function ToXml(ByVal UserId As Integer, ByVal Locale As String, ByVal IncludeFullPath As Boolean) As String
        If _entryIds.Length = 0 Then Return ""
        Return EntriesController.GetEntryListXml(_entryIds.Replace(",", ";"), _portalId, IncludeFullPath, UserId, Locale)
    End Function
    Public Sub Add(ByVal objects As String)
        ' Any parse failure is swallowed and leaves the list as it was, for example "1.5" or a
        ' number beyond Int32 range that still passes IsNumeric.
        Try
            If objects.Trim = "" Then Exit Sub
            ' This strips the "ent" prefixes and recurses, but the original text still falls
            ' through. For "ent5,ent7", the recursion adds 5 and 7, then the comma split adds them
            ' again, and the duplicate check ignores the repeats.
            If objects.IndexOf("ent") > -1 Then Add(objects.Replace("ent", ""))
            If IsNumeric(objects) AndAlso objects.IndexOf(",") = -1 Then
                Add(Int32.Parse(objects))
            ElseIf objects.IndexOf(",") > -1 Then
                For Each item In objects.Split(","c)
                    Add(item)
                Next
            ElseIf objects.IndexOf(";") > -1 Then
                For Each item In objects.Split(";"c)
                    Add(item)
                Next
            End If
        Catch
        End Try
    End Sub
    Public Sub Remove(ByVal objects As String)
        Try
            If objects.Trim = "" Then Exit Sub
            If objects.IndexOf("ent") > -1 Then Remove(objects.Replace("ent", ""))
            If IsNumeric(objects) AndAlso objects.IndexOf(",") = -1 Then
                Remove(Int32.Parse(objects))
            ElseIf objects.IndexOf(",") > -1 Then
                For Each item In objects.Split(","c)
                    Remove(item)
                Next
            ElseIf objects.IndexOf(";") > -1 Then
                For Each item In objects.Split(";"c)
                    Remove(item)
                Next
            End If
        Catch
        End Try
    End Sub
    Public Sub Add(ByVal objId As Integer)
        ' The leading comma lets the first id match too: with "5,7," stored, the test looks for
        ' ",7," in ",5,7,".
        If ("," + _entryIds).Contains("," + objId.ToString + ",") Then Exit Sub
        _entryIds += objId & ","
    End Sub
    Public Sub Remove(ByVal objId As Integer)
        Try
            ' Example: "5,7," becomes ",5,7,", removing 5 gives ",7,", and Mid from position 2
            ' yields "7,".
            _entryIds = Mid(("," + _entryIds).Replace("," & objId & ",", ","), 2)
        Catch
        End Try
    End Sub
    Public Sub Clear()
        _entryIds = ""
    End Sub
    Public Property EntryIds() As String
        Get
            Return _entryIds
        End Get
        Set(ByVal Value As String)
            _entryIds = Value
        End Set
    End Property
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return (_entryIds.Length = 0)
        End Get
    End Property
    Public Property ModeCopy() As Boolean
        Get
            Return _modeCopy
        End Get
        Set(ByVal Value As Boolean)
            _modeCopy = Value
        End Set
    End Property
End Class

End Namespace
