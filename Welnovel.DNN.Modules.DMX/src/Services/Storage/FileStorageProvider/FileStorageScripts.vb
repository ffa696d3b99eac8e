' Maintenance script that renames the stored files of a portal's file entries to a chosen
' extension and updates each entry's key to match. The Command parameter picks the target.
' "originalextensions" restores the extension of the entry's original file name, and
' "renameextensions" applies the provider's fixed extension. Progress and the success or failure
' of each entry are written to the response as the loop runs.
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports System.IO

Namespace Services.Storage.FileStorageProvider
Public Class FileStorageScripts
    Implements Scripts.IRunScript

    Public Sub RunCode(ByRef portalSettings As DotNetNuke.Entities.Portals.PortalSettings, ByRef output As System.Web.HttpResponse, ByVal parameters As System.Collections.Specialized.NameValueCollection) Implements Scripts.IRunScript.RunCode
        ' A fresh provider instance can resolve the base folder because FileBasePath reads the
        ' shared cache and ProviderSettings, not instance state.
        Dim fsp As New FileStorageProvider()
        Dim RootDirectory As String = fsp.FileBasePath(portalSettings.PortalId)


        ' Command is required, matching ignores case, and any other value does nothing.
        Select Case parameters("Command").ToLower
            Case "originalextensions"
                UI.Utilities.WriteFeedbackLine(output, 2, "Setting file extensions to original for portal " & portalSettings.PortalName)
                Dim entries As List(Of Entities.Entries.EntryInfo) = Entities.Entries.EntriesController.GetEntriesByPortal(portalSettings.PortalId, True)
                For Each entryInfo As Entities.Entries.EntryInfo In entries
                    Try
                        ' Only entries whose StorageProviderID is 1 and whose EntryType starts
                        ' with "File" are touched.
                        If entryInfo.StorageProviderID = 1 AndAlso entryInfo.EntryType.StartsWith("File") Then
                            Dim originalFileName As String = entryInfo.OriginalFileName
                            ' LastIndexOf is zero-based and Mid one-based, so the result keeps the
                            ' dot: "report.pdf" gives index 6, Mid from 7, ".pdf". A name without
                            ' a dot makes Mid start at 0 and throw, which the outer Catch reports.
                            Dim extension As String = Mid(originalFileName, originalFileName.LastIndexOf(".") + 1)
                            Dim check As String = entryInfo.Entry

                            ' The comparison ignores case, so ".PDF" against ".pdf" counts as a
                            ' match and the file is left alone.
                            If String.Compare(Mid(check, (check.LastIndexOf(".") + 1)), extension, True) = 0 Then
                                UI.Utilities.WriteFeedbackLine(output, 3, "No need to rename " & entryInfo.Title)
                            Else
                                UI.Utilities.WriteFeedback(output, 3, "Renaming " & entryInfo.Entry & " to " & extension)
                                ' This inner Try reports a failed move or update for this entry,
                                ' while the outer Try catches earlier errors, so the loop always
                                ' goes on to the next entry.
                                Try
                                    ' Left cuts just before the last dot, so
                                    ' "2/file_x_0.resources" with ".pdf" becomes "2/file_x_0.pdf".
                                    ' The stored key is changed only after File.Move succeeds.
                                    Dim tempname As String = Left(check, check.LastIndexOf("."))
                                    File.Move(RootDirectory & entryInfo.Entry, RootDirectory & tempname & extension)
                                    entryInfo.Entry = tempname & extension
                                    Entities.Entries.EntriesController.UpdateEntry(entryInfo, False, False, False, False)
                                    UI.Utilities.WriteSuccessError(output, True)
                                Catch ex As Exception
                                    UI.Utilities.WriteSuccessError(output, False)
                                End Try
                            End If
                        End If
                    Catch ex As Exception

                        UI.Utilities.WriteFeedbackLine(output, 3, "Encountered error on EntryId " & entryInfo.EntryId)
                    End Try
                Next

            Case "renameextensions"
                UI.Utilities.WriteFeedbackLine(output, 2, "Renaming file extensions for portal " & portalSettings.PortalName)
                Dim entries As List(Of Entities.Entries.EntryInfo) = Entities.Entries.EntriesController.GetEntriesByPortal(portalSettings.PortalId, True)
                For Each entryInfo As Entities.Entries.EntryInfo In entries
                    Try
                        If entryInfo.StorageProviderID = 1 AndAlso entryInfo.EntryType.StartsWith("File") Then
                            Dim check As String = entryInfo.Entry
                            ' Same dot-inclusive extension check as above, here against
                            ' ".resources" and ignoring case.
                            If String.Compare(Mid(check, (check.LastIndexOf(".") + 1)), FileStorageProvider.glbExtension, True) = 0 Then
                                UI.Utilities.WriteFeedbackLine(output, 3, "No need to rename " & entryInfo.Title)
                            Else
                                UI.Utilities.WriteFeedback(output, 3, "Renaming " & entryInfo.Entry & " to " & FileStorageProvider.glbExtension)
                                Try
                                    ' The key keeps its folder part, and the entry is updated only
                                    ' once the move has succeeded.
                                    Dim tempname As String = Left(check, check.LastIndexOf("."))
                                    File.Move(RootDirectory & entryInfo.Entry, RootDirectory & tempname & FileStorageProvider.glbExtension)
                                    entryInfo.Entry = tempname & FileStorageProvider.glbExtension
                                    Entities.Entries.EntriesController.UpdateEntry(entryInfo, False, False, False, False)
                                    UI.Utilities.WriteSuccessError(output, True)
                                Catch ex As Exception
                                    UI.Utilities.WriteSuccessError(output, False)
                                End Try
                            End If
                        End If
                    Catch ex As Exception

                        UI.Utilities.WriteFeedbackLine(output, 3, "Encountered error on EntryId " & entryInfo.EntryId)
                    End Try

                Next

        End Select

    End Sub

End Class
End Namespace
