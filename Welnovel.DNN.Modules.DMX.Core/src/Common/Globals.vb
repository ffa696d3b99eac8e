' Shared helpers for the DMX module, kept in one VB Module so every member can be called
' unqualified from code that imports this namespace. They cover several areas: cleaning text
' destined for SQL, file names and XML; null-tolerant conversion of database and request values;
' translating roles and permission levels; copying streams, files and folders; naming and purging
' temporary files; XSLT transforms; and importing a disk folder tree as entries. Most members
' stand alone, and they connect through shared text conventions. The "_temp_"-plus-timestamp
' prefix from GetTempFilename is what CleanTempDirectory compares, the text from DateSerialize is
' what DateDeserialize parses, and Serialize and Deserialize use one separator. DNNVersion keeps
' its result in the DNN data cache, and GetPortalSettings may store the settings it builds in the
' current request's Items.
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Xml.Xsl
Imports System.Globalization
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Controllers
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Entities.Portals
Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports System.Xml
Imports System.Web.Caching
Imports Welnovel.DNN.Modules.DMX.Services.Web
Imports DotNetNuke.Security.Roles

Namespace Common


    ''' <summary>
    ''' Being a Module, all members are implicitly Shared and hold no per-instance state; the only
    ''' shared state is the compiled regex below and whatever the cache and request calls touch.
    ''' </summary>
    Public Module Globals
        Public Const glbUnknownFileType As String = "File.Unknown"
        Public Const glbNormalCollectionType As String = "Collection"
        Public Const glbNormalFileType As String = "File"
        Public Const glbNormalHyperlinkType As String = "Hyperlink"
        Public Const glbDMXSharedResourceFile As String = "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"
        Public Const glbDMXMenuResourceFile As String = "DesktopModules/Welnovel/DMX/App_LocalResources/Menu"
        Public Const glbResourcePath As String = "~/DesktopModules/Welnovel/DMX/Resources/"
        Public Const glbModulePath As String = "~/DesktopModules/Welnovel/DMX/"
        Public Const glbDownloadAspx As String = "~/DesktopModules/Welnovel/DMX/API/Entries/Download"
        Public Const glbRoleNothing As Integer = -4
        Public Const glbUserNothing As Integer = -10
        Public Const glbSubscriptionsNodeId As String = "subscriptions"
        Public Const glbSearchResultsNodeId As String = "searchresults"
        Public Const glbDefaultMenu As String = "DefaultMenu"
        Public Const glbWebdavHandler As String = "dmxdav.axd"
        Public Const glbRootFolderName As String = "Document Exchange"
        Public Const glbAuditNotificationTemplate As String = "CORE_AUDIT"
        Public Const glbAppName As String = "DMX"
        Public Const glbModuleName As String = "Welnovel\DMX"
        Public Const glbDMXProviderName As String = "DMXFolderProvider"

        ''' <summary>
        ''' Word-boundary tokens (\b) match whole SQL keywords only, so "selection" or "updated"
        ''' pass through, while ";", "--", "sp_" and "xp_" match anywhere in the text, including
        ''' inside longer words.
        ''' </summary>
        Private Const BadStatementExpression As String = ";|--|\bcreate\b|\bdrop\b|\bselect\b|\binsert\b|\bdelete\b|\bupdate\b|\bunion\b|sp_|xp_|\bexec\b|\bexecute\b|/\\*.*\\*/|\bdeclare\b|\bwaitfor\b"
        Private ReadOnly BadStatementRegex As Regex = New Regex(BadStatementExpression, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        ''' <summary>
        ''' Each regex match becomes a single space, and the quotes are doubled afterwards so the
        ''' result can sit inside a single-quoted SQL literal; for example "it's--x" becomes "it''s
        ''' x". Matching ignores case, so "DROP" and "drop" are treated alike.
        ''' </summary>
        Public Function FormatRemoveSQL(ByVal strSQL As String) As String
            Return BadStatementRegex.Replace(strSQL, " ").Replace("'", "''")
        End Function
        ''' <summary>
        ''' \w keeps letters (including non-Latin ones), digits and underscore; every other
        ''' character, dots and spaces included, becomes "_", so "my file.txt" yields "my_file_txt".
        ''' </summary>
        Public Function DiskSafeName(ByVal name As String) As String
            Return Regex.Replace(name, "[^\w]", "_")
        End Function

