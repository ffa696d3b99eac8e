Imports DotNetNuke.Common.Utilities
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Logging

Namespace Services.Subscription

    ''' <summary>A user's subscription to an entry; LastAccess is when the user last opened it.</summary>
    Public Class SubscriptionInfo
        Implements DotNetNuke.Entities.Modules.IHydratable

        ''' <summary>
        ''' CBO builds instances through this parameterless constructor before calling Fill.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal UserId As Integer, ByVal EntryId As Integer, ByVal LastAccess As DateTime)
            Me.UserId = UserId
            Me.EntryId = EntryId
            Me.LastAccess = LastAccess
        End Sub

        Public Property UserId As Integer = -1
        Public Property EntryId As Integer = -1
        Public Property LastAccess As DateTime = Null.NullDate

        ''' <summary>
        ''' Null.SetNull turns each DBNull column into the DNN null value for the field's type, so
        ''' Convert never sees DBNull and missing fields keep the -1 and Null.NullDate markers.
        ''' </summary>
        Public Sub Fill(ByVal dr As IDataReader) Implements DotNetNuke.Entities.Modules.IHydratable.Fill
            UserId = Convert.ToInt32(Null.SetNull(dr("UserId"), UserId))
            EntryId = Convert.ToInt32(Null.SetNull(dr("EntryId"), EntryId))
            LastAccess = Convert.ToDateTime(Null.SetNull(dr("LastAccess"), LastAccess))
        End Sub

        ''' <summary>
        ''' KeyID is the entry id, not the user id, so where subscriptions are keyed by KeyID, those
        ''' of different users on one entry share a key.
        ''' </summary>
        Public Property KeyID As Integer Implements DotNetNuke.Entities.Modules.IHydratable.KeyID
            Get
                Return EntryId
            End Get
            Set(value As Integer)
                EntryId = value
            End Set
        End Property

    End Class

    Public Class SubscriptionsController

        Public Shared Function GetSubscription(ByVal EntryId As Integer, ByVal UserId As Integer) As SubscriptionInfo
            ' CBO.FillObject yields Nothing when the reader has no row, and IsSubscribed tests for
            ' exactly that.
            Return CBO.FillObject(Of SubscriptionInfo)(DataProvider.Instance().GetSubscription(EntryId, UserId))
        End Function

        Public Shared Function IsSubscribed(ByVal EntryId As Integer, ByVal UserId As Integer) As Boolean
            Return GetSubscription(EntryId, UserId) IsNot Nothing
        End Function

        ''' <summary>The subscriptions that concern the entry, including those on the folders above it.</summary>
        Public Shared Function GetSubscriptionsForEntry(ByVal PortalId As Integer, ByVal EntryId As Integer) As List(Of SubscriptionInfo)
            Return CBO.FillCollection(Of SubscriptionInfo)(DataProvider.Instance().GetSubscriptionsForEntry(EntryId))
        End Function

        Public Shared Sub AddSubscription(ByVal objSubscription As SubscriptionInfo)
            ' The data call takes its arguments as entry, last access, user, which differs from
            ' the constructor's user, entry, last access order.
            DataProvider.Instance().AddSubscription(objSubscription.EntryId, objSubscription.LastAccess, objSubscription.UserId)
        End Sub

        Public Shared Sub DeleteSubscription(ByVal EntryId As Integer, ByVal UserId As Integer)
            DataProvider.Instance().DeleteSubscription(EntryId, UserId)
        End Sub

        Public Shared Sub RemoveOldUserSubscriptions()
            DataProvider.Instance().RemoveOldUserSubscriptions()
        End Sub

        ''' <summary>Subscribes the user to the entry unless already subscribed, and logs it.</summary>
        Public Shared Sub Subscribe(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal UserId As Integer)
            ' Returning early keeps a repeated call from adding a second row or writing a second
            ' log entry.
            If IsSubscribed(EntryId, UserId) Then Exit Sub
            ' LastAccess starts at the server's local time of subscribing.
            AddSubscription(New SubscriptionInfo(UserId, EntryId, Now))
            LoggingController.Log(PortalId, EntryId, UserId, LogTypes.Subscribe)
        End Sub

        Public Shared Sub Unsubscribe(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal UserId As Integer)
            ' Nothing is deleted or logged when no subscription exists.
            If Not IsSubscribed(EntryId, UserId) Then Exit Sub
            DeleteSubscription(EntryId, UserId)
            LoggingController.Log(PortalId, EntryId, UserId, LogTypes.Unsubscribe)
        End Sub

        ''' <summary>
        ''' Subscribes the user to a list of entries such as "12,ent34;56". With CheckPermission
        ''' only entries the user may view are taken.
        ''' </summary>
        Public Shared Sub Subscribe(ByVal PortalId As Integer, ByVal entryList As String, ByVal User As DMXUser, ByVal CheckPermission As Boolean)
            For Each EntryId As Integer In ParseEntryList(entryList)
                ' Doc admins, and calls with CheckPermission False, take every parsed id; a
                ' duplicate id in the list does no harm because the single-entry Subscribe skips
                ' it once subscribed.
                If Not CheckPermission OrElse User.IsDocAdmin OrElse EntryPermissionController.HasEntryPermission(PortalId, EntryId, DefaultPermissionTypes.VIEW, User.UserID) Then
                    Subscribe(PortalId, EntryId, User.UserID)
                End If
            Next
        End Sub

        Public Shared Sub Unsubscribe(ByVal PortalId As Integer, ByVal entryList As String, ByVal User As DMXUser, ByVal CheckPermission As Boolean)
            For Each EntryId As Integer In ParseEntryList(entryList)
                ' The same view check applies when removing, so with CheckPermission True an entry
                ' the user can no longer view stays subscribed.
                If Not CheckPermission OrElse User.IsDocAdmin OrElse EntryPermissionController.HasEntryPermission(PortalId, EntryId, DefaultPermissionTypes.VIEW, User.UserID) Then
                    Unsubscribe(PortalId, EntryId, User.UserID)
                End If
            Next
        End Sub

        ''' <summary>Records that the user opened the entry, if subscribed to it.</summary>
        Public Shared Sub UserAccess(ByVal UserId As Integer, ByVal EntryId As Integer)
            ' Only an existing subscription gets its LastAccess set to now; no row is created for
            ' a user who is not subscribed.
            If IsSubscribed(EntryId, UserId) Then DataProvider.Instance().UpdateSubscription(EntryId, Now, UserId)
        End Sub

        Private Shared Function ParseEntryList(ByVal entryList As String) As List(Of Integer)
            Dim ids As New List(Of Integer)
            ' Commas and semicolons both separate items. For "12,ent34;56" the items are "12",
            ' "ent34" and "56", and Mid cuts the "ent" prefix from the fourth character, giving
            ' 12, 34 and 56.
            For Each item As String In entryList.Replace(",", ";").Split(";"c)
                ' StartsWith is case-sensitive here, so an item like "ENT34" keeps its prefix and
                ' is then dropped by TryParse.
                If item.StartsWith("ent") Then item = Mid(item, 4)
                Dim id As Integer
                ' Empty items from doubled or trailing separators, non-numbers and negative
                ' numbers are skipped without error; duplicates are kept.
                If Integer.TryParse(item, id) AndAlso id > -1 Then ids.Add(id)
            Next
            Return ids
        End Function

    End Class

End Namespace
