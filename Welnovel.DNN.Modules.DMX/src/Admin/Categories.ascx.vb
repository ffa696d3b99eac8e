' Provides an admin panel for editing a portal's category hierarchy as a tree. On the first
' request, portal categories are bound into a tree view, and each node's Value holds a small JSON
' string with the category id and its names per language. On update or bulk add, the posted tree
' is read back recursively into CategoryInfo objects. Existing categories are updated, new ones
' are added with their parent ids, and any portal category missing from the tree is deleted before
' the category cache is reset. The NoAjax and ShowAdd request flags replace the panel with a
' separately loaded control and skip the rest of setup.
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Common.Globals
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ComponentArt.Web.UI
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Services.Localization

Namespace Admin
    Partial Class Categories
        Inherits Framework.AdminPanel


#Region " Public Properties "
        Public Overrides ReadOnly Property RequiredPermission As String
            Get
                Return "DOCADMIN"
            End Get
        End Property

        ''' <summary>
        ''' Read from the request in Page_Init; when true, Page_Load also skips binding the tree.
        ''' </summary>
        Private Property NoAjax As Boolean = False

        Private Property ShowAdd As Boolean = False

        ''' <summary>
        ''' Lazily filled cache of the portal's locales, keyed by locale code; the setter can inject
        ''' or clear it.
        ''' </summary>
        Friend _supportedLocales As LocaleCollection = Nothing
        Public Property SupportedLocales() As LocaleCollection
            Get
                ' Built once per control instance, so repeated reads in Page_Init do not query the
                ' locale controller again.
                If _supportedLocales Is Nothing Then
                    _supportedLocales = New LocaleCollection

                    For Each kvp As KeyValuePair(Of String, Locale) In LocaleController.Instance.GetLocales(PortalId)
                        _supportedLocales.Add(kvp.Key, kvp.Value)
                    Next
                End If

                Return _supportedLocales
            End Get
            Set(value As LocaleCollection)
                _supportedLocales = value
            End Set
        End Property

        ''' <summary>
        ''' Template node for client-side adds: a new CategoryInfo has CategoryId 0, which
        ''' GetTempCategory parses back as 0, so the category is inserted rather than updated on
        ''' save.
        ''' </summary>
        Public ReadOnly Property GetNewNodeJSON As String
            Get
                Dim newCat As New Entities.Categories.CategoryInfo
                newCat.CategoryName = DotNetNuke.Services.Localization.Localization.GetString("NewCategory", LocalResourceFile, PortalSettings.DefaultLanguage)
                Return GetCatJSON(newCat)
            End Get
        End Property

#End Region

#Region " Event Handlers "

        Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
            ' Both flags must be known before any setup, because the branches below decide which
            ' control is rendered at all.
            Request.Params.ReadValue("NoAjax", NoAjax)
            Request.Params.ReadValue("ShowAdd", ShowAdd)

            ' The child control is given this module's settings, user, query and configuration so
            ' it runs in the same module context; Exit Sub skips the script include and the
            ' language list it does not use.
            If NoAjax Then
                pnlMain.Visible = False
                Dim module1 As UI.ModuleBase
                module1 = DirectCast(LoadControl("CategoriesOld.ascx"), UI.ModuleBase)
                module1.Settings = Me.Settings
                module1.User = Me.User
                module1.Query = Me.Query
                module1.ModuleConfiguration = Me.ModuleConfiguration
                With module1
                    .ModuleContext.Configuration = Me.ModuleConfiguration
                    ' GetFileNameWithoutExtension("Categories") simply returns "Categories", so
                    ' the child's ID is fixed.
                    .ID = IO.Path.GetFileNameWithoutExtension("Categories")
                End With
                plhLegacy.Controls.Add(module1)

                Exit Sub
            End If

            If ShowAdd Then
                pnlMain.Visible = False
                Dim module1 As UI.ModuleBase
                module1 = DirectCast(LoadControl("CategoriesAdd.ascx"), UI.ModuleBase)
                module1.Settings = Me.Settings
                module1.User = Me.User
                module1.Query = Me.Query
                module1.ModuleConfiguration = Me.ModuleConfiguration
                With module1
                    .ModuleContext.Configuration = Me.ModuleConfiguration
                    .ID = IO.Path.GetFileNameWithoutExtension("Categories")
                End With
                plhLegacy.Controls.Add(module1)

                Exit Sub
            End If

            ' Without composite files, the module version is appended as a query string, so the
            ' script URL changes whenever the version does.
            If Settings.HostSettings.CrmEnableCompositeFiles Then
                Page.ClientScript.RegisterClientScriptInclude("categories", ResolveUrl("~/DesktopModules/Welnovel/DMX/js/Categories.js"))
            Else
                Page.ClientScript.RegisterClientScriptInclude("categories", ResolveUrl(String.Concat("~/DesktopModules/Welnovel/DMX/js/Categories.js?_=", Settings.Configuration.DmxVersion)))
            End If

            If IsPostBack = False Then
                ddLanguages.Items.Clear()
                For Each lang As String In SupportedLocales
                    ' Values use underscores instead of hyphens, e.g. "de-DE" becomes "de_DE",
                    ' matching the JSON keys that GetTempCategory turns back into hyphens.
                    ddLanguages.Items.Add(New ListItem(SupportedLocales(lang).Text, lang.Replace("-", "_")))
                Next

                ' FindByValue returns Nothing when the current culture is not a portal locale; the
                ' empty Catch swallows that error and leaves the default selection.
                Try
                    ddLanguages.Items.FindByValue(System.Threading.Thread.CurrentThread.CurrentCulture.Name.Replace("-", "_")).Selected = True
                Catch
                End Try
                ' Changing the language calls the client-side localeChanged function.
                ddLanguages.Attributes.Add("onChange", "localeChanged()")
            End If

        End Sub

        Private Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            ' The tree is bound only on the first request; on postback, the posted tree nodes are
            ' what ReadTree saves.
            If NoAjax = False Then
                If IsPostBack = False Then
                    bindtree()
                End If
            End If
        End Sub

