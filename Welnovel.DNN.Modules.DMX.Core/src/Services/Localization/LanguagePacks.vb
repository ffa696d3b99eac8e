Imports System.Data
Imports System.Xml
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.WebRequest

Namespace Services.Localization
    ''' <summary>
    ''' Fetches the list of language packs for one locale and provides a helper that downloads and
    ''' installs the packs chosen. LanguagePacks loads a cached XML file for today and the locale
    ''' when it is under an hour old. Otherwise it posts the locally installed packages whose owner
    ''' matches a fixed text to a pack server, loads the reply (or an empty root element) and saves
    ''' it as the new cache file. ValidPackUrls lazily reads the pack URLs from the loaded XML.
    ''' PackInstaller reads pipe-separated lines from an install file, downloads each pack zip into
    ''' the DNN Install/Language folder, then calls an install URL and appends the trimmed result
    ''' and every log message to a report file.
    ''' </summary>
    Public Class LanguagePacks
        Inherits XmlDocument

        Private _ValidPackUrls As List(Of String)
        ''' <summary>
        ''' Reads the url attribute of each Object/Pack node under the root. With no document
        ''' loaded, it returns a new empty list and does not keep it, so a later load is still read.
        ''' </summary>
        Public Property ValidPackUrls() As List(Of String)
            Get
                If _ValidPackUrls Is Nothing Then
                    If DocumentElement Is Nothing Then
                        Return New List(Of String)
                    Else
                        _ValidPackUrls = New List(Of String)
                        Dim node As XmlNode
                        For Each node In DocumentElement.SelectNodes("Object/Pack")
                            _ValidPackUrls.Add(node.Attributes("url").InnerText)
                        Next
                    End If
                End If
                Return _ValidPackUrls
            End Get
            Set(ByVal Value As List(Of String))
                _ValidPackUrls = Value
            End Set
        End Property

        Public Sub New(locale As String)
            ' Setting the resolver to Nothing stops loading from resolving external resources.
            XmlResolver = Nothing
            Dim packFile As String
            ' The date and locale in the file name give one cache file per locale per day. For
            ' example, a file written at 10:15 is reused until 11:15, and after midnight a new
            ' name forces a new fetch.
            packFile = String.Format("{0}DMX/Localization/PackData-{1:yyyyMMdd}-{2}.resources", DotNetNuke.Common.Globals.HostMapPath, Now, locale)
            If IO.File.Exists(packFile) Then
                Dim f As New IO.FileInfo(packFile)
                If f.LastWriteTime.AddHours(1) > Now() Then
                    Load(packFile)
                    Exit Sub
                End If
            End If

            Dim packUrl As String = If(System.Configuration.ConfigurationManager.AppSettings("DMX_LanguagePackServer"), "http://www.packs.example") & "/DesktopModules/DNNEurope/LocalizationEditor/Packs.ashx?cmd=list"
            Dim objects As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DotNetNuke.Data.DataProvider.Instance.GetPackages(-1))
            objects.TableName = "Objects"
            For Each dr As DataRow In objects.Rows
                ' Rows whose Owner does not contain the fixed text are deleted. AcceptChanges then
                ' drops them, so WriteXml leaves them out.
                If Not Globals.GetAString(dr("Owner")).ToLower.Contains("welnovel") Then dr.Delete()
            Next
            objects.AcceptChanges()
            objects.PrimaryKey = {objects.Columns("Name")}
            objects.Columns.Add(New DataColumn("HasPacks", GetType(Boolean)))
            Dim sw As New IO.StringWriter
            objects.WriteXml(sw)

            Dim packRequest As New WebRequest
            packRequest.Url = packUrl
            packRequest.PostMode = PostModeType.URLEncoded
            packRequest.AddPostdata("key", "DMXMAIN")
            packRequest.AddPostdata("locale", locale)
            packRequest.AddPostdata("objects", sw.ToString)

            Dim packData As String = packRequest.GetResponse()
            Try
                ' A reply that is not XML becomes an empty LanguagePacks element. That result is
                ' saved too, so it is reused while the cache file is fresh.
                LoadXml(packData)
            Catch
                LoadXml("<LanguagePacks />")
            End Try
            Save(packFile)
        End Sub
    End Class

    Public Class PackInstaller
        Private _installFile As String
        Private _reportFile As String
        Private _installUrl As String

        Public Sub New(installFile As String, reportFile As String, installUrl As String)
            _installFile = installFile
            _reportFile = reportFile
            _installUrl = installUrl
        End Sub

        ''' <summary>
        ''' An error anywhere stops the remaining lines and the install call, and is logged with its
        ''' stack trace split onto separate lines.
        ''' </summary>
        Public Sub InstallPackages()
            Try
                Dim r As WebRequest
                Dim installData As String = Globals.ReadFile(_installFile)
                For Each installinfo As String In installData.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim packinfo() As String = installinfo.Split("|"c)
                    LogFormat("Retrieving: {0}", packinfo(0))
                    ' Field 0 of each line is the download URL, and fields 2, 3 and 1 make up the
                    ' file name. For example, "u|a|b|c" is saved as
                    ' ResourcePack.{DiskSafeName(b)}.c.a.zip.
                    Dim packfile As String = String.Format("{0}ResourcePack.{1}.{2}.{3}.zip", DotNetNuke.Common.Globals.ApplicationMapPath & "/Install/Language/", Globals.DiskSafeName(packinfo(2)), packinfo(3), packinfo(1))
                    LogFormat("Saving to: {0}", packfile)
                    Dim w As New WebRequest
                    w.Url = packinfo(0)
                    Using webStream As IO.Stream = w.GetBinaryResponse(Nothing)
                        If webStream IsNot Nothing Then
                            Using fileStream As IO.FileStream = IO.File.Open(packfile, IO.FileMode.Create)
                                Dim bytes As Byte() = New Byte(10000) {}
                                Dim numBytesRead As Integer = 1
                                Try
                                    ' Copies in 10000-byte chunks until Read returns 0. A read or
                                    ' write error deletes the partial file and moves on to the
                                    ' next line.
                                    Do While numBytesRead > 0
                                        numBytesRead = webStream.Read(bytes, 0, 10000)
                                        fileStream.Write(bytes, 0, numBytesRead)
                                        fileStream.Flush()
                                        bytes = New Byte(10000) {}
                                    Loop
                                Catch ex As Exception
                                    fileStream.Close()
                                    IO.File.Delete(packfile)
                                    LogFormat("Could not download pack {0}: {1}", packfile, ex.Message)
                                    Continue For
                                End Try
                                fileStream.Flush()
                            End Using
                            LogFormat("Saved {0}", packfile)
                        Else
                            LogFormat("Could not download pack {0}", packfile)
                        End If
                    End Using

                Next
                r = New WebRequest
                r.Url = _installUrl
                Using sw As New IO.StreamWriter(_reportFile, True)
                    Dim installStatus As String = r.GetResponse()
                    ' Mid is 1-based while IndexOf is 0-based, hence the +1. Together with the
                    ' next line, this keeps the text from the installing heading up to just before
                    ' the completion heading, and the completion heading is then written once by
                    ' this code.
                    If installStatus.IndexOf("<h1>Installing Resources</h1>") >= 0 Then installStatus = Mid(installStatus, installStatus.IndexOf("<h1>Installing Resources</h1>") + 1)
                    If installStatus.IndexOf("<h2>Installation Complete</h2>") >= 0 Then installStatus = Left(installStatus, installStatus.IndexOf("<h2>Installation Complete</h2>"))
                    sw.Write(installStatus)
                    sw.Write("<h2>Installation Complete</h2>")
                End Using
            Catch lcException As Exception
                LogFormat("An error occurred: {0}" & ControlChars.CrLf & "Details: {1}", lcException.Message, lcException.StackTrace.Replace(" at ", ControlChars.CrLf & " at "))
            End Try
        End Sub

        Public Sub LogFormat(ByVal format As String, ByVal ParamArray args() As Object)
            Log(String.Format(format, args))
        End Sub

        Public Sub Log(ByVal message As String)
            Log(message, True)
        End Sub

        ''' <summary>
        ''' Opens the report file in append mode for each message, and ignores any failure so that
        ''' logging never breaks the install.
        ''' </summary>
        Public Sub Log(ByVal message As String, ByVal newLine As Boolean)
            Try
                Using sw As New IO.StreamWriter(_reportFile, True)
                    If newLine Then
                        sw.WriteLine(message)
                    Else
                        sw.Write(message)
                    End If
                End Using
            Catch : End Try
        End Sub
    End Class

End Namespace
