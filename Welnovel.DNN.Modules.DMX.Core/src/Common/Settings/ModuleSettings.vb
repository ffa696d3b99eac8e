' Holds the configuration of one DMX module instance. Each property starts from its initializer,
' the constructor overlays the module's stored settings table, and UpdateSettings writes every
' value back and replaces the cache entry that GetModuleSettings reads from. Because
' GetModuleSettings keeps one instance per module id in the DNN data cache, its callers share and
' can change the same object until that entry is replaced. WriteXml emits an ordered list of
' elements in which the root entry and the categories appear by title or name rather than by id,
' and the two ReadXml overloads turn those names back into ids for a portal. GetProperty exposes
' the values to DNN token replacement, and RootId turns a RootPattern into an entry id per
' session, creating collections and granting permissions as it goes.
Imports System.Reflection
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization

Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Services.Templating
Imports Welnovel.DNN.Modules.DMX.Services.Subscription

Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Modules.Definitions
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Instrumentation
Imports DotNetNuke.Services.Cache
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Tokens

Imports Microsoft.ApplicationBlocks.Data

Namespace Common.Settings
    ''' <summary>
    ''' Implements IXmlSerializable so settings can be exported and imported as XML, and
    ''' IPropertyAccess so each setting can be used as a replacement token. Instances are normally
    ''' obtained through GetModuleSettings, so one object may be shared by every request for the
    ''' same module.
    ''' </summary>
    <Serializable()> Public Class ModuleSettings
        Implements IXmlSerializable
        Implements IPropertyAccess

#Region "Members"
#Region "GET SET"
        ''' <summary>
        ''' These initializers are the values an instance holds before the constructor reads the
        ''' module's settings table over them. The streaming ReadXml overwrites them with whatever
        ''' it parses, including empty or False when an element is missing.
        ''' </summary>
        Public Property RootPattern() As String = ""
        Public Property AutoInheritPermission() As Boolean = True
        Public Property AutoAddAddPermission() As Boolean = True
        Public Property AutoAddViewPermission() As Boolean = True
        Public Property AutoAddSubscription() As Boolean = False
        Public Property AutoCreateRoot() As Boolean = True
        Public Property AutoUnifyChildren() As Boolean = False
        Public Property NrColumnsCategories() As Integer = 1
        Public Property DefaultViewPane() As String = "Welnovel/DMX/Views/AjaxTwoPanel.ascx"
        Public Property DefaultEditPane() As String = "Welnovel/DMX/Edits/EditEntryPB.ascx"
        Public Property ShowCollectionsButton() As Boolean = True
        Public Property ShowCategoriesButton() As Boolean = True
        Public Property ShowSearchButton() As Boolean = True
        Public Property ShowMySubscriptionsButton() As Boolean = True
        ''' <summary>
        ''' Friend limits access to this assembly, yet the value is still persisted by
        ''' UpdateSettings, exported by WriteXml and exposed through GetProperty like the public
        ''' settings.
        ''' </summary>
        Friend Property PermissionsOnlyByAdmin() As Boolean = False
        Public Property Menu() As String = "DefaultMenu"
        Public Property AdminMenu() As String = "AdminMenu"
        Public Property RssEnabled() As Boolean = False
        Public Property RssNumberOfItems() As Integer = 15
        ''' <summary>
        ''' Stored as an id, but exported as a category name and converted back to an id for the
        ''' target portal on import.
        ''' </summary>
        Public Property RssCategoryId() As Integer = -1
        Public Property RssRowFilter() As String = "Deleted=0 AND IsApproved=1 AND (Not EntryType LIKE '%Collection%')"
        Public Property RssMaxAge() As Integer = 30
        Public Property RssOnlyAnon() As Boolean = True
        Public Property RssSortOrder() As String = "LastModified DESC"
        Public Property RssShowIcon() As Boolean = True
        Public Property RssDownloadLinks() As Boolean = False
        Public Property OverrideControlToLoad() As Boolean = False
        ''' <summary>
        ''' Exported by WriteXml as the category's name, so on import it maps to whichever category
        ''' in the target portal carries that name.
        ''' </summary>
        Public Property CategoryRootId() As Integer = 0
        Public Property DefaultSortOrder() As String = "IsCollection DESC, Title"
        Public Property LimitCategoriesToCollection() As Boolean = True
        Public Property Template As String = "[G]Default"
        Public Property PageSize() As Integer = 15
        Public Property ShowSearchResults() As Boolean = True
        Public Property ShowSearchResultsCategoryTree() As Boolean = False
        Public Property SearchResultsAutoReset() As Boolean = False
        Public Property SearchResultsScreenMode() As Integer = 0
        Public Property SearchResultsRedirectTabId() As Integer = -1
        Public Property SearchResultsImmediateRedirectTabId() As Integer = -1
        Public Property ServeBootstrap() As Boolean = True
        Public Property ShowDeletedInline() As Boolean = True
