Imports DotNetNuke.Entities.Users
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Subscription

Namespace Admin

    ''' <summary>
    ''' One row of the subscription manager's subscriber grid: the subscriber, the entry the
    ''' subscription is on (the requested entry or a folder above it) and the last visit.
    ''' Key is "entryId-userId" of the subscription, which the grid's delete command parses.
    ''' </summary>
    Public Class SubscriptionMgrInfo

        Public Sub New(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal subscription As SubscriptionInfo)
            Key = subscription.EntryId.ToString & "-" & subscription.UserId.ToString
            LastAccess = subscription.LastAccess
            Dim user As UserInfo = UserController.GetUserById(PortalId, subscription.UserId)
            If user IsNot Nothing Then
                DisplayName = user.DisplayName
                Email = user.Email
            End If
            Dim subscribed As EntryInfo = EntriesController.GetEntry(PortalId, subscription.EntryId)
            If subscribed IsNot Nothing Then Me.Subscribed = subscribed.Title
        End Sub

        Public Property Key As String
        Public Property DisplayName As String = ""
        Public Property Email As String = ""
        Public Property Subscribed As String = ""
        Public Property LastAccess As DateTime

    End Class

End Namespace
