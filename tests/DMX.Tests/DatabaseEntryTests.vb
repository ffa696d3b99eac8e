Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Subscription
Imports Xunit

''' <summary>Entries in PostgreSQL: folder contents, an entry's life, versions, locks and who sees what.</summary>
<Collection("Database")>
Public Class DatabaseEntryTests

    ''' <summary>
    ''' The fixture shared by the Database collection supplies the portal, the users, the readers'
    ''' role and the attribute ids.
    ''' </summary>
    Private ReadOnly db As DatabaseFixture

    Public Sub New(fixture As DatabaseFixture)
        db = fixture
    End Sub

    ''' <summary>
    ''' Store writes every field of e back through UpdateEntry, including Version and LastVersionId,
    ''' so a test can change any property of a loaded entry and save it. The argument order is
    ''' UpdateEntry's own, which places EntryId after Entry.
    ''' </summary>
    Private Shared Sub Store(e As EntryInfo)
        DataProvider.Instance().UpdateEntry(e.PortalId, e.Author, e.CollectionId, e.Created, e.Deleted, e.Entry, e.EntryId, e.EntryType, e.FileSize, e.Hidden,
            e.InheritAttributes, e.IsApproved, e.Keywords, e.LastVersionId, e.LockedBy, e.LockedUntil, e.LockKey, e.MD5Hash, e.OriginalFileName, e.Owner,
            e.PermissionsOnlyByAdmin, e.Remarks, e.State, e.StorageProviderID, e.Thumbnail, e.Title, e.Version, e.VersionsToKeep, e.WorkflowId, e.PublishFrom, e.PublishTo)
    End Sub

    <Fact>
    Public Sub AFolderListsItsTwoDocumentsWithAttributeAndSubscription()
        Dim folder = db.Visible("Contracts", "Collection", 0)
        Dim first = db.Visible("Lease", "File.Pdf", folder)
        Dim second = db.Visible("Loan", "File.Pdf", folder)
        ' The attribute value "C-17" appears in the DocNumber column of the table read below.
        EntryAttributesController.AddEntryAttribute(New EntryAttributeInfo(db.PortalId, first, db.DocNumberId, "C-17"))
        ' Only the second entry gets a subscription, dated a day back. The table below reports it
        ' as subscribed and changed, and the first entry as not subscribed.
        SubscriptionsController.AddSubscription(New SubscriptionInfo(db.ReaderId, second, Now.AddDays(-1)))

        Dim entries = EntriesController.GetCollectionContents(db.PortalId, folder, db.ReaderId, False, "")
        ' Titles are sorted in the test, so the check does not depend on the listing's order.
        Assert.Equal({"Lease", "Loan"}, entries.Select(Function(e) e.Title).OrderBy(Function(t) t).ToArray())
        ' FullPath joins titles from the folder down to the entry, starting with a slash.
        Assert.Equal("/Contracts/Lease", entries.Single(Function(e) e.EntryId = first).FullPath(False, ""))

        ' This overload returns a DataTable for the given user, with extra columns such as
        ' DocNumber, Subscribed and Changed.
        Dim table = EntriesController.GetCollectionContents(New DotNetNuke.Entities.Portals.PortalSettings(-1, db.PortalId), DMXUser.GetUser(db.PortalId, db.ReaderId), False, folder, False)
        ' DataTable.Select returns the rows matching the filter, and (0) takes the first. It
        ' throws if the entry is missing.
        Dim lease = table.Select("EntryId=" & first)(0), loan = table.Select("EntryId=" & second)(0)
        Assert.Equal("C-17", lease("DocNumber"))
        Assert.Equal(0, CInt(lease("Subscribed")))
        Assert.Equal(1, CInt(loan("Subscribed")))
        Assert.Equal(1, CInt(loan("Changed")))
    End Sub

    <Fact>
    Public Sub AnEntryIsUpdatedSoftDeletedRestoredAndHardDeleted()
        Dim folder = db.Visible("Archive", "Collection", 0)
        Dim id = db.Visible("Minutes", "File.Pdf", folder)
        Dim entry = EntriesController.GetEntry(db.PortalId, id)
        entry.Title = "Minutes 2024"
        ' The title change is saved through Store, and a fresh GetEntry shows that it reached the
        ' database.
        Store(entry)
        Assert.Equal("Minutes 2024", EntriesController.GetEntry(db.PortalId, id).Title)

        ' Delete(True) marks the entry deleted: GetEntry still returns it, the folder listing
        ' drops it, and the portal's deleted list includes it.
        entry.Delete(True)
        Assert.True(EntriesController.GetEntry(db.PortalId, id).Deleted)
        Assert.Empty(EntriesController.GetCollectionContents(db.PortalId, folder, db.ReaderId, False, ""))
        Assert.Contains(id, EntriesController.GetDeletedEntriesByPortal(db.PortalId, "", 0, 1, -1).Select(Function(e) e.EntryId))

        ' Delete(False) restores the entry, and the folder listing holds it again.
        entry.Delete(False)
        Assert.Single(EntriesController.GetCollectionContents(db.PortalId, folder, db.ReaderId, False, ""))

        ' The folder is hard-deleted, and the entry inside it is gone as well, since both lookups
        ' then return Nothing.
        EntriesController.HardDeleteEntry(db.PortalId, folder, Nothing)
        Assert.Null(EntriesController.GetEntry(db.PortalId, id))
        Assert.Null(EntriesController.GetEntry(db.PortalId, folder))
    End Sub

    <Fact>
    Public Sub AnOlderVersionStaysInTheChainWhileTheFolderShowsTheNewest()
        Dim folder = db.Visible("Drafts", "Collection", 0)
        Dim live = db.Visible("Plan", "File.Pdf", folder)
        ' The backup is a second row with the same title, linked to the live entry through
        ' lastVersionId. It gets its own VIEW permission so the reader's version list can include
        ' it.
        Dim backup = db.AddEntry("Plan", "File.Pdf", folder, lastVersionId:=live)
        EntryPermissionController.AddRolePermission(db.PortalId, backup, DefaultPermissionTypes.VIEW, db.ReadersRoleId)
        Dim entry = EntriesController.GetEntry(db.PortalId, live)
        ' The version list below reads 2 for this entry and 1 for the backup, newest first.
        entry.Version = 2
        Store(entry)

        Dim versions = EntriesController.GetVersionList(db.PortalId, live, db.ReaderId, "")
        Assert.Equal({2, 1}, versions.Select(Function(e) e.Version).ToArray())
        Assert.Equal({live, backup}, versions.Select(Function(e) e.EntryId).ToArray())
        ' The folder listing shows only the live entry, not the backup in its chain.
        Assert.Equal(live, EntriesController.GetCollectionContents(db.PortalId, folder, db.ReaderId, False, "").Single().EntryId)
        ' All versions, with no filter of the caller's, list the backup beside the live entry.
        Dim ids As New List(Of Integer)
        ' The provider's data reader lists both rows in the folder. Using closes the reader once
        ' the loop ends.
        Using all = DataProvider.Instance().GetEntriesByPortal(db.PortalId, db.OwnerId, True, -1, False, False, False, False, False, True, "", "", "")
            While all.Read()
                If CInt(all("CollectionId")) = folder Then ids.Add(CInt(all("EntryId")))
            End While
        End Using
        ' The ids are sorted before comparing, so the check does not depend on the reader's row
        ' order.
        Assert.Equal({live, backup}, ids.OrderBy(Function(i) i).ToArray())
    End Sub

    <Fact>
    Public Sub OnlyAnEditorLocksAndTheLockKeyFindsTheEntry()
        Dim id = db.Visible("Budget", "File.Pdf", 0)
        Dim entry = EntriesController.GetEntry(db.PortalId, id)
        ' Without EDIT the reader's lock request returns False.
        Assert.False(EntriesController.LockEntry(db.PortalId, db.ReaderId, entry, TimeSpan.FromMinutes(5), Guid.Empty))

        EntryPermissionController.AddRolePermission(db.PortalId, id, DefaultPermissionTypes.EDIT, db.ReadersRoleId)
        ' After the reader's role receives EDIT, the same request succeeds, and entry.LockKey then
        ' holds the key used for the lookup below.
        Assert.True(EntriesController.LockEntry(db.PortalId, db.ReaderId, entry, TimeSpan.FromMinutes(5), Guid.Empty))
        Dim locked = EntriesController.GetEntryByLockKey(db.PortalId, entry.LockKey, "", False, False)
        Assert.Equal(id, locked.EntryId)
        Assert.True(locked.IsLocked)
        Assert.Equal(db.ReaderId, locked.LockedBy)

        ' Unlocking uses the key the lock set, and a fresh read afterwards shows the entry
        ' unlocked.
        Assert.True(EntriesController.UnlockEntry(db.PortalId, db.ReaderId, False, locked, locked.LockKey))
        Assert.False(EntriesController.GetEntry(db.PortalId, id).IsLocked)
    End Sub

    <Fact>
    Public Sub ARoleThatMayViewSeesTheEntryAndAUserWithoutItDoesNot()
        Dim folder = db.Visible("Board", "Collection", 0)
        Dim open = db.AddEntry("Agenda", "File.Pdf", folder)
        Dim closed = db.AddEntry("Salaries", "File.Pdf", folder)
        Dim entry = EntriesController.GetEntry(db.PortalId, open)
        ' The permission is added to the loaded entry's collection and takes effect only once
        ' UpdateEntryPermissions saves it.
        entry.Permissions.AddPermission(db.PortalId, open, DefaultPermissionTypes.VIEW, db.ReadersRoleId, -10)
        EntryPermissionController.UpdateEntryPermissions(entry)

        Assert.True(EntryPermissionController.HasEntryPermission(db.PortalId, open, DefaultPermissionTypes.VIEW, db.ReaderId))
        ' The closed entry received no permission, so the reader is refused VIEW on it.
        Assert.False(EntryPermissionController.HasEntryPermission(db.PortalId, closed, DefaultPermissionTypes.VIEW, db.ReaderId))
        Assert.False(EntryPermissionController.HasEntryPermission(db.PortalId, open, DefaultPermissionTypes.VIEW, db.OutsiderId))
        Assert.Equal({open}, EntriesController.GetCollectionContents(db.PortalId, folder, db.ReaderId, False, "").Select(Function(e) e.EntryId).ToArray())
        Assert.Empty(EntriesController.GetCollectionContents(db.PortalId, folder, db.OutsiderId, False, ""))
        ' With True in place of False, the same outsider gets both entries. That argument
        ' therefore decides whether the view filter applies.
        Assert.Equal(2, EntriesController.GetCollectionContents(db.PortalId, folder, db.OutsiderId, True, "").Count)
    End Sub

End Class