#End Region

        ''' <summary>
        ''' Set only by the constructor. It is the key for persisting settings, for the data cache
        ''' entry, for the per-session root cache key and for the module lookup that both XML
        ''' methods perform.
        ''' </summary>
        Private _moduleId As Integer
        ''' <summary>
        ''' The module's own settings table, kept as the source the constructor reads each property
        ''' from. UpdateSettings does not write back into it.
        ''' </summary>
        Private _allSettings As Hashtable
        ''' <summary>
        ''' Exposes the same table object the constructor read from. Assigning a new table here does
        ''' not re-read any property; only the constructor reads from it.
        ''' </summary>
        Public Property AllSettings() As Hashtable
            Get
                Return _allSettings
            End Get
            Set(ByVal Value As Hashtable)
                _allSettings = Value
            End Set
        End Property

        ''' <summary>
        ''' Raw stored root entry id, persisted under the key "RootId". It is the starting point and
        ''' the fallback for the pattern walk in RootId.
        ''' </summary>
        Private _RootId As Integer = 0
        ''' <summary>
        ''' Gives the stored id unchanged, whereas RootId may resolve RootPattern into a different
        ''' entry. Both the XML import paths and the export write and read this raw value.
        ''' </summary>
        Public Property BaseRootId() As Integer
            Get
                Return _RootId
            End Get
            Set(ByVal Value As Integer)
                _RootId = Value
            End Set
        End Property

        ''' <summary>
        ''' Set in the constructor from the module definition's friendly name and read through
        ''' IsCoreModule.
        ''' </summary>
        Private _isCoreModule As Boolean

        ''' <summary>
        ''' Attribute-only XML fragment built once in the constructor. Later changes to properties
        ''' or calls to UpdateSettings do not rebuild it.
        ''' </summary>
        Private _Xml As String = ""

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Loads the module, keeps its settings table, overlays each property with the stored value
        ''' under a key of the same name, builds the Xml fragment and sets the core-module flag. The
        ''' order matters: the fragment is written after the overlay, so it shows the loaded values
        ''' rather than the initializers.
        ''' </summary>
        Public Sub New(ByVal ModuleId As Integer)

            Dim objModules As New DotNetNuke.Entities.Modules.ModuleController
            Dim objModule As ModuleInfo = objModules.GetModule(ModuleId)
            ' objModule is dereferenced here, before the Nothing check further down, so the module
            ' must exist for construction to finish.
            _allSettings = objModule.ModuleSettings
            _moduleId = ModuleId

            _Xml &= "<DMXModule "
            _Xml &= " ModuleId=""" & ModuleId.ToString & """"


            ' Each call passes the target field or property ByRef. VB copies a property passed
            ' ByRef back out after the call, so the property ends up holding whatever ReadValue
            ' leaves in it. These keys match the keys UpdateSettings writes, so a round trip
            ' through the settings table keeps each value.
            CollectionReadExtensions.ReadValue(_allSettings, "RootId", _RootId)
            CollectionReadExtensions.ReadValue(_allSettings, "RootPattern", RootPattern)
            CollectionReadExtensions.ReadValue(_allSettings, "AutoInheritPermission", AutoInheritPermission)
            CollectionReadExtensions.ReadValue(_allSettings, "AutoAddAddPermission", AutoAddAddPermission)
            CollectionReadExtensions.ReadValue(_allSettings, "AutoAddViewPermission", AutoAddViewPermission)
            CollectionReadExtensions.ReadValue(_allSettings, "AutoAddSubscription", AutoAddSubscription)
            CollectionReadExtensions.ReadValue(_allSettings, "AutoCreateRoot", AutoCreateRoot)
            CollectionReadExtensions.ReadValue(_allSettings, "AutoUnifyChildren", AutoUnifyChildren)
            CollectionReadExtensions.ReadValue(_allSettings, "CategoryRootId", CategoryRootId)
            CollectionReadExtensions.ReadValue(_allSettings, "NrColumnsCategories", NrColumnsCategories)
            CollectionReadExtensions.ReadValue(_allSettings, "DefaultViewPane", DefaultViewPane)
            CollectionReadExtensions.ReadValue(_allSettings, "DefaultEditPane", DefaultEditPane)
            CollectionReadExtensions.ReadValue(_allSettings, "ShowCollectionsButton", ShowCollectionsButton)
            CollectionReadExtensions.ReadValue(_allSettings, "ShowCategoriesButton", ShowCategoriesButton)
            CollectionReadExtensions.ReadValue(_allSettings, "ShowSearchButton", ShowSearchButton)
            CollectionReadExtensions.ReadValue(_allSettings, "ShowMySubscriptionsButton", ShowMySubscriptionsButton)
            CollectionReadExtensions.ReadValue(_allSettings, "PermissionsOnlyByAdmin", PermissionsOnlyByAdmin)
            CollectionReadExtensions.ReadValue(_allSettings, "Menu", Menu)
            CollectionReadExtensions.ReadValue(_allSettings, "AdminMenu", AdminMenu)
            CollectionReadExtensions.ReadValue(_allSettings, "RssNumberOfItems", RssNumberOfItems)
            CollectionReadExtensions.ReadValue(_allSettings, "RssCategoryId", RssCategoryId)
            CollectionReadExtensions.ReadValue(_allSettings, "RssRowFilter", RssRowFilter)
            CollectionReadExtensions.ReadValue(_allSettings, "RssEnabled", RssEnabled)
            CollectionReadExtensions.ReadValue(_allSettings, "RssMaxAge", RssMaxAge)
            CollectionReadExtensions.ReadValue(_allSettings, "RssOnlyAnon", RssOnlyAnon)
            CollectionReadExtensions.ReadValue(_allSettings, "RssSortOrder", RssSortOrder)
            CollectionReadExtensions.ReadValue(_allSettings, "RssShowIcon", RssShowIcon)
            CollectionReadExtensions.ReadValue(_allSettings, "RssDownloadLinks", RssDownloadLinks)
            CollectionReadExtensions.ReadValue(_allSettings, "OverrideControlToLoad", OverrideControlToLoad)
            CollectionReadExtensions.ReadValue(_allSettings, "DefaultSortOrder", DefaultSortOrder)
            CollectionReadExtensions.ReadValue(_allSettings, "Template", Template)
            CollectionReadExtensions.ReadValue(_allSettings, "LimitCategoriesToCollection", LimitCategoriesToCollection)
            CollectionReadExtensions.ReadValue(_allSettings, "PageSize", PageSize)

            ' The search-result settings use the same key names UpdateSettings writes; changing a
            ' key on one side only would make the value revert to its initializer on the next
            ' load.
            CollectionReadExtensions.ReadValue(_allSettings, "SearchResultsScreenMode", SearchResultsScreenMode)
            CollectionReadExtensions.ReadValue(_allSettings, "ShowSearchResults", ShowSearchResults)
            CollectionReadExtensions.ReadValue(_allSettings, "ShowSearchResultsCategoryTree", ShowSearchResultsCategoryTree)
            CollectionReadExtensions.ReadValue(_allSettings, "SearchResultsAutoReset", SearchResultsAutoReset)
            CollectionReadExtensions.ReadValue(_allSettings, "SearchResultsRedirectTabId", SearchResultsRedirectTabId)
            CollectionReadExtensions.ReadValue(_allSettings, "SearchResultsImmediateRedirectTabId", SearchResultsImmediateRedirectTabId)
            CollectionReadExtensions.ReadValue(_allSettings, "ShowDeletedInline", ShowDeletedInline)
            CollectionReadExtensions.ReadValue(_allSettings, "ServeBootstrap", ServeBootstrap)

            ' Reads the RootId property, not _RootId, so when RootPattern is set this runs the
            ' full pattern resolution (current user, session, request) while the constructor is
            ' still running.
            _Xml &= " RootId=""" & RootId.ToString & """"
            _Xml &= " CategoryRootId=""" & CategoryRootId.ToString & """"
            ' Values are concatenated straight into the attribute text, with booleans written by
            ' ToString as "True" or "False".
            _Xml &= " DefaultViewPane=""" & DefaultViewPane & """"
            _Xml &= " DefaultEditPane=""" & DefaultEditPane & """"
            _Xml &= " ShowCollectionsButton=""" & ShowCollectionsButton.ToString & """"
            _Xml &= " ShowCategoriesButton=""" & ShowCategoriesButton.ToString & """"
            _Xml &= " ShowSearchButton=""" & ShowSearchButton.ToString & """"
            _Xml &= " ShowMySubscriptionsButton=""" & ShowMySubscriptionsButton.ToString & """"
            _Xml &= " Menu=""" & Menu.ToString & """"
            ' Only a module with a loaded definition can be marked as core; otherwise
            ' _isCoreModule keeps its default of False.
            If Not objModule Is Nothing Then
                Dim objModuleDefinition As ModuleDefinitionInfo
                objModuleDefinition = ModuleDefinitionController.GetModuleDefinitionByID(objModule.ModuleDefID)
                ' An exact, case-sensitive comparison with the friendly name; any other definition
                ' name leaves the flag False.
                If objModuleDefinition.FriendlyName = "Welnovel\DMX" Then
                    _isCoreModule = True
                Else
                    _isCoreModule = False
                End If
            End If
            ' Closes the self-closing element, so Xml is a single empty element that carries only
            ' attributes.
            _Xml &= " />"
        End Sub

        ''' <summary>
        ''' Returns the cached instance for the module, or builds and caches one on a miss. For
        ''' ModuleId 42 the key is "DMXSettingsModule42", the same key UpdateSettings writes, so a
        ''' later lookup after an update gets the updated object.
        ''' </summary>
        Public Shared Function GetModuleSettings(ByVal ModuleId As Integer) As ModuleSettings
            Dim key As String = "DMXSettingsModule" & ModuleId.ToString()
            ' DirectCast on an empty cache slot yields Nothing, which is the miss case below. An
            ' object of another type under this key would make the cast throw.
            Dim settingsModule = DirectCast(DataCache.GetCache(key), ModuleSettings)
            If settingsModule Is Nothing Then
                ' Construction reads the module's settings from DNN once per cache miss; later
                ' calls reuse the same object until the entry is evicted or replaced.
                settingsModule = New ModuleSettings(ModuleId)

                ' Callers get the cached object itself, so any property they change is seen by
                ' every later caller of this function until UpdateSettings persists it or the
                ' cache entry goes.
                DataCache.SetCache(key, settingsModule)
            End If
            Return settingsModule
        End Function
