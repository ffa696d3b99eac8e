' Manages document entries, both files and collections, for a portal: it reads them through
' DataProvider, turns reader rows into EntryInfo objects with FillEntryInfo, and writes them back
' through AddEntry and UpdateEntry, while keeping the storage provider, the search index and the
' activity log in step. Most operations that change an entry first check permissions and locks,
' then update the database, stored binaries, search documents and log, in that order. Versions
' form chains linked by LastVersionId: BackupEntry copies the current row as an older version, and
' RemoveOldVersions prunes the chain to VersionsToKeep. The class also implements
' IContentProvider, which builds tree nodes and grid data for the UI from the same shared methods,
' using "ent"-prefixed node IDs that several list parsers here strip again.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Xml
Imports Welnovel.DNN.Modules.DMX.Common.Globals
Imports Welnovel.DNN.Modules.DMX.Common.Hash
Imports Welnovel.DNN.Modules.DMX.Common.Paths
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Licensing
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.Services.Thumbnails
Imports Welnovel.DNN.Modules.DMX.UI.Utilities
Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports ComponentArt.Web.UI

Namespace Entities.Entries
	''' <summary>
	''' All real work lives in Shared methods; an instance is only needed for the IContentProvider
	''' members near the end, which call those Shared methods themselves.
	''' </summary>
	Public Class EntriesController
		Implements UI.IContentProvider

#Region " Public Shared Methods "

#Region " General "


		''' <summary>
		''' Renames an entry in one language: an empty locale or the default language writes the
		''' main Title, and any other locale writes that locale's TitleLocalizations slot. It
		''' returns silently, changing nothing, when the user has neither EDIT nor APPROVE and is
		''' not a superuser, or when another user holds the lock.
		''' </summary>
		Public Shared Sub RenameEntry(PortalId As Integer, EntryId As Integer, User As Security.DMXUser, DefaultLanguage As String, NewTitle As String, Locale As String)
			'Check Permissions
			If Not (Security.Permissions.EntryPermissionController.HasEntryPermission(User.PortalID, EntryId, Security.DefaultPermissionTypes.EDIT, User.UserID) Or Security.Permissions.EntryPermissionController.HasEntryPermission(User.PortalID, EntryId, Security.DefaultPermissionTypes.APPROVE, User.UserID) Or User.IsSuperUser) Then
				Exit Sub
			End If

			' Loaded with the current culture and with permissions and attributes included, so the
			' full UpdateEntry below writes those same permissions, attributes and categories back
			' unchanged.
			Dim TmpEntry As EntryInfo = GetEntry(User.PortalID, EntryId)

			'Security Checks
			If TmpEntry.IsLocked And (TmpEntry.LockedBy <> User.UserID) Then Exit Sub

			' Example: with DefaultLanguage "en-US", Locale "fr-FR" stores NewTitle under
			' TitleLocalizations("fr-FR") and leaves Title as it was, while Locale "" or "en-US"
			' replaces Title itself.
			If Locale = "" Or Locale = DefaultLanguage Then
				TmpEntry.Title = NewTitle
			Else
				TmpEntry.TitleLocalizations(Locale) = NewTitle
			End If

			'Update Entry
			UpdateEntry(TmpEntry)
		End Sub
		''' <summary>
		''' Lets the data layer choose the modification time.
		''' </summary>
		Public Shared Sub SetLastModified(PortalId As Integer, EntryId As Integer)
			DataProvider.Instance().SetLastModified(PortalId, EntryId)
		End Sub
		''' <summary>
		''' Sets an explicit modification time; BackupEntry uses this form so that a backup row
		''' keeps the time of the content it preserves.
		''' </summary>
		Public Shared Sub SetLastModified(PortalId As Integer, EntryId As Integer, LastModified As DateTime)
			DataProvider.Instance().SetLastModified(PortalId, EntryId, LastModified)
		End Sub

#End Region

#Region " Copy and Move "

		''' <summary>
		''' Applies CopyOrMoveEntry to each ID in a list; the per-entry Boolean results are
		''' discarded, so a refused item is skipped without any report.
		''' </summary>
		Public Shared Sub CopyOrMoveEntries(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal EntryList As String, ByVal TargetParentId As Integer, ByVal Copy As Boolean, ByVal Locale As String)

			' An ID of 0 yields the synthetic root entry; an unknown ID, or one from another
			' portal, yields Nothing, which CopyOrMoveEntry treats as the root (parent 0).
			Dim TargetCollection As EntryInfo = GetEntry(PortalId, TargetParentId) 'No need for permissions here
			Dim oEntry As EntryInfo

			' Accepts ";" or "," separators and "ent"-prefixed tree IDs. Example: "ent12;ent15,"
			' becomes "12,15,", the trim drops the trailing comma, and the split gives "12" and
			' "15"; non-numeric items are skipped.
			EntryList = EntryList.Replace(";", ",").Replace("ent", "")
			Dim cEntries() As String = EntryList.Trim(","c).Split(","c)

			For Each itm As String In cEntries
				If IsNumeric(itm) Then
					Dim iEntryId As Integer = Integer.Parse(itm)
					oEntry = GetEntry(PortalId, iEntryId)

					' IDs that do not resolve in this portal are skipped.
					If oEntry IsNot Nothing Then CopyOrMoveEntry(PortalId, UserId, oEntry, TargetCollection, Copy, Locale)

				End If
			Next
		End Sub
		''' <summary>
		''' When the source entry is not found, the function ends without a Return and so yields the
		''' Boolean default, False.
		''' </summary>
		Public Shared Function CopyOrMoveEntry(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal EntryId As Integer, ByVal TargetParentId As Integer, ByVal Copy As Boolean, ByVal Locale As String) As Boolean

			'Retrieving Entry and NewParent
			Dim TargetCollection As EntryInfo = GetEntry(PortalId, TargetParentId) 'No need for permissions here
			Dim SourceEntry As EntryInfo = GetEntry(PortalId, EntryId)
			If SourceEntry IsNot Nothing Then Return CopyOrMoveEntry(PortalId, UserId, SourceEntry, TargetCollection, Copy, Locale)
		End Function
		''' <summary>
		''' Runs with permission checks enabled.
		''' </summary>
		Public Shared Function CopyOrMoveEntry(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal Entry As EntryInfo, ByVal TargetParent As EntryInfo, ByVal Copy As Boolean, ByVal Locale As String) As Boolean

			Return CopyOrMoveEntry(PortalId, UserId, Entry, TargetParent, Copy, Locale, False)

		End Function
		''' <summary>
		''' Core of copy and move. It refuses to place an entry inside itself or its own subtree,
		''' requires ADD on the target, and then resolves any same-title entry in the target:
		''' collections are merged on copy, and same-type entries are soft deleted and replaced.
		''' Copy inserts new rows (and new stored files) recursively; move re-parents the existing
		''' row. Returns False on any refusal and True otherwise.
		''' </summary>
		Public Shared Function CopyOrMoveEntry(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal Entry As EntryInfo, ByVal TargetParent As EntryInfo, ByVal Copy As Boolean, ByVal Locale As String, ByVal IgnorePermissions As Boolean) As Boolean

			'Retrieving Entry and NewParent
			Dim TargetParentId As Integer = 0
			If TargetParent IsNot Nothing Then
				' IsIn tests whether the target lies under the entry; together with the equality
				' test, this keeps a collection from being copied or moved into its own branch.
				If TargetParent.IsIn(Entry.EntryId) Or TargetParent.EntryId = Entry.EntryId Then
					Return False  'Do not copy, the entry is copied in her children
				Else
					'Checking Permissions
					If Not IgnorePermissions Then
						If Not Security.Permissions.EntryPermissionController.HasEntryPermission(PortalId, TargetParent.EntryId, Security.DefaultPermissionTypes.ADD, UserId) Then
							Return False
						End If
					End If
				End If
				' When TargetParent is Nothing, TargetParentId stays 0, so the entry lands in the
				' root collection.
				TargetParentId = TargetParent.EntryId
			End If

			' Looks for a title clash in the target collection, using the same locale, without
			' loading permissions or attributes.
			Dim prexistingEntry As EntryInfo = GetEntryByTitle(PortalId, TargetParentId, Entry.Title, Locale, False, False)

			If prexistingEntry IsNot Nothing Then

				' A clashing entry the user cannot edit, or that someone else has locked, aborts
				' the whole operation rather than creating a duplicate title.
				If Not prexistingEntry.CanEdit(UserId) Then
					Return False
				Else

					If prexistingEntry.IsLocked AndAlso prexistingEntry.LockedBy <> UserId Then Return False

					' With differing types, the clash is ignored and the entry is placed alongside
					' the existing one under the same title.
					If prexistingEntry.EntryType <> Entry.EntryType Then
						'Merge/Replace are not feasible
						prexistingEntry = Nothing
					End If
				End If

			End If
			' Copy branch: the passed-in Entry object itself is turned into the copy, so callers
			' see the new IDs on it afterwards.
			If Copy Then
				If prexistingEntry IsNot Nothing Then
					'If we are here, both objects must be collections, and we must merge
					If prexistingEntry.IsCollection And Entry.IsCollection Then
						'We merge the two collections
						'Move all the items in the other collection to this collection
						For Each c As EntryInfo In GetCollectionContents(PortalId, Entry.EntryId, UserId, False, Locale)
							'Here we do not overwrite permissions
							CopyOrMoveEntry(PortalId, UserId, c, prexistingEntry, True, Locale, IgnorePermissions)
						Next

						prexistingEntry = Nothing
						' Returns immediately, so no row, search document or "Add" log is created
						' for the merged source collection.
						Return True
					Else

						'The items cannot be merged, thus we have to delete the original
						'The user must have view delete permissions to the original. This can happen only via another portal.
						DeleteEntry(prexistingEntry)
						' The clashing entry was soft deleted just above, so the copy added below
						' takes its title slot.
						prexistingEntry = Nothing
					End If
				End If

				' The copy is re-parented before AddEntry so that the insert writes the target
				' collection as its parent.
				Entry.CollectionId = TargetParentId
				Dim oldId As Integer

				' For file types, the source's stored binary is read and written again through
				' StoreFile for this entry, so the copy does not share storage with the original;
				' a failed store throws before any database row is added.
				If Entry.EntryType.StartsWith("File") Then
					Using fileStream As Stream = StorageProvider.Instance(Entry.PortalId).RetrieveFile(Entry)
						If Not StorageProvider.Instance(Entry.PortalId).StoreFile(Entry, fileStream, Entry.OriginalFileName) Then
							Throw New Exception("Could Not Store File")
						End If
					End Using
				End If

				' The old ID is kept because the source's children must still be listed after
				' Entry receives its new ID.
				oldId = Entry.EntryId
				Entry.EntryId = -1
				' Both IDs are reset; AddEntry then sets EntryId and LastVersionId to the new row
				' ID, making the copy the head of a fresh version chain.
				Entry.LastVersionId = -1

				AddEntry(Entry)
				SearchProvider.Instance(PortalId).AddDocument(Entry)
				LoggingController.Log(PortalId, Entry.EntryId, UserId, "Add")

				' Children are copied under the new entry; each recursive call checks ADD on the
				' new collection again, unless IgnorePermissions is set.
				If Entry.IsCollection Then
					For Each c As EntryInfo In GetCollectionContents(PortalId, oldId, UserId, False, Locale)
						CopyOrMoveEntry(PortalId, UserId, c, Entry, True, Locale, IgnorePermissions)
					Next
				End If
			Else
				' Move branch: the entry itself needs EDIT, and a lock held by another user blocks
				' the move.
				If Not IgnorePermissions Then
					'Checking Permissions
					If Not Security.Permissions.EntryPermissionController.HasEntryPermission(PortalId, Entry.EntryId, Security.DefaultPermissionTypes.EDIT, UserId) Then

						Return False

					End If

					'Security Checks
					If Entry.IsLocked And (Entry.LockedBy <> UserId) Then Return False
				End If
				' Moving onto a same-title entry of the same type soft deletes the existing one,
				' so the moved entry replaces it.
				If prexistingEntry IsNot Nothing Then
					DeleteEntry(prexistingEntry)
					prexistingEntry = Nothing
				End If

				'Calling DAL
				MoveEntry(PortalId, Entry.LastVersionId, TargetParentId)
				LoggingController.Log(PortalId, Entry.EntryId, UserId, "Move")

			End If

			Return True

		End Function
		''' <summary>
		''' Re-parents an entry in the data layer. It returns the key "ParentChildMove.Error" when
		''' the data layer reports the target inside the entry, and "" on success. When the portal
		''' setting MoveKeepOldPermissions is off, the moved entry's permissions are reset to those
		''' of its new parent.
		''' </summary>
		Private Shared Function MoveEntry(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal NewCollectionId As Integer) As String
			If DataProvider.Instance().EntryIsIn(PortalId, NewCollectionId, EntryId) Then
				Return "ParentChildMove.Error"
			Else
				'Calling DAL
				DataProvider.Instance().MoveEntry(PortalId, EntryId, NewCollectionId)
				Dim PortalSett As Common.Settings.PortalSettings = Common.Settings.PortalSettings.GetPortalSettings(PortalId)

				If Not PortalSett.MoveKeepOldPermissions Then
					EntryPermissionController.ResetEntryPermissionsToParent(PortalId, EntryId)
				End If
				Return ""
			End If

		End Function
		''' <summary>
		''' Checked move for UI callers: it throws when EDIT on the entry or ADD on the new parent
		''' is missing, or when another user holds the lock, with messages that read like resource
		''' keys. It then returns the private overload's error key or "", and logs "Move" only on
		''' success.
		''' </summary>
		Public Shared Function MoveEntry(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal UserId As Integer, NewCollectionId As Integer) As String

			'Checking Permissions
			If Not Security.Permissions.EntryPermissionController.HasEntryPermission(PortalId, EntryId, Security.DefaultPermissionTypes.EDIT, UserId) Then
				Throw New Exception("NoEditMove.Error")
			End If

			'Checking Permissions
			If Not Security.Permissions.EntryPermissionController.HasEntryPermission(PortalId, NewCollectionId, Security.DefaultPermissionTypes.ADD, UserId) Then
				Throw New Exception("NoParentAddMove.Error")
			End If

			'Retrieving Entry and NewParent
			Dim Entry As EntryInfo = GetEntry(PortalId, EntryId, "", False, False)

			'Security Checks
			If Entry.IsLocked And (Entry.LockedBy <> UserId) Then
				Throw New Exception("ItemLockedMove.Error")
			End If
			Dim moveResult As String = MoveEntry(PortalId, EntryId, NewCollectionId)
			If moveResult <> "" Then Return moveResult
			LoggingController.Log(PortalId, EntryId, UserId, "Move")
			Return ""

		End Function
		''' <summary>
		''' Bulk re-parent done entirely in the data layer: there are no permission checks, lock
		''' checks, log lines or search updates.
		''' </summary>
		Public Shared Sub MoveAllEntries(ByVal PortalId As Integer, ByVal OldCollectionId As Integer, ByVal NewCollectionId As Integer)
			DataProvider.Instance().MoveAllEntries(PortalId, OldCollectionId, NewCollectionId)
		End Sub

#End Region

#Region " Create, Get, Download, Upload, Update, Lock, Approve and Delete "

#Region " Locking "

		''' <summary>
		''' Uses the same list parsing as CopyOrMoveEntries, and locks each entry under a newly
		''' generated key.
		''' </summary>
		Public Shared Sub LockEntries(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal EntryList As String, ByVal LockDuration As TimeSpan)
			EntryList = EntryList.Replace(";", ",").Replace("ent", "")
			Dim cEntries() As String = EntryList.Trim(","c).Split(","c)

			For Each itm As String In cEntries
				If IsNumeric(itm) Then
					LockEntry(PortalId, UserId, Integer.Parse(itm), LockDuration)
				End If
			Next
		End Sub
		''' <summary>
		''' Because a brand-new key never matches an existing one, this overload returns False for
		''' an entry that is already locked; renewing a lock needs the key-taking overload with the
		''' current key.
		''' </summary>
		Public Shared Function LockEntry(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal EntryId As Integer, ByVal LockDuration As TimeSpan) As Boolean
			Dim Entry As EntryInfo = GetEntry(PortalId, EntryId)
			Return LockEntry(PortalId, UserId, Entry, LockDuration, Guid.NewGuid)
		End Function
		''' <summary>
		''' Locks or renews a lock. The user must be able to edit the entry; an entry that is
		''' already locked accepts only its current key or Guid.Empty. The ByRef entry receives the
		''' new LockedUntil, LockedBy and LockKey, so callers can read the key that was issued.
		''' </summary>
		Public Shared Function LockEntry(ByVal PortalId As Integer, ByVal UserId As Integer, ByRef Entry As EntryInfo, ByVal LockDuration As TimeSpan, ByVal LockKey As Guid) As Boolean

			If Not Entry.CanEdit(UserId) Then Return False

			If Entry.IsLocked Then
				If LockKey <> Guid.Empty AndAlso LockKey <> Entry.LockKey Then
					Return False
				End If
			End If

			' Expiry uses local server time: locking at 10:00 with a LockDuration of 00:20:00 sets
			' LockedUntil to 10:20.
			Dim Expires As Date = Now.Add(LockDuration)
			' Captured before the update so that renewals of an existing lock do not add another
			' "Lock" log line.
			Dim alreadyLocked As Boolean = Entry.IsLocked

			' An empty key is replaced by a fresh one, so the stored lock always has a non-empty
			' key.
			If LockKey = Guid.Empty Or LockKey = Guid.Empty Then LockKey = Guid.NewGuid

			'Locking Entry
			DataProvider.Instance().LockEntry(PortalId, Entry.EntryId, Expires, UserId, LockKey)

			With Entry
				.LockedUntil = Expires
				.LockedBy = UserId
				.LockKey = LockKey
			End With

			If Not alreadyLocked Then
				LoggingController.Log(PortalId, Entry.EntryId, UserId, "Lock")
			End If

			Return True
		End Function
		''' <summary>
		''' Unlocks each parsed ID; the per-entry results are discarded.
		''' </summary>
		Public Shared Sub UnlockEntries(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal EntryList As String)
			EntryList = EntryList.Replace(";", ",").Replace("ent", "")
			Dim cEntries() As String = EntryList.Trim(","c).Split(","c)

			For Each itm As String In cEntries
				If IsNumeric(itm) Then
					UnlockEntry(PortalId, UserId, UserIsAdmin, Integer.Parse(itm))
				End If
			Next

		End Sub
		''' <summary>
		''' IDs of 0 or below count as success without any action. Because the entry's own LockKey
		''' is passed, the key test in the main overload always passes here, leaving only the
		''' locked-state and ownership checks.
		''' </summary>
		Public Shared Function UnlockEntry(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal EntryId As Integer) As Boolean
			If EntryId > 0 Then
				Dim Entry As EntryInfo = GetEntry(PortalId, EntryId)
				Return UnlockEntry(PortalId, UserId, UserIsAdmin, Entry, Entry.LockKey)
			Else
				Return True
			End If
		End Function
		''' <summary>
		''' The checks run in this order: the entry must be locked, the caller must be an admin or
		''' the lock holder, and the key must match. Only then is the lock removed in the database
		''' and "Unlock" logged; the EntryInfo passed in keeps its old lock fields in memory.
		''' </summary>
		Public Shared Function UnlockEntry(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal Entry As EntryInfo, ByVal LockKey As Guid) As Boolean

			If Not Entry.IsLocked Then
				Return False
			ElseIf Not UserIsAdmin And (UserId <> Entry.LockedBy) Then
				Return False  ' Cannot unlock what is not locked by you
			ElseIf Not LockKey.Equals(Entry.LockKey) Then
				Return False ' Not the correct key passed
			End If

			DataProvider.Instance().UnLockEntry(PortalId, Entry.EntryId)
			LoggingController.Log(PortalId, Entry.EntryId, UserId, "Unlock")

			Return True
		End Function