#Region " Main Menu "

        ''' <summary>
        ''' Order matters: save the tree, reset the cached categories so later reads see the
        ''' changes, then redirect without ending the response.
        ''' </summary>
        Private Sub cmdUpdate_Click(sender As Object, e As EventArgs) Handles cmdUpdate.Click
            HandleChangesAndAdditions()
            Entities.Categories.CategoriesController.ResetCategories(PortalId)
            Response.Redirect(NavigateURL(TabId), False)
        End Sub

        Private Sub cmdNoAjaxEdit_Click(sender As Object, e As EventArgs) Handles cmdNoAjaxEdit.Click
            ' The chosen language travels as Loc, keeping its underscore form.
            Response.Redirect(EditUrl("NoAjax", "True", "Categories", "Loc=" & ddLanguages.SelectedValue), False)
        End Sub

        Private Sub cmdBulkAdd_Click(sender As Object, e As EventArgs) Handles cmdBulkAdd.Click
            ' Pending tree edits are saved first so they are not lost when leaving for the bulk
            ' add view.
            HandleChangesAndAdditions()
            Entities.Categories.CategoriesController.ResetCategories(PortalId)
            Response.Redirect(EditUrl("ShowAdd", "True", "Categories"), False)
        End Sub

        Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
            Response.Redirect(NavigateURL(TabId), False)
        End Sub

#End Region

#End Region