#End Region

#Region "Methods"

        ''' <summary>
        ''' Writes each setting back to the module under the same key names the constructor reads,
        ''' then stores this instance in the cache so GetModuleSettings returns it. Overridable so a
        ''' derived settings class can persist more values.
        ''' </summary>
        Public Overridable Sub UpdateSettings()
            Dim objModules As New DotNetNuke.Entities.Modules.ModuleController
            ' Persists the raw _RootId, never the resolved RootId, so a per-user root found
            ' through RootPattern does not replace the stored base root.
            objModules.UpdateModuleSetting(_moduleId, "RootId", _RootId.ToString)
            objModules.UpdateModuleSetting(_moduleId, "RootPattern", RootPattern)
            ' Boolean.ToString stores "True" or "False"; integers are stored in their default
            ' ToString form.
            objModules.UpdateModuleSetting(_moduleId, "AutoInheritPermission", AutoInheritPermission.ToString)
            objModules.UpdateModuleSetting(_moduleId, "AutoAddAddPermission", AutoAddAddPermission.ToString)
            objModules.UpdateModuleSetting(_moduleId, "AutoAddViewPermission", AutoAddViewPermission.ToString)
            objModules.UpdateModuleSetting(_moduleId, "AutoAddSubscription", AutoAddSubscription.ToString)
            objModules.UpdateModuleSetting(_moduleId, "AutoCreateRoot", AutoCreateRoot.ToString)
            objModules.UpdateModuleSetting(_moduleId, "AutoUnifyChildren", AutoUnifyChildren.ToString)
            objModules.UpdateModuleSetting(_moduleId, "CategoryRootId", CategoryRootId.ToString)
            objModules.UpdateModuleSetting(_moduleId, "NrColumnsCategories", NrColumnsCategories.ToString)
            objModules.UpdateModuleSetting(_moduleId, "DefaultViewPane", DefaultViewPane)
            objModules.UpdateModuleSetting(_moduleId, "DefaultEditPane", DefaultEditPane)
            objModules.UpdateModuleSetting(_moduleId, "ShowCollectionsButton", ShowCollectionsButton.ToString())
            objModules.UpdateModuleSetting(_moduleId, "ShowCategoriesButton", ShowCategoriesButton.ToString())
            objModules.UpdateModuleSetting(_moduleId, "ShowSearchButton", ShowSearchButton.ToString())
            objModules.UpdateModuleSetting(_moduleId, "ShowMySubscriptionsButton", ShowMySubscriptionsButton.ToString())
            ' Persisted like the public settings even though the property is Friend.
            objModules.UpdateModuleSetting(_moduleId, "PermissionsOnlyByAdmin", PermissionsOnlyByAdmin.ToString())
            objModules.UpdateModuleSetting(_moduleId, "Menu", Menu)
            objModules.UpdateModuleSetting(_moduleId, "AdminMenu", AdminMenu)
            objModules.UpdateModuleSetting(_moduleId, "RssNumberOfItems", RssNumberOfItems.ToString())
            objModules.UpdateModuleSetting(_moduleId, "RssCategoryId", RssCategoryId.ToString())
            objModules.UpdateModuleSetting(_moduleId, "RssRowFilter", RssRowFilter)
            objModules.UpdateModuleSetting(_moduleId, "RssEnabled", RssEnabled.ToString())
            objModules.UpdateModuleSetting(_moduleId, "RssMaxAge", RssMaxAge.ToString())
            objModules.UpdateModuleSetting(_moduleId, "RssOnlyAnon", RssOnlyAnon.ToString())
            objModules.UpdateModuleSetting(_moduleId, "RssSortOrder", RssSortOrder)
            objModules.UpdateModuleSetting(_moduleId, "RssShowIcon", RssShowIcon.ToString())
            objModules.UpdateModuleSetting(_moduleId, "RssDownloadLinks", RssDownloadLinks.ToString())
            objModules.UpdateModuleSetting(_moduleId, "OverrideControlToLoad", OverrideControlToLoad.ToString())
            objModules.UpdateModuleSetting(_moduleId, "DefaultSortOrder", DefaultSortOrder)
            objModules.UpdateModuleSetting(_moduleId, "Template", Template)
            objModules.UpdateModuleSetting(_moduleId, "LimitCategoriesToCollection", LimitCategoriesToCollection.ToString())
            objModules.UpdateModuleSetting(_moduleId, "PageSize", PageSize.ToString())
            objModules.UpdateModuleSetting(_moduleId, "SearchResultsScreenMode", SearchResultsScreenMode.ToString())
            objModules.UpdateModuleSetting(_moduleId, "ShowSearchResults", ShowSearchResults.ToString())
            objModules.UpdateModuleSetting(_moduleId, "ShowSearchResultsCategoryTree", ShowSearchResultsCategoryTree.ToString())
            objModules.UpdateModuleSetting(_moduleId, "SearchResultsAutoReset", SearchResultsAutoReset.ToString())
            objModules.UpdateModuleSetting(_moduleId, "SearchResultsRedirectTabId", SearchResultsRedirectTabId.ToString())
            objModules.UpdateModuleSetting(_moduleId, "SearchResultsImmediateRedirectTabId", SearchResultsImmediateRedirectTabId.ToString())
            objModules.UpdateModuleSetting(_moduleId, "ServeBootstrap", ServeBootstrap.ToString())
            objModules.UpdateModuleSetting(_moduleId, "ShowDeletedInline", ShowDeletedInline.ToString())

            ' update cache
            DataCache.SetCache("DMXSettingsModule" & _moduleId.ToString(), Me)
        End Sub

#End Region

#Region "IXmlSerializable members"

        ''' <summary>
        ''' Returns Nothing, so no XML schema is supplied for this type; the element layout is fixed
        ''' only by WriteXml and the read order in ReadXml.
        ''' </summary>
        Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' Positions the reader on the next element with the given name and returns its text.
        ''' ReadToFollowing only moves forward, so the calls in ReadXml must ask for elements in the
        ''' same order WriteXml writes them; an element asked for out of order is skipped past and
        ''' lost.
        ''' </summary>
        Private Function readElement(reader As XmlReader, ElementName As String) As String

            ' When the reader already sits on the wanted element, for example right after the
            ' previous element's content was consumed, no search is made.
            If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> ElementName Then
                reader.ReadToFollowing(ElementName)
            End If

            ' After a failed ReadToFollowing the reader is no longer on an element, so a missing
            ' name yields "". Once that search has run to the end, every later element read from
            ' the same reader also yields "".
            If (reader.NodeType = XmlNodeType.Element) Then
                ' Reads the text and moves the reader past the end tag, ready for the next search.
                Return reader.ReadElementContentAsString()
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Imports settings from a streamed XML reader into this instance. It needs _moduleId
        ''' already set, which means the object came from the constructor, because the portal id
        ''' used to map names to ids is taken from that module.
        ''' </summary>
        Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
            Try
                Dim objModules As New DotNetNuke.Entities.Modules.ModuleController
                ' Null.NullInteger as the tab id asks for the module without tying the lookup to a
                ' page.
                Dim objModule As ModuleInfo = objModules.GetModule(_moduleId, Null.NullInteger)
                Dim PortalId As Integer = objModule.PortalID

                ' Root is stored by title, so it is mapped back to an entry id in this module's
                ' portal. Searching forward for "Root" also skips the ModuleId element that
                ' WriteXml writes first.
                Me.BaseRootId = DMXSerializer.EntryToEntryId(PortalId, readElement(reader, "Root"))
                Me.RootPattern = readElement(reader, "RootPattern")
                Dim boolValue As String = readElement(reader, "AutoInheritPermission")
                ' When parsing fails, TryParse sets its ByRef result to False and VB copies that
                ' back into the property, so a missing or malformed element turns the setting off
                ' instead of keeping the current value.
                Boolean.TryParse(boolValue, Me.AutoInheritPermission)
                boolValue = readElement(reader, "AutoAddAddPermission")
                Boolean.TryParse(boolValue, Me.AutoAddAddPermission)
                boolValue = readElement(reader, "AutoAddViewPermission")
                Boolean.TryParse(boolValue, Me.AutoAddViewPermission)
                boolValue = readElement(reader, "AutoAddSubscription")
                Boolean.TryParse(boolValue, Me.AutoAddSubscription)
                boolValue = readElement(reader, "AutoCreateRoot")
                Boolean.TryParse(boolValue, Me.AutoCreateRoot)
                boolValue = readElement(reader, "AutoUnifyChildren")
                Boolean.TryParse(boolValue, Me.AutoUnifyChildren)

                ' The category name written by WriteXml is turned back into a category id for this
                ' portal.
                Me.CategoryRootId = DMXSerializer.CategoryToCategoryId(PortalId, readElement(reader, "CategoryRoot"))

                Dim intValue As String = readElement(reader, "NrColumnsCategories")
                ' Integer.TryParse leaves 0 on failure; this setting is then replaced with
                ' Null.NullInteger, so an empty element yields that marker rather than 0.
                If Integer.TryParse(intValue, Me.NrColumnsCategories) = False Then
                    Me.NrColumnsCategories = Null.NullInteger
                End If

                ' String settings take the element text as is, so a missing element overwrites the
                ' current value with "".
                Me.DefaultViewPane = readElement(reader, "DefaultViewPane")
                Me.DefaultEditPane = readElement(reader, "DefaultEditPane")

                boolValue = readElement(reader, "ShowCollectionsButton")
                Boolean.TryParse(boolValue, Me.ShowCollectionsButton)
                boolValue = readElement(reader, "ShowCategoriesButton")
                Boolean.TryParse(boolValue, Me.ShowCategoriesButton)
                boolValue = readElement(reader, "ShowSearchButton")
                Boolean.TryParse(boolValue, Me.ShowSearchButton)
                boolValue = readElement(reader, "ShowMySubscriptionsButton")
                Boolean.TryParse(boolValue, Me.ShowMySubscriptionsButton)
                boolValue = readElement(reader, "PermissionsOnlyByAdmin")
                Boolean.TryParse(boolValue, Me.PermissionsOnlyByAdmin)

                Me.Menu = readElement(reader, "Menu")
                Me.AdminMenu = readElement(reader, "AdminMenu")

                intValue = readElement(reader, "RssNumberOfItems")
                If Integer.TryParse(intValue, Me.RssNumberOfItems) = False Then
                    Me.RssNumberOfItems = Null.NullInteger
                End If

                ' Same name-to-id mapping as CategoryRoot, applied to the RSS category.
                Me.RssCategoryId = DMXSerializer.CategoryToCategoryId(PortalId, readElement(reader, "RssCategory"))
                Me.RssRowFilter = readElement(reader, "RssRowFilter")

                boolValue = readElement(reader, "RssEnabled")
                Boolean.TryParse(boolValue, Me.RssEnabled)

                intValue = readElement(reader, "RssMaxAge")
                ' Like NrColumnsCategories and RssNumberOfItems, a value that does not parse
                ' becomes Null.NullInteger.
                If Integer.TryParse(intValue, Me.RssMaxAge) = False Then
                    Me.RssMaxAge = Null.NullInteger
                End If

                boolValue = readElement(reader, "RssOnlyAnon")
                Boolean.TryParse(boolValue, Me.RssOnlyAnon)
                Me.RssSortOrder = readElement(reader, "RssSortOrder")
                boolValue = readElement(reader, "RssShowIcon")
                Boolean.TryParse(boolValue, Me.RssShowIcon)
                boolValue = readElement(reader, "RssDownloadLinks")
                Boolean.TryParse(boolValue, Me.RssDownloadLinks)
                boolValue = readElement(reader, "OverrideControlToLoad")
                Boolean.TryParse(boolValue, Me.OverrideControlToLoad)
                Me.DefaultSortOrder = readElement(reader, "DefaultSortOrder")
                Me.Template = readElement(reader, "Template")
                boolValue = readElement(reader, "LimitCategoriesToCollection")
                Boolean.TryParse(boolValue, Me.LimitCategoriesToCollection)
                intValue = readElement(reader, "PageSize")
                ' Unlike the integer settings above, these have no fallback, so a missing or
                ' malformed value leaves 0 from TryParse; for example an empty PageSize element
                ' gives PageSize = 0.
                Integer.TryParse(intValue, Me.PageSize)
                intValue = readElement(reader, "SearchResultsScreenMode")
                Integer.TryParse(intValue, Me.SearchResultsScreenMode)
                boolValue = readElement(reader, "ShowSearchResults")
                Boolean.TryParse(boolValue, Me.ShowSearchResults)
                boolValue = readElement(reader, "ShowSearchResultsCategoryTree")
                Boolean.TryParse(boolValue, Me.ShowSearchResultsCategoryTree)
                boolValue = readElement(reader, "SearchResultsAutoReset")
                Boolean.TryParse(boolValue, Me.SearchResultsAutoReset)
                intValue = readElement(reader, "SearchResultsRedirectTabId")
                Integer.TryParse(intValue, Me.SearchResultsRedirectTabId)
                intValue = readElement(reader, "SearchResultsImmediateRedirectTabId")
                Integer.TryParse(intValue, Me.SearchResultsImmediateRedirectTabId)
                boolValue = readElement(reader, "ServeBootstrap")
                Boolean.TryParse(boolValue, Me.ServeBootstrap)
                boolValue = readElement(reader, "ShowDeletedInline")
                Boolean.TryParse(boolValue, Me.ShowDeletedInline)
            Catch ex As Exception
                ' The failure is logged first and then rethrown wrapped, so the caller's import
                ' stops while the original exception stays as InnerException. Properties already
                ' read before the failure keep their new values.
                Exceptions.LogException(ex)
                Throw New Exception("An error occured during import of an Permission", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Imports settings from an XmlNode, where the order of child elements does not matter
        ''' because they are first gathered into a table by name. Names are resolved to ids for the
        ''' given PortalId, not for the module's own portal.
        ''' </summary>
        Public Sub ReadXml(PortalId As Integer, ByVal xN As XmlNode)

            Dim values As New Hashtable

            ' Keys are the child element names and values their inner text. Hashtable.Add throws
            ' on a duplicate key, so two children with the same name make the import fail.
            For Each xNode As XmlNode In xN.ChildNodes
                values.Add(xNode.Name, xNode.InnerText)
            Next

            Dim strVal As String = ""

            ' strVal starts as "" so that, if ReadValue leaves it unchanged, "" rather than
            ' Nothing is handed to the title lookup.
            CollectionReadExtensions.ReadValue(values, "Root", strVal)
            Me.BaseRootId = DMXSerializer.EntryToEntryId(PortalId, strVal)
            ' An unresolved root, which comes back as a negative id, is clamped to 0, unlike the
            ' streaming ReadXml, which keeps whatever the lookup returns.
            If (Me.BaseRootId < 0) Then
                Me.BaseRootId = 0
            End If

            ' These take the table values through the same ByRef ReadValue calls the constructor
            ' uses, so each setting is converted by ReadValue rather than by the TryParse logic of
            ' the streaming overload.
            CollectionReadExtensions.ReadValue(values, "RootPattern", Me.RootPattern)
            CollectionReadExtensions.ReadValue(values, "AutoInheritPermission", Me.AutoInheritPermission)
            CollectionReadExtensions.ReadValue(values, "AutoAddAddPermission", Me.AutoAddAddPermission)
            CollectionReadExtensions.ReadValue(values, "AutoAddViewPermission", Me.AutoAddViewPermission)
            CollectionReadExtensions.ReadValue(values, "AutoAddSubscription", Me.AutoAddSubscription)
            CollectionReadExtensions.ReadValue(values, "AutoCreateRoot", Me.AutoCreateRoot)
            CollectionReadExtensions.ReadValue(values, "AutoUnifyChildren", Me.AutoUnifyChildren)

            Dim categoryStr As String = ""

            ' The exported category name is read into a string first and resolved to an id for the
            ' portal below.
            CollectionReadExtensions.ReadValue(values, "CategoryRoot", categoryStr)

            Me.CategoryRootId = DMXSerializer.CategoryToCategoryId(PortalId, categoryStr)

            CollectionReadExtensions.ReadValue(values, "NrColumnsCategories", Me.NrColumnsCategories)
            CollectionReadExtensions.ReadValue(values, "DefaultViewPane", Me.DefaultViewPane)
            CollectionReadExtensions.ReadValue(values, "DefaultEditPane", Me.DefaultEditPane)
            CollectionReadExtensions.ReadValue(values, "ShowCollectionsButton", Me.ShowCollectionsButton)
            CollectionReadExtensions.ReadValue(values, "ShowCategoriesButton", Me.ShowCategoriesButton)
            CollectionReadExtensions.ReadValue(values, "ShowSearchButton", Me.ShowSearchButton)
            CollectionReadExtensions.ReadValue(values, "ShowMySubscriptionsButton", Me.ShowMySubscriptionsButton)
            CollectionReadExtensions.ReadValue(values, "PermissionsOnlyByAdmin", Me.PermissionsOnlyByAdmin)
            CollectionReadExtensions.ReadValue(values, "Menu", Me.Menu)
            CollectionReadExtensions.ReadValue(values, "AdminMenu", Me.AdminMenu)
            CollectionReadExtensions.ReadValue(values, "RssNumberOfItems", Me.RssNumberOfItems)

            ' Reset before reuse so that, should ReadValue leave the variable unchanged for a
            ' missing RssCategory, the CategoryRoot name read earlier is not resolved a second
            ' time as the RSS category.
            categoryStr = ""
            CollectionReadExtensions.ReadValue(values, "RssCategory", categoryStr)

            Me.RssCategoryId = DMXSerializer.CategoryToCategoryId(PortalId, categoryStr)

            CollectionReadExtensions.ReadValue(values, "RssRowFilter", Me.RssRowFilter)
            CollectionReadExtensions.ReadValue(values, "RssEnabled", Me.RssEnabled)
            CollectionReadExtensions.ReadValue(values, "RssMaxAge", Me.RssMaxAge)
            CollectionReadExtensions.ReadValue(values, "RssOnlyAnon", Me.RssOnlyAnon)
            CollectionReadExtensions.ReadValue(values, "RssSortOrder", Me.RssSortOrder)
            CollectionReadExtensions.ReadValue(values, "RssShowIcon", Me.RssShowIcon)
            CollectionReadExtensions.ReadValue(values, "RssDownloadLinks", Me.RssDownloadLinks)
            CollectionReadExtensions.ReadValue(values, "OverrideControlToLoad", Me.OverrideControlToLoad)
            CollectionReadExtensions.ReadValue(values, "DefaultSortOrder", Me.DefaultSortOrder)
            CollectionReadExtensions.ReadValue(values, "Template", Me.Template)
            CollectionReadExtensions.ReadValue(values, "LimitCategoriesToCollection", Me.LimitCategoriesToCollection)
            CollectionReadExtensions.ReadValue(values, "PageSize", Me.PageSize)
            CollectionReadExtensions.ReadValue(values, "SearchResultsScreenMode", Me.SearchResultsScreenMode)
            CollectionReadExtensions.ReadValue(values, "ShowSearchResults", Me.ShowSearchResults)
            CollectionReadExtensions.ReadValue(values, "ShowSearchResultsCategoryTree", Me.ShowSearchResultsCategoryTree)
            CollectionReadExtensions.ReadValue(values, "SearchResultsAutoReset", Me.SearchResultsAutoReset)
            CollectionReadExtensions.ReadValue(values, "SearchResultsRedirectTabId", Me.SearchResultsRedirectTabId)
            CollectionReadExtensions.ReadValue(values, "SearchResultsImmediateRedirectTabId", Me.SearchResultsImmediateRedirectTabId)
            CollectionReadExtensions.ReadValue(values, "ServeBootstrap", Me.ServeBootstrap)
            CollectionReadExtensions.ReadValue(values, "ShowDeletedInline", Me.ShowDeletedInline)
        End Sub

        ''' <summary>
        ''' Writes one ModuleSettings element whose child order is the order the streaming ReadXml
        ''' reads in; inserting or moving an element here needs the same change there. Entry and
        ''' category ids are written as titles or names so the output can be imported into another
        ''' portal.
        ''' </summary>
        Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml

            Dim objModules As New DotNetNuke.Entities.Modules.ModuleController
            ' The portal id of this module is needed to look up the root entry and the categories
            ' by id.
            Dim objModule As ModuleInfo = objModules.GetModule(_moduleId, Null.NullInteger)
            Dim PortalId As Integer = objModule.PortalID

            writer.WriteStartElement("ModuleSettings")
            ' Written for reference only; neither ReadXml overload reads a ModuleId element.
            writer.WriteElementString("ModuleId", _moduleId.ToString)
            ' BaseRootId, the raw stored id, is exported, not the pattern-resolved RootId. A root
            ' that no longer exists is written as an empty Root element.
            Dim objEntry As EntryInfo = EntriesController.GetEntry(PortalId, Me.BaseRootId)
            If objEntry Is Nothing Then
                writer.WriteElementString("Root", "")
            Else
                writer.WriteElementString("Root", objEntry.Title)
            End If
            writer.WriteElementString("RootPattern", Me.RootPattern)
            writer.WriteElementString("AutoInheritPermission", Me.AutoInheritPermission.ToString)
            writer.WriteElementString("AutoAddAddPermission", Me.AutoAddAddPermission.ToString)
            writer.WriteElementString("AutoAddViewPermission", Me.AutoAddViewPermission.ToString)
            writer.WriteElementString("AutoAddSubscription", Me.AutoAddSubscription.ToString)
            writer.WriteElementString("AutoCreateRoot", Me.AutoCreateRoot.ToString)
            writer.WriteElementString("AutoUnifyChildren", Me.AutoUnifyChildren.ToString)
            ' CategoryRootId is exported as the category's name, or "" when no category with that
            ' id is found in the portal.
            Dim objCategory As CategoryInfo = CategoriesController.GetCategory(Me.CategoryRootId, PortalId, "")
            If objCategory Is Nothing Then
                writer.WriteElementString("CategoryRoot", "")
            Else
                writer.WriteElementString("CategoryRoot", objCategory.CategoryName)
            End If
            ' Integers and booleans are written in their ToString form, such as "15" or "True",
            ' which is what the TryParse calls in ReadXml expect.
            writer.WriteElementString("NrColumnsCategories", Me.NrColumnsCategories.ToString)
            writer.WriteElementString("DefaultViewPane", Me.DefaultViewPane)
            writer.WriteElementString("DefaultEditPane", Me.DefaultEditPane)
            writer.WriteElementString("ShowCollectionsButton", Me.ShowCollectionsButton.ToString)
            writer.WriteElementString("ShowCategoriesButton", Me.ShowCategoriesButton.ToString)
            writer.WriteElementString("ShowSearchButton", Me.ShowSearchButton.ToString)
            writer.WriteElementString("ShowMySubscriptionsButton", Me.ShowMySubscriptionsButton.ToString)
            writer.WriteElementString("PermissionsOnlyByAdmin", Me.PermissionsOnlyByAdmin.ToString)
            writer.WriteElementString("Menu", Me.Menu)
            writer.WriteElementString("AdminMenu", Me.AdminMenu)
            writer.WriteElementString("RssNumberOfItems", Me.RssNumberOfItems.ToString)

            ' The same lookup is repeated for the RSS category; the default RssCategoryId of -1
            ' normally finds no category and exports as "".
            objCategory = CategoriesController.GetCategory(Me.RssCategoryId, PortalId, "")
            If objCategory Is Nothing Then
                writer.WriteElementString("RssCategory", "")
            Else
                writer.WriteElementString("RssCategory", objCategory.CategoryName)
            End If

            writer.WriteElementString("RssRowFilter", Me.RssRowFilter)
            writer.WriteElementString("RssEnabled", Me.RssEnabled.ToString)
            writer.WriteElementString("RssMaxAge", Me.RssMaxAge.ToString)
            writer.WriteElementString("RssOnlyAnon", Me.RssOnlyAnon.ToString)
            writer.WriteElementString("RssSortOrder", Me.RssSortOrder)
            writer.WriteElementString("RssShowIcon", Me.RssShowIcon.ToString)
            writer.WriteElementString("RssDownloadLinks", Me.RssDownloadLinks.ToString)
            writer.WriteElementString("OverrideControlToLoad", Me.OverrideControlToLoad.ToString)
            writer.WriteElementString("DefaultSortOrder", Me.DefaultSortOrder)
            writer.WriteElementString("Template", Me.Template)
            writer.WriteElementString("LimitCategoriesToCollection", Me.LimitCategoriesToCollection.ToString)
            writer.WriteElementString("PageSize", Me.PageSize.ToString)
            writer.WriteElementString("SearchResultsScreenMode", Me.SearchResultsScreenMode.ToString)
            writer.WriteElementString("ShowSearchResults", Me.ShowSearchResults.ToString)
            writer.WriteElementString("ShowSearchResultsCategoryTree", Me.ShowSearchResultsCategoryTree.ToString)
            writer.WriteElementString("SearchResultsAutoReset", Me.SearchResultsAutoReset.ToString)
            writer.WriteElementString("SearchResultsRedirectTabId", Me.SearchResultsRedirectTabId.ToString)
            writer.WriteElementString("SearchResultsImmediateRedirectTabId", Me.SearchResultsImmediateRedirectTabId.ToString)
            writer.WriteElementString("ServeBootstrap", Me.ServeBootstrap.ToString)
            writer.WriteElementString("ShowDeletedInline", Me.ShowDeletedInline.ToString)
            ' Closes the ModuleSettings element; the caller owns anything around it.
            writer.WriteEndElement()

        End Sub

#End Region


#Region "IPropertyAccess Members"

        ''' <summary>
        ''' Resolves a settings token by name for DNN token replacement. Integers use strFormat as a
        ''' numeric format, defaulting to "D"; strings go through PropertyAccess.FormatString;
        ''' booleans become a localized yes or no. For example, "PageSize" with an empty format
        ''' gives "15" for the default value, and with "D3" gives "015".
        ''' </summary>
        Public Function GetProperty(strPropertyName As String, strFormat As String, formatProvider As System.Globalization.CultureInfo, AccessingUser As UserInfo, AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty

            Dim OutputFormat As String = String.Empty
            ' An empty format falls back to "D" so Integer.ToString gets a valid numeric format;
            ' string settings still receive the original strFormat.
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If

            ' Names are lower-cased before matching, so "PageSize", "pagesize" and "PAGESIZE" all
            ' match.
            Select Case strPropertyName.ToLower()

                Case "rootid"
                    ' Uses the RootId property, so this token can trigger pattern resolution,
                    ' collection creation and permission grants for the current user.
                    Return RootId.ToString(OutputFormat, formatProvider)
                Case "rootpattern"
                    ' String settings are formatted with the caller's strFormat, not the "D"
                    ' default used for numbers.
                    Return PropertyAccess.FormatString(RootPattern, strFormat)

                Case "autoinheritpermission"
                    ' Boolean settings ignore strFormat and use the format provider to localize
                    ' the yes or no text.
                    Return PropertyAccess.Boolean2LocalizedYesNo(AutoInheritPermission, formatProvider)
                Case "autoaddaddpermission"
                    Return PropertyAccess.Boolean2LocalizedYesNo(AutoAddAddPermission, formatProvider)
                Case "autoaddviewpermission"
                    Return PropertyAccess.Boolean2LocalizedYesNo(AutoAddViewPermission, formatProvider)
                Case "autoaddsubscription"
                    Return PropertyAccess.Boolean2LocalizedYesNo(AutoAddSubscription, formatProvider)
                Case "autocreateroot"
                    Return PropertyAccess.Boolean2LocalizedYesNo(AutoCreateRoot, formatProvider)
                Case "autounifychildren"
                    Return PropertyAccess.Boolean2LocalizedYesNo(AutoUnifyChildren, formatProvider)

                Case "categoryrootid"
                    Return CategoryRootId.ToString(OutputFormat, formatProvider)
                Case "nrcolumnscategories"
                    Return NrColumnsCategories.ToString(OutputFormat, formatProvider)
                Case "defaultviewpane"
                    Return PropertyAccess.FormatString(DefaultViewPane, strFormat)
                Case "defaulteditpane"
                    Return PropertyAccess.FormatString(DefaultEditPane, strFormat)
                Case "showcollectionsbutton"
                    Return PropertyAccess.Boolean2LocalizedYesNo(ShowCollectionsButton, formatProvider)
                Case "showcategoriesbutton"
                    Return PropertyAccess.Boolean2LocalizedYesNo(ShowCategoriesButton, formatProvider)
                Case "showsearchbutton"
                    Return PropertyAccess.Boolean2LocalizedYesNo(ShowSearchButton, formatProvider)
                Case "showmysubscriptionsbutton"
                    Return PropertyAccess.Boolean2LocalizedYesNo(ShowMySubscriptionsButton, formatProvider)
                Case "permissionsonlybyadmin"
                    Return PropertyAccess.Boolean2LocalizedYesNo(PermissionsOnlyByAdmin, formatProvider)
                Case "menu"
                    Return PropertyAccess.FormatString(Menu, strFormat)
                Case "adminmenu"
                    Return PropertyAccess.FormatString(AdminMenu, strFormat)
                Case "rssnumberofitems"
                    Return RssNumberOfItems.ToString(OutputFormat, formatProvider)
                Case "rsscategoryid"
                    Return RssCategoryId.ToString(OutputFormat, formatProvider)
                Case "rssrowfilter"
                    Return PropertyAccess.FormatString(RssRowFilter, strFormat)
                Case "rssenabled"
                    Return PropertyAccess.Boolean2LocalizedYesNo(RssEnabled, formatProvider)
                Case "rssmaxage"
                    Return RssMaxAge.ToString(OutputFormat, formatProvider)
                Case "rssonlyanon"
                    Return PropertyAccess.Boolean2LocalizedYesNo(RssOnlyAnon, formatProvider)
                Case "rsssortorder"
                    Return PropertyAccess.FormatString(RssSortOrder, strFormat)
                Case "rssshowicon"
                    Return PropertyAccess.Boolean2LocalizedYesNo(RssShowIcon, formatProvider)
                Case "rssdownloadlinks"
                    Return PropertyAccess.Boolean2LocalizedYesNo(RssDownloadLinks, formatProvider)
                Case "overridecontroltoload"
                    Return PropertyAccess.Boolean2LocalizedYesNo(OverrideControlToLoad, formatProvider)
                Case "limitcategoriestocollection"
                    Return PropertyAccess.Boolean2LocalizedYesNo(LimitCategoriesToCollection, formatProvider)
                Case "defaultsortorder"
                    Return PropertyAccess.FormatString(DefaultSortOrder, strFormat)
                Case "template"
                    Return PropertyAccess.FormatString(Template, strFormat)
                Case "pagesize"
                    Return PageSize.ToString(OutputFormat, formatProvider)
                Case "searchresultsscreenmode"
                    Return SearchResultsScreenMode.ToString(OutputFormat, formatProvider)
                Case "showsearchresults"
                    Return PropertyAccess.Boolean2LocalizedYesNo(ShowSearchResults, formatProvider)
                Case "showsearchresultscategorytree"
                    Return PropertyAccess.Boolean2LocalizedYesNo(ShowSearchResultsCategoryTree, formatProvider)
                Case "searchresultsautoreset"
                    Return PropertyAccess.Boolean2LocalizedYesNo(SearchResultsAutoReset, formatProvider)
                Case "searchresultsredirecttabid"
                    Return SearchResultsRedirectTabId.ToString(OutputFormat, formatProvider)
                Case "searchresultsimmediateredirecttabid"
                    Return SearchResultsImmediateRedirectTabId.ToString(OutputFormat, formatProvider)
                Case "servebootstrap"
                    Return PropertyAccess.Boolean2LocalizedYesNo(ServeBootstrap, formatProvider)
                Case "showdeletedinline"
                    Return PropertyAccess.Boolean2LocalizedYesNo(ShowDeletedInline, formatProvider)
                ' For a name not listed here, the flag is raised and the shared return below
                ' supplies the empty result.
                Case Else
                    PropertyNotFound = True
            End Select

            ' Reached only when no case returned, that is, for unknown names.
            Return Null.NullString
        End Function

        ''' <summary>
        ''' Tells the token engine that token values from this object may be fully cached.
        ''' </summary>
        ReadOnly Property Cacheability() As CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
            Get
                Return CacheLevel.fullyCacheable
            End Get
        End Property

#End Region 'PropertyAccess

        ''' <summary>
        ''' if the root pattern is [user:userid]/something then the root id is interpreted as entry of a specific user
        ''' </summary>
        Public ReadOnly Property RootId() As Integer
            Get
                ' With no pattern the stored id is the answer, with no session, cache or
                ' permission work.
                If RootPattern = "" Then
                    Return _RootId
                Else

                    ' Trim removes slashes from both ends, so "/Users/" becomes "Users". The
                    ' trimmed pattern is stored back into RootPattern on this possibly shared
                    ' instance. A pattern with only a leading slash is not trimmed and later
                    ' yields an empty first segment.
                    If RootPattern.EndsWith("/") Then
                        RootPattern = RootPattern.Trim("/"c)
                    End If
                    ' Any exception in the resolution below, such as a missing HttpContext or
                    ' session, is caught by the handler at the end, which returns _RootId and
                    ' caches nothing.
                    Try

                        Dim uInfo As UserInfo = UserController.Instance.GetCurrentUserInfo
                        Dim userId As Integer = uInfo.UserID

                        ' The resolved id is cached per module and session. For example, module
                        ' 42, session "abc" and a pattern containing "[user:" with user 7 give
                        ' "DMXRoot-42-abc-7"; patterns with "[query:" or "[group:" add the raw
                        ' URL, so different URLs resolve and cache separately.
                        Dim cacheKey As String = "DMXRoot-" & _moduleId.ToString & "-" & HttpContext.Current.Session.SessionID
                        If RootPattern.ToLower.Contains("[user:") Then
                            cacheKey &= "-" & userId.ToString
                        End If
                        Dim containsQuery As Boolean = RootPattern.ToLower.Contains("[query:")
                        Dim containsGroup As Boolean = RootPattern.ToLower.Contains("[group:")
                        If (containsQuery Or containsGroup) Then
                            cacheKey &= "-" & HttpContext.Current.Request.RawUrl
                        End If

                        ' 0 marks "not cached". A cache read that fails, or a stored 0, therefore
                        ' runs the walk again.
                        Dim currentRootId As Integer = 0


                        Try
                            ' CInt of an empty cache slot yields 0; any conversion error is
                            ' swallowed, which also ends in a fresh walk.
                            currentRootId = CInt(CachingProvider.Instance().GetItem(cacheKey))
                        Catch
                        End Try
                        ' The walk starts from the stored base root and descends one child entry
                        ' per pattern segment.
                        If currentRootId = 0 Then
                            currentRootId = _RootId
                            Dim portalId As Integer = PortalController.Instance().GetCurrentSettings.PortalId
                            Dim tokenReplace As New RequestTokenReplace(HttpContext.Current.Request)
                            ' Environment tokens in the pattern are replaced from the current
                            ' request; tokenReplace is kept because its GroupId decides below
                            ' whether grants go to a role or to the user.
                            Dim resolvedRootPattern As String = tokenReplace.ReplaceEnvironmentTokens(RootPattern)

                            Dim entryCollectionPermissions As EntryPermissionCollection = Nothing
                            ' When collections should not inherit permissions, the portal's admin
                            ' collection permissions are fetched once and applied to every
                            ' collection created in the loop.
                            If Not AutoInheritPermission Then
                                entryCollectionPermissions = EntryPermissionController.GetAdminCollectionPermissions(portalId)
                            End If

                            ' Set once a segment is created; every segment after it is then new too.
                            Dim madeRoot As Boolean = False
                            ' An empty resolved pattern splits into one empty segment, which hits
                            ' the early return below.
                            Dim segments() As String = resolvedRootPattern.Split("/"c)
                            For Each segment As String In segments
                                If segment = "" Then
                                    ' An empty segment, for example from "Users//docs" or a token
                                    ' that resolved to nothing, abandons the walk and returns the
                                    ' base root without caching or granting anything.
                                    Return _RootId
                                Else
                                    ' Looks up a child entry of the current root whose title
                                    ' equals the segment. For example, with _RootId 10 and
                                    ' "Users/u7", "Users" is looked up under 10 and, if found as
                                    ' 25, "u7" is then looked up under 25.
                                    Dim e As EntryInfo = EntriesController.GetEntryByTitle(portalId, currentRootId, segment, "", False, False)
                                    If e Is Nothing Then

                                        If AutoCreateRoot Then
                                            If AutoInheritPermission Then
                                                ' Creates the missing segment as a collection under
                                                ' the current root and continues the walk from the
                                                ' new id, so deeper segments are created beneath it.
                                                currentRootId = EntriesController.MakeCollection(portalId, currentRootId, segment, Nothing, True)
                                            Else
                                                currentRootId = EntriesController.MakeCollection(portalId, currentRootId, segment, Nothing, True, entryCollectionPermissions)
                                            End If
                                            madeRoot = True
                                        Else
                                            ' Without AutoCreateRoot a missing segment sends the
                                            ' result back to the base root; this fallback is still
                                            ' cached below.
                                            currentRootId = _RootId
                                            Exit For
                                        End If
                                    Else
                                        ' An existing entry becomes the parent for the next
                                        ' segment.
                                        currentRootId = e.EntryId
                                    End If
                                End If
                            Next
                            ' A query token lets the request name an entry that already exists. That
                            ' entry is used only when the user may view it already, and it gets no
                            ' grants; the grants are for a root this walk made.
                            Dim namedByQuery As Boolean = containsQuery And Not madeRoot
                            If namedByQuery AndAlso currentRootId <> _RootId AndAlso Not EntryPermissionController.HasEntryPermission(portalId, currentRootId, DefaultPermissionTypes.VIEW, userId) Then
                                currentRootId = _RootId
                            End If
                            ' Grants, subscription and unification happen only when the walk ended
                            ' somewhere other than the base root and the user has a real id; an
                            ' anonymous visitor has user id -1.
                            If (currentRootId <> _RootId And userId <> -1) Then
                                If AutoAddViewPermission And Not namedByQuery Then
                                    If Not EntryPermissionController.HasEntryPermission(portalId, currentRootId, DefaultPermissionTypes.VIEW, userId) Then
                                        ' A group resolved from the request receives the
                                        ' permission as a role; otherwise the user receives it,
                                        ' but only when the pattern has no group token. A group
                                        ' token that resolved to no group therefore grants
                                        ' nothing.
                                        If tokenReplace.GroupId > -1 Then
                                            EntryPermissionController.AddRolePermission(portalId, currentRootId, DefaultPermissionTypes.VIEW, tokenReplace.GroupId)
                                        ElseIf Not containsGroup Then
                                            EntryPermissionController.AddUserPermission(portalId, currentRootId, DefaultPermissionTypes.VIEW, userId)
                                        End If
                                    End If
                                End If
                                ' Same choice between role and user as for VIEW, applied to ADD.
                                If AutoAddAddPermission And Not namedByQuery Then
                                    If Not EntryPermissionController.HasEntryPermission(portalId, currentRootId, DefaultPermissionTypes.ADD, userId) Then
                                        If tokenReplace.GroupId > -1 Then
                                            EntryPermissionController.AddRolePermission(portalId, currentRootId, DefaultPermissionTypes.ADD, tokenReplace.GroupId)
                                        ElseIf Not containsGroup Then
                                            EntryPermissionController.AddUserPermission(portalId, currentRootId, DefaultPermissionTypes.ADD, userId)
                                        End If
                                    End If
                                End If
                                ' The user is subscribed only when they hold VIEW on the resolved
                                ' root at this point, which includes a grant just made above.
                                If AutoAddSubscription = True And EntryPermissionController.HasEntryPermission(portalId, currentRootId, DefaultPermissionTypes.VIEW, userId) Then
                                    SubscriptionsController.Subscribe(portalId, currentRootId, userId)
                                End If
                                ' Permissions are unified over the resolved root unless the
                                ' pattern asked for a group that could not be resolved.
                                If AutoUnifyChildren = True And Not (containsGroup And tokenReplace.GroupId = -1) Then

                                    EntryPermissionController.UnifyPermissions(portalId, currentRootId)

                                End If
                            End If
                            ' Caching the result means later calls in the same session, and for
                            ' the same user or URL where those are part of the key, skip the walk,
                            ' the grants and the subscription.
                            DataCache.SetCache(cacheKey, currentRootId)
                        End If
                        ' Either the cached id or the id just resolved.
                        Return currentRootId
                    Catch ex As Exception
                        ' Any failure during resolution falls back to the stored base root, and
                        ' nothing is cached for it.
                        Return _RootId
                    End Try
                End If
            End Get

        End Property

        ''' <summary>
        ''' True only when the constructor found the module's definition with the exact friendly
        ''' name it checks for.
        ''' </summary>
        ReadOnly Property IsCoreModule() As Boolean
            Get
                Return _isCoreModule
            End Get
        End Property

        ''' <summary>
        ''' The attribute fragment built by the constructor; it reflects the values at construction
        ''' time, including the RootId resolved then.
        ''' </summary>
        ReadOnly Property Xml As String
            Get
                Return _Xml
            End Get
        End Property

    End Class
End Namespace