#End Region

#Region " Rollback "

		''' <summary>
		''' Exchanges two rows of a version chain: the row at EntryId and the row its LastVersionId
		''' names. Example: EntryId 40 with LastVersionId 12 writes 12's data into row 40, and
		''' writes 40's data into row 12 with Version set to 12's version plus one. Attributes and
		''' logs are then exchanged between the two IDs.
		''' </summary>
		Public Shared Sub RollBackToItem(ByVal PortalId As Integer, ByVal EntryId As Integer)
			Dim MainEntry As EntryInfo = GetEntry(PortalId, EntryId)
			Dim OldVersionId As Integer = MainEntry.LastVersionId
			Dim VersionEntry As EntryInfo = GetEntry(PortalId, OldVersionId)

			'Swap Versions
			VersionEntry.EntryId = EntryId
			UpdateEntry(VersionEntry)
			MainEntry.EntryId = OldVersionId
			' The content that becomes current gets a version number above the one it displaces,
			' so version ordering stays increasing.
			MainEntry.Version = VersionEntry.Version + 1
			UpdateEntry(MainEntry)

			'Swap EntryAttributes and Logs (now Mixed then)
			Dim swappedItems As New ArrayList

			' Both attribute sets are read and re-targeted before any update is written, so the
			' second query is not affected by changes made for the first.
			For Each TmpEntryAttribute As EntryAttributeInfo In EntryAttributesController.GetEntryAttributesByEntry(EntryId, "")
				TmpEntryAttribute.EntryId = OldVersionId
				swappedItems.Add(TmpEntryAttribute)
			Next
			For Each TmpEntryAttribute As EntryAttributeInfo In EntryAttributesController.GetEntryAttributesByEntry(OldVersionId, "")
				TmpEntryAttribute.EntryId = EntryId
				swappedItems.Add(TmpEntryAttribute)
			Next

			'Update the new items in DB
			For Each TmpEntryAttribute As EntryAttributeInfo In swappedItems
				EntryAttributesController.UpdateEntryAttribute(TmpEntryAttribute)
			Next

			'Swap Logs
			swappedItems = New ArrayList
			' Logs are exchanged the same way, collected from both IDs before any update, so each
			' log follows the content it describes.
			For Each TmpLogInfo As LogInfo In LogsController.GetLogsByEntry(EntryId, -1)
				TmpLogInfo.EntryId = OldVersionId
				swappedItems.Add(TmpLogInfo)
			Next
			For Each TmpLogInfo As LogInfo In LogsController.GetLogsByEntry(OldVersionId, -1)
				TmpLogInfo.EntryId = EntryId
				swappedItems.Add(TmpLogInfo)
			Next

			'Update the new items in DB
			For Each TmpLogInfo As LogInfo In swappedItems
				LogsController.UpdateLog(TmpLogInfo)
			Next

		End Sub

		''' <summary>
		''' Saves the current state of an entry as a new version row and returns the version number
		''' the entry should take next. The search document is removed and re-added around the
		''' insert. The last-modified time is copied onto the backup, and logs move from the entry
		''' to the backup row.
		''' </summary>
		Public Shared Function BackupEntry(ByVal PortalId As Integer, ByVal EntryId As Integer) As Integer
			Dim CurrentEntry As EntryInfo = GetEntry(PortalId, EntryId)
			If CurrentEntry IsNot Nothing Then
				Dim currentEntryModified As DateTime = CurrentEntry.LastModified
				'Set Highest Version, we take into consideration the versions kept in DB
				SearchProvider.Instance(PortalId).RemoveDocument(CurrentEntry)
				' AddOldEntry keeps LastVersionId, so the inserted row joins the existing chain.
				' CurrentEntry is passed ByRef and comes back with NewEntryId in both EntryId and
				' LastVersionId, and the calls below use those values.
				Dim NewEntryId As Integer = AddOldEntry(CurrentEntry)
				DataProvider.Instance().SetLastModified(PortalId, NewEntryId, currentEntryModified)
				SearchProvider.Instance(PortalId).AddDocument(CurrentEntry)
				' The next version is the highest number seen plus one. Example: a current Version
				' of 3 with listed versions 1 to 3 returns 4.
				Dim Version As Integer = CurrentEntry.Version
				For Each tmpEntry As EntryInfo In GetVersionList(CurrentEntry.PortalId, CurrentEntry.LastVersionId, Threading.Thread.CurrentThread.CurrentCulture.Name)
					If tmpEntry.Version > Version Then Version = tmpEntry.Version
				Next
				Version += 1

				'Transferring Logs
				LogsController.MoveLog(EntryId, NewEntryId)

				Return Version
			End If
			' In an Integer function, Nothing yields 0, so a missing entry returns version 0.
			Return Nothing
		End Function
		''' <summary>
		''' Prunes a version chain: rows are read in the order the data layer returns them, the
		''' first VersionsToKeep rows are kept, and every later row loses its stored file and its
		''' database record. Example: with VersionsToKeep 2 and five rows, rows three to five are
		''' deleted. A value below 1 disables pruning.
		''' </summary>
		Public Shared Sub RemoveOldVersions(ByVal Entry As EntryInfo)

			If Entry.VersionsToKeep >= 1 Then
				Dim counter As Integer = 1
				Using dr As System.Data.IDataReader = DataProvider.Instance.GetVersionList(Entry.PortalId, Entry.LastVersionId, -1, Threading.Thread.CurrentThread.CurrentCulture.Name, False, False)
					While dr.Read
						If counter > Entry.VersionsToKeep Then

							'Retrieve entry
							Dim id As Integer = CInt(dr("EntryId"))

							'Delete entry binary
							StorageProvider.Instance(Entry.PortalId).DeleteFile(Entry.PortalId, id)

							'Delete entry record
							DataProvider.Instance.DeleteEntry(id)

						End If
						counter += 1
					End While
				End Using
			End If

		End Sub
#End Region

#Region " Default Language "



		''' <summary>
		''' Returns the first entry in CollectionId whose title matches in the given locale, or
		''' Nothing. The reader is queried with glbUserNothing rather than a real user.
		''' </summary>
		Public Shared Function GetEntryByTitle(PortalId As Integer, CollectionId As Integer, Title As String, Locale As String, IncludePermissions As Boolean, IncludeAttributes As Boolean) As EntryInfo

			Using dr As System.Data.IDataReader = DataProvider.Instance().GetEntryByTitleInCollection(PortalId, Common.Globals.glbUserNothing, CollectionId, Title, Locale)

				If dr.Read Then

					' CheckForOpenDataReader is False because Read has already positioned the
					' reader, and the Using block closes it.
					Return FillEntryInfo(dr, IncludePermissions, IncludeAttributes, CheckForOpenDataReader:=False, CloseReader:=False)
				End If
			End Using

			Return Nothing

		End Function

#End Region

