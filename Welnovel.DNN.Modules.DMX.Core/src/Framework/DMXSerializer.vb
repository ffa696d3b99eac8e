' Moves a DMX module's settings, and for the portal's default DMX module also its portal-wide
' content, between portals as an XML fragment. ExportModule writes a DMX root that holds module
' settings, then portal settings and a Content element with global attributes, categories and
' entries. ImportModule reads that back in two passes: a forward-only reader adds missing global
' attributes, then an XmlDocument drives the recursive category and entry imports. Those imports
' match existing items by name or title and rebuild ids for the target portal. The remaining
' shared functions translate between role, user, entry and category names and their numeric ids.
Imports System.Xml
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Security
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Components
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Utilities
Imports Welnovel.DNN.Modules.DMX.Services
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Security.Roles

Namespace Framework
    Public Class DMXSerializer

#Region " Module "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Export a module to XML
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function ExportModule(ByVal ModuleID As Integer) As String
            Dim sb As New StringBuilder
            ' Create the XmlWriterSettings object istance and set the options.
            Dim settings As New XmlWriterSettings()
            ' Fragment conformance with no declaration lets the result start directly with the DMX
            ' element, and lets each entry below be written through its own writer into a separate
            ' buffer.
            settings.ConformanceLevel = ConformanceLevel.Fragment
            settings.OmitXmlDeclaration = True

            Dim portalid As Integer

            ' Create the XmlWriter object and write some content.
            Using writer As XmlWriter = XmlWriter.Create(sb, settings)
                writer.WriteStartElement("DMX")

                Dim module_ As ModuleInfo = (New DotNetNuke.Entities.Modules.ModuleController).GetModule(ModuleID, -1)
                ' The module's portal decides which portal settings, attributes, categories and
                ' entries are exported.
                portalid = module_.PortalID
                Dim objPS As PortalSettings = PortalSettings.GetPortalSettings(module_.PortalID)

                ' Get ModuleSettings
                Dim settings_ As ModuleSettings = ModuleSettings.GetModuleSettings(ModuleID)
                settings_.WriteXml(writer)

                ' Only the module whose id matches the portal's DefaultDMXModuleId exports portal
                ' settings and content. Any other module exports just its ModuleSettings inside
                ' the DMX element.
                If ModuleID = objPS.DefaultDMXModuleId Then
                    objPS.WriteXml(writer)

                    ' Get Content

                    writer.WriteStartElement("Content")

                    ' Attributes - export global attributes
                    writer.WriteStartElement("Attributes")

                    For Each objAttribute As AttributeInfo In AttributesController.GetAttributesByPortal(portalid, "").Values
                        ' Attributes with a CollectionId of -1 are the portal-global ones;
                        ' attributes tied to a collection are left out.
                        If objAttribute.CollectionId = -1 Then
                            objAttribute.WriteXml(writer)
                        End If
                    Next
                    writer.WriteEndElement()

                    ' Categories
                    writer.WriteStartElement("Categories")
                    ' Export all categories within the portal - importing will filter this down if necessary
                    For Each objCategory As CategoryInfo In CategoriesController.GetSubCategories(portalid, 0, "")

                        ' ImportCategories later rebuilds the tree by matching each Category
                        ' element's ParentId child, so parents and children can appear in any
                        ' order here.
                        objCategory.WriteXml(writer)
                    Next

                    writer.WriteEndElement()

                    writer.WriteStartElement("Entries")

                    ' Entries - Export only entries if this is the DMX Core scope
                    If ModuleID = objPS.DefaultDMXModuleId Then
                        ' Contents of collection 0 are the starting point. ImportEntries expects
                        ' child entries inside a nested Entries element of each entry's XML.
                        For Each objEntry As EntryInfo In EntriesController.GetCollectionContents(portalid, 0, -1, True, "", True, True, False, False, "")
                            Try
                                Dim entryXml As New StringBuilder
                                ' Each entry is serialized into its own buffer and then copied raw
                                ' into the main writer. An exception while writing one entry is
                                ' logged, and that entry is left out instead of leaving a
                                ' half-written element in the export.
                                Using entryWriter As XmlWriter = XmlWriter.Create(entryXml, settings)
                                    objEntry.WriteXml(entryWriter)
                                End Using
                                writer.WriteRaw(entryXml.ToString())
                            Catch ex As Exception
                                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
                            End Try
                        Next
                    End If
                    writer.WriteEndElement()

                    writer.WriteEndElement()

                End If

                ' Closes the DMX root; the Using block then flushes the writer into sb before it
                ' is returned.
                writer.WriteEndElement()

            End Using

            Return sb.ToString
        End Function

        Public Shared Sub ImportModule(ByVal ModuleID As Integer, ByVal [Content] As String, ByVal Version As String, ByVal UserID As Integer)
            Dim currentCulture As String = Thread.CurrentThread.CurrentCulture.Name
            Dim objModule As ModuleInfo = (New DotNetNuke.Entities.Modules.ModuleController).GetModule(ModuleID, -1)
            Dim portalId As Integer = objModule.PortalID

            Using reader As XmlReader = XmlReader.Create(New StringReader(Content))
                ' Any exception in this first pass is caught, and the document pass below still
                ' runs. For example, a settings-only export has no Content element, so
                ' ReadStartElement("Content") throws.
                Try
                    reader.ReadStartElement("DMX")
                    ' read the xml doc to the position of the Content node
                    reader.ReadToFollowing("Content")
                    reader.ReadStartElement("Content")
                    reader.ReadStartElement("Attributes")

                    Dim globalAttributes As Dictionary(Of String, AttributeInfo) = AttributesController.GetAttributesByPortal(portalId, "")

                    ' The loop runs while the current element is named Attribute, so it stops at
                    ' the closing Attributes tag. An attribute is added only when it is global and
                    ' its Addon.Key is not already a key in globalAttributes; an imported
                    ' attribute with Addon "Core" and Key "Author" is skipped if "Core.Author"
                    ' exists.
                    Do While reader.Name = "Attribute"
                        reader.ReadStartElement("Attribute")
                        Dim objAttribute As New AttributeInfo
                        objAttribute.ReadXml(reader)
                        If objAttribute.CollectionId = -1 Then
                            objAttribute.PortalId = portalId
                            If Not globalAttributes.ContainsKey(objAttribute.Addon & "." & objAttribute.Key) Then
                                AttributesController.AddAttribute(objAttribute)
                            End If
                        End If
                        reader.ReadEndElement()
                    Loop
                Catch ex As Exception
                End Try
            End Using

            Dim objDoc As New XmlDocument

            ' The second pass loads the whole string into a DOM; unlike the first pass, malformed
            ' XML here throws to the caller.
            objDoc.LoadXml([Content])

            ' Categories are imported before entries because PrepareEntryForPortal looks up entry
            ' categories by name in the target portal. The Catch only rethrows, so
            ' Configuration.Touch runs only when every step succeeded.
            Try
                If Not objDoc.SelectSingleNode("//DMX/Content/Categories") Is Nothing Then
                    ' Import starts at the root, where imported parent id 0 maps onto existing
                    ' parent 0 in the target portal.
                    ImportCategories(portalId, 0, 0, objDoc.SelectSingleNode("//DMX/Content/Categories"))
                End If

                If Not objDoc.SelectSingleNode("//DMX/Content/Entries") Is Nothing Then
                    ' Top-level entries are placed in collection 0, mirroring the export.
                    ImportEntries(portalId, 0, objDoc.SelectSingleNode("//DMX/Content/Entries"))
                End If

                If Not objDoc.SelectSingleNode("//DMX/PortalSettings") Is Nothing Then
                    Dim objPS As PortalSettings = PortalSettings.GetPortalSettings(objModule.PortalID)
                    objPS.ReadXml(objDoc.SelectSingleNode("//DMX/PortalSettings"))
                    objPS.UpdateSettings()
                End If

                If Not objDoc.SelectSingleNode("//DMX/ModuleSettings") Is Nothing Then
                    Dim objMS As ModuleSettings = ModuleSettings.GetModuleSettings(ModuleID)
                    objMS.ReadXml(portalId, objDoc.SelectSingleNode("//DMX/ModuleSettings"))
                    objMS.UpdateSettings()
                End If
            Catch
                Throw
            End Try

            Welnovel.DNN.Modules.DMX.Common.Configuration.Touch()
        End Sub

        ''' <summary>
        ''' Recursive: imports the Category nodes whose ParentId equals importedParentCategoryId
        ''' under existingParentCategoryId in the target portal. It then recurses with the XML id as
        ''' the next XML parent and the target-portal id as the next existing parent. For example,
        ''' XML category 5 "News" under 0, with an existing root "News" id 12, sends the nodes with
        ''' ParentId=5 under 12.
        ''' </summary>
        Private Shared Sub ImportCategories(ByVal portalId As Integer, ByVal existingParentCategoryId As Integer, ByVal importedParentCategoryId As Integer, ByVal categories As XmlNode)

            For Each categoryNode As XmlNode In categories.SelectNodes("Category[ParentId=" & importedParentCategoryId.ToString & "]")
                Dim importedCategory As New CategoryInfo
                importedCategory.ReadXml(categoryNode)

                Dim importedCategoryId As Integer = importedCategory.CategoryId

                ' Check to see if a category with the same name exists
                Dim categoryId As Integer = -1
                Dim addCategory As Boolean = True
                ' Matching is by exact CategoryName among existing children of the same target
                ' parent. A match is reused instead of added, so importing the same export twice
                ' does not duplicate categories.
                For Each existingCategory As CategoryInfo In CategoriesController.GetSubCategories(portalId, existingParentCategoryId, "")
                    If existingCategory.CategoryName = importedCategory.CategoryName Then
                        addCategory = False
                        categoryId = existingCategory.CategoryId
                        Exit For
                    End If
                Next

                If addCategory Then
                    importedCategory.PortalId = portalId
                    importedCategory.ParentId = existingParentCategoryId
                    categoryId = CategoriesController.AddCategory(importedCategory)
                End If

                ImportCategories(portalId, categoryId, importedCategoryId, categories)
            Next

        End Sub

        ''' <summary>
        ''' Recursive like ImportCategories: each child node becomes an entry in CollectionId. Its
        ''' nested Entries element is then imported with the new or matched entry id as the
        ''' collection.
        ''' </summary>
        Private Shared Sub ImportEntries(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal entries As XmlNode)
            For Each entryNode As XmlNode In entries.ChildNodes
                Dim objEntry As New EntryInfo
                objEntry.ReadXml(PortalId, entryNode)

                Dim importedEntryId As Integer = -1
                ' Check if an entry with the same name exists
                Dim ExistingEntry As EntryInfo = EntriesController.GetEntryByTitle(PortalId, CollectionId, objEntry.Title, "", False, False)
                ' An existing entry with the same title in the same collection is reused only when
                ' its EntryType also matches. Otherwise a new entry is added, even though the
                ' title repeats.
                If ExistingEntry Is Nothing OrElse ExistingEntry.EntryType <> objEntry.EntryType Then
                    PrepareEntryForPortal(PortalId, CollectionId, objEntry)
                    importedEntryId = EntriesController.AddEntry(objEntry)
                Else
                    importedEntryId = ExistingEntry.EntryId
                End If

                ImportEntries(PortalId, importedEntryId, entryNode.SelectSingleNode("Entries"))
            Next
        End Sub

        ''' <summary>
        ''' Rebinds an imported entry to the target portal before AddEntry. EntryId is reset to -1,
        ''' and permissions, categories and custom attributes are remapped from names to the target
        ''' portal's ids.
        ''' </summary>
        Private Shared Sub PrepareEntryForPortal(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByRef Entry As EntryInfo)
            Entry.EntryId = -1
            Entry.PortalId = PortalId
            Entry.CollectionId = CollectionId

            Dim tempPermissions As New EntryPermissionCollection
            Dim globalPermissions As PermissionCollection = PermissionsController.GetPermissionsByPortal(PortalId)
            ' A permission is kept only if its PermissionKey exists in the portal's permission
            ' list; it then takes that permission's id. Its role or user is re-resolved by name,
            ' and a result of -1 drops it. A permission whose key matches nothing never reaches
            ' tempPermissions, so it is dropped as well.
            For Each ToPermission As EntryPermissionInfo In Entry.Permissions
                For Each FromPermission As PermissionInfo In globalPermissions.Values
                    If ToPermission.PermissionKey = FromPermission.PermissionKey Then
                        Dim RemovePermission As Boolean = False
                        ToPermission.PermissionId = FromPermission.PermissionId
                        If ToPermission.RoleId > -1 Then
                            ToPermission.RoleId = RoleToRoleId(PortalId, ToPermission.RoleName)
                            If ToPermission.RoleId = -1 Then RemovePermission = True
                        End If
                        If ToPermission.UserId > Common.Globals.glbUserNothing Then
                            ToPermission.UserId = UserToUserId(PortalId, ToPermission.Username)
                            If ToPermission.UserId = -1 Then RemovePermission = True
                        End If

                        If Not RemovePermission Then
                            tempPermissions.Add(ToPermission)
                        End If
                        Exit For
                    End If
                Next
            Next
            Entry.Permissions = tempPermissions

            ' Categories must be already present in the target portal
            CategoriesController.GetCategoriesByPortal(PortalId, "")
            Dim tempCategories As New List(Of CategoryInfo)
            ' Categories are matched by name across the whole portal; categories not found there
            ' are removed from the entry.
            For Each ToCategory As CategoryInfo In Entry.Categories("")
                Dim FromCategory As CategoryInfo = CategoriesController.GetCategoryByName(PortalId, ToCategory.CategoryName, "")
                If Not FromCategory Is Nothing Then
                    ToCategory.CategoryId = FromCategory.CategoryId
                    tempCategories.Add(FromCategory)
                End If

            Next
            Entry.Categories("") = tempCategories

            ' Get a list of the custom attributes available in this portal
            Dim attributes As Dictionary(Of String, AttributeInfo) = AttributesController.GetAttributesByPortal(PortalId, "")

            ' Custom attributes are looked up by their attribute's name. If the name is not a key
            ' in the dictionary, the lookup throws, the exception is caught, and that attribute
            ' keeps the AttributeId it was read with.
            For Each FromAttribute As EntryAttributeInfo In Entry.CustomAttributes
                Try
                    Dim tAttribute As AttributeInfo = attributes(FromAttribute.Attribute.AttributeName)
                    FromAttribute.AttributeId = tAttribute.AttributeId
                Catch Exception As Exception

                End Try

            Next

        End Sub

        ''' <summary>
        ''' Returns 0 for Nothing, for an empty title or when no entry has that title; otherwise it
        ''' returns the entry's id.
        ''' </summary>
        Public Shared Function EntryToEntryId(ByVal PortalId As Integer, ByVal Title As String) As Integer
            If Title Is Nothing Then Return 0

            If Title <> "" Then
                Dim entry As EntryInfo = EntriesController.GetEntryByTitle(PortalId, Title, "")
                If Not entry Is Nothing Then
                    Return entry.EntryId
                End If
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Same contract as EntryToEntryId: 0 for Nothing, empty or unknown names.
        ''' </summary>
        Public Shared Function CategoryToCategoryId(ByVal PortalId As Integer, ByVal Name As String) As Integer
            If Name Is Nothing Then Return 0

            If Name <> "" Then
                Dim category As CategoryInfo = CategoriesController.GetCategoryByName(PortalId, Name, "")
                If Not category Is Nothing Then
                    Return category.CategoryId
                End If
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Converts a semicolon list of role ids to role names with a trailing semicolon. For
        ''' example, "3;5;" is trimmed to "3;5", split into "3" and "5", and each id goes through
        ''' RoleIdToRole.
        ''' </summary>
        Public Shared Function RoleIdStringToRoles(ByVal PortalId As Integer, ByVal RoleIdString As String) As String
            Dim roleString As String = ""

            Dim roleids() As String = RoleIdString.Trim(";"c).Split(";"c)

            For Each roleId As String In roleids
                roleString = roleString & RoleIdToRole(PortalId, CInt(roleId)) & ";"
            Next

            Return roleString
        End Function

        ''' <summary>
        ''' Reverse of RoleIdStringToRoles. "-1", "All Users" and unresolvable names all become -1,
        ''' so "Editors;All Users" gives the Editors id followed by ";-1;".
        ''' </summary>
        Public Shared Function RolesToRoleIdString(ByVal PortalId As Integer, ByVal RolesString As String) As String
            Dim objRoleString As String = RolesString
            Dim roleIdString As String = ""

            Dim roles() As String = objRoleString.Trim(";"c).Split(";"c)

            For Each role As String In roles
                roleIdString = roleIdString & RoleToRoleId(PortalId, role) & ";"
            Next

            Return roleIdString
        End Function

        ''' <summary>
        ''' Any exception during the lookup gives -1, the same value used for "All Users".
        ''' </summary>
        Public Shared Function RoleToRoleId(ByVal PortalId As Integer, ByVal RoleName As String) As Integer
            If RoleName = "-1" Or RoleName = "All Users" Then
                Return -1
            End If
            Dim objRoleController As New RoleController

            Try
                Return objRoleController.GetRoleByName(PortalId, RoleName).RoleID
            Catch
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' -1 round-trips as "-1", matching RoleToRoleId. If the lookup fails, the id is returned
        ''' as text.
        ''' </summary>
        Public Shared Function RoleIdToRole(ByVal PortalId As Integer, ByVal RoleId As Integer) As String
            If RoleId = -1 Then
                Return "-1"
            End If
            Dim objRoleController As New RoleController

            Try
                Return objRoleController.GetRoleById(PortalId, RoleId).RoleName
            Catch
                Return RoleId.ToString
            End Try
        End Function

        ''' <summary>
        ''' Empty or "-1" names and failed lookups all give -1, which PrepareEntryForPortal treats
        ''' as unresolved.
        ''' </summary>
        Public Shared Function UserToUserId(ByVal PortalId As Integer, ByVal UserName As String) As Integer
            If UserName = "-1" Or UserName = "" Then
                Return -1
            End If

            Try
                Return UserController.GetUserByName(PortalId, UserName).UserID
            Catch
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Mirrors RoleIdToRole: -1 becomes "-1", and a failed lookup returns the id as text.
        ''' </summary>
        Public Shared Function UserIdToUser(ByVal PortalId As Integer, ByVal UserId As Integer) As String
            If UserId = -1 Then
                Return "-1"
            End If

            Try
                Return UserController.GetUserById(PortalId, UserId).Username
            Catch
                Return UserId.ToString
            End Try
        End Function
#End Region

    End Class
End Namespace
