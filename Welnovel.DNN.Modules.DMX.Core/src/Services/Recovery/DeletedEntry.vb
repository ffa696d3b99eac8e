' Reads the XML description of a hard-deleted entry and exposes its id, collection, type, content
' and deletion details; the constructor loads the file and fills the properties through GetValue.
Imports Welnovel.DNN.Modules.DMX.Common
Imports System.Xml

Namespace Services.Recovery
Public Class DeletedEntry

    Public Property EntryId As Integer = -1
    Public Property CollectionId As Integer = -1
    Public Property EntryType As String = ""
    Public Property Entry As String = ""
    Public Property Xml As XmlDocument
    Public Property GraveyardFile As String = ""
    Public Property Deleted As Date = Date.MinValue
    Public Property DeletedBy As String = ""

    Public Sub New(ByVal configFile As String)

        Xml = New XmlDocument()
        Xml.Load(configFile)

        ' A missing node yields an empty string, which Integer.Parse rejects with an exception.
        EntryId = Integer.Parse(GetValue("EntryId"))
        CollectionId = Integer.Parse(GetValue("CollectionId"))
        EntryType = GetValue("EntryType")
        Entry = GetValue("Entry")
        ' The stored file's path is the config path without its last seven characters.
        GraveyardFile = Left(configFile, configFile.Length - 7)

        ' Deletion time and user come from the HardDelete log record; without one they stay
        ' Date.MinValue and empty.
        Dim LogNode As XmlNode = Xml.SelectSingleNode("entry/entrylog/log[action='HardDelete']")
        If LogNode IsNot Nothing Then
            Deleted = Globals.GetADate(LogNode.SelectSingleNode("time").InnerText, Date.MinValue)
            DeletedBy = LogNode.SelectSingleNode("displayname").InnerText
        End If

    End Sub

    ''' <summary>
    ''' Reads entry/&lt;key&gt; with the key lower-cased, so "EntryId" reads entry/entryid.
    ''' </summary>
    Public Function GetValue(ByVal key As String) As String

        If Xml.SelectSingleNode("entry/" & key.ToLower) IsNot Nothing Then
            Return Xml.SelectSingleNode("entry/" & key.ToLower).InnerText
        End If

        Return ""

    End Function

End Class
End Namespace
