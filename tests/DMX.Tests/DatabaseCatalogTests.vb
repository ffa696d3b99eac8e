Imports System.Xml
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Xunit

''' <summary>What surrounds the entries in PostgreSQL: categories, attributes, settings, the audit log,
''' the portal's entry types and providers, and the search through the database.</summary>
<Collection("Database")>
Public Class DatabaseCatalogTests

    ''' <summary>
    ''' The fixture shared by the Database collection supplies the portal, user, role and attribute
    ''' ids that every test here uses.
    ''' </summary>
    Private ReadOnly db As DatabaseFixture

    Public Sub New(fixture As DatabaseFixture)
        db = fixture
    End Sub

    <Fact>
    Public Sub CategoriesFormATreeAndListTheirEntries()
        ' The fourth argument is the parent. Taxes is given Finance's new id there, and that is
        ' what nests it under Finance in the tree below.
        Dim topic = CategoriesController.AddCategory(New CategoryInfo(-1, db.PortalId, "Finance", 0, 1))
        Dim subtopic = CategoriesController.AddCategory(New CategoryInfo(-1, db.PortalId, "Taxes", topic, 1))
        ' The entry is placed in the subcategory only, not in Finance itself.
        Dim id = db.Visible("Tax return", "File.Pdf", 0)
        CategoriesController.SetEntryCategory(id, subtopic)

        Dim tree As XmlDocument = CategoriesController.GetCategoryTree(db.PortalId, 0, "")
        ' The XPath selects the Category whose CategoryId is Finance's id and then its first child
        ' Category. If Taxes is not nested, nested is Nothing and the next line fails.
        Dim nested = tree.SelectSingleNode("//Category[@CategoryId='" & topic & "']/Category")
        Assert.Equal("Taxes", nested.Attributes("CategoryName").Value)
        Assert.Equal({"Taxes"}, CategoriesController.GetEntryCategories(db.PortalId, id, "").Select(Function(c) c.CategoryName).ToArray())
        ' The reader sees the entry in the category, while the outsider gets an empty list for the
        ' same category. The listing therefore filters by the user's view permission.
        Assert.Equal({id}, EntriesController.GetCategoryContents(db.PortalId, subtopic, db.ReaderId, False, "").Select(Function(e) e.EntryId).ToArray())
        Assert.Empty(EntriesController.GetCategoryContents(db.PortalId, subtopic, db.OutsiderId, False, ""))
    End Sub

    <Fact>
    Public Sub AnAttributeForFilesHoldsAnEntrysValue()
        ' EntryTypes holds only "File". The checks below show that a "File.Pdf" type counts as
        ' File and "Hyperlink" does not.
        Dim reviewer As New AttributeInfo With {.PortalId = db.PortalId, .Addon = "Core", .AttributeName = "Reviewer", .CollectionId = -1, .Key = "Reviewer",
                                                .ShowInUI = True, .ValueType = "STRING", .EntryTypes = New List(Of String) From {"File"}}
        Dim attributeId = AttributesController.AddAttribute(reviewer)
        Dim id = db.Visible("Audit", "File.Pdf", 0)
        EntryAttributesController.AddEntryAttribute(New EntryAttributeInfo(db.PortalId, id, attributeId, "Mia"))

        ' The key is looked up as "reviewer" in lower case and still finds the attribute stored as
        ' "Reviewer".
        Assert.Equal(attributeId, AttributesController.FindAttributeByKey("reviewer", db.PortalId, "").AttributeId)
        Assert.Equal("Mia", EntryAttributesController.GetEntryAttributeByEntryAndKey(db.PortalId, id, "Reviewer", "").Value)
        ' The result is indexed by attribute id. Applies follows the entry type passed in: the
        ' same entry and id give True for "File.Pdf" and False for "Hyperlink".
        Assert.True(EntryAttributesController.GetAttributeListForEntry(db.PortalId, 0, id, "File.Pdf", False, False, "")(attributeId).Applies)
        Assert.False(EntryAttributesController.GetAttributeListForEntry(db.PortalId, 0, id, "Hyperlink", False, False, "")(attributeId).Applies)
    End Sub

    <Fact>
    Public Sub APortalSettingIsStoredAndReadBack()
        ' A second, fresh PortalSettings instance reads the value back, which shows that
        ' UpdateSettings saved it rather than only changing the first object.
        Dim settings As New Common.Settings.PortalSettings(db.PortalId)
        settings.AuditEmail = "audit@example.com"
        settings.UpdateSettings()
        Assert.Equal("audit@example.com", New Common.Settings.PortalSettings(db.PortalId).AuditEmail)
    End Sub

    ' The import (DMXSerializer.ImportModule) reads back what WriteXml exports.
    <Fact>
    Public Sub AnImportOfPortalSettingsTakesTheExportedWebDavSwitch()
        Dim export As New XmlDocument
        export.LoadXml("<PortalSettings><EnableWebDAV>True</EnableWebDAV></PortalSettings>")
        ' EnableWebDAV starts as False, so a True afterwards can only have come from ReadXml.
        Dim settings As New Common.Settings.PortalSettings(db.PortalId) With {.EnableWebDAV = False}
        settings.ReadXml(export.DocumentElement)
        Assert.True(settings.EnableWebDAV)
    End Sub

    <Fact>
    Public Sub TheAuditLogKeepsAnAction()
        Dim id = db.Visible("Invoice", "File.Pdf", 0)
        ' The window starts one second before the log call and ends one second after it, so a
        ' stored timestamp that is rounded or taken a moment apart still falls inside.
        Dim since = Now.AddSeconds(-1)
        LoggingController.Log(db.PortalId, id, db.ReaderId, LogTypes.Download)

        ' Single fails if the window holds no row for this entry or holds more than one.
        Dim logged = LoggingController.GetLog(db.PortalId, since, Now.AddSeconds(1)).Single(Function(l) l.EntryId = id)
        Assert.Equal("Download", logged.Action)
        Assert.Equal(db.ReaderId, logged.UserId)
        ' GetLogsByEntry must return that same row, found by entry id this time.
        Assert.Equal(logged.LogId, LogsController.GetLogsByEntry(id, -1).Single().LogId)
    End Sub

    <Fact>
    Public Sub ThePortalHasItsEntryTypesAndTheProviders()
        ' Cast(Of ExtensionInfo) types the collection's items so their keys can be selected into a
        ' list.
        Dim keys = ExtensionController.GetExtensionsByPortal(db.PortalId).Cast(Of ExtensionInfo)().Select(Function(x) x.ExtensionKey).ToList()
        Assert.Contains("Collection", keys)
        Assert.Contains("Hyperlink", keys)
        ' ".JPEG" maps to "File.Jpg", so the lookup ignores case and treats jpeg as jpg. An
        ' unknown extension yields glbUnknownFileType rather than an error.
        Assert.Equal("File.Jpg", Globals.GetFileType(db.PortalId, ".JPEG"))
        Assert.Equal(Globals.glbUnknownFileType, Globals.GetFileType(db.PortalId, ".xyz"))

        ' The provider dictionaries are keyed by lower-case provider names.
        Assert.Equal(1, ProvidersController.GetProviders(ProvidersController.ProviderType.StorageProvider)("filestorageprovider").ProviderID)
        Assert.True(ProvidersController.GetProviders(ProvidersController.ProviderType.SearchProvider).ContainsKey("lucenesearchprovider"))
        Assert.True(ProvidersController.GetProviders(ProvidersController.ProviderType.UploadProvider).ContainsKey("aspnetuploadprovider"))
    End Sub

    ' What an export writes (WriteXml) and an import reads back (ReadXml), through the XML serializer.
    Private Shared Function RoundTrip(Of T)(record As T) As T
        ' One serializer instance writes and reads, so the copy holds only what public XML
        ' serialization carries.
        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(T)), xml As New IO.StringWriter()
        serializer.Serialize(xml, record)
        ' Deserializing builds a new object, so callers check values that were read back, not the
        ' instance they passed in.
        Return CType(serializer.Deserialize(New IO.StringReader(xml.ToString())), T)
    End Function

    <Fact>
    Public Sub AnAddonWrittenAsXmlIsReadBackWithItsKey()
        Assert.Equal("Core", RoundTrip(AddonsController.GetAddon("Core")).AddonKey)
    End Sub

    <Fact>
    Public Sub AnExtensionWrittenAsXmlIsReadBackWithItsKeyAndPortal()
        Dim copy = RoundTrip(ExtensionController.GetExtension("File.Pdf", db.PortalId))
        ' Key and portal are compared together as one tuple, so a mismatch in either fails the
        ' check.
        Assert.Equal(("File.Pdf", db.PortalId), (copy.ExtensionKey, copy.PortalId))
    End Sub

    <Fact>
    Public Sub ATitleSearchFindsWhatTheUserMayView()
        Dim folder = db.Visible("Reports", "Collection", 0)
        Dim wanted = db.Visible("Quarterly report", "File.Pdf", folder)
        db.Visible("Annual summary", "File.Pdf", folder)
        ' A search id is today's date in yyyyMMdd form followed by a GUID, so each search gets its
        ' own id. The next test depends on two ids from the same day both keeping their results.
        Dim searchId = Now.ToString("yyyyMMdd") & Guid.NewGuid().ToString("N")
        Dim terms As New List(Of SearchTerm) From {New SearchTerm With {.Field = "title", .SearchString = "QUARTERLY", .Inclusion = IncludeType.Any}}

        SearchController.Search(db.PortalId, "", searchId, terms, True, 0, -1, True, True, False, 100)
        ' Both users read the same stored search, sorted by "e.Title". The outsider's empty result
        ' (last check) therefore comes from the view filter, not from the search.
        Dim reader = SearchController.GetSearchResults(db.PortalId, DMXUser.GetUser(db.PortalId, db.ReaderId), "VIEW", searchId, "", -1, "e.Title")
        ' Only the quarterly report matches, although the term is in upper case and "Annual
        ' summary" sits in the same folder.
        Assert.Equal({wanted}, reader.Select(Function(r) r.EntryId).ToArray())
        ' FolderTitle carries the title of the collection that contains the entry.
        Assert.Equal("Reports", reader(0).FolderTitle)
        Assert.Empty(SearchController.GetSearchResults(db.PortalId, DMXUser.GetUser(db.PortalId, db.OutsiderId), "VIEW", searchId, "", -1, "e.Title"))
    End Sub

    <Fact>
    Public Sub ANewSearchKeepsTheResultsOfAnotherSessionOfToday()
        Dim wanted = db.Visible("Board minutes", "File.Pdf", 0)
        Dim terms As New List(Of SearchTerm) From {New SearchTerm With {.Field = "title", .SearchString = "minutes", .Inclusion = IncludeType.Any}}
        Dim earlier = Now.ToString("yyyyMMdd") & Guid.NewGuid().ToString("N")

        SearchController.Search(db.PortalId, "", earlier, terms, True, 0, -1, True, True, False, 100)
        ' The second search runs under a new id of the same day. It must leave the first search's
        ' results in place, because they are read only afterwards.
        SearchController.Search(db.PortalId, "", Now.ToString("yyyyMMdd") & Guid.NewGuid().ToString("N"), terms, True, 0, -1, True, True, False, 100)
        Assert.Equal({wanted}, SearchController.GetSearchResultsEntryIdList(db.PortalId, DMXUser.GetUser(db.PortalId, db.ReaderId), "VIEW", earlier, "", -1, "e.Title").ToArray())
    End Sub

    <Fact>
    Public Sub APhraseWithAnOperatorFindsWhatEitherHalfFinds()
        Dim budget = db.Visible("Budget plan", "File.Pdf", 0)
        Dim travel = db.Visible("Travel policy", "File.Pdf", 0)
        db.Visible("Budget plan draft", "File.Pdf", 0)
        Dim searchId = Now.ToString("yyyyMMdd") & Guid.NewGuid().ToString("N")
        ' With Phrase, "or" splits the string into two phrases. "Budget plan draft" contains the
        ' first half yet is not expected, so a half must match the whole title. Results come
        ' sorted by title, Budget before Travel.
        Dim terms As New List(Of SearchTerm) From {New SearchTerm With {.Field = "title", .SearchString = "Budget plan or Travel policy", .Inclusion = IncludeType.Phrase}}

        SearchController.Search(db.PortalId, "", searchId, terms, True, 0, -1, True, True, False, 100)
        Assert.Equal({budget, travel}, SearchController.GetSearchResultsEntryIdList(db.PortalId, DMXUser.GetUser(db.PortalId, db.ReaderId), "VIEW", searchId, "", -1, "e.Title").ToArray())
    End Sub

    <Fact>
    Public Sub APhraseTakesAQuotedSecondHalfWhole()
        Dim audit = db.Visible("Safety audit", "File.Pdf", 0)
        Dim survey = db.Visible("Site survey", "File.Pdf", 0)
        Dim searchId = Now.ToString("yyyyMMdd") & Guid.NewGuid().ToString("N")
        ' The doubled quotes put real quotation marks into the search string around each half.
        ' Results are sorted by e.Title, so audit comes before survey even though it is named
        ' second.
        Dim terms As New List(Of SearchTerm) From {New SearchTerm With {.Field = "title", .SearchString = """Site survey"" or ""Safety audit""", .Inclusion = IncludeType.Phrase}}

        SearchController.Search(db.PortalId, "", searchId, terms, True, 0, -1, True, True, False, 100)
        Assert.Equal({audit, survey}, SearchController.GetSearchResultsEntryIdList(db.PortalId, DMXUser.GetUser(db.PortalId, db.ReaderId), "VIEW", searchId, "", -1, "e.Title").ToArray())
    End Sub

End Class