#Region "Misc Functions"

        ''' <summary>
        ''' Overload that copies the group's value without lower-casing it.
        ''' </summary>
        Public Sub GetMatchGroupValue(m As Match, groupName As String, ByRef var As String)
            GetMatchGroupValue(m, groupName, var, False)
        End Sub
        ''' <summary>
        ''' var is written only when the named group took part in the match, so a caller can preload
        ''' a default and keep it when the group is absent.
        ''' </summary>
        Public Sub GetMatchGroupValue(m As Match, groupName As String, ByRef var As String, LowerValue As Boolean)
            If m.Groups(groupName).Success Then
                If LowerValue Then
                    var = m.Groups(groupName).Value.ToLower
                Else
                    var = m.Groups(groupName).Value
                End If
            End If
        End Sub
        ''' <summary>
        ''' Copies both the numeric status and its reason phrase from the HttpResponseCode onto the
        ''' current response.
        ''' </summary>
        Public Sub SetContextResponseCode(ByRef context As HttpContext, code As HttpResponseCode)
            context.Response.StatusCode = code.code
            context.Response.StatusDescription = code.description
        End Sub

        Public ReadOnly Property glbMinDate() As DateTime
            Get
                Return #1/1/1753#
            End Get
        End Property
        Public ReadOnly Property glbMaxDate() As DateTime
            Get
                Return #1/1/3000#
            End Get
        End Property

        Public Function GetDotNetNukeHostSetting(ByVal key As String) As String
            Dim SettingValue As String = Null.NullString
            ' TryGetValue sets its out argument to the type default on a miss, so a missing key
            ' returns Nothing rather than the value first assigned to SettingValue.
            HostController.Instance.GetSettingsDictionary().TryGetValue(key, SettingValue)
            Return SettingValue
        End Function

        ''' <summary>
        ''' Resolves the DNN framework version once and then serves it from the DNN data cache under
        ''' the key "DNNVersion".
        ''' </summary>
        Public Function DNNVersion() As Version
            Dim key As String = "DNNVersion"
            Dim v As Version = CType(DataCache.GetCache(key), Version)
            If v Is Nothing Then
                Try
                    ' First source: the assembly version of DotNetNuke.dll in the site's bin
                    ' folder. Assembly.LoadFile loads that file into the running AppDomain.
                    v = Assembly.LoadFile(DotNetNuke.Common.Globals.ApplicationMapPath & "\bin\DotNetNuke.dll").GetName.Version
                Catch ex As Exception
                    'File not found.... so probably an installed site rather than a dev site
                    'Use the database version
                    Using dr As IDataReader = DataProvider.Instance.GetDatabaseVersion
                        ' Fallback source: Major, Minor and Build columns of the first row of the
                        ' database version reader; with no row, v stays Nothing.
                        If dr.Read Then
                            Dim Major As Integer = Convert.ToInt32(dr("Major"))
                            Dim Minor As Integer = Convert.ToInt32(dr("Minor"))
                            Dim Build As Integer = Convert.ToInt32(dr("Build"))
                            v = New Version(Major, Minor, Build)
                        End If
                    End Using

                End Try

                ' The cache is written whichever source succeeded, so later calls skip both the
                ' file load and the database query.
                DataCache.SetCache(key, v)
            End If
            Return v
        End Function

        Public Function DNNVersionAsString() As String
            Dim v As Version = Globals.DNNVersion
            ' Each part is padded to two digits, so version 9.4.2 becomes "09.04.02"; this
            ' requires DNNVersion to have returned a value.
            Return String.Format("{0:00}.{1:00}.{2:00}", v.Major, v.Minor, v.Build)
        End Function

        Public Function GetStringFromEntry(ByVal entry As EntryInfo) As String
            If entry IsNot Nothing Then
                ' The storage provider for the entry's portal supplies the content; the Using
                ' block disposes that stream after it has been decoded.
                Using Stream As IO.Stream = StorageProvider.Instance(entry.PortalId).RetrieveFile(entry)
                    If Stream IsNot Nothing Then
                        Return GetStringFromStream(Stream)
                    End If
                End Using
            End If
            Return ""
        End Function
        ''' <summary>
        ''' Reads the whole stream as UTF-8 in chunks, reading from its current position until Read
        ''' returns 0.
        ''' </summary>
        Public Function GetStringFromStream(ByVal str As IO.Stream) As String
            Dim sb As New StringBuilder
            Dim bufferSize As Integer = 25000
            ' The buffer is declared with bufferSize + 1 elements but filled at most bufferSize
            ' bytes at a time; chars is sized by GetMaxCharCount, so one chunk always fits.
            Dim buf(bufferSize) As Byte
            Dim i As Integer
            Dim dec As Decoder = System.Text.Encoding.UTF8.GetDecoder()
            Dim chars(System.Text.Encoding.UTF8.GetMaxCharCount(bufferSize)) As Char
            Do
                i = str.Read(buf, 0, bufferSize)
                ' A single Decoder carries partial multi-byte sequences across chunk boundaries.
                ' The flush flag is passed as i = 0, so only the final, empty read flushes any
                ' leftover bytes.
                Dim n As Integer = dec.GetChars(buf, 0, i, chars, 0, i = 0)
                sb.Append(chars, 0, n)
            Loop While i <> 0
            Return sb.ToString
        End Function
        ''' <summary>
        ''' Returns a MemoryStream holding the UTF-8 bytes of str (Encoding.GetBytes adds no
        ''' byte-order mark). The position is rewound to 0 so the caller reads from the start, and
        ''' the caller owns and disposes the stream.
        ''' </summary>
        Public Function GetStreamFromString(ByVal str As String) As IO.Stream
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(str)
            Dim stream As New IO.MemoryStream()
            stream.Write(bytes, 0, bytes.Length)
            stream.Seek(0, SeekOrigin.Begin)
            Return stream
        End Function
        ''' <summary>
        ''' Dots are replaced before backslashes, so backslashes end up as dots that survive:
        ''' "dir\file.txt" becomes "dir.file-txt", and "a/b.c" becomes "a-b-c".
        ''' </summary>
        Public Function ClassFromFilename(ByVal filename As String) As String
            Return filename.Replace(".", "-").Replace("/", "-").Replace("\", ".")
        End Function
        ''' <summary>
        ''' Looks up the localized root folder name; only an exception from the localization lookup
        ''' falls back to the fixed constant.
        ''' </summary>
        Public Function RootFoldername() As String
            Try
                Return Localization.GetString("DocumentExchange", glbDMXSharedResourceFile)
            Catch
                Return glbRootFolderName
            End Try
        End Function

        ''' <summary>
        ''' The branch is chosen by the runtime type name of AttributeValue, so AttributeValue must
        ''' not be Nothing; only DateTime and Double get special formatting.
        ''' </summary>
        Public Sub SetAttributeValue(ByRef objEntAtt As EntryAttributeInfo, AttributeValue As Object)
            Select Case AttributeValue.GetType.Name
                Case "DateTime"
                    ' The "u" pattern formats the DateTime's own clock value without shifting time
                    ' zones; taking the first 19 characters drops only the trailing "Z".
                    objEntAtt.Value = Left(CType(AttributeValue, DateTime).ToString("u"), 19) 'Converts to the "yyyy-MM-dd HH:mm:ssZ" format, but we just want the UTC part which is the first 19 characters
                Case "Double"
                    ' Invariant culture keeps "." as the decimal point, so 2.5 is stored as "2.5"
                    ' whatever the server culture is.
                    objEntAtt.Value = CType(AttributeValue, Double).ToString(CultureInfo.InvariantCulture)
                Case Else
                    ' Any other type goes through VB's CType string conversion, so integers become
                    ' their digits, and types with no conversion to String throw
                    ' InvalidCastException.
                    objEntAtt.Value = CType(AttributeValue, String)
            End Select
        End Sub
        ''' <summary>
        ''' Turns a ";"-separated list of role ids into a ", "-separated list of names. For example
        ''' "5;-1", where role 5 is named Editors, gives "Editors, All Users".
        ''' </summary>
        Public Function GetRoleNames(ByVal RoleList As String, ByVal PortalId As Integer) As String
            Dim RoleString As String = ""
            Dim ctlRole As New DotNetNuke.Security.Roles.RoleController

            Dim objRole As DotNetNuke.Security.Roles.RoleInfo
            Dim aRoleName As String
            ' Non-numeric segments, including the empty one produced by a trailing ";", are
            ' skipped silently.
            For Each aRole As String In RoleList.Split(";"c)
                aRoleName = aRole
                If IsNumeric(aRoleName) Then
                    objRole = ctlRole.GetRoleById(PortalId, Int32.Parse(aRoleName))
                    If objRole IsNot Nothing Then
                        RoleString &= IIf(Len(RoleString) = 0, "", ", ") & objRole.RoleName
                    Else
                        ' The special ids -1 and -3 get fixed English labels only when no real
                        ' role with that id exists for the portal; other unknown ids are dropped.
                        If aRoleName = "-1".ToString Then
                            RoleString &= IIf(Len(RoleString) = 0, "", ", ") & "All Users"
                        End If
                        If aRoleName = "-3".ToString Then
                            RoleString &= IIf(Len(RoleString) = 0, "", ", ") & "Unauthenticated Users"
                        End If
                    End If
                End If
            Next
            Return RoleString
        End Function
        ''' <summary>
        ''' Overwrites the file (append is False) and adds a line break after Text. Any failure,
        ''' including creating the folder, is logged through DNN's exception logging and not
        ''' rethrown.
        ''' </summary>
        Public Sub SaveTextToFile(ByVal FileName As String, ByVal Text As String)
            Try
                ' test if directory exists, and if not, attempt to create it
                If Not Directory.Exists(Path.GetDirectoryName(FileName)) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(FileName))
                End If
                ' then create a streamwriter for the text file
                Using oStream As New StreamWriter(FileName, False)
                    oStream.WriteLine(Text)
                    oStream.Flush()
                End Using
            Catch ex As Exception
                Exceptions.LogException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Copies a folder tree depth-first, creating destination folders as needed. File.Copy is
        ''' called without overwrite, so an existing destination file throws and stops the copy
        ''' partway.
        ''' </summary>
        Public Sub XCopy(ByVal SourcePath As String, ByVal DestinationPath As String)
            If Not Directory.Exists(DestinationPath) Then
                Directory.CreateDirectory(DestinationPath)
            End If

            Dim di As New DirectoryInfo(SourcePath)

            For Each fi As FileInfo In di.GetFiles()
                File.Copy(fi.FullName, DestinationPath & "/" & fi.Name)
            Next

            For Each diSourceDir As DirectoryInfo In di.GetDirectories()
                XCopy(diSourceDir.FullName, DestinationPath & "/" & diSourceDir.Name)
            Next

        End Sub

        ''' <summary>
        ''' Returns Nothing, not "", when the file is missing. StreamReader picks the encoding from
        ''' a byte-order mark and defaults to UTF-8.
        ''' </summary>
        Public Function ReadFile(ByVal fileName As String) As String
            'Read File
            If Not File.Exists(fileName) Then ' ensure file exists
                Return Nothing
            End If
            Using sr As New StreamReader(fileName) ' init file reader
                Return sr.ReadToEnd() ' return content
            End Using
        End Function
        ''' <summary>
        ''' Reverse of GetRoleNames: every resolved id is followed by ";", so "All Users;Editors"
        ''' gives "-1;7;" when Editors has id 7. Names that do not resolve are dropped, and only
        ''' "All Users" is matched case-insensitively as a special name.
        ''' </summary>
        Public Function ConvertRoleNamesToRoleIds(ByVal Roles As String, ByVal PortalId As Integer) As String
            Dim RoleArray() As String = Roles.Split(";"c)
            Dim RoleNames As String = ""
            Dim aRole As String
            Dim lower As String
            Dim objRC As New RoleController
            Dim objRole As RoleInfo
            For Each x As String In RoleArray
                aRole = x
                lower = aRole.ToLower
                Select Case lower
                    Case "all users"
                        'Special Role for "All Users"
                        RoleNames &= "-1" & ";"
                    Case Else
                        objRole = objRC.GetRoleByName(PortalId, aRole)
                        If objRole IsNot Nothing Then
                            RoleNames &= objRole.RoleID.ToString & ";"
                        End If
                End Select
            Next
            Return RoleNames
        End Function
        ''' <summary>
        ''' Uses decimal units (1000, not 1024) with strict comparisons. 1500000 gives "1.5 MB",
        ''' 1000 stays "1000 B", and 1001 gives "1.0 KB".
        ''' </summary>
        Public Function FormatSize(ByVal Bts As Long) As String
            If Bts > 1000000000 Then
                Return (Bts / 1000000000).ToString("0.0") & " GB"
            ElseIf Bts > 1000000 Then
                Return (Bts / 1000000).ToString("0.0") & " MB"
            ElseIf Bts > 1000 Then
                Return (Bts / 1000&).ToString("0.0") & " KB"
            Else
                Return (Bts).ToString("0") & " B"
            End If
        End Function

        Public Function RandomString(ByVal MinLength As Integer, ByVal MaxLength As Integer) As String
            ' Int(Rnd() * (Max - Min + 1)) yields 0..Max-Min, so Length is evenly spread over
            ' MinLength..MaxLength inclusive; with 10 and 15 it is 10 to 15.
            Dim Length As Integer = MinLength + Int(Rnd() * (MaxLength - MinLength + 1))
            RandomString = ""
            For i As Integer = 1 To Length
                ' Each character is drawn from the upper-case or lower-case ASCII range with
                ' roughly equal chance, so the result contains letters only.
                RandomString &= IIf(Rnd() > 0.5, RandomCharacter(Asc("A"), Asc("Z")), RandomCharacter(Asc("a"), Asc("z")))
            Next
        End Function

        ''' <summary>
        ''' Returns the character whose code is drawn uniformly from the inclusive range; for
        ''' example 65..90 gives one of A to Z.
        ''' </summary>
        Public Function RandomCharacter(ByVal MinCharCode As Integer, ByVal MaxCharCode As Integer) As String
            RandomCharacter = Chr(RandomNumber(MinCharCode, MaxCharCode))
        End Function

        ''' <summary>
        ''' Both bounds are inclusive: Rnd is in [0,1), so the offset runs from 0 to MaxValue -
        ''' MinValue.
        ''' </summary>
        Public Function RandomNumber(ByVal MinValue As Integer, ByVal MaxValue As Integer) As Integer
            RandomNumber = MinValue + Int(Rnd() * (MaxValue - MinValue + 1))
        End Function
#Region "SafeValues"
        ''' <summary>
        ''' Nothing and DBNull both become "", so callers can feed data-reader fields directly
        ''' without checks.
        ''' </summary>
        Public Function GetAString(ByVal Value As Object) As String
            If Value Is Nothing Then
                Return ""
            ElseIf Value Is DBNull.Value Then
                Return ""
            Else
                ' Non-string values go through VB's string conversion, so 5 gives "5" and True
                ' gives "True".
                Return CType(Value, String)
            End If
        End Function
        ''' <summary>
        ''' Left returns the whole string when it is shorter than maxLength, so values are only ever
        ''' shortened.
        ''' </summary>
        Public Function GetAString(ByVal Value As Object, ByVal maxLength As Integer) As String
            If Value Is Nothing Then
                Return ""
            ElseIf Value Is DBNull.Value Then
                Return ""
            Else
                Return Left(CType(Value, String), maxLength)
            End If
        End Function

        ''' <summary>
        ''' Nothing, DBNull and anything that cannot be read as a boolean all return False; no
        ''' exception escapes.
        ''' </summary>
        Public Function GetABoolean(ByVal x As Object) As Boolean
            If x Is Nothing Then
                Return False
            ElseIf x Is DBNull.Value Then
                Return False
            Else
                Try
                    ' VB's CType accepts "True"/"False" in any case and numeric text or numbers,
                    ' any nonzero value giving True, so "1" gives True before the catch is ever
                    ' reached.
                    Return CType(x, Boolean)
                Catch ex As Exception
                    If TypeOf (x) Is String Then
                        ' Reached only when CType threw; "Yes" and "ON" match case-insensitively
                        ' and give True, and any other string gives False.
                        Select Case CType(x, String).ToLower
                            Case "on"
                                Return True
                            Case "yes"
                                Return True
                            Case "no"
                                Return False
                            Case "off"
                                Return False
                        End Select
                        Return False
                    End If
                    Return False 'It was not a String
                End Try

            End If
        End Function
        ''' <summary>
        ''' ResourceFile may be Nothing, DBNull or "", and each of these selects the shared DMX
        ''' resource file.
        ''' </summary>
        Public Function GetALocalizedString(ByVal Key As String, ByVal ResourceFile As Object) As String
            Dim ResouceFilePath As String = GetAString(ResourceFile)
            If ResouceFilePath = "" Then
                ResouceFilePath = glbDMXSharedResourceFile
            End If
            Try
                ' Only an exception returns the key itself; whatever the localization call returns
                ' otherwise, including an empty result, is passed through as is.
                Return Localization.GetString(Key, ResouceFilePath)
            Catch ex As Exception
                Return Key
            End Try
        End Function
        ''' <summary>
        ''' Returns dateDefault for Nothing, DBNull or anything that cannot be converted, so it
        ''' never throws on bad input.
        ''' </summary>
        Public Function GetADate(ByVal x As Object, ByVal dateDefault As DateTime) As DateTime
            If x Is Nothing Then
                Return dateDefault
            ElseIf x Is DBNull.Value Then
                Return dateDefault
            Else
                If TypeOf x Is String Then
                    Try
                        ' Only the first 19 characters, the length of "yyyy-MM-dd HH:mm:ss", are
                        ' parsed, which drops fractional seconds or zone suffixes. The conversion
                        ' follows the current culture's date rules.
                        Return CType(Left(CType(x, String), 19), DateTime)
                    Catch ex As Exception
                        Return dateDefault
                    End Try
                Else
                    Try
                        Return CType(x, DateTime)
                    Catch ex As Exception
                        Return dateDefault
                    End Try
                End If
            End If
        End Function
        ''' <summary>
        ''' The default is the local current time, evaluated on each call.
        ''' </summary>
        Public Function GetADate(ByVal x As Object) As DateTime
            Return GetADate(x, Now)
        End Function

        Public Function GetAnInteger(ByVal Value As Object) As Integer
            Return GetAnInteger(Value, 0)
        End Function
        ''' <summary>
        ''' Only Nothing and DBNull map to NullValue. Other values go through CType unguarded, so
        ''' "3.6" rounds to 4 and non-numeric text throws.
        ''' </summary>
        Public Function GetAnInteger(ByVal Value As Object, ByVal NullValue As Integer) As Integer
            If Value Is Nothing Then
                Return NullValue
            ElseIf Value Is DBNull.Value Then
                Return NullValue
            Else
                Return CType(Value, Integer)
            End If
        End Function

#End Region

        ''' <summary>
        ''' Convenience overload that wraps the path in a DirectoryInfo.
        ''' </summary>
        Public Sub DeleteEntireDirectory(ByVal DirPath As String)
            DeleteEntireDirectory(New DirectoryInfo(DirPath))
        End Sub
        ''' <summary>
        ''' Deletes children before their parent, depth-first. Failed file deletions are swallowed,
        ''' but the closing non-recursive Delete then throws if anything is left, so a locked file
        ''' still surfaces as an error here.
        ''' </summary>
        Public Sub DeleteEntireDirectory(ByVal DirectoryToDelete As DirectoryInfo)
            For Each SubDir As DirectoryInfo In DirectoryToDelete.GetDirectories()
                DeleteEntireDirectory(SubDir)
            Next

            For Each F As FileInfo In DirectoryToDelete.GetFiles()
                Try
                    F.Delete()
                Catch ex As Exception
                    'Could not delete.... too bad....
                End Try
            Next
            DirectoryToDelete.Delete()
        End Sub

        ''' <summary>
        ''' Levels rise VIEW &lt; EDIT &lt; APPROVE &lt; ADMIN, and a user passes when at or above
        ''' the button's level. UserPermission is compared in upper case, exactly as written.
        ''' </summary>
        Private Function TurnButtonOn(ByVal ButtonPermission As String, ByVal UserPermission As String) As Boolean
            Select Case ButtonPermission.ToLower
                Case "true"
                    Return True
                Case "false"
                    Return False
                Case "view"
                    Return (UserPermission = "VIEW" Or UserPermission = "EDIT" Or UserPermission = "APPROVE" Or UserPermission = "ADMIN")
                Case "edit"
                    Return (UserPermission = "EDIT" Or UserPermission = "APPROVE" Or UserPermission = "ADMIN")
                Case "approve"
                    Return (UserPermission = "APPROVE" Or UserPermission = "ADMIN")
                Case "admin"
                    Return (UserPermission = "ADMIN")
                ' An unrecognized button permission leaves the button visible; MatchPermission
                ' denies in the same situation.
                Case Else
                    Return True
            End Select

        End Function
        ''' <summary>
        ''' Returns the text "True" or "False" so the result can be bound to a Visible-style markup
        ''' value; Show = False hides the button whatever the permissions say.
        ''' </summary>
        Public Function ShowOrHideButton(ByVal ButtonPermission As String, ByVal UserPermission As String, ByVal Show As Boolean) As String
            If Show Then
                Return TurnButtonOn(ButtonPermission, UserPermission).ToString
            Else
                Return "False"
            End If
        End Function

        Public Sub DumpRequestForm(ByVal Request As HttpRequest)
            Dim dump As String = Paths.GetMappedPath(Paths.PathTypes.Log) & "Dump.resources"
            Dim f As New StreamWriter(dump, False)

            ' Params holds query string, form, cookie and server variables. Each key is written,
            ' then its value after a tab, then a blank line, and the fixed file is overwritten on
            ' every call. It lies in the portal's log folder as .resources, which the web server
            ' does not serve.
            For Each key As String In Request.Params.Keys
                f.WriteLine(key)
                f.WriteLine(ChrW(9) & Request.Params(key))
                f.WriteLine()
            Next

            f.Flush()
            f.Close()
            f = Nothing
        End Sub

        ''' <summary>
        ''' Creates a new PortalController on each call and returns whatever GetPortal gives for the
        ''' id.
        ''' </summary>
        Public Function GetPortalInfo(ByVal PortalId As Integer) As PortalInfo
            Dim CtlPortal As New PortalController
            Return CtlPortal.GetPortal(PortalId)
        End Function

        ''' <summary>
        ''' Unlike TurnButtonOn, this also knows EDITANDAPPROVE and EDITOR, and it denies unknown
        ''' requirements. EDITOR satisfies "view" and "editor" but not "edit", so
        ''' MatchPermission("EDITOR", "edit") is False.
        ''' </summary>
        Public Function MatchPermission(ByVal UserPermission As String, ByVal RequiredPermission As String) As Boolean
            'Translates view or view+edit or admin to the proper permission level to be compared against the user permission
            Select Case RequiredPermission.ToLower
                Case "true"
                    Return True
                Case "false"
                    Return False
                Case "view"
                    Return (UserPermission = "VIEW" Or UserPermission = "EDIT" Or UserPermission = "APPROVE" Or UserPermission = "EDITANDAPPROVE" Or UserPermission = "ADMIN" Or UserPermission = "EDITOR")
                ' EDITOR meets this level, and so does every level above edit except plain
                ' APPROVE.
                Case "editor"
                    Return (UserPermission = "EDIT" Or UserPermission = "EDITANDAPPROVE" Or UserPermission = "ADMIN" Or UserPermission = "EDITOR")
                Case "edit"
                    Return (UserPermission = "EDIT" Or UserPermission = "EDITANDAPPROVE" Or UserPermission = "ADMIN")
                Case "approve"
                    Return (UserPermission = "APPROVE" Or UserPermission = "EDITANDAPPROVE" Or UserPermission = "ADMIN")
                Case "admin"
                    Return (UserPermission = "ADMIN")
                ' Unknown requirement strings fail closed.
                Case Else
                    Return False
            End Select

        End Function

        ''' <summary>
        ''' Looks only at the top level of HomeDirectory and only at folders named "_unziptmp_*";
        ''' files and other folders are left alone.
        ''' </summary>
        Public Sub CleanupHomeDirectory(ByVal HomeDirectory As String)
            'First, cleanup the home directory and remove any temporary unzip folders that are more than 1 hour old
            For Each dir As String In Directory.GetDirectories(HomeDirectory, "_unziptmp_*")
                Dim dirinfo As New DirectoryInfo(dir)
                ' Age is measured from the folder's creation time, so a folder made 61 minutes ago
                ' is removed recursively, and delete failures are ignored.
                If dirinfo.CreationTime.AddHours(1) < Now Then
                    Try
                        dirinfo.Delete(True)
                    Catch ex As Exception
                        'Just ignore
                    End Try
                End If
            Next
        End Sub
        ''' <summary>
        ''' Imports every file as an entry and every subfolder as a collection under CollectionId,
        ''' recursing depth-first. A single TemplateEntry object is reused and overwritten for each
        ''' item, so on return it holds the last item's values.
        ''' </summary>
        Public Sub ImportDirectory(ByVal PortalId As Integer, ByRef TemplateEntry As EntryInfo, ByVal Path As String, ByVal CollectionId As Integer, ByVal DeleteAfterwards As Boolean, ByVal UserId As Integer, Optional ByRef TemplateAttributeCollection As Collection = Nothing)
            Dim SourceDirectoryInfo As New DirectoryInfo(Path)
            Dim objFileInfo As FileInfo
            Dim objSubdirInfo As DirectoryInfo
            Dim NewEntryId As Integer
            ' If CollectionId does not resolve, the portal's root entry becomes the parent used
            ' for permissions, while CollectionId itself is still written to the new entries.
            Dim objParentEntry As EntryInfo = EntriesController.GetEntry(PortalId, CollectionId)
            If objParentEntry Is Nothing Then
                objParentEntry = EntriesController.GetRootEntry(PortalId)
            End If
            LoggingController.LogMessage(PortalId, Nothing, Nothing, SimpleLogger.Level.Info, "Importing from {0}", Path)
            For Each objFileInfo In SourceDirectoryInfo.GetFiles()
                ' IndexOf is case-sensitive here, and the test is on the full path, so a folder
                ' name containing ".AppleFileInfo" also excludes every file beneath it.
                If objFileInfo.FullName.IndexOf(".AppleFileInfo") < 0 Then
                    LoggingController.LogMessage(PortalId, Nothing, Nothing, SimpleLogger.Level.Info, "Import {0}", objFileInfo.Name)
                    'Create a new Entry object for the given file
                    With TemplateEntry
                        .CollectionId = CollectionId
                        .Title = IO.Path.GetFileNameWithoutExtension(objFileInfo.Name)
                        ' Mid(…, 2) drops the leading dot of the extension; a file with no
                        ' extension passes "" and normally ends up as the unknown file type.
                        .EntryType = Globals.GetFileType(PortalId, Mid(Convert.ToString(objFileInfo.Extension), 2)) 'Drop the "." from the extension
                        .FileSize = objFileInfo.Length
                        .OriginalFileName = objFileInfo.Name
                        ' Files take the parent's default child permissions for their type, while
                        ' subfolders below copy the parent's permissions directly.
                        .Permissions = EntryPermissionController.GetDefaultEntryChildPermissions(PortalId, objParentEntry, .EntryType)
                        .Created = Now
                    End With
                    ' The file is stored before the entry row is added. A failed store throws and
                    ' ends the whole import, leaving entries added earlier in place.
                    If Not StorageProvider.Instance(PortalId).StoreFile(TemplateEntry, objFileInfo.FullName, objFileInfo.FullName, DeleteAfterwards) Then
                        Throw (New Exception("Could Not Store File"))
                    End If
                    ' The id returned by AddEntry is what the template attributes are linked to;
                    ' the same attribute objects are relabeled with each new id and added again.
                    NewEntryId = EntriesController.AddEntry(TemplateEntry)
                    SearchProvider.Instance(PortalId).AddDocument(TemplateEntry)
                    If TemplateAttributeCollection IsNot Nothing Then
                        For Each attinfo As EntryAttributeInfo In TemplateAttributeCollection
                            attinfo.EntryId = NewEntryId
                            EntryAttributesController.AddEntryAttribute(attinfo)
                        Next
                    End If
                    Call LoggingController.Log(PortalId, TemplateEntry.EntryId, UserId, "Import")
                End If
            Next
            'Recursively import subfolders here
            For Each objSubdirInfo In SourceDirectoryInfo.GetDirectories()
                ' Entry, FileSize and OriginalFileName are cleared so that file values left over
                ' from the previous item do not carry into the collection.
                With TemplateEntry
                    .CollectionId = CollectionId
                    .Title = objSubdirInfo.Name
                    .Entry = ""
                    .EntryType = glbNormalCollectionType
                    .FileSize = 0
                    .OriginalFileName = ""
                    .Created = Now
                    .Permissions = objParentEntry.Permissions
                End With
                'Add a collection for the subfolder
                NewEntryId = EntriesController.AddEntry(TemplateEntry)
                SearchProvider.Instance(PortalId).AddDocument(TemplateEntry)
                If TemplateAttributeCollection IsNot Nothing Then
                    For Each attinfo As EntryAttributeInfo In TemplateAttributeCollection
                        attinfo.EntryId = NewEntryId
                        EntryAttributesController.AddEntryAttribute(attinfo)
                    Next
                End If

                Call LoggingController.Log(PortalId, TemplateEntry.EntryId, UserId, "Import")
                ' The new collection's id becomes the parent for the recursive call, which looks
                ' it up again as its own parent entry.
                ImportDirectory(PortalId, TemplateEntry, objSubdirInfo.FullName, NewEntryId, DeleteAfterwards, UserId, TemplateAttributeCollection)
                ' Deletion happens only after the subfolder's whole subtree has been imported.
                ' Files rely on StoreFile's DeleteAfterwards flag, and the top-level Path folder
                ' itself is never deleted here.
                If DeleteAfterwards Then
                    objSubdirInfo.Delete(True)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Reads the portal's extension table on every call, then filters it in memory.
        ''' </summary>
        Public Function GetFileType(ByVal PortalId As Integer, ByVal FileExtension As String) As String
            Dim dtExtensions As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance.GetExtensionsByPortal(PortalId))
            Dim dvExtensions As DataView
            ' Makes the RowFilter LIKE comparison ignore case, so "PDF" and "pdf" find the same
            ' row.
            dtExtensions.CaseSensitive = False
            FileExtension = FileExtension.Replace(".", "")
            dvExtensions = New DataView(dtExtensions)
            ' Custom holds a ";"-separated extension list and is wrapped in semicolons so only
            ' whole items match. With Custom "doc;docx", the test is ";doc;docx;" LIKE "%;docx;%".
            ' Quotes are doubled because the value sits inside a filter literal.
            dvExtensions.RowFilter = "ExtensionKey LIKE 'File.%' AND ';' + Custom + ';' LIKE '%;" & FileExtension.Replace("'", "''") & ";%' AND IsPrivate=0"
            If dvExtensions.Count = 0 Then
                Return Globals.glbUnknownFileType
            Else
                ' When several types list the extension, the first row in table order wins.
                Return CType(dvExtensions.Item(0)("ExtensionKey"), String)
            End If
        End Function

        ''' <summary>
        ''' Treats SubdirString as a DateTime format pattern that yields a folder path for the
        ''' current time.
        ''' </summary>
        Public Function FileStore(ByVal SubdirString As String) As String
            ' "\" is the escape character in .NET format patterns, so backslashes are turned into
            ' "-" before formatting and back afterwards. As a side effect, any "-" in the
            ' formatted output also becomes "\". An empty pattern yields "".
            Return CType(IIf(SubdirString <> "", Now().ToString(SubdirString.Replace("\", "-")).Replace("-", "\"), ""), String)
        End Function
        ''' <summary>
        ''' Escapes &amp;, &lt; and &gt; for XML text and removes double quotes entirely; single
        ''' quotes are kept.
        ''' </summary>
        Public Function XmlSafeValue(ByVal value As Object) As String
            If value Is Nothing Then
                Return ""
            ElseIf value Is DBNull.Value Then
                Return ""
            Else
                ' "&" is replaced first so that the entities added afterwards are not escaped a
                ' second time.
                Return CType(value, String).Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "")
            End If
        End Function

        ''' <summary>
        ''' Compiles the stylesheet on every call; callers that transform repeatedly should keep an
        ''' XslCompiledTransform and use the other overloads.
        ''' </summary>
        Public Function XslTransform(ByVal transformation As String, ByVal input As String) As String
            Dim x As New XslCompiledTransform
            x.Load(XmlReader.Create(New StringReader(transformation)))
            Return XslTransform(x, input)
        End Function

        Public Function XslTransform(ByVal transformation As XslCompiledTransform, ByVal input As String) As String
            Return XslTransform(transformation, input, "")
        End Function

        ''' <summary>
        ''' Empty input or a missing transform returns defaultOutput without touching either;
        ''' otherwise the output is collected in a StringBuilder through an XmlWriter.
        ''' </summary>
        Public Function XslTransform(ByVal transformation As XslCompiledTransform, ByVal input As String, ByVal defaultOutput As String) As String
            If transformation Is Nothing Or String.IsNullOrEmpty(input) Then Return defaultOutput
            Dim results As New StringBuilder
            Dim reader As XmlReader = XmlReader.Create(New StringReader(input))

            Dim resultWriter As XmlWriter = XmlWriter.Create(results)
            transformation.Transform(reader, resultWriter)
            Return results.ToString

        End Function


        ''' <summary>
        ''' Each dictionary entry becomes an xsl:param with an empty namespace URI, so the keys must
        ''' match the stylesheet's un-prefixed parameter names; the dictionary must not be Nothing.
        ''' </summary>
        Public Function XslTransform(transformation As XslCompiledTransform, arguments As Dictionary(Of String, String), input As String, defaultOutput As String) As String
            If transformation Is Nothing Or String.IsNullOrEmpty(input) Then Return defaultOutput
            Dim args As New XsltArgumentList
            For Each key As String In arguments.Keys
                args.AddParam(key, "", arguments(key))
            Next
            Return XslTransform(transformation, args, input, defaultOutput)
        End Function

        ''' <summary>
        ''' The Using blocks close the writer before results.ToString runs, so buffered output is
        ''' written out before the text is read.
        ''' </summary>
        Public Function XslTransform(transformation As XslCompiledTransform, arguments As XsltArgumentList, input As String, defaultOutput As String) As String
            If transformation Is Nothing Or String.IsNullOrEmpty(input) Then Return defaultOutput
            Dim results As New StringBuilder
            Using reader As XmlReader = XmlReader.Create(New StringReader(input))
                Using resultWriter As XmlWriter = XmlWriter.Create(results)
                    transformation.Transform(reader, arguments, resultWriter)
                End Using
            End Using
            Return results.ToString

        End Function
        ''' <summary>
        ''' Same as the string-input overload, but it takes a parsed document and checks it for
        ''' Nothing instead of emptiness.
        ''' </summary>
        Public Function XslTransform(transformation As XslCompiledTransform, arguments As XsltArgumentList, input As XmlDocument, defaultOutput As String) As String
            If transformation Is Nothing Or input Is Nothing Then Return defaultOutput
            Dim results As New StringBuilder
            Using resultWriter As XmlWriter = XmlWriter.Create(results)
                transformation.Transform(input, arguments, resultWriter)
            End Using
            Return results.ToString

        End Function

        ''' <summary>
        ''' Appends name="value" with a leading space, lower-casing the name by default, so
        ''' ("Title", "x") appends  title="x".
        ''' </summary>
        Public Sub AddAttribute(ByRef strBuilder As StringBuilder, ByVal propName As String, ByVal propValue As String)
            AddAttribute(strBuilder, propName, propValue, True)
        End Sub
        Public Sub AddAttribute(ByRef strBuilder As StringBuilder, ByVal propName As String, ByVal propValue As String, lowerCaseElementName As Boolean)

            strBuilder.Append(" ")
            If lowerCaseElementName Then
                strBuilder.Append(propName.ToLower)
            Else
                strBuilder.Append(propName)
            End If
            strBuilder.Append("=""")
            ' The value is appended unescaped, so it must already be attribute-safe (for example
            ' passed through XmlSafeValue) and contain no double quote.
            strBuilder.Append(propValue)
            strBuilder.Append("""")
        End Sub
        Public Sub AddElement(ByRef strBuilder As StringBuilder, ByVal propName As String, ByVal propValue As String)
            AddElement(strBuilder, propName, propValue, True)
        End Sub
        ''' <summary>
        ''' Appends &lt;name&gt;value&lt;/name&gt;, applying the same casing to both tags; the value
        ''' is inserted as-is and may contain markup.
        ''' </summary>
        Public Sub AddElement(ByRef strBuilder As StringBuilder, ByVal propName As String, ByVal propValue As String, lowerCaseElementName As Boolean)
            strBuilder.Append("<")
            If lowerCaseElementName Then
                strBuilder.Append(propName.ToLower)
            Else
                strBuilder.Append(propName)
            End If

            strBuilder.Append(">")

            strBuilder.Append(propValue)

            strBuilder.Append("</")
            If lowerCaseElementName Then
                strBuilder.Append(propName.ToLower)
            Else
                strBuilder.Append(propName)
            End If
            strBuilder.Append(">")
        End Sub
        ''' <summary>
        ''' Checks against the platform's invalid file-name characters, which include path
        ''' separators, so a full path returns True.
        ''' </summary>
        Public Function ContainsInvalidChars(ByVal filename As String) As Boolean
            For Each InvalidChar As Char In System.IO.Path.GetInvalidFileNameChars
                If filename.Contains(InvalidChar) Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Ties a cache entry to the portal-settings cache key; when that key is removed or
        ''' changed, dependent entries are evicted.
        ''' </summary>
        Public Function PortalDependency(ByVal PortalId As Integer) As CacheDependency
            Return New CacheDependency(Nothing, New String() {Settings.PortalSettings.CacheKey(PortalId)})
        End Function
        ''' <summary>
        ''' Strips a leading "~/" and joins the rest under the application folder with Windows
        ''' separators; for example "~/Portals/0/a.txt" becomes the application path plus
        ''' "\Portals\0\a.txt".
        ''' </summary>
        Public Function ServerMapPath(ByVal file As String) As String
            If file.StartsWith("~/") Then file = Mid(file, 3)
            file = file.Replace("/", "\")
            file = DotNetNuke.Common.Globals.ApplicationMapPath & "\" & file
            Return file
        End Function
#Region "SetNull Methods"
        ''' <summary>
        ''' The object overloads map only DBNull to the DNN Null sentinel. A Nothing value is
        ''' converted instead, giving DateTime.MinValue here, 0 for the numeric overloads and "" for
        ''' strings, and unconvertible values throw.
        ''' </summary>
        Public Function SetNullDateTime(ByVal objValue As Object) As DateTime
            Dim objDateTime As DateTime = Null.NullDate
            If Not IsDBNull(objValue) Then
                objDateTime = Convert.ToDateTime(objValue)
            End If
            Return objDateTime
        End Function
        ''' <summary>
        ''' The reader overloads swallow every exception, so a missing column or unconvertible value
        ''' quietly returns the sentinel.
        ''' </summary>
        Public Function SetNullDateTime(ByVal dr As IDataReader, ByVal column As String) As DateTime
            Dim objDateTime As DateTime = Null.NullDate
            Try
                If Not IsDBNull(dr(column)) Then
                    objDateTime = Convert.ToDateTime(dr(column))
                End If
            Catch
            End Try
            Return objDateTime
        End Function

        Public Function SetNullInteger(ByVal objValue As Object) As Integer
            Dim objInteger As Integer = Null.NullInteger
            If Not IsDBNull(objValue) Then
                objInteger = Convert.ToInt32(objValue)
            End If
            Return objInteger
        End Function
        Public Function SetNullInteger(ByVal dr As IDataReader, ByVal column As String) As Integer
            Dim objInteger As Integer = Null.NullInteger
            Try
                If Not IsDBNull(dr(column)) Then
                    objInteger = Convert.ToInt32(dr(column))
                End If
            Catch
            End Try
            Return objInteger
        End Function

        Public Function SetNullSingle(ByVal objValue As Object) As Single
            Dim objSingle As Single = Null.NullSingle
            If Not IsDBNull(objValue) Then
                objSingle = Convert.ToSingle(objValue)
            End If
            Return objSingle
        End Function
        Public Function SetNullSingle(ByVal dr As IDataReader, ByVal column As String) As Single
            Dim objSingle As Single = Null.NullSingle
            Try
                If Not IsDBNull(dr(column)) Then
                    objSingle = Convert.ToSingle(dr(column))
                End If
            Catch
            End Try

            Return objSingle
        End Function

        Public Function SetNullString(ByVal objValue As Object) As String
            Dim objString As String = Null.NullString
            If Not IsDBNull(objValue) Then
                objString = Convert.ToString(objValue)
            End If
            Return objString
        End Function
        Public Function SetNullString(ByVal dr As IDataReader, ByVal column As String) As String
            Dim objString As String = Null.NullString
            Try
                If Not IsDBNull(dr(column)) Then
                    objString = Convert.ToString(dr(column))
                End If
            Catch
            End Try
            Return objString
        End Function
#End Region

        ''' <summary>
        ''' Prefers DNN's current PortalSettings and, if that is unavailable or throws, rebuilds
        ''' settings from the request's host alias. It returns Nothing outside a web request or when
        ''' no alias matches.
        ''' </summary>
        Public Function GetPortalSettings() As PortalSettings
            Dim _portalSettings As PortalSettings = Nothing
            Try
                _portalSettings = PortalSettings.Current
            Catch ex As Exception
            End Try
            If _portalSettings Is Nothing Then
                If HttpContext.Current IsNot Nothing Then
                    'THis is a hack to resolve some issues with getting the correct portal alias setting someitmes
                    Dim requestAliasName As String = Nothing
                    ' The first lookup uses the bare host name, lower-cased.
                    requestAliasName = HttpContext.Current.Request.Url.Host.ToLower
                    Dim objPortalAlias As PortalAliasInfo = Nothing
                    objPortalAlias = PortalAliasController.Instance.GetPortalAlias(requestAliasName)
                    If objPortalAlias Is Nothing Then
                        ' The second lookup uses DNN's domain name including the application path,
                        ' with slashes trimmed, so sites installed in a virtual directory can
                        ' still match their alias.
                        requestAliasName = DotNetNuke.Common.Globals.GetDomainName(HttpContext.Current.Request, True)
                        requestAliasName = requestAliasName.Trim("/"c)
                        objPortalAlias = PortalAliasController.Instance.GetPortalAlias(requestAliasName)
                    End If
                    If objPortalAlias IsNot Nothing Then
                        ' Null.NullInteger is passed as the tab id, so the settings describe the
                        ' portal without an active tab.
                        _portalSettings = New PortalSettings(Null.NullInteger, objPortalAlias)
                        ' Stores the settings in the request's Items under "PortalSettings";
                        ' Items.Add throws if that key is already present.
                        HttpContext.Current.Items.Add("PortalSettings", _portalSettings)
                    End If
                End If
            End If
            Return _portalSettings
        End Function
        Public Sub CopyBigFile(ByVal sourcePath As String, ByVal destinationPath As String)
            ' The source allows other processes to delete or rename it while it is read, but not
            ' to write it; the destination is created or truncated and held exclusively.
            Using sourceStream As New FileStream(sourcePath, FileMode.Open, FileAccess.Read, FileShare.Delete)
                Using destinationStream As New FileStream(destinationPath, FileMode.Create, FileAccess.Write, FileShare.None)
                    CopyBigStream(sourceStream, destinationStream)
                End Using
            End Using
        End Sub
        ''' <summary>
        ''' Copies from the source's current position to its end, bufferSize bytes at a time; the
        ''' final pass writes zero bytes and ends the loop. The destination is not flushed or
        ''' rewound.
        ''' </summary>
        Public Sub CopyBigStream(ByVal source As IO.Stream, ByVal destination As IO.Stream, ByVal bufferSize As Integer)
            'Copy Stream
            Dim buffer(bufferSize) As Byte
            Dim n As Integer 'Number of bytes to write
            Do
                n = source.Read(buffer, 0, bufferSize)
                destination.Write(buffer, 0, n)
            Loop While n <> 0
        End Sub
        Public Sub CopyBigStream(ByVal source As IO.Stream, ByVal destination As IO.Stream)
            'Copy Stream
            CopyBigStream(source, destination, 25000)
        End Sub
        ''' <summary>
        ''' Seekable streams report their full Length regardless of the current position; otherwise
        ''' the entry's recorded FileSize is used.
        ''' </summary>
        Public Function GetEntryLength(ByVal Entry As EntryInfo, ByVal Stream As Stream) As Long
            If Stream.CanSeek Then
                Return Stream.Length
            Else
                Return Entry.FileSize
            End If
        End Function

        ''' <summary>
        ''' The format "Yes;No" gives "Yes" for True and "No" for False; text after the first ";"
        ''' all belongs to the false value.
        ''' </summary>
        Public Function FormatBoolean(value As Boolean, format As String) As String
            If String.IsNullOrEmpty(format) Then
                'No format, return true/false
                Return value.ToString
            ElseIf format.Contains(";") Then
                'Format is in the form of "True Value;False Value"
                If value Then
                    Return Left(format, format.IndexOf(";"))
                Else
                    ' IndexOf is zero-based and Mid is one-based, so +2 starts just past the ";".
                    ' With "Yes;No", IndexOf is 3 and Mid begins at position 5.
                    Return Mid(format, format.IndexOf(";") + 2)
                End If
            Else
                'Cannot interpret format string
                Return value.ToString
            End If
        End Function
        ''' <summary>
        ''' A serialization function for DateTime
        ''' <remarks>This is a crude way to formate dates consistently in Javascript, XML and SQL formats.  
        ''' For Java date formats, use newDate.parse("value")</remarks>
        ''' </summary>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DateSerialize(value As DateTime) As String
            ' In .NET custom formats ":" is the culture's time separator, so DateDeserialize's
            ' colon pattern matches only when the current culture uses ":".
            Return value.ToString("yyyy-MM-dd HH:mm:ss")
        End Function
        ''' <summary>
        ''' Returns DateTime(1,1,1) when no match is found or any conversion fails, because the
        ''' exception is swallowed before result is reassigned.
        ''' </summary>
        Public Function DateDeserialize(value As String) As DateTime
            Dim result As New DateTime(1, 1, 1)
            Try
                ' The pattern is not anchored, so the first date-time-shaped substring anywhere in
                ' value is used.
                Dim m As Match = Regex.Match(value, "(\d\d\d\d)-(\d\d)-(\d\d) (\d\d):(\d\d):(\d\d)")
                ' DateSerial rolls out-of-range parts forward, so month 13 becomes January of the
                ' following year. Time parts are added as offsets, so hour 24 moves to the next
                ' day.
                result = DateSerial(CType(m.Groups(1).Value, Integer), CType(m.Groups(2).Value, Integer), CType(m.Groups(3).Value, Integer))
                result = result.AddHours(CType(m.Groups(4).Value, Integer)).AddMinutes(CType(m.Groups(5).Value, Integer)).AddSeconds(CType(m.Groups(6).Value, Integer))

            Catch
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Prefixes each item with the separator and then drops the first one; ["a","b"] with ", "
        ''' gives "a, b", and an empty or Nothing list gives "".
        ''' </summary>
        Public Function Serialize(list As List(Of String), seperator As String) As String
            If list Is Nothing Then Return ""
            Dim s As String = ""
            For Each x As String In list
                s &= seperator & x
            Next
            Return Mid(s, Len(seperator) + 1)
        End Function
        ''' <summary>
        ''' Replaces list with a new instance, which is why it is ByRef. An empty input yields one
        ''' empty item, and Nothing input throws.
        ''' </summary>
        Public Sub Deserialize(ByRef list As List(Of String), seperator As Char, input As String)
            list = New List(Of String)
            For Each x As String In input.Split(seperator)
                list.Add(x)
            Next
        End Sub

        Public Function GetEmbeddedResource(resourceName As String) As String
            ' The name is relative to the "Welnovel.DNN.Modules.DMX." root. A name not found gives
            ' no stream, and the StreamReader constructor then throws.
            Using streamReader As New StreamReader(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Welnovel.DNN.Modules.DMX." & resourceName))
                Return streamReader.ReadToEnd()
            End Using
        End Function

        Public Sub InjectJqueryTableStriping(ByRef page As Page, tableClass As String, stripeClass As String)
            ' jQuery's :even filter is zero-based, so the first, third, fifth and following rows
            ' get stripeClass; the page must load jQuery before this runs.
            Dim script As String = String.Format("$("".{0} tr:even"").addClass(""{1}"");", tableClass, stripeClass)
            script = "$(document).ready(function(){" & script & "});"
            ' The key includes tableClass, so each table class registers once per page; a second
            ' call with the same key leaves the first script in place.
            page.ClientScript.RegisterClientScriptBlock(GetType(String), "stripe" & tableClass, script, True)
        End Sub

        ''' <summary>
        ''' The name starts with "_temp_" plus a 14-digit timestamp, exactly 20 characters, which is
        ''' the prefix CleanTempDirectory compares, followed by 10 to 15 random letters.
        ''' </summary>
        Public Function GetTempFilename() As String
            Return "_temp_" & Format(Now, "yyyyMMddHHmmss") & RandomString(10, 15) & ".resources"
        End Function

        Public Function GetTempFilepath(PortalId As Integer) As String
            Dim filepath As String
            filepath = GetTempFilename()
            ' The file name is appended directly, so the mapped temporary folder is expected to
            ' end with a separator.
            filepath = Paths.GetMappedPath(Paths.PathTypes.TemporaryFiles, PortalId) & filepath
            Return filepath
        End Function

        ''' <summary>
        ''' Defaults to removing temporary files named more than one hour before now.
        ''' </summary>
        Public Sub CleanTempDirectory(PortalId As Integer)
            CleanTempDirectory(PortalId, Now.AddHours(-1))
        End Sub
        ''' <summary>
        ''' Age comes from the timestamp in the file name, not from file-system times.
        ''' </summary>
        Public Sub CleanTempDirectory(PortalId As Integer, ThresholdTime As DateTime)
            Dim sThreshold As String = "_temp_" & Format(ThresholdTime, "yyyyMMddHHmmss")
            For Each filename As String In Directory.GetFiles(Paths.GetMappedPath(Paths.PathTypes.TemporaryFiles, PortalId))
                ' Fixed-width digits make string order match time order, so "_temp_" plus an
                ' earlier timestamp sorts lower. Any file whose first 20 characters sort below the
                ' threshold is deleted, whatever its name pattern.
                If Left(Path.GetFileName(filename), 20) < sThreshold Then
                    'Less than the threshold, so delete it
                    Try
                        File.Delete(filename)
                    Catch ex As Exception
                        LoggingController.LogMessage(SimpleLogger.Level.Error, "While cleaning up could not delete {0}", filename)
                    End Try
                End If
            Next
        End Sub
        ''' <summary>
        ''' Unlike CleanTempDirectory, this works on the shared temporary folder with no portal id,
        ''' uses file creation time and a 20-minute limit, removes every file regardless of name,
        ''' and ignores delete failures.
        ''' </summary>
        Public Sub CleanupTempDir()
            Dim threshold As DateTime = Now.AddMinutes(-20)
            For Each filename As String In Directory.GetFiles(Paths.GetMappedPath(Paths.PathTypes.TemporaryFiles))
                Dim p As New FileInfo(filename)
                If p.CreationTime < threshold Then
                    'It is older than an cleanup time
                    Try
                        p.Delete()
                    Catch ex As Exception
                        'Ignore
                    End Try
                End If
            Next
        End Sub
        ''' <summary>
        ''' Appends to FileList without clearing it: a folder's files are added before its
        ''' subfolders. FileList must already exist.
        ''' </summary>
        Public Sub GetFileListRecursive(Directory As String, ByRef FileList As List(Of String))
            ' The parameter named Directory hides System.IO.Directory, hence the IO. qualifier on
            ' these calls.
            For Each filename As String In IO.Directory.GetFiles(Directory, "*.*")
                FileList.Add(filename)
            Next
            For Each dir As String In IO.Directory.GetDirectories(Directory)
                GetFileListRecursive(dir, FileList)
            Next
        End Sub

        ''' <summary>
        ''' Same two-digit padding as DNNVersionAsString, for any Version; 7.3.12 gives "07.03.12".
        ''' </summary>
        Public Function ToVersionString(v As Version) As String
            Return String.Format("{0:00}.{1:00}.{2:00}", v.Major, v.Minor, v.Build)
        End Function

        ''' <summary>
        ''' The check is case-sensitive: EnsureEndsWith("a/", "/") returns "a/" unchanged, and "a"
        ''' becomes "a/".
        ''' </summary>
        Public Function EnsureEndsWith(input As String, endWith As String) As String
            If input.EndsWith(endWith) Then Return input
            Return input & endWith
        End Function
#End Region
    End Module

End Namespace
