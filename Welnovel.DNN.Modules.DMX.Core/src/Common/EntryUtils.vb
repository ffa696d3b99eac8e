' Shared helpers that work on entries through EntriesController. They check whether one entry sits
' inside another, map a collection's path ids, mail selected entries with the MailMe notification
' template, and copy entry content from the portal's storage provider onto disk. ExportContent
' walks a collection's contents, mirrors sub-collections as directories, and writes files through
' the long-path save helper. Progress can optionally be streamed to an HttpResponse.
Imports System.IO
Imports DBC = Microsoft.ApplicationBlocks.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports System.Threading
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Services.Mail
Imports DotNetNuke.Services.Search
Imports DotNetNuke.Entities.Users
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.Services.Notification
Imports Welnovel.DNN.Modules.DMX.UI
Imports System.Web

Namespace Common

Public Class EntryUtils

   Public Shared Function CheckContaining(PortalId As Integer, EntryToCheckId As Integer, ParentId As Integer) As Boolean
      Dim entry = EntriesController.GetEntry(PortalId, EntryToCheckId)
      Return entry.IsIn(ParentId)
   End Function

    Public Shared Function GetCollectionNodeChain(ByVal PortalId As Integer, ByVal CollectionId As Integer) As Hashtable
        Dim collectionEnt = EntriesController.GetEntry(PortalId, CollectionId, "")
        Dim nodeChain As New Hashtable
        If collectionEnt Is Nothing Then
            ' An unknown collection yields only the root key 0, mapped to "ent0".
            nodeChain.Add(0, "ent0")
            Return nodeChain
        End If
        ' Path holds semicolon-separated ids, and segments that are not numeric, such as an empty
        ' one from a trailing separator, are skipped. For example, "1;4;9" maps 1, 4 and 9 to
        ' "ent1", "ent4" and "ent9".
        Dim pathArray As String() = collectionEnt.Path.Split(";"c)
        For Each entRef As String In pathArray
            If IsNumeric(entRef) Then nodeChain.Add(CInt(entRef), "ent" + entRef)
        Next
        Return nodeChain
    End Function

   Public Shared Function MailEntries(ByVal PortalId As Integer, _
                    ByVal selection As String, _
                    ByVal sendingUser As UserInfo, _
                    ByVal receivingUser As UserInfo) As String
      If selection = "" Then Return "Nothing Selected"
      Dim collection As New List(Of Integer)
      ' Accepts commas or semicolons and "ent" prefixes: "ent5,ent7" becomes "5;7" and then the
      ' list [5, 7]. Non-numeric pieces are dropped, so a selection with no ids reaches the other
      ' overload empty and gets the same message.
      Dim ss() As String = selection.Replace(",", ";").Replace("ent", "").Split(";"c)
      For Each s As String In ss
         If IsNumeric(s) Then collection.Add(Int32.Parse(s))
      Next
      Return MailEntries(PortalId, collection, sendingUser, receivingUser)
   End Function
   Public Shared Function MailEntries(ByVal PortalId As Integer, _
                    ByVal Selection As List(Of Integer), _
                    ByVal sendingUser As UserInfo, _
                    ByVal receivingUser As UserInfo) As String
      If Selection.Count = 0 Then Return "Nothing Selected"
      Dim lt As LogTypeInfo = LogTypesController.GetLogType("MailMe", PortalId)
      ' The MailMe log type must name a NotifySelf template, otherwise the call throws before
      ' anything is logged or sent.
      If lt.NotifySelf = "" Then Throw New Exception("No Template Specified for MailMe")
      Dim n As New Notification(PortalId, lt.NotifySelf, receivingUser)
      n.ExtraPropertySources("editor") = sendingUser
      For Each i As Integer In Selection
         n.EntryIDList.Add(i)
         ' Each entry is logged as MailMe under the sender before Send runs, so the log records it
         ' whatever Send returns.
         LoggingController.Log(PortalId, i, sendingUser.UserID, "MailMe")
      Next
      n.LogType = lt
      n.SendCustom = True
      Return n.Send
   End Function

   Public Shared Function SaveEntryToDisk(Entry As EntryInfo) As String
      ' The file goes into the portal's temporary files folder, named after the leaf of the
      ' entry's original file name.
      Dim filename As String = System.IO.Path.Combine(Paths.GetMappedPath(Paths.PathTypes.TemporaryFiles, Entry.PortalId), GetEntryFileName(Entry.OriginalFileName))
      Return SaveEntryToDisk(Entry, filename)
   End Function
   Public Shared Function SaveEntryToDisk(Entry As EntryInfo, filename As String) As String
      ' Create truncates an existing file.
      Using fs As FileStream = File.Open(filename, FileMode.Create)
         Using s = StorageProvider.Instance(Entry.PortalId).RetrieveFile(Entry)
            Common.Globals.CopyBigStream(s, fs)
         End Using
         fs.Flush()
      End Using
      Return filename
   End Function
   Public Shared Function SaveEntryToDiskLongPathSupport(Entry As EntryInfo, filename As String) As String
      ' OpenOrCreate keeps an existing file's length, so any bytes beyond the new content would
      ' remain. ExportContent deletes any existing target before calling this.
      Using fs As FileStream = Windows.FileHandling.LongPathFile.Open(filename, FileMode.OpenOrCreate, FileAccess.Write)
         Using s = StorageProvider.Instance(Entry.PortalId).RetrieveFile(Entry)
            Common.Globals.CopyBigStream(s, fs)
         End Using
         fs.Flush()
      End Using
      Return filename
   End Function

   ''' <summary>
   ''' Target must end with a separator because names are appended to it directly, and the recursion
   ''' passes targetSubDir + "/". Collections become directories and files are written under their
   ''' original names. Failures are only reported through feedbackWriter, which may be Nothing.
   ''' </summary>
   Public Shared Sub ExportContent(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal Target As String, Recurse As Boolean, feedbackWriter As HttpResponse)
      For Each objEntry As EntryInfo In EntriesController.GetCollectionContents(PortalId, CollectionId, -1, True, Thread.CurrentThread.CurrentCulture.Name, False, False, False, False)
         If objEntry.EntryType.StartsWith("Collection") Then
            ' Titles are reduced to their leaf name, and a title that reduces to empty or only
            ' dots and spaces is skipped along with everything under it.
            Dim subDirName As String = GetEntryFileName(objEntry.Title)
            If subDirName = "" Then Continue For
            Dim targetSubDir As String = Target + subDirName
            If Not Windows.FileHandling.LongPathDirectory.Exists(targetSubDir) Then
               If Not feedbackWriter Is Nothing Then
                  UI.Utilities.WriteFeedbackLine(feedbackWriter, 1, "Creating directory " + targetSubDir)
               End If
               Windows.FileHandling.LongPathDirectory.Create(targetSubDir)
            End If
            If Recurse Then ExportContent(PortalId, objEntry.EntryId, targetSubDir + "/", Recurse, feedbackWriter)
         ElseIf objEntry.EntryType.StartsWith("File") Then
            Dim fileName As String = GetEntryFileName(objEntry.OriginalFileName)
            If fileName = "" Then Continue For
            Dim targetFile As String = Target + fileName
            If Windows.FileHandling.LongPathFile.Exists(targetFile) Then
               If Not feedbackWriter Is Nothing Then
                  UI.Utilities.WriteFeedback(feedbackWriter, 1, "Deleting old file " + targetFile + "... ")
               End If
               Try
                  Windows.FileHandling.LongPathFile.Delete(targetFile)
                  If Not feedbackWriter Is Nothing Then
                     UI.Utilities.WriteSuccessError(feedbackWriter, True)
                  End If
               Catch
                  If Not feedbackWriter Is Nothing Then
                     UI.Utilities.WriteSuccessError(feedbackWriter, False)
                  End If
               End Try
            End If
            ' Checked again so that a failed delete leaves the old file in place and skips the
            ' write instead of writing over it.
            If Not Windows.FileHandling.LongPathFile.Exists(targetFile) Then
               If Not feedbackWriter Is Nothing Then
                  UI.Utilities.WriteFeedback(feedbackWriter, 1, "Writing file " + targetFile + "... ")
               End If
               Try
                  SaveEntryToDiskLongPathSupport(objEntry, targetFile)
                  If Not feedbackWriter Is Nothing Then
                     UI.Utilities.WriteSuccessError(feedbackWriter, True)
                  End If
               Catch
                  If Not feedbackWriter Is Nothing Then
                     UI.Utilities.WriteSuccessError(feedbackWriter, False)
                  End If
               End Try
            End If
         End If
      Next
   End Sub

   Private Shared Function GetEntryFileName(ByVal name As String) As String
      ' Path.GetFileName drops any directory part, so "docs\report.pdf" gives "report.pdf". Names
      ' made only of dots and spaces, such as "..", return "" so that callers skip them.
      Dim leaf As String = System.IO.Path.GetFileName(name)
      If leaf Is Nothing OrElse leaf.TrimEnd("."c, " "c) = "" Then Return ""
      Return leaf
   End Function

End Class

End Namespace
