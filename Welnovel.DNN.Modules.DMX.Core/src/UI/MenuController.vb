' Loads, caches and repairs each portal's XSLT menu stylesheets, and gathers the localized menu
' resource text. MenuXsl first checks the DNN data cache for a compiled transform. On a miss it
' copies any missing shipped default menus into the portal's menu folder, falls back to
' DefaultMenu, and caches the result against the file. When compiling fails, CheckAddonInclusion
' rewrites the stylesheet's xsl:include and xsl:call-template elements to match the addon folders
' that hold a Menu.resources file. MenuResources joins the data entries of the core and addon resx
' files. CopyNewMenus and ResetMenus seed or overwrite the portal copies and run the same
' inclusion check on each file.
Imports System.Web
Imports System.Web.Mail
Imports System.Web.Caching
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Welnovel.DNN.Modules.DMX.Common

Namespace UI

''' <summary>
''' Holds no state: every member is Shared and works on menu files on disk and entries in the DNN
''' data cache.
''' </summary>
Public Class MenuController

    ''' <summary>
    ''' The cache key combines the file root and PortalId, so each portal caches the menu compiled
    ''' from its own file.
    ''' </summary>
    Public Shared Function MenuXsl(ByVal BaseFileRoot As String, ByVal PortalId As Integer, ByVal ModuleId As Integer) As XslCompiledTransform
        Dim _Xsl As XslCompiledTransform = Nothing

        ' An empty root means the default menu, so portal 0 then uses the key "DefaultMenu-0".
        If BaseFileRoot = "" Then BaseFileRoot = "DefaultMenu"

        ' For root "Sidebar" and portal 3 the key is "Sidebar-3". ModuleId is not part of the key,
        ' so all modules of a portal that use the same root share one compiled transform.
        Dim menukey As String = BaseFileRoot & "-" & PortalId.ToString

        Try
            ' Any exception from the lookup or the cast is swallowed, which leaves _Xsl Nothing so
            ' the file is loaded instead.
            _Xsl = CType(DotNetNuke.Common.Utilities.DataCache.GetCache(menukey), XslCompiledTransform)
        Catch exc As Exception
        End Try

        If _Xsl Is Nothing Then
            ' Menu stylesheets carry the .resources extension, e.g. "Sidebar.resources" in the
            ' portal's mapped menu folder.
            Dim MenuXslFile As String = Paths.GetMappedPath(Paths.PathTypes.Menu, PortalId) + BaseFileRoot + ".resources"

            Try
                ' CopyNewMenus only adds files named in the shipped DefaultMenus folder, so a
                ' custom root can still be missing after it runs.
                If Not File.Exists(MenuXslFile) Then
                    CopyNewMenus(PortalId)
                End If

                ' The fallback file is cached under the requested root's key, so later requests
                ' for that root get the default menu straight from the cache.
                If Not File.Exists(MenuXslFile) Then
                    MenuXslFile = Paths.GetMappedPath(Paths.PathTypes.Menu, PortalId) + "DefaultMenu.resources"
                End If

                _Xsl = New XslCompiledTransform()
                ' Load compiles the stylesheet together with its xsl:include files; a parse or
                ' compile error in any of them jumps to the outer Catch.
                _Xsl.Load(MenuXslFile)

                Try
                    ' The dependency watches only the main stylesheet file, so editing that file
                    ' evicts the entry. A failure to cache is ignored and the loaded transform is
                    ' still returned.
                    Dim dependency As CacheDependency = New CacheDependency(MenuXslFile)
                    DotNetNuke.Common.Utilities.DataCache.SetCache(menukey, _Xsl, New DotNetNuke.Services.Cache.DNNCacheDependency(dependency))
                Catch exc As Exception
                End Try

            Catch exc As Exception
                'the main file has an error...

                'check paths
                CheckAddonInclusion(MenuXslFile)

                ' Callers get Nothing when the menu could not be compiled and must handle it.
                Return Nothing
            End Try
        End If

        Return _Xsl
    End Function

    Public Shared Function MenuResources(ByVal PortalId As Integer, ByVal Locale As String) As String
        ' For portal 0 and locale "de-DE" the key is "DMXMenu0-de-DE".
        Dim key As String = "DMXMenu" + PortalId.ToString + "-" + Locale

        Dim resources As String = Nothing

        Try
            resources = CStr(DotNetNuke.Common.Utilities.DataCache.GetCache(key))
        Catch exc As Exception
        End Try

        ' The text is cached without a file dependency, so changes to resx files are only seen
        ' once this entry leaves the cache.
        If resources Is Nothing Then

            Dim sb As New StringBuilder

            Dim resourceFolder As String = "~/DesktopModules/Welnovel/DMX/App_LocalResources/"

            'Add Menu Resources
            AddMenuResourceFile(sb, resourceFolder, PortalId, Locale)

            '   Now add all addons' Resources
            '   Read each Addon Folder
            Dim AddonsFolderPath As String = HttpContext.Current.Server.MapPath("~/DesktopModules/Welnovel/DMX/Addons")
            ' An addon folder contributes only if it has a neutral Menu.ascx.resx; localized files
            ' alone are not read.
            If Directory.Exists(AddonsFolderPath) Then
                Dim rootdir As New DirectoryInfo(AddonsFolderPath)
                Dim dirs() As DirectoryInfo = rootdir.GetDirectories
                For Each dir As DirectoryInfo In dirs
                    resourceFolder = "~/DesktopModules/Welnovel/DMX/Addons/" & dir.Name & "/App_LocalResources/"

                    'check if the resource file exists
                    If File.Exists(HttpContext.Current.Server.MapPath(resourceFolder + "Menu.ascx.resx")) Then
                        AddMenuResourceFile(sb, resourceFolder, PortalId, Locale)
                    End If
                Next
            End If

            ' The result is a sequence of fragments, one per file read, each starting with
            ' "<root>" and running to that file's end, so the string holds several root elements
            ' back to back.
            resources = sb.ToString

            DotNetNuke.Common.Utilities.DataCache.SetCache(key, resources)
        End If

        Return resources
    End Function

    ''' <summary>
    ''' Files are appended from most to least specific. For locale "fr-FR" and portal 2 the order is
    ''' Menu.ascx.fr-FR.Portal-2.resx, Menu.ascx.fr-FR.resx, Menu.ascx.resx. For the system locale
    ''' it is the portal file, then the neutral file. Every existing file adds its own fragment, and
    ''' duplicate keys are not merged.
    ''' </summary>
    Private Shared Sub AddMenuResourceFile(ByRef sb As StringBuilder, ByVal path As String, ByVal PortalId As Integer, ByVal Locale As String)
        Dim resFile As String = ""

        ' This is plain string equality, so the locale must match SystemLocale exactly, including
        ' case.
        If Locale = DotNetNuke.Services.Localization.Localization.SystemLocale Then
            'Portal Specific File
            resFile = HttpContext.Current.Server.MapPath(DotNetNuke.Common.Globals.ResolveUrl(path + "Menu.ascx.Portal-" + PortalId.ToString + ".resx"))
            TestAndReadResources(sb, resFile)

            'Default File
            resFile = HttpContext.Current.Server.MapPath(DotNetNuke.Common.Globals.ResolveUrl(path + "Menu.ascx.resx"))
            TestAndReadResources(sb, resFile)
        Else
            'Portal Specific File
            resFile = HttpContext.Current.Server.MapPath(DotNetNuke.Common.Globals.ResolveUrl(path + "Menu.ascx." + Locale + ".Portal-" + PortalId.ToString + ".resx"))
            TestAndReadResources(sb, resFile)
            'Default File for specific locale
            resFile = HttpContext.Current.Server.MapPath(DotNetNuke.Common.Globals.ResolveUrl(path + "Menu.ascx." + Locale + ".resx"))
            TestAndReadResources(sb, resFile)
            'Default File
            resFile = HttpContext.Current.Server.MapPath(DotNetNuke.Common.Globals.ResolveUrl(path + "Menu.ascx.resx"))
            TestAndReadResources(sb, resFile)
        End If
    End Sub

    ''' <summary>
    ''' Drops the resx header and schema by skipping lines up to the first one containing "&lt;data
    ''' ", then appends "&lt;root&gt;", that line and the rest of the file. The rest includes the
    ''' file's own closing root tag, so each file adds one complete root element.
    ''' </summary>
    Private Shared Sub TestAndReadResources(ByRef sb As StringBuilder, ByVal filePath As String)
        If File.Exists(filePath) Then
            Using sr As StreamReader = New StreamReader(filePath)
                Dim line As String
                ' Read the lines from the file until the end 
                ' of the file is reached.
                ' Jump the header by reading until "<data"
                Do
                    ' ReadLine returns Nothing at end of file, which stops the loop when no data
                    ' line exists.
                    line = sr.ReadLine()
                Loop Until line Is Nothing OrElse line.Contains("<data ")

                ' A file without any data entry adds nothing, not even the opening "<root>".
                If line IsNot Nothing Then
                    sb.Append("<root>")
                    'Add the last line read
                    sb.Append(line)

                    If sr.EndOfStream = False Then
                        ' Read the rest of the file and add it to the string builder
                        sb.Append(sr.ReadToEnd())
                    End If
                End If

            End Using
        End If
    End Sub

    ''' <summary>
    ''' Compares the stylesheet's includes with the addon folders and rewrites the file only if they
    ''' disagree. dom.Load throws on a malformed file, and that exception is not caught here.
    ''' </summary>
    Private Shared Sub CheckAddonInclusion(ByVal MenuXslFile As String)
        Dim dom As New XmlDocument()
        Dim modified As Boolean = False
        dom.Load(MenuXslFile)
        Dim nsm As New XmlNamespaceManager(dom.NameTable)
        ' Binds the xsl prefix for the XPath queries, so they match the XSLT namespace whatever
        ' prefix the file itself uses.
        nsm.AddNamespace("xsl", "http://www.w3.org/1999/XSL/Transform")

        'Is the referenced file inside addon folder? It should be present, after copy the menu file from compiled modules to the menus location
        For Each includeAddon As XmlNode In dom.SelectNodes("xsl:stylesheet/xsl:include", nsm)
            ' The href is resolved against Paths.GetPath(Menu), the overload without a portal id.
            Dim href As String = includeAddon.Attributes("href").InnerText
            Dim path As String = Paths.GetPath(Paths.PathTypes.Menu) & href

            If Not File.Exists(HttpContext.Current.Server.MapPath(path)) Then
                modified = True
            End If

            ' An href with a slash, such as "Gallery/Menu.resources", is treated as an addon
            ' include; the text before the first slash must name an existing folder under Addons.
            If href.Contains("/") Then
                If Not Directory.Exists(HttpContext.Current.Server.MapPath("~/DesktopModules/Welnovel/DMX/Addons/" & Left(href, href.IndexOf("/")))) Then
                    modified = True
                End If
            End If

        Next

        'Are Addon Resources Included?
        Dim AddonsFolderPath As String = HttpContext.Current.Server.MapPath("~/DesktopModules/Welnovel/DMX/Addons")
        If Directory.Exists(AddonsFolderPath) Then
            Dim rootdir As New DirectoryInfo(AddonsFolderPath)
            Dim dirs() As DirectoryInfo = rootdir.GetDirectories
            For Each dir As DirectoryInfo In dirs

                Dim addonMenuPath As String = HttpContext.Current.Server.MapPath("~/DesktopModules/Welnovel/DMX/Addons/" & dir.Name & "/Menu.resources")
                ' Central copy of the addon's menu, under the menu path from GetMappedPath without
                ' a portal id.
                Dim menuFileCopy As String = Paths.GetMappedPath(Paths.PathTypes.Menu) & dir.Name & "/Menu.resources"
                'does the original exist?
                If File.Exists(addonMenuPath) Then
                    If Not File.Exists(menuFileCopy) Then
                        'No central copy exists, so need to recreate all files
                        modified = True
                    Else
                        'It exist, but is it included?
                        Dim node As XmlNode = dom.SelectSingleNode("xsl:stylesheet/xsl:include[@href='" & dir.Name & "/Menu.resources']", nsm)
                        If node Is Nothing Then
                            'Not included yet, then we need to recreate it
                            modified = True
                        End If
                    End If
                End If
            Next
        End If

        ' Rebuild: remove stale includes, re-add one include per addon, then fix the template
        ' calls.
        If modified Then
            'Remove references to addons not copied
            Dim currentIncludes As New List(Of XmlNode)
            For Each includeNode As XmlNode In dom.SelectNodes("xsl:stylesheet/xsl:include", nsm)
                currentIncludes.Add(includeNode)
            Next
            For Each node As XmlNode In currentIncludes
                Dim href As String = node.Attributes("href").InnerText
                ' A local include such as "Common.resources" is kept only if its file exists.
                ' Every addon include is removed here and re-added below when the addon still
                ' ships a menu.
                If Not href.Contains("/") Then
                    Dim path As String = Paths.GetPath(Paths.PathTypes.Menu) & href

                    If Not File.Exists(HttpContext.Current.Server.MapPath(path)) Then

                        dom.SelectSingleNode("xsl:stylesheet", nsm).RemoveChild(node)

                    End If
                Else
                    dom.SelectSingleNode("xsl:stylesheet", nsm).RemoveChild(node)
                End If
            Next

            'Read each Addon Folder
            If Directory.Exists(AddonsFolderPath) Then
                Dim rootdir As New DirectoryInfo(AddonsFolderPath)
                Dim dirs() As DirectoryInfo = rootdir.GetDirectories
                For Each dir As DirectoryInfo In dirs
                    Dim addonMenuPath As String = HttpContext.Current.Server.MapPath("~/DesktopModules/Welnovel/DMX/Addons/" & dir.Name & "/Menu.resources")
                    Dim menuFileCopy As String = Paths.GetMappedPath(Paths.PathTypes.Menu) & dir.Name & "/Menu.resources"
                    'does the original exist?
                    If File.Exists(addonMenuPath) Then
                        ' Copies when the central copy is missing or the addon's file has a newer
                        ' LastWriteTime, overwriting the old copy.
                        If Not File.Exists(menuFileCopy) OrElse New FileInfo(addonMenuPath).LastWriteTime > New FileInfo(menuFileCopy).LastWriteTime Then
                            'No central copy exists, so need to copy the file

                            Directory.CreateDirectory(Paths.GetMappedPath(Paths.PathTypes.Menu) & dir.Name)
                            File.Copy(addonMenuPath, Paths.GetMappedPath(Paths.PathTypes.Menu) & dir.Name & "/Menu.resources", True)

                        End If
                        ' The include is appended for every addon that has a menu file, whether or
                        ' not it was copied just now.
                        AddExternalMenuResource(dom, nsm, dir.Name & "/" & "Menu.resources", dir.Name)
                    End If
                Next

            End If

            'Map included menus
            Dim included As New Dictionary(Of String, String)

            ' Maps each named top-level template of every include to that include's href. The
            ' included file must exist, or Load throws. Template names must be unique across all
            ' includes and the main file, because Dictionary.Add throws on a repeated name and the
            ' file is then not saved.
            For Each node As XmlNode In dom.SelectNodes("xsl:stylesheet/xsl:include", nsm)
                Dim href As String = node.Attributes("href").InnerText
                Dim path As String = Paths.GetPath(Paths.PathTypes.Menu) & href
                Dim includeXsl As New XmlDocument()
                includeXsl.Load(HttpContext.Current.Server.MapPath(path))
                Dim includeNsm As New XmlNamespaceManager(includeXsl.NameTable)
                includeNsm.AddNamespace("xsl", "http://www.w3.org/1999/XSL/Transform")
                For Each subnode As XmlNode In includeXsl.SelectNodes("xsl:stylesheet/xsl:template", includeNsm)

                    If subnode.Attributes("name") IsNot Nothing Then
                        ' A template without a name attribute is skipped.
                        included.Add(subnode.Attributes("name").InnerText, href)
                    End If
                Next
            Next

            'Map local menus
            For Each subnode As XmlNode In dom.SelectNodes("//xsl:template", nsm)
                ' Templates in the main file map to "", which marks them as local.
                If subnode.Attributes("name") IsNot Nothing Then
                    included.Add(subnode.Attributes("name").InnerText, "")
                End If
            Next

            'Ensure all menu references are available
            For Each subnode As XmlNode In dom.SelectNodes("//xsl:call-template", nsm).Cast(Of XmlNode)().ToList()
                ' A call-template naming no known template is removed. The ToList snapshot lets
                ' nodes be removed during the loop.
                If Not included.ContainsKey(subnode.Attributes("name").InnerText) Then
                    subnode.ParentNode.RemoveChild(subnode)
                End If
            Next

            'Add a template call for menus without references
            For Each menu As String In included.Keys
                ' Only templates from included files whose names contain a hyphen get an automatic
                ' call.
                If included(menu) <> "" Then
                    If menu.Contains("-") Then
                        ' Mid is 1-based and LastIndexOf 0-based, so +2 starts just after the last
                        ' hyphen. For "Gallery-Tools", LastIndexOf gives 7 and Mid starts at 9,
                        ' giving "Tools".
                        Dim menuName As String = Mid(menu, menu.LastIndexOf("-") + 2)
                        AddTemplateReference(dom, nsm, menuName, menu)
                    End If
                End If

            Next

            ' Overwrites the stylesheet in place.
            dom.Save(MenuXslFile)
        End If

    End Sub

    Private Shared Sub AddExternalMenuResource(ByRef menu As XmlDocument, ByRef nsm As XmlNamespaceManager, ByVal href As String, ByVal identifier As String)
        ' Appended as the last child of the stylesheet root, after any existing top-level
        ' elements.
        Dim Node As XmlNode = menu.CreateElement("xsl:include", "http://www.w3.org/1999/XSL/Transform")
        Dim attr As XmlAttribute = menu.CreateAttribute("href")
        attr.InnerText = href
        Node.Attributes.Append(attr)
        menu.SelectSingleNode("xsl:stylesheet", nsm).AppendChild(Node)
    End Sub

    ''' <summary>
    ''' The host is the first element "item" whose Value equals menuID, or failing that the template
    ''' named menuID. If neither exists, nothing is added. A call-template is added only if the host
    ''' has no direct child calling that name, so repeated rebuilds do not duplicate calls.
    ''' </summary>
    Private Shared Sub AddTemplateReference(ByRef menu As XmlDocument, ByRef nsm As XmlNamespaceManager, ByVal menuID As String, ByVal identifier As String)
        Dim template As XmlNode = menu.SelectSingleNode("//item[@Value='" & menuID & "']", nsm)
        If template Is Nothing Then
            template = menu.SelectSingleNode("//xsl:template[@name='" & menuID & "']", nsm)
        End If

        If template IsNot Nothing Then
            Dim Node As XmlNode = template.SelectSingleNode("xsl:call-template[@name='" & identifier & "']", nsm)
            If Node Is Nothing Then
                Node = menu.CreateElement("xsl:call-template", "http://www.w3.org/1999/XSL/Transform")
                Dim attr As XmlAttribute = menu.CreateAttribute("name")
                attr.InnerText = identifier
                Node.Attributes.Append(attr)
                template.AppendChild(Node)
            End If
        End If

    End Sub

    Public Shared Sub CopyNewMenus(ByVal PortalId As Integer)
        Dim mappedPath As String = Paths.GetMappedPath(Paths.PathTypes.Menu, PortalId)
        Dim di As New DirectoryInfo(HttpContext.Current.Server.MapPath(DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/Resources/DefaultMenus/")))
        ' Copies every file in DefaultMenus, whatever its extension, that is not yet in the portal
        ' folder. Existing portal files are left untouched, and each newly copied file gets the
        ' inclusion check.
        For Each aryFi As FileInfo In di.GetFiles
            If Not File.Exists(mappedPath + aryFi.Name) Then
                File.Copy(aryFi.FullName, mappedPath + aryFi.Name)
                CheckAddonInclusion(mappedPath + aryFi.Name)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deletes each addon's Menu.resources copy in the portal's menu folder. Then it overwrites
    ''' every .resources file with the shipped default, which discards portal edits, and runs the
    ''' inclusion check on each.
    ''' </summary>
    Public Shared Sub ResetMenus(ByVal PortalId As Integer)
        Dim mappedPath As String = Paths.GetMappedPath(Paths.PathTypes.Menu, PortalId)

        'First delete menus on child folders
        Dim AddonsFolderPath As String = HttpContext.Current.Server.MapPath("~/DesktopModules/Welnovel/DMX/Addons")
        If Directory.Exists(AddonsFolderPath) Then
            Dim rootdir As New DirectoryInfo(AddonsFolderPath)
            Dim dirs() As DirectoryInfo = rootdir.GetDirectories
            For Each dir As DirectoryInfo In dirs

                'Get the resource file from the addon
                Dim addonMenuPath As String = HttpContext.Current.Server.MapPath("~/DesktopModules/Welnovel/DMX/Addons/" & dir.Name & "/Menu.resources")

                'Does it exist the copy inside child folder?
                Dim menuFileCopy As String = mappedPath & dir.Name & "/Menu.resources"
                If File.Exists(menuFileCopy) Then
                    File.Delete(menuFileCopy)
                End If
            Next
        End If

        Dim di As New DirectoryInfo(HttpContext.Current.Server.MapPath(DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/Resources/DefaultMenus/")))
        For Each aryFi As FileInfo In di.GetFiles("*.resources")
            File.Copy(aryFi.FullName, mappedPath + aryFi.Name, True)
            CheckAddonInclusion(mappedPath + aryFi.Name)
        Next
    End Sub

    Public Shared Function AvailableMenus(ByVal PortalId As Integer) As List(Of String)
        Dim _menus As New List(Of String)
        Dim di As New DirectoryInfo(Paths.GetMappedPath(Paths.PathTypes.Menu, PortalId))
        For Each aryFi As FileInfo In di.GetFiles
            ' Matches case-insensitively a name without dots, then any one character, then
            ' "Resources". "Sidebar.resources" yields "Sidebar", while "Top.Nav.resources" does
            ' not match.
            Dim match As Match = Regex.Match(aryFi.Name, "(?i)^([^\.]+).Resources(?-i)")
            If match.Success Then
                _menus.Add(match.Groups(1).Value)
            End If
        Next
        Return _menus
    End Function

End Class

End Namespace