#Region " Delete and UnDelete "

		''' <summary>
		''' Softdelete and Recover are aliases carrying the same values as Delete and Undelete;
		''' Toggle flips the current state.
		''' </summary>
		Public Enum DeleteAction
			Delete = 0
			Undelete = 1
			Toggle = 2
			Softdelete = Delete
			Recover = Undelete
		End Enum

		''' <summary>
		''' It will soft delete an entry
		''' </summary>
		''' <param name="Entry">The EntryInfo object</param>
		''' <remarks></remarks>
		Public Shared Sub DeleteEntry(ByVal Entry As EntryInfo)
			' Goes through the same CanEdit check, using the UserID of a newly constructed
			' DMXUser.
			DeleteEntry(Entry, New Security.DMXUser)
		End Sub

		''' <summary>
		''' It will soft delete an entry
		''' </summary>
		''' <param name="Entry">The EntryInfo object</param>
		''' <param name="User">The User wich is performing the operation. Needs Edit permissions on the entry</param>
		''' <remarks></remarks>
		Public Shared Sub DeleteEntry(ByVal Entry As EntryInfo, ByVal User As Security.DMXUser)
			ChangeDeleteStatus(PortalId:=Entry.PortalId, User:=User, Entry:=Entry, Action:=DeleteAction.Delete)
		End Sub

		''' <summary>
		''' It will soft delete an entry
		''' </summary>
		''' <param name="Entry">The EntryInfo object</param>
		''' <param name="UserId">The UserId wich is performing the operation. Needs Edit permissions on the entry</param>
		''' <remarks></remarks>
		Public Shared Sub DeleteEntry(ByVal Entry As EntryInfo, ByVal UserId As Integer)
			ChangeDeleteStatus(PortalId:=Entry.PortalId, UserId:=UserId, Entry:=Entry, Action:=DeleteAction.Delete)
		End Sub

		''' <summary>
		''' Soft undeletes an entry
		''' </summary>
		''' <param name="Entry">The EntryInfo object</param>
		''' <remarks></remarks>
		Public Shared Sub UnDeleteEntry(ByVal Entry As EntryInfo)
			UnDeleteEntry(Entry, New Security.DMXUser)
		End Sub
		''' <summary>
		''' Soft undeletes an entry
		''' </summary>
		''' <param name="Entry">The EntryInfo object</param>
		''' <param name="User">The User wich is performing the operation. Needs Edit permissions on the entry</param>
		''' <remarks></remarks>
		Public Shared Sub UnDeleteEntry(ByVal Entry As EntryInfo, ByVal User As Security.DMXUser)
			ChangeDeleteStatus(PortalId:=Entry.PortalId, User:=User, Entry:=Entry, Action:=DeleteAction.Undelete)
		End Sub
		''' <summary>
		''' Soft undeletes an entry
		''' </summary>
		''' <param name="Entry">The EntryInfo object</param>
		''' <param name="UserId">The UserId wich is performing the operation. Needs Edit permissions on the entry</param>
		''' <remarks></remarks>
		Public Shared Sub UnDeleteEntry(ByVal Entry As EntryInfo, ByVal UserId As Integer)
			ChangeDeleteStatus(PortalId:=Entry.PortalId, UserId:=UserId, Entry:=Entry, Action:=DeleteAction.Undelete)
		End Sub

		''' <summary>
		''' Resolves the collection from Entry.CollectionId; an ID of 0 gives the synthetic root.
		''' </summary>
		Public Shared Function UploadEntry(ByVal Entry As EntryInfo, ByVal UserId As Integer, ByVal stream As Stream, ByVal originalFileName As String) As Boolean
			Return UploadEntry(Entry, GetEntry(Entry.PortalId, Entry.CollectionId), UserId, stream, originalFileName)
		End Function

		''' <summary>
		''' Uploads a new version of the entry (it doesn't upload a reply and it doesn't replace any other file type, only custom attributes).
		''' </summary>
		''' <param name="Entry">The entry that is going to be created/updated.</param>
		''' <param name="UserId">User performing the operation.</param>
		''' <returns>True if operation was successful.</returns>
		''' <remarks></remarks>
		Public Shared Function UploadEntry(ByVal Entry As EntryInfo, ByVal Collection As EntryInfo, ByVal UserId As Integer, ByVal stream As Stream, ByVal originalFileName As String) As Boolean

			' Uploads new content for a new or existing entry. It checks the lock, ADD on the
			' collection for new entries and edit rights, then backs up the old version when
			' content exists, stores and hashes the file, and saves the row. Entry processors and
			' thumbnails then run, followed by the log and search updates. Returns False on
			' refusals and throws when storage fails.
			Dim Action As String = ""
			'Checking Permissions
			If Entry.IsLocked AndAlso Entry.LockedBy <> UserId Then
				Return False
			End If

			Dim logActions As Boolean = True
			With Entry
				' A new entry (ID of 0 or below) needs ADD on the collection; every entry must
				' also pass CanEdit.
				If .EntryId <= 0 AndAlso Not Collection.CanAdd(UserId) Then
					Return False
				ElseIf Not Entry.CanEdit(UserId) Then
					Return False
				Else
					' An empty entry or a version below 1 counts as first content: version 1, no
					' backup, Action "Add" for a new ID and "Edit" otherwise, and no log line.
					' Example: a placeholder with FileSize 0 and EntryId 25 becomes version 1
					' under "Edit", with no backup.
					If .FileSize = 0 Or .Version < 1 Then
						.Version = 1
						If .EntryId <= 0 Then Action = "Add" Else Action = "Edit"
						logActions = False
					Else
						' The current row is copied as a version before the new content is stored,
						' and the chain is then trimmed to VersionsToKeep.
						.Version = BackupEntry(.PortalId, .EntryId)
						RemoveOldVersions(Entry) ' remove older versions if too many
						Action = "Edit"
					End If

					'Update File
					.FileSize = stream.Length

					.OriginalFileName = originalFileName
					' The entry type comes from the file extension, so uploading a different kind
					' of file can change the type of an existing entry.
					.EntryType = GetFileType(Entry.PortalId, Path.GetExtension(originalFileName))
					' New content is unapproved whenever the collection's permissions contain an
					' APPROVE key.
					.IsApproved = Not (Collection.Permissions.ContainsPermissionKey(Security.DefaultPermissionTypes.APPROVE))

					'Content Stream
					If Not StorageProvider.Instance(Entry.PortalId).StoreFile(Entry, stream, originalFileName) Then
						Throw New Exception("Could Not Store File")
					ElseIf String.IsNullOrEmpty(Entry.Entry) Then
						Throw New Exception("Could Not Store File")

					End If
					' The hash is computed from the stored copy read back from storage, so it
					' reflects what was actually saved.
					Using s As Stream = StorageProvider.Instance(.PortalId).RetrieveFile(Entry)

						.MD5Hash = ComputeFileHash(s)

					End Using
					.Created = Now()

					'Saving DB Version
					If Action = "Add" Then AddEntry(Entry) Else UpdateEntry(Entry, False, False, False, False)

					' A zero-length upload returns at this point, skipping processors, thumbnail,
					' log and search indexing.
					If .FileSize = 0 Then
						Return True ' this is a placholder file uand no extension processing must be used.
					Else
						' Processors are extension rows for this entry type whose key matches the
						' pattern "EntryProcessor.%". Each ControlToLoad type is created by
						' reflection and called with "AfterSubmit"; an exception from one
						' propagates out of UploadEntry, after the row has been saved.
						Dim extensions As DataView = ExtensionController.GetExtensions(Entry.PortalId, UserId, False, Entry.EntryType, "EntryProcessor.%")
						For Each r As DataRowView In extensions
							Dim controlToLoad As String = CType(r("ControlToLoad"), String)
							Dim processor As IEntryProcessor = DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad)
							processor.ProcessEntry(Entry, "AfterSubmit", New Specialized.NameValueCollection())
						Next


						ThumbnailController.RegenerateThumbnail(Entry.Clone)
					End If

					'Logging
					If logActions Then
						LoggingController.Log(.PortalId, .EntryId, UserId, Action)
					End If

					'Search Indexing
					If .Version > 1 Then
						SearchProvider.Instance(.PortalId).ModifyDocument(Entry)
					Else
						SearchProvider.Instance(.PortalId).AddDocument(Entry)
					End If


				End If
			End With
			Return True
		End Function

		Public Shared Function DownloadEntry(ByVal Entry As EntryInfo, ByVal UserId As Integer, ByVal stream As Stream) As Boolean

			Return DownloadEntry(Entry, GetEntry(Entry.PortalId, Entry.CollectionId), UserId, stream)
		End Function

		''' <summary>
		''' Streams an entry's binary into the caller's stream, after CanView checks on the
		''' collection (when one is given) and on the entry. The download is logged before copying,
		''' so a failed copy still leaves a "Download" log line. The caller owns and closes the
		''' output stream.
		''' </summary>
		Public Shared Function DownloadEntry(ByVal Entry As EntryInfo, ByVal Collection As EntryInfo, ByVal UserId As Integer, ByVal stream As Stream) As Boolean

			If Not Collection Is Nothing AndAlso Not Collection.CanView(UserId) Then
				Return False
			End If

			If Not Entry.CanView(UserId) Then
				Return False
			End If

			LoggingController.Log(Entry.PortalId, Entry.EntryId, UserId, "Download")

			Using fileStream As Stream = StorageProvider.Instance(Entry.PortalId).RetrieveFile(Entry)
				CopyBigStream(fileStream, stream)
			End Using
			Return True

		End Function
		''' <summary>
		''' Parses mixed ID lists. Example: "ent5,7" becomes "ent5;7", giving 5 from Mid(…, 4),
		''' which skips the three-letter prefix, and 7. Items that are neither numeric nor
		''' "ent"-prefixed, including empty ones, stay -1 and are ignored downstream; "ent" followed
		''' by non-digits makes Integer.Parse throw.
		''' </summary>
		Public Shared Sub ChangeDeleteStatus(ByVal PortalId As Integer, ByVal User As Security.DMXUser, ByVal entryList As String, ByVal action As DeleteAction)
			entryList = entryList.Replace(",", ";")
			Dim delList As String() = entryList.Split(";"c)
			For Each entryItem As String In delList
				Dim EntryId As Integer = -1
				If IsNumeric(entryItem) Then
					EntryId = Integer.Parse(entryItem)
				ElseIf entryItem.StartsWith("ent") Then
					EntryId = Integer.Parse(Mid(entryItem, 4))
				End If
				ChangeDeleteStatus(PortalId, User, EntryId, action)
			Next
		End Sub
		''' <summary>
		''' Returns silently for negative IDs, for users with neither EDIT nor APPROVE who are not
		''' document admins, and for entries not found in the user's portal.
		''' </summary>
		Public Shared Sub ChangeDeleteStatus(ByVal PortalId As Integer, ByVal User As Security.DMXUser, ByVal EntryId As Integer, ByVal Action As DeleteAction)
			If EntryId <= -1 Then
				Return
			End If
			If Not (Security.Permissions.EntryPermissionController.HasEntryPermission(User.PortalID, EntryId, Security.DefaultPermissionTypes.EDIT, User.UserID) Or Security.Permissions.EntryPermissionController.HasEntryPermission(User.PortalID, EntryId, Security.DefaultPermissionTypes.APPROVE, User.UserID) Or User.IsDocAdmin) Then
				Exit Sub
			End If

			Dim Entry As EntryInfo = GetEntry(User.PortalID, EntryId)
			If Entry Is Nothing Then Exit Sub

			ChangeDeleteStatus(PortalId, User, Entry, Action)
		End Sub

		''' <summary>
		''' Passes on to the UserId overload, where CanEdit is enforced.
		''' </summary>
		Public Shared Sub ChangeDeleteStatus(ByVal PortalId As Integer, ByVal User As Security.DMXUser, ByVal Entry As EntryInfo, ByVal Action As DeleteAction)
			'This is triggered by the users in the user interface and thus needs checking of permissions

			ChangeDeleteStatus(PortalId, User.UserID, Entry, Action)

		End Sub
		''' <summary>
		''' Applies a delete action. It throws when the user cannot edit the entry, and logs only
		''' when the state actually changes: Delete on a deleted entry still calls
		''' Entry.Delete(True) but writes no log, and Undelete on a live entry does nothing.
		''' </summary>
		Public Shared Sub ChangeDeleteStatus(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal Entry As EntryInfo, ByVal Action As DeleteAction)
			Dim EventType As String = ""

			If Not Entry.CanEdit(UserId) Then Throw New Exception("User cannot delete or undelete this entry")

			Select Case Action
				Case DeleteAction.Delete
					If Not Entry.Deleted Then EventType = "Delete"
					Entry.Delete(True)
				Case DeleteAction.Toggle
					If Not Entry.Deleted Then
						EventType = "Delete"
						Entry.Delete(True)
					Else
						EventType = "Undelete"
						Entry.Delete(False)
					End If
				Case DeleteAction.Undelete
					If Entry.Deleted Then
						EventType = "Undelete"
						Entry.Delete(False)
					End If
			End Select

			If EventType <> "" Then
				LoggingController.Log(PortalId, Entry.EntryId, UserId, EventType)
			End If

		End Sub
		''' <summary>
		''' Permanently deletes each listed entry, for document admins only; parsing matches
		''' ChangeDeleteStatus, and -1 items are skipped.
		''' </summary>
		Public Shared Sub HardDeleteEntryList(ByVal PortalId As Integer, ByVal User As Security.DMXUser, ByVal entryList As String)
			If User.IsDocAdmin Then
				entryList = entryList.Replace(",", ";")
				Dim delList As String() = entryList.Split(";"c)
				For Each entryItem As String In delList
					Dim EntryId As Integer = -1
					If IsNumeric(entryItem) Then
						EntryId = Integer.Parse(entryItem)
					ElseIf entryItem.StartsWith("ent") Then
						EntryId = Integer.Parse(Mid(entryItem, 4))
					End If
					If EntryId > -1 Then
						HardDeleteEntry(PortalId, EntryId, User)
					End If
				Next
			End If
		End Sub

		''' <summary>
		''' Deletes only non-head versions, whose LastVersionId differs from EntryId, so the current
		''' entry of a chain cannot be removed this way; the stored file goes first, then the row.
		''' </summary>
		Public Shared Sub HardDeleteEntryVersion(ByVal Entry As EntryInfo, User As Security.DMXUser, ByVal NoNotifications As Boolean)
			If User.IsDocAdmin AndAlso Entry.LastVersionId <> Entry.EntryId Then
				StorageProvider.Instance(Entry.PortalId).DeleteFile(Entry.PortalId, Entry)
				DataProvider.Instance.DeleteEntry(Entry.EntryId)
			End If
		End Sub

		''' <summary>
		''' Permanently removes an entry and its branch. A User of Nothing passes the admin test.
		''' Each branch row's stored file is deleted and a "HardDelete" is logged against the top
		''' EntryId, so a branch of three rows writes three log lines on the same ID. Errors on one
		''' row are swallowed so the others still run; DeleteEntryBranch then removes all rows.
		''' </summary>
		Public Shared Sub HardDeleteEntry(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal User As Security.DMXUser)
			If User Is Nothing OrElse User.IsDocAdmin Then
				Dim TmpEntry As EntryInfo
				Using dr As IDataReader = DataProvider.Instance().GetEntryBranch(PortalId, EntryId, True, True, "")
					While dr.Read

						Try
							TmpEntry = FillEntryInfo(dr, True, False, False, False)

							' The log prefers the signed-in DNN user and falls back to the
							' passed-in user's ID.
							Dim LogUser As UserInfo = UserController.Instance.GetCurrentUserInfo()
							If LogUser Is Nothing Then
								LoggingController.Log(PortalId, EntryId, User.UserID, "HardDelete")
							Else
								LoggingController.Log(PortalId, EntryId, LogUser.UserID, "HardDelete")
							End If

							StorageProvider.Instance(PortalId).DeleteFile(PortalId, TmpEntry)
						Catch
						End Try

					End While
				End Using
				DataProvider.Instance().DeleteEntryBranch(PortalId, EntryId, True)


			End If
		End Sub
		''' <summary>
		''' For document admins, clears the portal's graveyard folder and writes progress lines to
		''' the response.
		''' </summary>
		Public Shared Sub EmptyGraveyard(ByVal PortalId As Integer, ByVal User As Security.DMXUser, ByRef output As HttpResponse)
			If User.IsDocAdmin Then
				WriteFeedback(output, 0, "Emptying Graveyard")
				EmptyGraveyard(GetMappedPath(PathTypes.Graveyard, PortalId), output)
			End If
		End Sub
		''' <summary>
		''' Creating a missing folder keeps GetFiles from failing. Each file is deleted on its own,
		''' with success or error written to the response. Subfolders are emptied recursively before
		''' Directory.Delete, which without recursion removes only empty folders.
		''' </summary>
		Private Shared Sub EmptyGraveyard(ByVal GraveYardPath As String, ByRef output As HttpResponse)
			WriteFeedback(output, 0, $"Emptying from {GraveYardPath}")
			If Not Directory.Exists(GraveYardPath) Then Directory.CreateDirectory(GraveYardPath)
			WriteFeedback(output, 1, "Loading entries to delete: ")
			Dim files As String() = Directory.GetFiles(GraveYardPath)
			WriteFeedback(output, files.Length.ToString)
			WriteSuccessError(output, True)
			For Each fileitem As String In files
				Try
					WriteFeedback(output, 1, $"Deleting {fileitem}: ")
					File.Delete(fileitem)
					WriteSuccessError(output, True)
				Catch ex As Exception
					WriteSuccessError(output, False)
					WriteFeedback(output, 1, ex.Message)
					WriteFeedback(output, 1, ex.StackTrace)
				End Try
			Next
			For Each folderItem As String In Directory.GetDirectories(GraveYardPath)
				EmptyGraveyard(folderItem, output)
				Directory.Delete(folderItem)
			Next
		End Sub
		''' <summary>
		''' All IDs are gathered and the reader is closed before any deletion, because
		''' HardDeleteEntry opens its own reader and removes rows this query would return.
		''' </summary>
		Public Shared Sub EmptyRecycleBin(ByVal PortalId As Integer, ByVal User As Security.DMXUser)
			If User.IsDocAdmin Then
				Dim entryList As New List(Of Integer)
				Using dr As IDataReader = DataProvider.Instance().GetDeletedEntriesByPortal(PortalId, "")
					While dr.Read
						entryList.Add(CInt(dr("EntryId")))
					End While
				End Using

				For Each EntryId As Integer In entryList
					HardDeleteEntry(PortalId, EntryId, User)
				Next
			End If
		End Sub
		''' <summary>
		''' Same as the quiet overload with progress output; a single Try surrounds the loop, so the
		''' first exception stops the remaining deletions and reports the failure.
		''' </summary>
		Public Shared Sub EmptyRecycleBin(ByVal PortalId As Integer, ByVal User As Security.DMXUser, ByRef output As HttpResponse)
			If User.IsDocAdmin Then
				Try
					Dim entryList As New List(Of Integer)
					WriteFeedback(output, 1, "Loading entries to delete: ")
					Using dr As IDataReader = DataProvider.Instance().GetDeletedEntriesByPortal(PortalId, "")
						While dr.Read
							entryList.Add(CInt(dr("EntryId")))
						End While
					End Using
					WriteFeedback(output, entryList.Count.ToString)
					WriteSuccessError(output, True)

					For Each EntryId As Integer In entryList
						WriteFeedback(output, 1, $"Hard deleting entry {EntryId}: ")
						HardDeleteEntry(PortalId, EntryId, User)
						WriteSuccessError(output, True)
					Next

				Catch ex As Exception
					WriteSuccessError(output, False)
					WriteFeedback(output, 1, ex.Message)
					WriteFeedback(output, 1, ex.StackTrace)
				End Try
			End If
		End Sub

#End Region

#Region " Add, Update and Move "

		''' <summary>
		''' Keeps LastVersionId, so the inserted row becomes a version in an existing chain.
		''' </summary>
		Public Shared Function AddOldEntry(ByRef objEntry As EntryInfo) As Integer
			Return AddEntry(objEntry, False)
		End Function
		''' <summary>
		''' Resets LastVersionId, so the inserted row starts its own chain.
		''' </summary>
		Public Shared Function AddEntry(ByRef objEntry As EntryInfo) As Integer
			Return AddEntry(objEntry, True)
		End Function

		''' <summary>
		''' Inserts an entry and everything attached to it. The license is checked first, which may
		''' throw. After the row insert, the ByRef entry receives the new ID in EntryId and
		''' LastVersionId. Permissions, or the root collection defaults when none are set, are
		''' re-targeted and saved, followed by custom attributes, per-locale titles and remarks, and
		''' categories.
		''' </summary>
		Public Shared Function AddEntry(ByRef objEntry As EntryInfo, resetLastVersionId As Boolean) As Integer

			LicenseController.CheckLicense()

			objEntry.EntryId = -1

			If resetLastVersionId Then
				objEntry.LastVersionId = -1
			End If
			'Add Entry to the database
			Dim entryid As Integer = DataProvider.Instance().AddEntry(objEntry.PortalId, objEntry.Author, objEntry.CollectionId, objEntry.Created, objEntry.Deleted, objEntry.Entry, objEntry.EntryType, objEntry.FileSize, objEntry.Hidden, objEntry.InheritAttributes, objEntry.IsApproved, objEntry.Keywords, objEntry.LastVersionId, objEntry.LockedBy, objEntry.LockedUntil, objEntry.LockKey, objEntry.MD5Hash, objEntry.OriginalFileName, objEntry.Owner, objEntry.PermissionsOnlyByAdmin, objEntry.Remarks, objEntry.State, objEntry.StorageProviderID, objEntry.Thumbnail, objEntry.Title, objEntry.Version, objEntry.VersionsToKeep, objEntry.WorkflowId, objEntry.PublishFrom, objEntry.PublishTo)

			objEntry.EntryId = entryid
			objEntry.LastVersionId = entryid

			'We have to set the ID here as the permission settings need the target EntryId to be set
			' the iitial call will not be ok.
			If objEntry.Permissions Is Nothing Then
				objEntry.Permissions = EntryPermissionController.GetRootCollectionPermissions(objEntry.PortalId)

			End If
			' Only permissions that allow access are stored; a failure on one is swallowed so the
			' rest are still added.
			For Each p As EntryPermissionInfo In objEntry.Permissions
				p.EntryId = entryid
				If p.AllowAccess Then
					Try
						EntryPermissionController.AddEntryPermission(p)
					Catch

					End Try
				End If
			Next

			For Each att As EntryAttributeInfo In objEntry.CustomAttributes
				DataProvider.Instance().AddEntryAttribute(att.AttributeId, entryid, att.Value)
			Next

			For Each Locale As String In objEntry.TitleLocalizations.Keys
				' Remarks are looked up under each title locale, so a locale present only in
				' RemarksLocalizations is not saved.
				DataProvider.Instance.SetEntryLocalization(entryid, Locale, objEntry.TitleLocalizations(Locale), objEntry.RemarksLocalizations(Locale))
			Next

			CategoriesController.SetEntryCategories(objEntry.EntryId, objEntry.Categories(""))

			Return entryid

		End Function
		''' <summary>
		''' Full update: row, permissions, attributes, localizations and categories.
		''' </summary>
		Public Shared Sub UpdateEntry(ByVal objEntry As EntryInfo)

			UpdateEntry(objEntry, True, True, True, True)

		End Sub

		''' <summary>
		''' Overwrites the entry row, then optionally replaces permissions, replaces custom
		''' attributes by deleting and re-adding them all, upserts title and remarks for each title
		''' locale, and sets categories. Locales absent from TitleLocalizations are not removed, and
		''' the license check may throw before anything is written.
		''' </summary>
		Public Shared Sub UpdateEntry(ByVal objEntry As EntryInfo, ByVal IncludeMultiTexts As Boolean, ByVal UpdatePermissions As Boolean, ByVal UpdateAttributes As Boolean,
									  ByVal UpdateCategories As Boolean)


			LicenseController.CheckLicense()

			DataProvider.Instance().UpdateEntry(objEntry.PortalId, objEntry.Author, objEntry.CollectionId, objEntry.Created, objEntry.Deleted, objEntry.Entry, objEntry.EntryId, objEntry.EntryType, objEntry.FileSize, objEntry.Hidden, objEntry.InheritAttributes, objEntry.IsApproved, objEntry.Keywords, objEntry.LastVersionId, objEntry.LockedBy, objEntry.LockedUntil, objEntry.LockKey, objEntry.MD5Hash, objEntry.OriginalFileName, objEntry.Owner, objEntry.PermissionsOnlyByAdmin, objEntry.Remarks, objEntry.State, objEntry.StorageProviderID, objEntry.Thumbnail, objEntry.Title, objEntry.Version, objEntry.VersionsToKeep, objEntry.WorkflowId, objEntry.PublishFrom, objEntry.PublishTo)

			If UpdatePermissions Then EntryPermissionController.UpdateEntryPermissions(objEntry)

			If UpdateAttributes Then
				EntryAttributesController.DeleteEntryAttributesByEntry(objEntry.EntryId)
				For Each att As EntryAttributeInfo In objEntry.CustomAttributes
					DataProvider.Instance().AddEntryAttribute(att.AttributeId, objEntry.EntryId, att.Value)
				Next
			End If

			If IncludeMultiTexts Then
				For Each Locale As String In objEntry.TitleLocalizations.Keys
					DataProvider.Instance().SetEntryLocalization(objEntry.EntryId, Locale, objEntry.TitleLocalizations(Locale), objEntry.RemarksLocalizations(Locale))
				Next
			End If

			If UpdateCategories Then
				CategoriesController.SetEntryCategories(objEntry.EntryId, objEntry.Categories(""))
			End If

		End Sub
		''' <summary>
		''' Simplified replacement of an entry
		''' </summary>
		''' <param name="PortalId">The portal</param>
		''' <param name="EntryId">The Entry</param>
		''' <param name="File">The uploaded file</param>
		''' <param name="OriginalFilename">The file to be replaced</param>
		''' <param name="Title">The title to be given to the entry. Can be blank, in which case the filename without extension will be used.</param>
		''' <param name="User">The user performing the operation. Can be Nothing, in which case, the administrator will be used.</param>
		''' <returns>The entry Id or -1 if the entry could not be updated.</returns>
		''' <remarks></remarks>
		Public Shared Function SimplifiedReplace(PortalId As Integer, EntryId As Integer, File As HttpPostedFile, OriginalFilename As String, Title As String, User As UserInfo, BypassSecurity As Boolean) As Integer

			' Replaces the binary of an existing entry from an uploaded file and returns the entry
			' ID, or -1 when no file is given or the entry is not found. BypassSecurity skips only
			' the EDIT/superuser check; the lock check still applies.
			If File Is Nothing Then Return -1


			If Not BypassSecurity AndAlso Not (EntryPermissionController.HasEntryPermission(PortalId, EntryId, Security.DefaultPermissionTypes.EDIT, User.UserID) Or User.IsSuperUser) Then
				Throw New DotNetNuke.Services.Exceptions.SecurityException("Cannot edit entry.")
			End If

			Dim Action As String = "Edit"

			Dim thePortal As New PortalController
			Dim ThisPortal As PortalInfo = thePortal.GetPortal(PortalId)
			Dim DefaultLanguage As String = ThisPortal.DefaultLanguage

			Dim CurrentEntry As EntryInfo

			' Without a user, the portal administrator is used for authorship and logging.
			If User Is Nothing Then User = UserController.GetUserById(PortalId, ThisPortal.AdministratorId)

			CurrentEntry = GetEntry(PortalId, EntryId)

			If CurrentEntry Is Nothing Then
				Return -1
			Else

				' Throws when another user holds the lock, before any backup or storage happens.
				If CurrentEntry.IsLocked And CurrentEntry.LockedBy <> User.UserID Then
					Throw New DotNetNuke.Services.Exceptions.SecurityException("Cannot edit entry as it is locked by another user.")
				End If

				Dim portal As Common.Settings.PortalSettings = Common.Settings.PortalSettings.GetPortalSettings(PortalId)

				' The order matters: BackupEntry runs first so the returned version is the next
				' one, then the file is stored, the type is taken from the extension, the lock is
				' cleared, and the hash is taken from the stored copy.
				With CurrentEntry
					.PortalId = PortalId
					.Version = BackupEntry(PortalId, EntryId)
					.Author = User.DisplayName
					If Not StorageProvider.Instance(CurrentEntry.PortalId).StoreFile(CurrentEntry, File) Then Throw New Exception("Could Not Store File")
					.EntryType = GetFileType(PortalId, Path.GetExtension(OriginalFilename))
					.FileSize = File.ContentLength
					.LockedBy = -1
					.LockedUntil = Now

					Using s As Stream = StorageProvider.Instance(PortalId).RetrieveFile(CurrentEntry)
						.MD5Hash = ComputeFileHash(s)
					End Using
					.OriginalFileName = OriginalFilename
					.Owner = User.UserID
					' A blank title falls back to the file name without its extension. Example:
					' "Report.v2.pdf" gives "Report.v2".
					If String.IsNullOrEmpty(Title) Then
						.Title = Path.GetFileNameWithoutExtension(OriginalFilename)
					Else
						.Title = Title
					End If
					' Approval here depends on the entry's own permissions containing APPROVE, not
					' on the collection's.
					.IsApproved = Not (.Permissions.ContainsPermissionKey(Security.DefaultPermissionTypes.APPROVE))

				End With

				' The search document is updated before the database row is written.
				SearchProvider.Instance(PortalId).ModifyDocument(CurrentEntry)

				UpdateEntry(CurrentEntry)

				RemoveOldVersions(CurrentEntry)   ' remove older versions if too many


				LoggingController.Log(PortalId, CurrentEntry.EntryId, User.UserID, Action)
				' Processors receive a clone with the event "Imported"; their exceptions are
				' logged and swallowed, so a successful replace still returns the ID.
				Try
					Dim handlerControls As DataView = ExtensionController.GetExtensions(PortalId, User.UserID, False, CurrentEntry.EntryType, "EntryProcessor.%")
					For Each r As DataRowView In handlerControls
						Dim controlToLoad As String = CType(r("ControlToLoad"), String)
						Dim processor As IEntryProcessor = DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad)

						processor.ProcessEntry(CurrentEntry.Clone, "Imported", New Specialized.NameValueCollection())

					Next
				Catch ex As Exception
					Exceptions.LogException(ex)
				End Try


				Return CurrentEntry.EntryId
			End If
		End Function

		''' <summary>
		''' Stream version of the replace: FileSize is taken from the stream length before storing,
		''' and StoreFile receives the original file name; otherwise the steps match the posted-file
		''' overload.
		''' </summary>
		Public Shared Function SimplifiedReplace(PortalId As Integer, EntryId As Integer, File As IO.Stream, OriginalFilename As String, Title As String, User As UserInfo, BypassSecurity As Boolean) As Integer

			If File Is Nothing Then Return -1


			If Not BypassSecurity AndAlso Not (EntryPermissionController.HasEntryPermission(PortalId, EntryId, Security.DefaultPermissionTypes.EDIT, User.UserID) Or User.IsSuperUser) Then
				Throw New DotNetNuke.Services.Exceptions.SecurityException("Cannot edit entry.")
			End If

			Dim Action As String = "Edit"

			Dim thePortal As New PortalController
			Dim ThisPortal As PortalInfo = thePortal.GetPortal(PortalId)
			Dim DefaultLanguage As String = ThisPortal.DefaultLanguage

			Dim CurrentEntry As EntryInfo

			If User Is Nothing Then User = UserController.GetUserById(PortalId, ThisPortal.AdministratorId)

			CurrentEntry = GetEntry(PortalId, EntryId)

			If CurrentEntry Is Nothing Then
				Return -1
			Else

				If CurrentEntry.IsLocked And CurrentEntry.LockedBy <> User.UserID Then
					Throw New DotNetNuke.Services.Exceptions.SecurityException("Cannot edit entry as it is locked by another user.")
				End If


				With CurrentEntry
					.PortalId = PortalId
					.Version = BackupEntry(PortalId, EntryId)
					.Author = User.DisplayName
					.FileSize = File.Length
					If Not StorageProvider.Instance(CurrentEntry.PortalId).StoreFile(CurrentEntry, File, OriginalFilename) Then Throw New Exception("Could Not Store File")
					.EntryType = GetFileType(PortalId, Path.GetExtension(OriginalFilename))
					.LockedBy = -1
					.LockedUntil = Now

					Using s As Stream = StorageProvider.Instance(PortalId).RetrieveFile(CurrentEntry)
						.MD5Hash = ComputeFileHash(s)
					End Using
					.OriginalFileName = OriginalFilename
					.Owner = User.UserID
					If String.IsNullOrEmpty(Title) Then
						.Title = Path.GetFileNameWithoutExtension(OriginalFilename)
					Else
						.Title = Title
					End If
					.IsApproved = Not (.Permissions.ContainsPermissionKey(Security.DefaultPermissionTypes.APPROVE))

				End With

				SearchProvider.Instance(PortalId).ModifyDocument(CurrentEntry)

				UpdateEntry(CurrentEntry)

				RemoveOldVersions(CurrentEntry)   ' remove older versions if too many


				LoggingController.Log(PortalId, CurrentEntry.EntryId, User.UserID, Action)
				Try
					Dim handlerControls As DataView = ExtensionController.GetExtensions(PortalId, User.UserID, False, CurrentEntry.EntryType, "EntryProcessor.%")
					For Each r As DataRowView In handlerControls
						Dim controlToLoad As String = CType(r("ControlToLoad"), String)
						Dim processor As IEntryProcessor = DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad)

						processor.ProcessEntry(CurrentEntry.Clone, "Imported", New Specialized.NameValueCollection())

					Next
				Catch ex As Exception
					Exceptions.LogException(ex)
				End Try


				Return CurrentEntry.EntryId
			End If
		End Function

		''' <summary>
		''' Creates a new file entry in a collection from an uploaded file and returns its new ID,
		''' or -1 when no file is given. ADD on the collection is required unless bypassed, and a
		''' missing user falls back to the portal administrator.
		''' </summary>
		Public Shared Function SimplifiedUpload(PortalId As Integer, CollectionId As Integer, File As HttpPostedFile, OriginalFilename As String, Title As String, User As UserInfo, BypassSecurity As Boolean) As Integer

			If File Is Nothing Then Return -1

			If Not BypassSecurity AndAlso Not (EntryPermissionController.HasEntryPermission(PortalId, CollectionId, Security.DefaultPermissionTypes.ADD, User.UserID) Or User.IsSuperUser) Then
				Throw New DotNetNuke.Services.Exceptions.SecurityException("Cannot add to collection.")
			End If

			Dim Action As String = "Add"

			Dim thePortal As New PortalController
			Dim ThisPortal As PortalInfo = thePortal.GetPortal(PortalId)
			Dim DefaultLanguage As String = ThisPortal.DefaultLanguage

			Dim Collection As EntryInfo, CurrentEntry As EntryInfo

			If User Is Nothing Then User = UserController.GetUserById(PortalId, ThisPortal.AdministratorId)

			Dim Portal As Common.Settings.PortalSettings = New Common.Settings.PortalSettings(PortalId)

			' An ID of 0 yields the synthetic root, whose permissions feed the approval flag and
			' the child defaults below.
			Collection = GetEntry(PortalId, CollectionId)

			CurrentEntry = New EntryInfo

			Dim entry As EntryInfo
			With CurrentEntry
				entry = CurrentEntry
				entry.PortalId = PortalId
				entry.Author = User.DisplayName
				entry.CollectionId = CollectionId
				entry.Deleted = False
				If Not StorageProvider.Instance(CurrentEntry.PortalId).StoreFile(CurrentEntry, File) Then Throw New Exception("Could Not Store File")
				entry.EntryType = GetFileType(PortalId, Path.GetExtension(OriginalFilename))
				entry.FileSize = File.ContentLength
				entry.Created = Now
				' Approval follows the collection: when its permissions contain APPROVE, the new
				' entry starts unapproved.
				entry.IsApproved = Not (Collection.Permissions.ContainsPermissionKey(Security.DefaultPermissionTypes.APPROVE))
				entry.LockedBy = -1
				entry.LockedUntil = Now

				Using s As Stream = StorageProvider.Instance(PortalId).RetrieveFile(CurrentEntry)
					entry.MD5Hash = ComputeFileHash(s)
				End Using
				entry.OriginalFileName = OriginalFilename
				entry.Owner = User.UserID
				' Child permissions are derived from the collection and the file's type, and
				' AddEntry saves them under the new ID.
				entry.Permissions = EntryPermissionController.GetDefaultEntryChildPermissions(PortalId, Collection, entry.EntryType)

				If String.IsNullOrEmpty(Title) Then
					entry.Title = Path.GetFileNameWithoutExtension(OriginalFilename)
				Else
					entry.Title = Title
				End If

				entry.Version = 1

			End With

			' AddEntry assigns the new ID to CurrentEntry, which the search, log and return value
			' then use.
			AddEntry(CurrentEntry)

			SearchProvider.Instance(PortalId).AddDocument(CurrentEntry)
			LoggingController.Log(PortalId, CurrentEntry.EntryId, User.UserID, Action)
			' Processor failures are logged and swallowed, so the upload still returns the new ID.
			Try
				Dim handlerControls As DataView = ExtensionController.GetExtensions(PortalId, User.UserID, False, CurrentEntry.EntryType, "EntryProcessor.%")
				For Each r As DataRowView In handlerControls
					Dim controlToLoad As String = CType(r("ControlToLoad"), String)
					Dim processor As IEntryProcessor = DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad)

					processor.ProcessEntry(CurrentEntry.Clone, "Imported", New Specialized.NameValueCollection())

				Next
			Catch ex As Exception
				Exceptions.LogException(ex)
			End Try

			Return CurrentEntry.EntryId

		End Function

		''' <summary>
		''' Stream version of the upload with debug log messages; FileSize comes from the stream
		''' length, and the original file name is passed to StoreFile.
		''' </summary>
		Public Shared Function SimplifiedUpload(PortalId As Integer, CollectionId As Integer, File As IO.Stream, OriginalFilename As String, Title As String, User As UserInfo, BypassSecurity As Boolean) As Integer

			LoggingController.LogMessage(PortalId, Nothing, Nothing, SimpleLogger.Level.Debug, "Simplified Upload for '{0}' to {1}", New Object() {OriginalFilename, PortalId})

			If File Is Nothing Then Return -1

			If Not BypassSecurity AndAlso Not (EntryPermissionController.HasEntryPermission(PortalId, CollectionId, Security.DefaultPermissionTypes.ADD, User.UserID) Or User.IsSuperUser) Then
				Throw New DotNetNuke.Services.Exceptions.SecurityException("Cannot add to collection.")
			End If

			Dim Action As String = "Add"

			Dim thePortal As New PortalController
			Dim ThisPortal As PortalInfo = thePortal.GetPortal(PortalId)
			Dim DefaultLanguage As String = ThisPortal.DefaultLanguage

			Dim Collection As EntryInfo, CurrentEntry As EntryInfo

			If User Is Nothing Then User = UserController.GetUserById(PortalId, ThisPortal.AdministratorId)

			Dim Portal As Common.Settings.PortalSettings = New Common.Settings.PortalSettings(PortalId)
			LoggingController.LogMessage(PortalId, Nothing, Nothing, SimpleLogger.Level.Debug, "File {0} stored", New Object() {OriginalFilename})
			Collection = GetEntry(PortalId, CollectionId)

			CurrentEntry = New EntryInfo

			Dim entry As EntryInfo
			With CurrentEntry
				entry = CurrentEntry
				entry.PortalId = PortalId
				entry.Author = User.DisplayName
				entry.CollectionId = CollectionId
				entry.Deleted = False
				entry.FileSize = File.Length
				If Not StorageProvider.Instance(CurrentEntry.PortalId).StoreFile(CurrentEntry, File, OriginalFilename) Then Throw New Exception("Could Not Store File")

				entry.EntryType = GetFileType(PortalId, Path.GetExtension(OriginalFilename))
				entry.Created = Now
				entry.IsApproved = Not (Collection.Permissions.ContainsPermissionKey(Security.DefaultPermissionTypes.APPROVE))
				entry.LockedBy = -1
				entry.LockedUntil = Now

				Using s As Stream = StorageProvider.Instance(PortalId).RetrieveFile(CurrentEntry)
					entry.MD5Hash = ComputeFileHash(s)
				End Using
				entry.OriginalFileName = OriginalFilename
				entry.Owner = User.UserID
				entry.Permissions = EntryPermissionController.GetDefaultEntryChildPermissions(PortalId, Collection, entry.EntryType)

				If String.IsNullOrEmpty(Title) Then
					entry.Title = Path.GetFileNameWithoutExtension(OriginalFilename)
				Else
					entry.Title = Title
				End If

				entry.Version = 1

			End With

			' Same value as CurrentEntry.EntryId after the call, used only for the debug message.
			Dim id As Integer = AddEntry(CurrentEntry)
			LoggingController.LogMessage(PortalId, Nothing, Nothing, SimpleLogger.Level.Debug, "Entry {0} created", New Object() {id})
			SearchProvider.Instance(PortalId).AddDocument(CurrentEntry)
			LoggingController.Log(PortalId, CurrentEntry.EntryId, User.UserID, Action)
			Try
				Dim handlerControls As DataView = ExtensionController.GetExtensions(PortalId, User.UserID, False, CurrentEntry.EntryType, "EntryProcessor.%")
				For Each r As DataRowView In handlerControls
					Dim controlToLoad As String = CType(r("ControlToLoad"), String)
					Dim processor As IEntryProcessor = DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad)

					processor.ProcessEntry(CurrentEntry.Clone, "Imported", New Specialized.NameValueCollection())

				Next
			Catch ex As Exception
				Exceptions.LogException(ex)
			End Try

			Return CurrentEntry.EntryId

		End Function


		''' <summary>
		''' Uses the default child permissions for a "Collection" under the parent.
		''' </summary>
		Public Shared Function MakeCollection(PortalId As Integer, CollectionId As Integer, Title As String, ByVal User As Security.DMXUser, BypassSecurity As Boolean) As Integer
			Dim Permissions As EntryPermissionCollection = Nothing
			Permissions = EntryPermissionController.GetDefaultEntryChildPermissions(PortalId, CollectionId, "Collection")

			Return MakeCollection(PortalId, CollectionId, Title, User, BypassSecurity, Permissions)
		End Function
		''' <summary>
		''' Creates a collection row, which has no stored binary, so Entry is "". Returns its new
		''' ID, or -1 when the parent cannot be resolved. A parent ID of 0 resolves to the synthetic
		''' root. Approval follows the parent's APPROVE key, and the collection is indexed and
		''' logged as "Add".
		''' </summary>
		Public Shared Function MakeCollection(PortalId As Integer, CollectionId As Integer, Title As String, ByVal User As Security.DMXUser, BypassSecurity As Boolean, Permissions As EntryPermissionCollection) As Integer

			If Not BypassSecurity AndAlso Not (EntryPermissionController.HasEntryPermission(PortalId, CollectionId, Security.DefaultPermissionTypes.ADD, User.UserID) Or User.IsSuperUser) Then
				Throw New DotNetNuke.Services.Exceptions.SecurityException("Cannot add to collection.")
			End If

			Dim Action As String = "Add"

			Dim thePortal As New PortalController
			Dim ThisPortal As PortalInfo = thePortal.GetPortal(PortalId)
			Dim DefaultLanguage As String = ThisPortal.DefaultLanguage

			Dim Collection As EntryInfo, CurrentEntry As EntryInfo

			If User Is Nothing Then
				Dim TmpUser As UserInfo = UserController.GetUserById(PortalId, ThisPortal.AdministratorId)
				User = New Security.DMXUser(TmpUser)
			End If

			Dim Portal As New Common.Settings.PortalSettings(PortalId)

			Collection = GetEntry(PortalId, CollectionId)
			If CollectionId = 0 Then
				Collection = GetRootEntry(PortalId)
			Else
				Collection = GetEntry(PortalId, CollectionId)
			End If

			If Collection Is Nothing Then
				Return -1
			Else

				CurrentEntry = New EntryInfo

				With CurrentEntry
					.Author = User.DisplayName
					.CollectionId = CollectionId
					.Deleted = False
					.Entry = ""
					.EntryType = "Collection"
					.Created = Now
					.IsApproved = Not (Collection.Permissions.ContainsPermissionKey(Security.DefaultPermissionTypes.APPROVE))
					.LockedBy = -1
					.LockedUntil = Now
					.Owner = User.UserID
					.Permissions = Permissions
					.PortalId = PortalId
					.Title = Title
					.Version = 1
				End With
				AddEntry(CurrentEntry)
				SearchProvider.Instance(PortalId).AddDocument(CurrentEntry)

				LoggingController.Log(PortalId, CurrentEntry.EntryId, User.UserID, Action)

				Return CurrentEntry.EntryId
			End If
		End Function

		''' <summary>
		''' Renames directly in the data layer, with no permission checks, lock checks, log line or
		''' search update.
		''' </summary>
		Public Shared Sub RenameEntry(PortalId As Integer, EntryId As Integer, Locale As String, Newname As String)
			DataProvider.Instance().RenameEntry(PortalId, EntryId, Locale, Newname)
		End Sub

#End Region

#End Region

#Region " Retrieving Entries "

		''' <summary>
		''' Uses the current thread culture.
		''' </summary>
		Public Shared Function GetApprovedEntry(PortalId As Integer, LastVersionId As Integer) As EntryInfo
			Return GetApprovedEntry(PortalId, LastVersionId, Threading.Thread.CurrentThread.CurrentCulture.Name)
		End Function
		Public Shared Function GetApprovedEntry(PortalId As Integer, LastVersionId As Integer, Locale As String) As EntryInfo
			Using dr As IDataReader = DataProvider.Instance().GetApprovedEntry(LastVersionId, PortalId, Locale)
				' FillEntryInfo reads the first row itself and returns Nothing when there is none.
				Return FillEntryInfo(dr)
			End Using
		End Function
		Public Shared Function GetPublishedAndApprovedEntry(PortalId As Integer, LastVersionId As Integer) As EntryInfo
			Return GetPublishedAndApprovedEntry(PortalId, LastVersionId, Threading.Thread.CurrentThread.CurrentCulture.Name)
		End Function
		Public Shared Function GetPublishedAndApprovedEntry(PortalId As Integer, LastVersionId As Integer, Locale As String) As EntryInfo
			Using dr As IDataReader = DataProvider.Instance().GetPublishedAndApprovedEntry(LastVersionId, PortalId, Locale)
				Return FillEntryInfo(dr)
			End Using
		End Function
		''' <summary>
		''' Uses the current thread culture and loads permissions and attributes.
		''' </summary>
		Public Shared Function GetEntry(PortalId As Integer, EntryId As Integer) As EntryInfo
			Return GetEntry(PortalId, EntryId, Threading.Thread.CurrentThread.CurrentCulture.Name)
		End Function

		''' <summary>
		''' Gets the first Entry with the specified filename within the collection. Uses invariant
		''' comparison on filename, so should be useful to non-English languages.
		''' </summary>
		''' <param name="PortalId"></param>
		''' <param name="UserId"></param>
		''' <param name="originalFilename"></param>
		''' <param name="Locale"></param>
		''' <param name="IncludePermissions"></param>
		''' <param name="IncludeAttributes"></param>
		''' <returns></returns>
		Public Shared Function GetEntryByOriginalFilename(PortalId As Integer, UserId As Integer, CollectionId As Integer, originalFilename As String, Locale As String, IncludePermissions As Boolean, IncludeAttributes As Boolean) As EntryInfo

			' Returns the first match only, or Nothing; the reader was already advanced, so
			' FillEntryInfo must not read again.
			Using dr As IDataReader = DataProvider.Instance().GetEntryByFilename(PortalId, UserId, CollectionId, originalFilename, Locale)

				If dr.Read Then
					Return FillEntryInfo(dr, IncludePermissions, IncludeAttributes, False, False)
				End If
			End Using

			Return Nothing

		End Function

		''' <summary>
		''' Returns every match; firstMatch is set only when there is at least one, otherwise the
		''' caller's value is left as it was.
		''' </summary>
		Public Shared Function GetEntriesByFilenameInCollection(ByVal PortalID As Integer, ByVal CollectionId As Integer, ByVal Filename As String, ByRef firstMatch As EntryInfo) As List(Of EntryInfo)
			Dim list As New List(Of EntryInfo)

			Using dr As IDataReader = DataProvider.Instance().GetEntriesByFilenameInCollection(PortalID, CollectionId, Filename)
				While dr.Read
					list.Add(FillEntryInfo(dr, False, False, False, False))
				End While
			End Using

			If list.Count > 0 Then firstMatch = list(0)
			Return list

		End Function
		Public Shared Function GetEntryByTitle(PortalId As Integer, Title As String, Locale As String) As EntryInfo
			Using dr As IDataReader = DataProvider.Instance().GetEntryByTitle(PortalId, Title, Locale)
				Return FillEntryInfo(dr)
			End Using
		End Function
		Public Shared Function GetEntry(PortalId As Integer, EntryId As Integer, Locale As String) As EntryInfo
			Return GetEntry(PortalId, EntryId, Locale, True, True)
		End Function

		''' <summary>
		''' An ID of 0 returns the synthetic root. Any other ID is read from the database and
		''' returned only when it belongs to PortalId, so an entry from another portal comes back as
		''' Nothing, the same as a missing one.
		''' </summary>
		Public Shared Function GetEntry(PortalId As Integer, EntryId As Integer, Locale As String, IncludePermissions As Boolean, IncludeAttributes As Boolean) As EntryInfo
			Dim returnValue As EntryInfo
			If EntryId = 0 Then
				'Return root entry
				returnValue = GetRootEntry(PortalId)
			Else
				Dim TmpEntry As EntryInfo
				Using dr As IDataReader = DataProvider.Instance().GetEntry(EntryId, Locale)
					TmpEntry = FillEntryInfo(dr, IncludePermissions, IncludeAttributes, CheckForOpenDataReader:=True, CloseReader:=True)
				End Using
				If TmpEntry IsNot Nothing AndAlso TmpEntry.PortalId = PortalId Then
					returnValue = TmpEntry
				Else
					returnValue = Nothing
				End If
			End If

			Return returnValue
		End Function

		''' <summary>
		''' Gets an entry through a virtual path (as in DMX_DAV)
		''' </summary>
		''' <param name="PortalId"></param>
		''' <param name="UserId"></param>
		''' <param name="Path">The relative path after the dmxdav.axd (i.e. /library/Images/file.gif)</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function GetEntryByDavPath(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal Path As String) As EntryInfo

			'Decoding path entity and removing daxd
			Path = HttpContext.Current.Server.UrlDecode(Path)
			' Mid is 1-based and IndexOf is 0-based, so adding 1 starts the text exactly at
			' "dmxdav.axd". Example: "/portal/dmxdav.axd/library/file.gif" gives IndexOf 8 and Mid
			' from 9, which is "dmxdav.axd/library/file.gif".
			Path = Mid(Path, Path.ToLower.IndexOf("dmxdav.axd") + 1)

			' Example: the parts are "dmxdav.axd", "library", "file.gif". The middle parts are
			' collection titles walked from the root (ID 0), and the last part names the entry.
			Dim Parts() As String = Path.Trim("/"c).Split("/"c)
			Dim CurrentId As Integer = 0

			' At least one segment after "dmxdav.axd" is required.
			If Parts.Length < 2 OrElse String.Compare(Parts(0), "dmxdav.axd", True) <> 0 Then
				Return Nothing
			Else

				'Iterating through the parts
				'ParentId is checked all the way back to the root collection 

				For ParentId As Integer = 1 To Parts.Length - 2
					' Each step must find a child with that exact title under the current
					' collection, or the whole lookup returns Nothing.
					Using dr As IDataReader = DataProvider.Instance.GetEntryByTitleInCollection(PortalId, UserId, CurrentId, Parts(ParentId), "")
						'Loading next part
						If dr Is Nothing OrElse Not dr.Read Then
							Return Nothing
						Else

							CurrentId = CInt(dr("EntryId"))

						End If
					End Using
				Next

				'Checking if last part is a file with the correct extension
				Dim TmpFilename As String = Parts(Parts.Length - 1)
				Dim Found As Boolean = False


				' First attempt: the last segment matched as a full title.
				Using dr As IDataReader = DataProvider.Instance.GetEntryByTitleInCollection(PortalId, UserId, CurrentId, TmpFilename, "")
					If dr IsNot Nothing Then
						If dr.Read Then
							CurrentId = CInt(dr("EntryId"))
							Found = True
						End If
					End If
				End Using
				' Fallback: matches the title without the extension, keeping the first row whose
				' original file name ends with that extension. Example: "file.gif" matches the
				' title "file" with original name "Photo.GIF", since both sides are lowercased.
				If Not Found Then
					Dim TmpExt As String = IO.Path.GetExtension(TmpFilename).ToLower


					TmpFilename = IO.Path.GetFileNameWithoutExtension(TmpFilename)
					Using dr As IDataReader = DataProvider.Instance.GetEntryByTitleInCollection(PortalId, UserId, CurrentId, TmpFilename, "")
						While dr.Read
							If GetAString(dr("OriginalFilename")).ToLower.EndsWith(TmpExt) Then
								CurrentId = CInt(dr("EntryId"))
								Found = True
								Exit While
							End If

						End While
					End Using

				End If

				If Not Found Then
					Return Nothing
				Else

					' The final entry is reloaded with permissions and attributes through
					' GetEntry, which also enforces the portal match.
					Return GetEntry(PortalId, CurrentId, "", True, True)

				End If
			End If

		End Function

		''' <summary>
		''' Finds the entry holding a given lock key, or Nothing.
		''' </summary>
		Public Shared Function GetEntryByLockKey(ByVal PortalId As Integer, ByVal LockKey As Guid, ByVal Locale As String, ByVal IncludePermissions As Boolean, ByVal IncludeAttributes As Boolean) As EntryInfo
			Using dr As IDataReader = DataProvider.Instance.GetEntryByLockKey(PortalId, LockKey, Locale)
				Return FillEntryInfo(dr, IncludePermissions, IncludeAttributes, True, True)
			End Using
		End Function

		''' <summary>
		''' Paging is done by the data layer; each row loads permissions and attributes with
		''' separate queries.
		''' </summary>
		Public Shared Function GetEntriesByPortal(ByVal PortalID As Integer, ByVal IncludeDeleted As Boolean, ByVal PageSize As Integer, ByVal StartRecord As Integer) As List(Of EntryInfo)
			Dim list As New List(Of EntryInfo)

			Using dr As IDataReader = DataProvider.Instance().GetEntriesByPortal(PortalID, IncludeDeleted, Threading.Thread.CurrentThread.CurrentCulture.Name, PageSize, StartRecord)
				While dr.Read
					list.Add(FillEntryInfo(dr, True, True, False, False))
				End While
			End Using

			Return list

		End Function

		Public Shared Function GetEntriesByPortal(ByVal PortalID As Integer, ByVal IncludeDeleted As Boolean) As List(Of EntryInfo)
			Dim list As New List(Of EntryInfo)

			Using dr As IDataReader = DataProvider.Instance().GetEntriesByPortal(PortalID, IncludeDeleted, Threading.Thread.CurrentThread.CurrentCulture.Name)
				While dr.Read
					list.Add(FillEntryInfo(dr, True, True, False, False))
				End While
			End Using

			Return list

		End Function
		Public Shared Function GetEntriesByPortal(ByVal PortalID As Integer, ByVal IncludeDeleted As Boolean, Locale As String) As List(Of EntryInfo)
			Dim list As New List(Of EntryInfo)

			Using dr As IDataReader = DataProvider.Instance().GetEntriesByPortal(PortalID, IncludeDeleted, Locale)
				While dr.Read
					list.Add(FillEntryInfo(dr, True, True, False, False))
				End While
			End Using

			Return list

		End Function
		''' <summary>
		''' Lists a version chain without a user filter, loading permissions and attributes for
		''' every row.
		''' </summary>
		Public Shared Function GetVersionList(PortalId As Integer, LastVersionId As Integer, Locale As String) As List(Of EntryInfo)
			Dim list As New List(Of EntryInfo)
			Using dr As IDataReader = DataProvider.Instance().GetVersionList(PortalId, LastVersionId, -1, Locale, False, False)
				While dr.Read
					list.Add(FillEntryInfo(dr, True, True, False, False))
				End While
			End Using
			Return list
		End Function

		Public Shared Function GetVersionList(PortalId As Integer, LastVersionId As Integer, UserId As Integer, Locale As String) As List(Of EntryInfo)
			Return GetVersionList(PortalId, LastVersionId, UserId, Locale, False, False)
		End Function

		Public Shared Function GetVersionList(PortalId As Integer, LastVersionId As Integer, UserId As Integer, Locale As String, IncludePermissions As Boolean, IncludeAttributes As Boolean) As List(Of EntryInfo)
			Return GetVersionList(PortalId, LastVersionId, UserId, Locale, IncludePermissions, IncludeAttributes, 0, -1, -1)
		End Function
		''' <summary>
		''' Paging is applied on the client over 1-based row positions, with EndRecord -1 meaning no
		''' upper bound, while TotalCount counts every row. Example: StartRecord 11 and EndRecord 20
		''' over 35 rows return rows 11 to 20, with TotalCount 35. The defaults 0 and -1 return
		''' everything.
		''' </summary>
		Public Shared Function GetVersionList(PortalId As Integer, LastVersionId As Integer, UserId As Integer, Locale As String, IncludePermissions As Boolean, IncludeAttributes As Boolean, ByRef TotalCount As Integer, StartRecord As Integer,
											  EndRecord As Integer) As List(Of EntryInfo)
			TotalCount = 0
			Dim list As New List(Of EntryInfo)
			Using dr As IDataReader = DataProvider.Instance().GetVersionList(PortalId, LastVersionId, UserId, Locale, True, True)
				While dr.Read
					TotalCount += 1
					If TotalCount >= StartRecord And (TotalCount <= EndRecord Or EndRecord = -1) Then
						list.Add(FillEntryInfo(dr, IncludePermissions, IncludeAttributes, False, False))
					End If
				End While
			End Using
			Return list
		End Function
		Public Shared Function GetSubCollections(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal Locale As String) As List(Of EntryInfo)
			Return GetSubCollections(PortalId, CollectionId, UserId, UserIsAdmin, Locale, True, True)
		End Function

		''' <summary>
		''' Direct children that are collections, as filtered by the data layer for this user and
		''' admin flag.
		''' </summary>
		Public Shared Function GetSubCollections(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal UserId As Integer, ByVal UserIsAdmin As Boolean, ByVal Locale As String, ByVal IncludePermissions As Boolean, ByVal IncludeAttributes As Boolean) As List(Of EntryInfo)
			Dim list As New List(Of EntryInfo)
			Using dr As IDataReader = DataProvider.Instance().GetSubCollections(PortalId, CollectionId, UserId, UserIsAdmin, Locale)
				While dr.Read
					list.Add(FillEntryInfo(dr, IncludePermissions, IncludeAttributes, False, False))
				End While
			End Using
			Return list
		End Function
		''' <summary>
		''' Builds a flat, depth-first DataTable of every collection: a root row with ID 0, level 0
		''' and a localized name, then each subtree. IndentedTitle prefixes the title with
		''' IndentString repeated once per level.
		''' </summary>
		Public Shared Function GetStructuredCollectionList(ByVal PortalId As Integer, ByVal Locale As String, ByVal IndentString As Char) As DataTable
			Dim dt As New DataTable
			With dt
				.Columns.Add(New DataColumn("EntryId", GetType(Integer)))
				.Columns.Add(New DataColumn("Level", GetType(Integer)))
				.Columns.Add(New DataColumn("CollectionId", GetType(Integer)))
				.Columns.Add(New DataColumn("Title", GetType(String)))
				.Columns.Add(New DataColumn("IndentedTitle", GetType(String)))

			End With
			Dim dr As DataRow = dt.NewRow
			With dr
				.Item("EntryId") = 0
				.Item("Level") = 0
				.Item("CollectionId") = -1
				.Item("Title") = Localization.GetString("DMXRoot", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
				.Item("IndentedTitle") = .Item("Title")

			End With

			dt.Rows.Add(dr)
			AddCollectionsToList(dt, 1, PortalId, 0, Locale, IndentString)
			Return dt
		End Function
		''' <summary>
		''' Recurses while its own reader is still open, so one reader per depth level is open at a
		''' time. It passes user -1 with the admin flag set, so the listing is not limited to one
		''' user. Example: IndentString "-" at level 2 turns "Invoices" into "--Invoices".
		''' </summary>
		Private Shared Sub AddCollectionsToList(ByRef list As DataTable, ByVal level As Integer, ByVal PortalId As Integer, collectionid As Integer, ByVal Locale As String, ByVal IndentString As Char)
			'Notice that the title is not localized. That's because the titles get localized when they get retrieved from the database
			Using dr As IDataReader = DataProvider.Instance().GetSubCollections(PortalId, collectionid, -1, True, Locale)
				While dr.Read
					Dim nr As DataRow = list.NewRow
					With nr
						.Item("EntryId") = CInt(dr("EntryId"))
						.Item("Level") = level
						.Item("CollectionId") = collectionid
						.Item("Title") = GetAString(dr("Title"))
						.Item("IndentedTitle") = New String(IndentString, level) & .Item("Title")
					End With
					list.Rows.Add(nr)
					AddCollectionsToList(list, level + 1, PortalId, CInt(dr("EntryId")), Locale, IndentString)
				End While
			End Using
		End Sub

		Public Shared Function GetCollectionContents(PortalId As Integer, CollectionId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String) As List(Of EntryInfo)
			Return GetCollectionContents(PortalId, CollectionId, UserId, UserIsAdmin, Locale, True, True, False, False, "")
		End Function
		Public Shared Function GetCollectionContents(PortalId As Integer, CollectionId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String, IncludePermissions As Boolean, IncludeAttributes As Boolean, IncludeDeleted As Boolean,
													 IncludeHidden As Boolean) As List(Of EntryInfo)
			Return GetCollectionContents(PortalId, CollectionId, UserId, UserIsAdmin, Locale, IncludePermissions, IncludeAttributes, IncludeDeleted, IncludeHidden, "")
		End Function
		Public Shared Function GetCollectionContents(PortalId As Integer, CollectionId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String, IncludePermissions As Boolean, IncludeAttributes As Boolean, IncludeDeleted As Boolean,
													 IncludeHidden As Boolean, Sort As String) As List(Of EntryInfo)
			Return GetCollectionContents(PortalId, CollectionId, UserId, UserIsAdmin, Locale, IncludePermissions, IncludeAttributes, IncludeDeleted, IncludeHidden, Sort, 0, -1, -1)
		End Function
		''' <summary>
		''' Paging works as in GetVersionList: positions from StartRecord to EndRecord inclusive,
		''' with -1 as open-ended, and TotalCount counting all rows.
		''' </summary>
		Public Shared Function GetCollectionContents(PortalId As Integer, CollectionId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String, IncludePermissions As Boolean, IncludeAttributes As Boolean, IncludeDeleted As Boolean, IncludeHidden As Boolean, Sort As String,
													 ByRef TotalCount As Integer, StartRecord As Integer, EndRecord As Integer) As List(Of EntryInfo)
			TotalCount = 0
			Dim list As New List(Of EntryInfo)

			Using dr As IDataReader = DataProvider.Instance().GetCollectionContents(PortalId, CollectionId, UserId, UserIsAdmin, Locale, IncludeDeleted, IncludeHidden, Sort)
				While dr.Read
					TotalCount += 1
					If TotalCount >= StartRecord And (TotalCount <= EndRecord Or EndRecord = -1) Then
						list.Add(FillEntryInfo(dr, IncludePermissions, IncludeAttributes, False, False))
					End If
				End While
			End Using
			Return list
		End Function
		''' <summary>
		''' Paged the same way; attributes are loaded but permissions are not.
		''' </summary>
		Public Shared Function GetDeletedEntriesByPortal(ByVal PortalId As Integer, ByVal Locale As String, ByRef TotalCount As Integer, StartRecord As Integer, EndRecord As Integer) As List(Of EntryInfo)
			TotalCount = 0
			Dim list As New List(Of EntryInfo)

			Using dr As IDataReader = DataProvider.Instance().GetDeletedEntriesByPortal(PortalId, Locale)
				While dr.Read
					TotalCount += 1
					If TotalCount >= StartRecord And (TotalCount <= EndRecord Or EndRecord = -1) Then
						list.Add(FillEntryInfo(dr, False, True, False, False))
					End If
				End While
			End Using
			Return list
		End Function
		''' <summary>
		''' Uses the current culture; the DataTable feeds the recycle bin grid.
		''' </summary>
		Public Shared Function GetDeletedEntriesByPortal(ByRef PortalId As Integer) As DataTable

			Return DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetDeletedEntriesByPortal(PortalId, Threading.Thread.CurrentThread.CurrentCulture.Name))

		End Function
		''' <summary>
		''' Untyped DataTable of a collection's contents for grid and tree use, in the current
		''' culture.
		''' </summary>
		Public Shared Function GetCollectionContents(ByRef Portal As PortalSettings, ByRef User As Security.DMXUser, UserIsAdmin As Boolean, EntryId As Integer, IncludeDeleted As Boolean) As DataTable
			Return DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetCollectionContents(Portal.PortalId, EntryId, User.UserID, UserIsAdmin, Threading.Thread.CurrentThread.CurrentCulture.Name, IncludeDeleted))

		End Function

		Public Shared Function GetCategoryContents(ByRef Portal As PortalSettings, ByRef User As Security.DMXUser, CategoryId As Integer) As DataTable
			Return GetCategoryContents(Portal, User, CategoryId, -1)
		End Function

		Public Shared Function GetCategoryContents(ByRef Portal As PortalSettings, ByRef User As Security.DMXUser, CategoryId As Integer, CollectionId As Integer) As DataTable

			Return DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetCategoryContents(Portal.PortalId, CategoryId, User.UserID, User.IsSuperUser, Threading.Thread.CurrentThread.CurrentCulture.Name, User.IsSuperUser, "", CollectionId))
		End Function
		Public Shared Function GetCategoryContents(PortalId As Integer, CategoryId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String) As List(Of EntryInfo)
			Return GetCategoryContents(PortalId, CategoryId, UserId, UserIsAdmin, Locale, True, True, False, "")
		End Function
		Public Shared Function GetCategoryContents(PortalId As Integer, CategoryId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String, IncludePermissions As Boolean, IncludeAttributes As Boolean,
												   IncludeDeleted As Boolean) As List(Of EntryInfo)
			Return GetCategoryContents(PortalId, CategoryId, UserId, UserIsAdmin, Locale, IncludePermissions, IncludeAttributes, IncludeDeleted, "")
		End Function
		Public Shared Function GetCategoryContents(PortalId As Integer, CategoryId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String, IncludePermissions As Boolean, IncludeAttributes As Boolean,
												   IncludeDeleted As Boolean, Sort As String) As List(Of EntryInfo)
			Return GetCategoryContents(PortalId, CategoryId, UserId, UserIsAdmin, Locale, IncludePermissions, IncludeAttributes, IncludeDeleted, Sort, 0, -1, -1)
		End Function

		''' <summary>
		''' Paged by position like GetCollectionContents, with TotalCount counting all rows.
		''' </summary>
		Public Shared Function GetCategoryContents(PortalId As Integer, CategoryId As Integer, UserId As Integer, UserIsAdmin As Boolean, Locale As String, IncludePermissions As Boolean, IncludeAttributes As Boolean, IncludeDeleted As Boolean,
												   Sort As String, ByRef TotalCount As Integer, StartRecord As Integer, EndRecord As Integer) As List(Of EntryInfo)
			TotalCount = 0
			Dim list As New List(Of EntryInfo)

			Using dr As IDataReader = DataProvider.Instance().GetCategoryContents(PortalId, CategoryId, UserId, UserIsAdmin, Locale, IncludeDeleted, Sort)
				While dr.Read
					TotalCount += 1
					If TotalCount >= StartRecord And (TotalCount <= EndRecord Or EndRecord = -1) Then
						list.Add(FillEntryInfo(dr, IncludePermissions, IncludeAttributes, False, False))
					End If

				End While
			End Using
			Return list
		End Function
		''' <summary>
		''' Builds the root collection in memory; it is never read from the database. It has ID 0,
		''' an admin owner, the root folder name, and permissions derived from the portal's
		''' administrator role. Created is set to Now on every call.
		''' </summary>
		Public Shared Function GetRootEntry(ByVal PortalId As Integer) As EntryInfo

			Dim objPortalController As New PortalController
			Dim objPortal As PortalInfo = objPortalController.GetPortal(PortalId)
			Dim NewEntry As New EntryInfo
			With NewEntry
				.PortalId = PortalId
				.CollectionId = -1
				.IsApproved = True
				.EntryId = 0
				.EntryType = "Collection"
				.Owner = objPortal.AdministratorId
				.Version = 1
				.Created = Now
				.LastVersionId = 0
				.Permissions = EntryPermissionController.GetRootCollectionPermissions(PortalId, objPortal.AdministratorRoleId)
				.Title = Common.Globals.RootFoldername
			End With
			Return NewEntry
		End Function

		Public Shared Function FindEntry(ByVal PortalId As Integer, ByVal Searchtext As String, ByVal Locale As String) As EntryInfo
			Using dr As IDataReader = DataProvider.Instance.FindEntry(PortalId, Searchtext, Locale)
				Return FillEntryInfo(dr)
			End Using
		End Function

		Public Shared Function GetEntryTitle(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal Locale As String) As String
			Return DataProvider.Instance.GetEntryTitle(PortalId, EntryId, Locale)
		End Function

		''' <summary>
		''' Crumbs load attributes but not permissions.
		''' </summary>
		Public Shared Function GetBreadCrumbs(ByVal RootId As Integer, ByVal EntryId As Integer, Locale As String) As List(Of EntryInfo)
			Dim crumbs As New List(Of EntryInfo)
			Using dr As IDataReader = DataProvider.Instance.GetBreadCrumbs(RootId, EntryId, Locale)
				While dr.Read()
					crumbs.Add(FillEntryInfo(dr, False, True, False, False))
				End While
			End Using
			Return crumbs
		End Function
		''' <summary>
		''' Maps names to entries in a collection, ignoring case: collections are keyed by title and
		''' files by original file name, and other types or empty names are skipped. On duplicates
		''' the first row wins. Example: "Report.pdf" and "REPORT.PDF" keep only the first.
		''' </summary>
		Public Shared Function GetKeyedCollectionContents(PortalId As Integer, CollectionId As Integer) As Dictionary(Of String, EntryInfo)
			Dim oReturn As New Dictionary(Of String, EntryInfo)(StringComparer.InvariantCultureIgnoreCase)

			Using dr As IDataReader = DataProvider.Instance().GetCollectionContents(PortalId, CollectionId, -1, True, "", True)

				If dr IsNot Nothing Then
					While dr.Read()

						Dim TmpString As String = ""
						Dim EntryType As String = CStr(dr("EntryType"))

						If EntryType.StartsWith("Collection") Then

							TmpString = GetAString(dr("Title"))
						ElseIf EntryType.StartsWith("File") Then

							TmpString = GetAString(dr("OriginalFilename"))


						End If

						If Not String.IsNullOrEmpty(TmpString) AndAlso Not oReturn.ContainsKey(TmpString) Then
							oReturn.Add(TmpString, FillEntryInfo(dr, False, False, False, False))
						End If
					End While
				End If
			End Using


			Return oReturn

		End Function