#Region " Category Tree Methods "

        ''' <summary>
        ''' Performs a full sync. Every category id written from the tree is recorded, and any
        ''' portal category not recorded is deleted, so removing a node from the tree deletes that
        ''' category.
        ''' </summary>
        Private Sub HandleChangesAndAdditions()
            Dim categories As List(Of Entities.Categories.CategoryInfo) = ReadTree()
            Dim handled As New List(Of Integer)
            HandleChangesAndAdditions(0, categories, handled)
            'And delete all so far not handled
            For Each cat As Entities.Categories.CategoryInfo In Entities.Categories.CategoriesController.GetCategoriesByPortal(PortalId, "")
                If handled.Contains(cat.CategoryId) = False Then
                    Entities.Categories.CategoriesController.DeleteCategory(cat.CategoryId)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Walks the tree depth first. A positive id updates the stored category's order, parent
        ''' and names, and is skipped if it no longer exists, yet it is still recorded as handled.
        ''' Id 0 inserts a new category, and the id returned by AddCategory is assigned before
        ''' recursing, so its children get the real parent id.
        ''' </summary>
        Private Sub HandleChangesAndAdditions(parentId As Integer, ByRef categories As List(Of Entities.Categories.CategoryInfo), ByRef handledCategories As List(Of Integer))
            For Each cat As Entities.Categories.CategoryInfo In categories
                If cat.CategoryId > 0 Then
                    Dim temp As Entities.Categories.CategoryInfo = Entities.Categories.CategoriesController.GetCategory(cat.CategoryId, PortalId, "")
                    If temp IsNot Nothing Then
                        temp.ViewOrder = cat.ViewOrder
                        temp.ParentId = parentId
                        temp.CategoryName = cat.CategoryName
                        temp.CategoryNameLocalizations = cat.CategoryNameLocalizations
                        Entities.Categories.CategoriesController.UpdateCategory(temp)
                    End If
                Else
                    cat.PortalId = PortalId
                    cat.ParentId = parentId
                    cat.CategoryId = Entities.Categories.CategoriesController.AddCategory(cat)
                End If
                handledCategories.Add(cat.CategoryId)
                HandleChangesAndAdditions(cat.CategoryId, cat.SubCategories, handledCategories)
            Next
        End Sub

        ''' <summary>
        ''' Root categories get ViewOrder from their position: the third root node gets 2.
        ''' </summary>
        Private Function ReadTree() As List(Of Entities.Categories.CategoryInfo)
            Dim categories As New List(Of Entities.Categories.CategoryInfo)
            For Each subnode As TreeViewNode In tvCategories.Nodes
                categories.Add(GetTempCategory(subnode))
            Next
            Dim idx As Integer = 0
            For Each cat As Entities.Categories.CategoryInfo In categories
                cat.ViewOrder = idx
                idx += 1
            Next
            Return categories
        End Function

        ''' <summary>
        ''' Rebuilds a category from a node's JSON with a regex that only matches "key": "value"
        ''' pairs with quoted values. "CategoryId" gives the id, and every other such key is taken
        ''' as a language name.
        ''' </summary>
        Private Function GetTempCategory(node As TreeViewNode) As Entities.Categories.CategoryInfo
            Dim jsonData As String = node.Value
            Dim categoryIdString As String = ""
            Dim categoryNameLocalizations As New LocalizedText

            ' Regular expression pattern to match key-value pairs in the JSON data
            Dim pattern As String = """([^""]*)""\s*:\s*""([^""]*)"""

            ' Find all matches of the pattern in the JSON data
            For Each regexMatch As Match In Regex.Matches(jsonData, pattern)
                ' Check if the match is successful
                If regexMatch.Success Then
                    ' Extract the key and value from the match groups
                    Dim key As String = regexMatch.Groups(1).Value
                    If key = "CategoryId" Then
                        categoryIdString = regexMatch.Groups(2).Value
                    Else
                        ' Turns the dropdown-style key back into a locale code, e.g. "fr_FR"
                        ' becomes "fr-FR".
                        Dim lang As String = regexMatch.Groups(1).Value.Replace("_", "-")
                        categoryNameLocalizations.Add(lang, regexMatch.Groups(2).Value)
                    End If
                End If
            Next

            ' Create an instance of CategoryInfo object
            Dim c As Entities.Categories.CategoryInfo = New Entities.Categories.CategoryInfo With {
                .CategoryId = If(categoryIdString.StartsWith("cat"), Integer.Parse(Mid(categoryIdString, 4)), If(IsNumeric(categoryIdString), Integer.Parse(categoryIdString), 0)),
                .CategoryName = categoryNameLocalizations(PortalSettings.DefaultLanguage)
            }

            ' The default-language name is kept in CategoryName and removed from the localizations
            ' so it is not stored in both. The id rule above maps "cat12" to 12, "7" to 7, and
            ' anything else to 0, which means a new category.
            categoryNameLocalizations.Remove(PortalSettings.DefaultLanguage)
            c.CategoryNameLocalizations = categoryNameLocalizations

            Dim subCats As New List(Of Entities.Categories.CategoryInfo)
            For Each subnode As TreeViewNode In node.Nodes
                subCats.Add(GetTempCategory(subnode))
            Next
            ' Siblings are numbered from 0 in tree order, as at the root.
            Dim idx As Integer = 0
            For Each cat As Entities.Categories.CategoryInfo In subCats
                cat.ViewOrder = idx
                idx += 1
            Next
            c.SubCategories = subCats
            Return c
        End Function

        Private Sub bindtree()
            tvCategories.Nodes.Clear()
            ' The whole portal list is passed down, and AddSubnodes picks out each level by
            ' ParentId, starting with 0 for roots.
            AddSubnodes(Nothing, 0, Entities.Categories.CategoriesController.GetCategoriesByPortal(PortalId, ""))
        End Sub

        ''' <summary>
        ''' Each call scans the full list for children of ParentId and recurses into each match, so
        ''' nesting follows the stored parent ids. A category whose parent is not in the list never
        ''' gets a node.
        ''' </summary>
        Private Sub AddSubnodes(ByRef p As TreeViewNode, ParentId As Integer, catList As List(Of Entities.Categories.CategoryInfo))
            For Each c As Entities.Categories.CategoryInfo In catList
                If c.ParentId = ParentId Then
                    Dim currentnode As New TreeViewNode
                    With currentnode
                        ' The node ID carries a "cat" prefix, while the JSON written into Value
                        ' holds the bare numeric id.
                        .ID = "cat" & c.CategoryId.ToString
                        .Expanded = False
                        .Text = c.CategoryName
                        .Value = GetCatJSON(c)
                        .ImageUrl = "category.png"
                    End With
                    If p Is Nothing Then
                        tvCategories.Nodes.Add(currentnode)
                    Else
                        p.Nodes.Add(currentnode)
                    End If
                    AddSubnodes(currentnode, c.CategoryId, catList)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds {"category": {"CategoryId": "&lt;id&gt;"...}}. The id is written as a quoted
        ''' string so the regex in GetTempCategory can match it. The output of ToJSONArray is joined
        ''' straight after the id's closing quote and before the closing braces.
        ''' </summary>
        Private Function GetCatJSON(c As Entities.Categories.CategoryInfo) As String
            Return String.Concat("{""category"": {""CategoryId"": """ & c.CategoryId.ToString, """", c.CategoryNameLocalizations.ToJSONArray(PortalSettings.DefaultLanguage, c.CategoryName), "}}")
        End Function

#End Region

    End Class
End Namespace
