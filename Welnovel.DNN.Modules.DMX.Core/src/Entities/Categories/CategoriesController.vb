' Reads, writes and shapes the module's categories for a DotNetNuke portal. Create, update and
' delete calls go straight to DataProvider, and localized names are written after the base row.
' Read results come back in several forms: single CategoryInfo objects, lists, DataTables, an XML
' tree run through an XSLT into a string, a depth-first indented table, and a JSON string for a
' tree widget. The IContentProvider members turn categories into ComponentArt tree nodes and grid
' contents, using node IDs of the form "cat" plus the CategoryId. HasCategories caches a
' per-portal flag in DataCache, and only ResetCategories removes it; AddCategory and
' DeleteCategory leave it as it is.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Imports System.Text
Imports System.Xml.Xsl
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Services.GUI
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.UI
Imports ComponentArt.Web.UI
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Common

Namespace Entities.Categories

    Public Class CategoriesController
        Implements IContentProvider

#Region " Public Methods "

        ''' <summary>
        ''' CategoryId 0 is the virtual root, built in memory without a database call. Any other id
        ''' is read through FillCategoryInfo, which reads the first row, closes the reader and
        ''' returns Nothing when no row comes back.
        ''' </summary>
        Public Shared Function GetCategory(CategoryId As Integer, PortalId As Integer, Locale As [String]) As CategoryInfo
            Return If(CategoryId = 0, New CategoryInfo(0, PortalId, "Categories", 0, 0), FillCategoryInfo(DataProvider.Instance().GetCategory(CategoryId, Locale)))
        End Function

        ''' <summary>
        ''' The new id returned by the provider is needed before any localized name can be written,
        ''' so localizations are stored only after the base row has been added. The method returns
        ''' that id.
        ''' </summary>
        Public Shared Function AddCategory(objCategory As CategoryInfo) As Integer
            ' add category
            Dim retVal As Integer = DataProvider.Instance().AddCategory(objCategory.PortalId, objCategory.CategoryName, objCategory.ParentId, objCategory.ViewOrder)

            ' add any localized names
            For Each Locale As [String] In objCategory.CategoryNameLocalizations.Keys
                DataProvider.Instance().SetCategoryLocalization(retVal, Locale, objCategory.CategoryNameLocalizations(Locale))
            Next

            Return retVal
        End Function

        Public Shared Sub UpdateCategory(objCategory As CategoryInfo)
            ' Defaults to writing localized names as well.
            UpdateCategory(objCategory, True)
        End Sub

        ''' <summary>
        ''' With includeLocalizations False only the base row is written. With True, each locale key
        ''' in the dictionary is written; locales missing from the dictionary get no call here.
        ''' </summary>
        Public Shared Sub UpdateCategory(objCategory As CategoryInfo, includeLocalizations As Boolean)
            DataProvider.Instance().UpdateCategory(objCategory.PortalId, objCategory.CategoryId, objCategory.CategoryName, objCategory.ParentId, objCategory.ViewOrder)

            ' update any localized names
            If includeLocalizations Then
                For Each Locale As [String] In objCategory.CategoryNameLocalizations.Keys
                    DataProvider.Instance().SetCategoryLocalization(objCategory.CategoryId, Locale, objCategory.CategoryNameLocalizations(Locale))
                Next
            End If
        End Sub

        Public Shared Sub DeleteCategory(CategoryId As Integer)
            DataProvider.Instance().DeleteCategory(CategoryId)
        End Sub

        ''' <summary>
        ''' Any failure while loading the provider's XML is logged and not rethrown, so callers get
        ''' the document as it stands rather than an exception. The Using block disposes the reader
        ''' even when Load fails.
        ''' </summary>
        Public Shared Function GetCategoryTree(portalId As Integer, parentId As Integer, locale As String) As XmlDocument
            Dim categoryTree As New XmlDocument()
            Try
                Using xmlReader As XmlReader = DataProvider.Instance().GetCategoryTreeAsXml(portalId, parentId, locale)
                    categoryTree.Load(xmlReader)
                End Using
            Catch ex As Exception
                LoggingController.LogMessage(portalId, Nothing, ex, SimpleLogger.Level.[Error], "GetCategoryTree XML Error")
            End Try
            Return categoryTree
        End Function

        ''' <summary>
        ''' The XmlWriter must be disposed before sb.ToString is read, so that everything it has
        ''' buffered reaches the StringBuilder.
        ''' </summary>
        Public Shared Function GetCategoryTree(portalId As Integer, parentId As Integer, locale As String, transformation As XslCompiledTransform, arguments As XsltArgumentList) As String
            Dim categoryTree As XmlDocument = GetCategoryTree(portalId, parentId, locale)

            Dim sb As New StringBuilder()
            Using writer As XmlWriter = XmlWriter.Create(sb)
                transformation.Transform(categoryTree, arguments, writer)
            End Using

            Return sb.ToString()
        End Function

        Public Shared Function GetCategoryTree(portalId As Integer, parentId As Integer, locale As String, transformation As CategoryTreeTransformationType) As String
            ' Passes Nothing for the arguments, which leads to an empty XsltArgumentList.
            Return GetCategoryTree(portalId, parentId, locale, transformation, Nothing)
        End Function

        ''' <summary>
        ''' The stylesheet comes from a resource embedded in this assembly. Because Standard has the
        ''' same value as Unorderlist, both select the unordered-list stylesheet. Each dictionary
        ''' entry becomes an XSLT parameter in the empty namespace; for example, {"cssClass","menu"}
        ''' is read by the stylesheet as $cssClass.
        ''' </summary>
        Public Shared Function GetCategoryTree(portalId As Integer, parentId As Integer, locale As String, transformation As CategoryTreeTransformationType, arguments As Dictionary(Of String, String)) As String
            Dim xslDoc As New XslCompiledTransform()

            Select Case transformation
                Case CategoryTreeTransformationType.Unorderlist
                    Using xslStreamReader As New StreamReader(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Welnovel.DNN.Modules.DMX.UnorderedList.xsl")), xslReader As XmlReader = XmlReader.Create(xslStreamReader)
                        xslDoc.Load(xslReader)
                    End Using
            End Select

            Dim xslArgs As New XsltArgumentList()

            If arguments IsNot Nothing Then
                For Each key As String In arguments.Keys
                    xslArgs.AddParam(key, "", arguments(key))
                Next
            End If

            Return GetCategoryTree(portalId, parentId, locale, xslDoc, xslArgs)

        End Function


        ''' <summary>
        ''' Built in memory. ParentId -1 places this root above the real top-level categories, which
        ''' have ParentId 0. Its name comes from the shared resource file for the current UI
        ''' culture.
        ''' </summary>
        Public Shared Function GetRootCategory(PortalId As Integer, Locale As [String]) As CategoryInfo
            Dim objCategory As New CategoryInfo()
            objCategory.CategoryId = 0
            objCategory.CategoryName = Localization.GetString("Categories", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
            objCategory.ParentId = -1
            objCategory.PortalId = PortalId
            Return objCategory
        End Function

        ''' <summary>
        ''' FillCategoryInfo is called with False, False because this loop already advances the
        ''' reader, and the Using block closes it. Letting FillCategoryInfo read or close here would
        ''' skip or lose rows.
        ''' </summary>
        Public Shared Function GetEntryCategories(PortalID As Integer, EntryId As Integer, Locale As [String]) As List(Of CategoryInfo)
            ' get a list of categories for this Entry
            Dim categoryList As New List(Of CategoryInfo)()

            Using dr As IDataReader = DataProvider.Instance().GetCategoriesByEntry(PortalID, EntryId, Locale)
                While dr.Read()
                    ' fill business object
                    Dim objCategory As CategoryInfo = FillCategoryInfo(dr, False, False)

                    ' add category
                    categoryList.Add(objCategory)
                End While
            End Using

            Return categoryList
        End Function

        Public Shared Sub SetEntryCategories(EntryId As Integer, Categories As List(Of CategoryInfo))
            DataProvider.Instance().SetEntryCategories(EntryId, Categories)
        End Sub

        Public Shared Sub SetEntryCategory(EntryId As Integer, CategoryId As Integer)
            DataProvider.Instance().SetEntryCategory(EntryId, CategoryId)
        End Sub

        ''' <summary>
        ''' Uses the same reader pattern as GetEntryCategories, with one CategoryInfo for each row
        ''' the provider returns for the portal.
        ''' </summary>
        Public Shared Function GetCategoriesByPortal(PortalID As Integer, Locale As [String]) As List(Of CategoryInfo)
            ' get a list of categories for this portal
            Dim categoryList As New List(Of CategoryInfo)()

            Using dr As IDataReader = DataProvider.Instance().GetCategoriesByPortal(PortalID, Locale)
                While dr.Read()
                    ' fill business object
                    Dim objCategory As CategoryInfo = FillCategoryInfo(dr, False, False)

                    ' add category
                    categoryList.Add(objCategory)
                End While
            End Using

            Return categoryList
        End Function

        ''' <summary>
        ''' The locale is taken from the current thread's culture, for example "de-DE". The reader
        ''' is copied into a DataTable for the tree view code in AddContentsToTreeNode.
        ''' </summary>
        Public Shared Function GetSubCategories(PortalId As Integer, CategoryId As Integer) As DataTable
            Return DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetSubCategories(PortalId, CategoryId, Threading.Thread.CurrentThread.CurrentCulture.Name))
        End Function

        Public Shared Function GetSubCategories(PortalId As Integer, CategoryId As Integer, Locale As [String]) As List(Of CategoryInfo)
            Dim categoryList As New List(Of CategoryInfo)()
            Using dr As IDataReader = DataProvider.Instance().GetSubCategories(PortalId, CategoryId, Locale)
                While dr.Read()
                    ' fill business object
                    Dim objCategory As CategoryInfo = FillCategoryInfo(dr, False, False)

                    ' add category
                    categoryList.Add(objCategory)
                End While
            End Using

            Return categoryList
        End Function

#End Region

#Region " Helper Functions used for sorting and filtering "

        ''' <summary>
        ''' Uses the current thread's culture name as the locale.
        ''' </summary>
        Public Shared Function GetPortalCategoryTable(PortalId As Integer) As DataTable
            Return GetPortalCategoryTable(PortalId, Threading.Thread.CurrentThread.CurrentCulture.Name)
        End Function

        Public Shared Function GetPortalCategoryTable(PortalId As Integer, Locale As String) As DataTable
            Return DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetCategoriesByPortal(PortalId, Locale))
        End Function

        ''' <summary>
        ''' Turns the flat portal list into rows ordered depth-first: each category comes right
        ''' before its subtree, and siblings are sorted by name. Rows whose parent chain never
        ''' reaches ParentId 0 are left out. Because CategoryId is the primary key, a category
        ''' reached twice would make Rows.Add throw.
        ''' </summary>
        Public Shared Function GetStructuredCategoryList(PortalId As Integer, Locale As [String]) As DataTable
            ' Get flat category table
            Dim FlatList As DataTable = GetPortalCategoryTable(PortalId, Locale)

            ' Create structure table
            Dim CategoryList As New DataTable()
            CategoryList.Columns.Add("CategoryId", GetType(Integer))
            CategoryList.Columns.Add("Level", GetType(Integer))
            CategoryList.Columns.Add("CategoryName", GetType(String))
            CategoryList.Columns.Add("IndentedName", GetType(String))
            CategoryList.Columns.Add("ViewOrder", GetType(Integer))
            CategoryList.Columns.Add("SortPath", GetType(String))
            CategoryList.PrimaryKey = New DataColumn() {CategoryList.Columns("CategoryId")}

            ' Fill structured category list
            AddCategories("0", 0, 1, FlatList, CategoryList)

            Return CategoryList
        End Function

        ''' <summary>
        ''' The path starts as "0". Each level adds the category's ViewOrder as four digits, so a
        ''' top category with ViewOrder 3 gets "0.0003" and its child with ViewOrder 12 gets
        ''' "0.0003.0012". Sorting on SortPath therefore orders by ViewOrder within the hierarchy,
        ''' while the row insertion order follows names.
        ''' </summary>
        Private Shared Sub AddCategories(Path As String, ParentId As Integer, Level As Integer, ByRef FlatList As DataTable, ByRef CategoryList As DataTable)
            ' Get sub nodes of current parent
            Dim CategoryView As New DataView(FlatList)
            ' Only rows whose ParentId equals the current parent are taken. Both FlatList and
            ' CategoryList are shared by every level of the recursion.
            CategoryView.RowFilter = "ParentId = " + ParentId.ToString()
            CategoryView.Sort = "CategoryName"

            ' Recurse all nodes
            For Each objCategory As DataRowView In CategoryView

                ' Add current category
                Dim objRow As DataRow
                objRow = CategoryList.NewRow()
                Dim NewPath As [String] = Path + "." + (CInt((objCategory("ViewOrder")))).ToString("0000")
                objRow("CategoryId") = objCategory("CategoryId")
                objRow("Level") = Level
                objRow("CategoryName") = objCategory("CategoryName")
                ' Indents with 3 * (Level - 1) dots: none at level 1, three at level 2 and six at
                ' level 3, followed by the name.
                objRow("IndentedName") = StringExtensions.Repeat("."c, 3 * (Level - 1)) + CStr(objCategory("CategoryName"))
                objRow("ViewOrder") = objCategory("ViewOrder")
                objRow("SortPath") = NewPath
                CategoryList.Rows.Add(objRow)

                ' Add all subcategories
                AddCategories(NewPath, CInt((objCategory("CategoryId"))), Level + 1, FlatList, CategoryList)
            Next

        End Sub

        ''' <summary>
        ''' Only a Boolean is cached, under "NrCategoriesPID" plus the portal id. Until
        ''' ResetCategories removes it, the first answer is returned even if categories are added or
        ''' deleted later.
        ''' </summary>
        Public Shared Function HasCategories(PortalId As Integer) As Boolean
            Dim CacheKey As [String] = "NrCategoriesPID" + PortalId.ToString()
            Dim retVal As Boolean = False

            If DataCache.GetCache(CacheKey) Is Nothing Then
                retVal = (DataProvider.Instance().NumberOfCategories(PortalId) > 0)
                DataCache.SetCache(CacheKey, retVal)
            Else
                retVal = CBool(DataCache.GetCache(CacheKey))
            End If

            Return retVal

        End Function

        ''' <summary>
        ''' Must use the same key format as HasCategories, or the cached flag would never be
        ''' cleared.
        ''' </summary>
        Public Shared Sub ResetCategories(PortalId As Integer)
            ' flush cache
            Dim CacheKey As [String] = "NrCategoriesPID" + PortalId.ToString()
            DataCache.RemoveCache(CacheKey)
        End Sub

        Public Shared Function GetCategoryByName(PortalId As Integer, Name As [String], Locale As [String]) As CategoryInfo
            ' Returns Nothing when the provider finds no category with that name in the locale.
            Return FillCategoryInfo(DataProvider.Instance().GetCategoryByName(PortalId, Name, Locale))
        End Function

        Public Shared Sub ResortCategories(PortalId As Integer, ParentCategoryId As Integer)
            DataProvider.Instance().ResortCategories(PortalId, ParentCategoryId)
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Single-row form: it reads the first row itself and closes the reader afterwards.
        ''' </summary>
        Private Shared Function FillCategoryInfo(dr As IDataReader) As CategoryInfo
            Return FillCategoryInfo(dr, True, True)
        End Function

        ''' <summary>
        ''' With CheckForOpenDataReader True, the reader is advanced once, and an empty result gives
        ''' Nothing. With False, the caller must already have positioned the reader on a row.
        ''' CloseReader closes the reader whether or not a row was found.
        ''' </summary>
        Private Shared Function FillCategoryInfo(dr As IDataReader, CheckForOpenDataReader As Boolean, CloseReader As Boolean) As CategoryInfo
            Dim objCategory As New CategoryInfo()
            Dim canContinue As Boolean = True
            If CheckForOpenDataReader Then
                canContinue = False
                If dr.Read() Then
                    canContinue = True
                End If
            End If
            If canContinue Then
                objCategory.Fill(dr)
            Else
                objCategory = Nothing
            End If
            If CloseReader Then
                dr.Close()
            End If

            Return objCategory
        End Function

        ''' <summary>
        ''' If reading fails, the error is logged and the rows read so far are returned. The Finally
        ''' block closes the reader in every case.
        ''' </summary>
        Private Shared Function FillCategoryInfoCollection(dr As IDataReader) As ArrayList
            Dim arr As New ArrayList()
            Try
                ' loop through datareader
                While dr.Read()
                    ' fill businessobject
                    Dim objCategory As CategoryInfo = FillCategoryInfo(dr, False, False)
                    ' add to collection
                    arr.Add(objCategory)
                End While
            Catch exc As Exception
                Exceptions.LogException(exc)
            Finally
                ' close datareader
                If dr IsNot Nothing Then
                    dr.Close()
                End If
            End Try

            Return arr
        End Function

        ''' <summary>
        ''' Keyed by CategoryId. A duplicate id makes Add throw; that is logged and caught, so the
        ''' dictionary holds only the rows read before the duplicate.
        ''' </summary>
        Private Shared Function FillCategoryInfoDictionary(dr As IDataReader) As Dictionary(Of Integer, CategoryInfo)
            Dim dic As New Dictionary(Of Integer, CategoryInfo)()
            Try
                ' loop through datareader
                While dr.Read()
                    ' fill businessobject
                    Dim objCategory As CategoryInfo = FillCategoryInfo(dr, False, False)
                    ' add to collection
                    dic.Add(objCategory.CategoryId, objCategory)
                End While
            Catch exc As Exception
                Exceptions.LogException(exc)
            Finally
                ' close datareader
                If dr IsNot Nothing Then
                    dr.Close()
                End If
            End Try

            Return dic
        End Function

#End Region

#Region " IContentProvider Members "

        ''' <summary>
        ''' NodeId has the form "cat" plus an id, and Mid from position 4 removes the prefix, so
        ''' "cat12" gives 12. When the module limits categories to a collection, RootId is also
        ''' passed on. Any failure, including a NodeId that does not parse, is logged, and Nothing
        ''' is returned.
        ''' </summary>
        Public Function GetGridContents(ByRef Portal As DotNetNuke.Entities.Portals.PortalSettings, TabId As Integer, ModuleId As Integer, ByRef ModuleSettings As ModuleSettings, User As DMXUser, UserIsAdmin As Boolean, NodeId As String) As Object Implements IContentProvider.GetGridContents
            Dim entryView As DataView
            Try
                If ModuleSettings.LimitCategoriesToCollection Then
                    entryView = New DataView(Entries.EntriesController.GetCategoryContents(Portal, User, Integer.Parse(Mid(NodeId, 4)), ModuleSettings.RootId), "", ModuleSettings.DefaultSortOrder, DataViewRowState.CurrentRows)
                Else
                    entryView = New DataView(Entries.EntriesController.GetCategoryContents(Portal, User, Integer.Parse(Mid(NodeId, 4))), "", ModuleSettings.DefaultSortOrder, DataViewRowState.CurrentRows)
                End If
            Catch ex As Exception
                Exceptions.LogException(ex)
                entryView = Nothing
            End Try
            Return entryView
        End Function

        ''' <summary>
        ''' A RootId below 1 falls back to the module's CategoryRootId. If that is also below 1, or
        ''' the category cannot be found, a generic localized root with ID "cat0" is used. The list
        ''' is empty when the button is hidden or HasCategories says the portal has none.
        ''' </summary>
        Public Function GetRootNodes(ByRef Portal As DotNetNuke.Entities.Portals.PortalSettings, TabId As Integer, ModuleId As Integer, RootId As Integer, ByRef ModuleSettings As ModuleSettings, User As DMXUser, UserIsAdmin As Boolean) As List(Of TreeViewNode) Implements IContentProvider.GetRootNodes
            If RootId < 1 Then
                RootId = ModuleSettings.CategoryRootId
            End If
            Dim supNodes As New List(Of TreeViewNode)()
            If ModuleSettings.ShowCategoriesButton AndAlso CategoriesController.HasCategories(Portal.PortalId) Then
                Dim SupRoot As New TreeViewNode()
                With SupRoot
                    If RootId < 1 Then
                        .Text = Localization.GetString("Categories", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                        .ID = "cat0"
                    Else
                        Dim rootCategory As CategoryInfo = CategoriesController.GetCategory(RootId, Portal.PortalId, Threading.Thread.CurrentThread.CurrentCulture.Name)
                        If rootCategory IsNot Nothing Then
                            .Text = rootCategory.CategoryName
                            .ID = "cat" + RootId.ToString()
                        Else
                            .Text = Localization.GetString("Categories", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                            .ID = "cat0"
                        End If
                    End If

                    .ImageUrl = "spacer.gif"
                    .RowCssClass = "TreeNode dmxicon-16-categories-png"
                    .Expanded = True
                    ' The root only frames the tree: it cannot be selected, dragged or dropped
                    ' onto, and it starts expanded.
                    .Enabled = False
                    .DraggingEnabled = False
                    .DroppingEnabled = False
                End With

                supNodes.Add(SupRoot)
            End If
            Return supNodes
        End Function

        ''' <summary>
        ''' ParentId arrives either as a node ID such as "cat7" or as a bare number such as "7" when
        ''' this method calls itself; both give 7. Nodes whose ID is in selectedNodeChain are filled
        ''' at once by recursion. All other nodes get a callback URL so the tree control loads their
        ''' children on demand. An exception is logged and leaves the nodes already added in place.
        ''' </summary>
        Public Sub AddContentsToTreeNode(ByRef Portal As DotNetNuke.Entities.Portals.PortalSettings, TabId As Integer, ModuleId As Integer, ByRef ModuleSettings As ModuleSettings, User As DMXUser, UserIsAdmin As Boolean, ParentId As String, ByRef parentTree As TreeView, ByRef parentNode As TreeViewNode, ByRef selectedNodeChain As Hashtable) Implements IContentProvider.AddContentsToTreeNode
            Try
                ' The Node ID = cat + the CategoryId
                Dim DMXCategoryId As Integer = 0
                If IsNumeric(ParentId) Then
                    DMXCategoryId = Integer.Parse(ParentId)
                Else
                    DMXCategoryId = Integer.Parse(Mid(ParentId, 4))
                End If

                Dim tbl As DataTable = CategoriesController.GetSubCategories(Portal.PortalId, DMXCategoryId)
                For Each objCategory As DataRow In tbl.Rows
                    ' Start a new list of Nodes...

                    Dim objTreeViewNode As New TreeViewNode()
                    With objTreeViewNode
                        .Text = objCategory("CategoryName").ToString()
                        .ImageUrl = "spacer.gif"
                        .RowCssClass = "TreeNode dmxicon-16-category-png"
                        ' Uses the same "cat" prefix that GetGridContents and the top of this
                        ' method strip off again.
                        .ID = "cat" & CStr(objCategory("CategoryId"))
                        .DraggingEnabled = False
                        .DroppingEnabled = False

                        ' With no parent node, the categories become top-level nodes of the tree
                        ' itself.
                        If parentNode Is Nothing Then
                            ' No parent node, so add a toplevel node
                            parentTree.Nodes.Add(objTreeViewNode)
                        Else
                            ' Parent Node, add a child node
                            parentNode.Nodes.Add(objTreeViewNode)
                        End If

                        ' Check if this node's ID is in the selectedNodeChain. If it is, recurse to expand that node.
                        If selectedNodeChain IsNot Nothing AndAlso selectedNodeChain.ContainsValue("cat" & CStr(objCategory("CategoryId"))) Then
                            AddContentsToTreeNode(Portal, TabId, ModuleId, ModuleSettings, User, UserIsAdmin, CStr(objCategory("CategoryId")), parentTree, objTreeViewNode, selectedNodeChain)
                        Else
                            ' The callback page receives this node's ID along with the tab and
                            ' module, so it can call back into the provider for the next level.
                            .ContentCallbackUrl = DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/GetTreeviewContents.aspx") + "?NodeId=cat" + objCategory("CategoryId").ToString() + "&TabId=" + TabId.ToString() + "&ModuleId=" + ModuleId.ToString()
                        End If

                    End With
                Next
            Catch ex As Exception
                Exceptions.LogException(ex)
            End Try
        End Sub

#End Region

#Region " Category Tree to JSON "

        Public Overloads Shared Function GetCategoryTreeAsJson(vocabulary As List(Of CategoryInfo)) As String
            ' Starts from parent 0 with nothing selected.
            Return GetCategoryTreeAsJson(vocabulary, 0, New List(Of Integer)())
        End Function

        Public Overloads Shared Function GetCategoryTreeAsJson(vocabulary As List(Of CategoryInfo), rootId As Integer) As String
            Return GetCategoryTreeAsJson(vocabulary, rootId, New List(Of Integer)())
        End Function

        ''' <summary>
        ''' The inner routine always begins with the 14 characters of ", "children": " before the
        ''' "[", so Substring(14) leaves a bare JSON array such as [{"title": "News",...}]. When no
        ''' category sits under rootId, the result is an empty string, not "[]".
        ''' </summary>
        Public Overloads Shared Function GetCategoryTreeAsJson(vocabulary As List(Of CategoryInfo), rootId As Integer, selectedIds As List(Of Integer)) As String
            Dim sb As New StringBuilder()

            GetCategoryTree(sb, vocabulary, rootId, selectedIds)

            Dim base As String = sb.ToString()
            If base.Length > 0 Then
                base = base.Substring(14)
            End If
            Return base
        End Function

        Private Shared Sub GetCategoryTree(ByVal [out] As StringBuilder, ByVal vocabulary As List(Of CategoryInfo), ByVal parentId As Integer, ByVal selectedIds As List(Of Integer))
            ' A parentId of -1 is treated as 0, so the GetRootCategory root and the virtual root
            ' yield the same top level. The query is evaluated again for Count and for the loop.
            Dim categories = From t In vocabulary Where t.ParentId = If(parentId <> -1, parentId, 0)
            If categories.Count() > 0 Then
                ' The "children" key is written only when there is at least one child, so leaf
                ' nodes have no children array.
                [out].Append(", ""children"": [")
                Dim first As Boolean = True

                For Each category As CategoryInfo In categories
                    If Not first Then
                        [out].Append(",")
                    End If

                    [out].Append("{")
                    ' Names are trimmed and passed through JavaScriptStringEncode, so quotes and
                    ' backslashes in a name do not end the JSON string early.
                    [out].Append(String.Format("""title"": ""{0}"",", System.Web.HttpUtility.JavaScriptStringEncode(category.CategoryName.Trim())))
                    [out].Append(String.Format("""key"": ""{0}"",", category.CategoryId))
                    [out].Append("""icon"": false,")
                    [out].Append("""expand"": true,")
                    [out].Append("""isFolder"": true,")
                    ' A category is marked selected when its id is in selectedIds. For example,
                    ' with selectedIds {4}, category 4 gets "select": true.
                    [out].Append(String.Format("""select"": {0}", IIf(selectedIds.Contains(category.CategoryId), "true", "false")))

                    ' The child array is appended inside this object before its closing brace,
                    ' which nests each subtree under its parent.
                    GetCategoryTree([out], vocabulary, category.CategoryId, selectedIds)
                    [out].Append("}")
                    first = False
                Next
                [out].Append("]")
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Standard is another name for Unorderlist; both have the value 0.
        ''' </summary>
        Public Enum CategoryTreeTransformationType As Integer
            Unorderlist = 0
            Standard = Unorderlist
        End Enum

    End Class

End Namespace