#End Region

#Region " XML "

		''' <summary>
		''' Retrievs the entry list as HTML with custom tags in a single level format
		''' </summary>
		''' <param name="EntryId">The entry to be converted to Xml</param>
		''' <param name="PortalId">The portal</param>
		''' <param name="IncludeFullPath">Include Full Path</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function GetEntryXml(ByVal EntryId As Integer, ByVal PortalId As Integer, ByVal IncludeFullPath As Boolean) As String
			Return GetEntryXml(EntryId, PortalId, IncludeFullPath, -2, Threading.Thread.CurrentThread.CurrentCulture.Name)
		End Function
		''' <summary>
		''' Retrievs the entry list as HTML with custom tags in a single level format
		''' </summary>
		''' <param name="EntryId">The entry to be converted to Xml</param>
		''' <param name="PortalId">The portal</param>
		''' <param name="IncludeFullPath">Include Full Path</param>
		''' <param name="UserId">Current User to browse for permissions. Default is -2 (No permissins checking). Use -1 to browse as unregistered. </param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function GetEntryXml(ByVal EntryId As Integer, ByVal PortalId As Integer, ByVal IncludeFullPath As Boolean, ByVal UserId As Integer) As String
			Return GetEntryXml(EntryId, PortalId, IncludeFullPath, UserId, Threading.Thread.CurrentThread.CurrentCulture.Name)
		End Function
		''' <summary>
		''' Retrievs the entry list as HTML with custom tags in a single level format
		''' </summary>
		''' <param name="EntryId">The entry to be converted to Xml</param>
		''' <param name="PortalId">The portal</param>
		''' <param name="IncludeFullPath">Include Full Path</param>
		''' <param name="UserId">Current User to browse for permissions. Default is -2 (No permissins checking). Use -1 to browse as unregistered. </param>
		''' <param name="Locale">Locale</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function GetEntryXml(ByVal EntryId As Integer, ByVal PortalId As Integer, ByVal IncludeFullPath As Boolean, ByVal UserId As Integer, ByVal Locale As String) As String
			Return DataProvider.Instance().GetEntryListAsXml(EntryId.ToString, PortalId, UserId, Locale, IncludeFullPath)
		End Function
		''' <summary>
		''' Retrievs the entry list as HTML with custom tags in a single level format
		''' </summary>
		''' <param name="EntryList">The entry list to be converted, a comma or semicolon separated list.</param>
		''' <param name="PortalId">The portal</param>
		''' <param name="IncludeFullPath">Include Full Path</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function GetEntryListXml(ByVal EntryList As String, ByVal PortalId As Integer, ByVal IncludeFullPath As Boolean) As String
			Return GetEntryListXml(EntryList, PortalId, IncludeFullPath, -2, Threading.Thread.CurrentThread.CurrentCulture.Name)
		End Function
		''' <summary>
		''' Retrievs the entry list as HTML with custom tags in a single level format
		''' </summary>
		''' <param name="EntryList">The entry list to be converted, a comma or semicolon separated list.</param>
		''' <param name="PortalId">The portal</param>
		''' <param name="IncludeFullPath">Include Full Path</param>
		''' <param name="UserId">Current User to browse for permissions. Default is -2 (No permissins checking). Use -1 to browse as unregistered. </param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function GetEntryListXml(ByVal EntryList As String, ByVal PortalId As Integer, ByVal IncludeFullPath As Boolean, ByVal UserId As Integer) As String
			Return GetEntryListXml(EntryList, PortalId, IncludeFullPath, UserId, Threading.Thread.CurrentThread.CurrentCulture.Name)
		End Function
		''' <summary>
		''' Retrievs the entry list as HTML with custom tags in a single level format
		''' </summary>
		''' <param name="EntryList">The entry list to be converted, a comma or semicolon separated list.</param>
		''' <param name="PortalId">The portal</param>
		''' <param name="IncludeFullPath">Include Full Path</param>
		''' <param name="UserId">Current User to browse for permissions. Default is -2 (No permissins checking). Use -1 to browse as unregistered. </param>
		''' <param name="Locale">Locale</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function GetEntryListXml(ByVal EntryList As String, ByVal PortalId As Integer, ByVal IncludeFullPath As Boolean, ByVal UserId As Integer, ByVal Locale As String) As String
			' Normalizes the list for the data layer. Example: "ent3,ent9" becomes "3;9".
			If EntryList.IndexOf(",") > -1 Then
				EntryList = EntryList.Replace(",", ";")
			End If
			If EntryList.IndexOf("ent") > -1 Then
				EntryList = EntryList.Replace("ent", "")
			End If
			Return DataProvider.Instance().GetEntryListAsXml(EntryList, PortalId, UserId, Locale, IncludeFullPath)
		End Function

		''' <summary>
		''' Wraps the first column of each row in a Permission element. Example: rows X and Y give
		''' "&lt;UserPermissions&gt;&lt;Permission&gt;X&lt;/Permission&gt;&lt;Permission&gt;Y&lt;/Permission&gt;&lt;/UserPermissions&gt;";
		''' the values are appended as they are.
		''' </summary>
		Public Shared Function GetUserPermissionsAsXml(ByVal EntryId As Integer, ByVal PortalId As Integer, ByVal UserId As Integer) As String
			Dim oReturn As New StringBuilder
			oReturn.Append("<UserPermissions>")
			Using dr As IDataReader = DataProvider.Instance.GetUserPermissions(EntryId, PortalId, UserId)
				While dr.Read
					oReturn.Append("<Permission>" & CStr(dr(0)) & "</Permission>")
				End While
			End Using
			oReturn.Append("</UserPermissions>")
			Return oReturn.ToString()

		End Function
#End Region

#End Region

#Region " Private Shared Methods "

#Region " Loading Records "

		''' <summary>
		''' Single-row read with permissions and attributes; the reader is advanced and closed here.
		''' </summary>
		Private Shared Function FillEntryInfo(ByVal dr As System.Data.IDataReader) As EntryInfo

			Return FillEntryInfo(dr, True, True, True, True)

		End Function
		''' <summary>
		''' Builds one EntryInfo from the current row. With CheckForOpenDataReader, this method
		''' calls Read itself and returns Nothing when there is no row; without it, the caller must
		''' already have positioned the reader. CloseReader closes the reader even when Nothing is
		''' returned. Permissions and attributes each cost a separate query per entry.
		''' </summary>
		Private Shared Function FillEntryInfo(dr As System.Data.IDataReader, IncludePermissions As Boolean, IncludeAttributes As Boolean, CheckForOpenDataReader As Boolean, CloseReader As Boolean) As EntryInfo

			Dim TmpEntry As EntryInfo = New EntryInfo
			Dim epc As New EntryPermissionController
			Dim CanContinue As Boolean = True
			If CheckForOpenDataReader Then
				CanContinue = False
				If dr.Read Then CanContinue = True
			End If
			If CanContinue Then
				TmpEntry.Fill(dr)
				If IncludePermissions AndAlso TmpEntry IsNot Nothing Then TmpEntry.Permissions = EntryPermissionController.GetEntryPermissionsCollection(TmpEntry.PortalId, TmpEntry.EntryId)
				If IncludeAttributes AndAlso TmpEntry IsNot Nothing Then TmpEntry.CustomAttributes = EntryAttributesController.GetEntryAttributesByEntry(TmpEntry.EntryId, Threading.Thread.CurrentThread.CurrentCulture.Name)
			Else
				TmpEntry = Nothing
			End If
			If CloseReader Then dr.Close()
			Return TmpEntry

		End Function

		Private Shared Function FillEntryInfoCollection(ByVal dr As System.Data.IDataReader) As List(Of EntryInfo)
			Return FillEntryInfoCollection(dr, True, True)
		End Function
		Private Shared Function FillEntryInfoCollection(ByVal dr As System.Data.IDataReader, ByVal IncludePermissions As Boolean) As List(Of EntryInfo)
			Return FillEntryInfoCollection(dr, IncludePermissions, True)
		End Function

		''' <summary>
		''' Reads all rows into a list; an exception is logged and the rows read so far are
		''' returned, and the reader is always closed.
		''' </summary>
		Private Shared Function FillEntryInfoCollection(ByVal dr As System.Data.IDataReader, ByVal IncludePermissions As Boolean, ByVal IncludeAttributes As Boolean) As List(Of EntryInfo)

			Dim objEntryCollection As New List(Of EntryInfo)
			Dim objEntry As EntryInfo


			Try
				While dr.Read
					objEntry = FillEntryInfo(dr, IncludePermissions, IncludeAttributes, False, False)
					objEntryCollection.Add(objEntry)
				End While

			Catch ex As Exception

				Exceptions.LogException(ex)

			Finally

				If dr IsNot Nothing Then
					dr.Close()
				End If

			End Try

			Return objEntryCollection

		End Function
		''' <summary>
		''' Keys entries by EntryId; a duplicate ID makes Add throw, which is logged and ends the
		''' read with a partial dictionary.
		''' </summary>
		Private Shared Function FillEntryInfoDictionary(ByVal dr As System.Data.IDataReader) As Dictionary(Of Integer, EntryInfo)

			Dim objEntryCollection As New Dictionary(Of Integer, EntryInfo)
			Dim objEntry As EntryInfo

			Try
				While dr.Read

					objEntry = FillEntryInfo(dr, True, True, False, False)
					objEntryCollection.Add(objEntry.EntryId, objEntry)
				End While

			Catch ex As Exception

				Exceptions.LogException(ex)

			Finally

				If dr IsNot Nothing Then
					dr.Close()
				End If

			End Try

			Return objEntryCollection

		End Function

#End Region

#End Region

#Region " IContentProvider Methods "

		''' <summary>
		''' Grid data for a tree node: "recyclebin" lists the portal's deleted entries, and any
		''' other node ID is parsed after removing "ent". Both are sorted by the module's
		''' DefaultSortOrder. Errors are logged and give Nothing.
		''' </summary>
		Public Function GetGridContents(ByRef Portal As PortalSettings, TabId As Integer, ModuleId As Integer, ByRef ModuleSettings As Common.Settings.ModuleSettings, User As Security.DMXUser, UserIsAdmin As Boolean, NodeId As String) As Object Implements UI.IContentProvider.GetGridContents
			Try
				If NodeId = "recyclebin" Then
					Dim deletedEntries As DataTable = EntriesController.GetDeletedEntriesByPortal(Portal.PortalId)
					Return New DataView(deletedEntries, "", ModuleSettings.DefaultSortOrder, DataViewRowState.CurrentRows)
				Else
					Dim CollectionId As Integer = Integer.Parse(NodeId.Replace("ent", ""))

					Dim TmpData As DataTable = EntriesController.GetCollectionContents(Portal, User, UserIsAdmin, CollectionId, ModuleSettings.ShowDeletedInline)

					Return New DataView(TmpData, "", ModuleSettings.DefaultSortOrder, DataViewRowState.CurrentRows)
				End If
			Catch ex As Exception
				Exceptions.LogException(ex)
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' Builds the top tree nodes: the configured root, when RootId is -1, and the recycle bin
		''' for admins, both only when ShowCollectionsButton is on. A root ID that no longer
		''' resolves falls back to the root folder name.
		''' </summary>
		Public Function GetRootNodes(ByRef Portal As PortalSettings, TabId As Integer, ModuleId As Integer, RootId As Integer, ByRef ModuleSettings As Common.Settings.ModuleSettings, User As Security.DMXUser, UserIsAdmin As Boolean) As List(Of TreeViewNode) Implements UI.IContentProvider.GetRootNodes
			If RootId = -1 Then
				RootId = ModuleSettings.RootId
			End If
			Dim NodeColl As New List(Of TreeViewNode)
			If ModuleSettings.ShowCollectionsButton Then
				Dim RootNode As New TreeViewNode
				With RootNode
					If RootId = 0 Then
						.Text = Common.Globals.RootFoldername
					Else
						Dim TmpEntry As EntryInfo = GetEntry(Portal.PortalId, RootId)
						If TmpEntry IsNot Nothing Then
							.Text = TmpEntry.Title
						Else
							.Text = Common.Globals.RootFoldername
						End If
					End If
					.ImageUrl = "spacer.gif"
					.RowCssClass = "TreeNode dmxicon-16-folder-gif"
					.Expanded = True
					' The "ent" prefix matches the format that GetGridContents and
					' AddContentsToTreeNode strip again.
					.ID = "ent" & RootId.ToString
					.DraggingEnabled = False   'Do not move roots of marketing sites
					If User.IsSuperUser Then
						.DroppingEnabled = True
					Else
						' Dropping onto the root needs ADD there, unless the user is a superuser.
						.DroppingEnabled = EntryPermissionController.HasEntryPermission(Portal.PortalId, RootId, Security.DefaultPermissionTypes.ADD, User.UserID)
					End If
				End With
				NodeColl.Add(RootNode)
				If UserIsAdmin Then
					RootNode = New TreeViewNode
					With RootNode
						.Text = Localization.GetString("RecycleBin", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
						.ImageUrl = "spacer.gif"
						.RowCssClass = "TreeNode dmxicon-16-recyclebin-png"
						.Expanded = True
						.ID = "recyclebin"
						.DraggingEnabled = False   'Do not move Recycle Bin
						.DroppingEnabled = False

					End With
					NodeColl.Add(RootNode)

				End If

			End If
			Return NodeColl

		End Function

		''' <summary>
		''' Adds a node's child collections, sorted by title. Icons containing "/" are image paths
		''' under the app root; other values become CSS icon classes. Dragging needs EDIT and
		''' dropping needs ADD. Nodes on the selected chain are expanded at once by recursion; all
		''' others get a callback URL for lazy loading. Any exception is swallowed, leaving the tree
		''' partly built.
		''' </summary>
		Public Sub AddContentsToTreeNode(ByRef Portal As PortalSettings, TabId As Integer, ModuleId As Integer, ByRef ModuleSettings As Common.Settings.ModuleSettings, User As Security.DMXUser, UserIsAdmin As Boolean, ParentId As String, ByRef parentTree As TreeView, ByRef parentNode As TreeViewNode, ByRef selectedNodeChain As Collections.Hashtable) Implements UI.IContentProvider.AddContentsToTreeNode
			Try
				Dim TmpEntryId As Integer = 0
				' Accepts a plain ID, used by the recursion, or an "ent"-prefixed node ID, from
				' which Mid(…, 4) skips the prefix.
				If IsNumeric(ParentId) Then
					TmpEntryId = Integer.Parse(ParentId)
				Else
					TmpEntryId = Integer.Parse(Mid(ParentId, 4))
				End If

				Dim SubCollections As New DataView(EntriesController.GetCollectionContents(Portal, User, UserIsAdmin, TmpEntryId, False))
				SubCollections.RowFilter = "IsCollection=1"
				SubCollections.Sort = "Title"
				Dim ImageExtension As String = DotNetNuke.Common.Globals.ResolveUrl("~/")

				For Each Collection As DataRowView In SubCollections
					Dim Node As New TreeViewNode
					Node.Text = Collection("Title").ToString
					Dim CollectionIcon As String = Collection("Icon16").ToString
					If CollectionIcon.IndexOf("/") > -1 Then
						Node.ImageUrl = ImageExtension & CollectionIcon
					Else
						Node.ImageUrl = "spacer.gif"
						Node.RowCssClass = "TreeNode dmxicon-16-" & CollectionIcon.ToLower
					End If

					Dim NodeEntryId As Integer = CInt(Collection("EntryId"))
					Node.ID = "ent" & NodeEntryId.ToString

					If User.IsSuperUser Then
						Node.DraggingEnabled = True
						Node.DroppingEnabled = True
					Else
						Node.DraggingEnabled = EntryPermissionController.HasEntryPermission(Portal.PortalId, NodeEntryId, Security.DefaultPermissionTypes.EDIT, User.UserID)
						Node.DroppingEnabled = EntryPermissionController.HasEntryPermission(Portal.PortalId, NodeEntryId, Security.DefaultPermissionTypes.ADD, User.UserID)
					End If

					If parentNode Is Nothing Then
						parentTree.Nodes.Add(Node)
					Else
						parentNode.Nodes.Add(Node)
					End If

					'If the SelectedNodeId is a child of this entry we must get the grand children in order to draw the chain.
					If selectedNodeChain IsNot Nothing AndAlso selectedNodeChain.ContainsValue("ent" & CStr(Collection("EntryId"))) Then

						'This list of nodes will eventually contain the selected node
						AddContentsToTreeNode(Portal, TabId, ModuleId, ModuleSettings, User, UserIsAdmin, CStr(Collection("EntryId")), parentTree, Node, selectedNodeChain)

					Else

						'Only Collections show expand boxes
						Node.ContentCallbackUrl = DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/GetTreeviewContents.aspx") & "?NodeId=ent" & Collection("EntryId").ToString & "&TabId=" & TabId.ToString & "&ModuleId=" & ModuleId.ToString

					End If

				Next

			Catch ex As Exception

			End Try

		End Sub

#End Region

#Region "Obsolete"
		''' <summary>
		''' Forwards to the five-flag UpdateEntry.
		''' </summary>
		<Browsable(False)>
		<Obsolete("Deprecated in 5.2.8. The bypassing of triggers is no longer supported.")>
		Public Shared Sub UpdateEntry(ByVal objEntry As EntryInfo, ByVal IncludeMultiTexts As Boolean, ByVal UpdatePermissions As Boolean, ByVal UpdateAttributes As Boolean,
									  ByVal UpdateCategories As Boolean, BypassTriggers As Boolean)
			UpdateEntry(objEntry, IncludeMultiTexts, UpdatePermissions, UpdateAttributes, UpdateCategories)

		End Sub
		''' <summary>
		''' Forwards to the three-argument HardDeleteEntry.
		''' </summary>
		<Browsable(False)>
		<Obsolete("Deprecated in 5.3.0. Use HardDeleteEntry(PortalId As Integer, EntryId As Integer, User As Security.DMXUser).")>
		Public Shared Sub HardDeleteEntry(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal User As Security.DMXUser, NoNotifications As Boolean)
			HardDeleteEntry(PortalId, EntryId, User)
		End Sub
#End Region


	End Class
End Namespace
