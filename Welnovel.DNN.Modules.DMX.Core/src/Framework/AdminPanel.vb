' Base for admin controls that refuses to load unless the current user meets the permission string
' that each subclass supplies.
Namespace Framework

    Public MustInherit Class AdminPanel
        Inherits Welnovel.DNN.Modules.DMX.UI.ModuleBase

        Public MustOverride ReadOnly Property RequiredPermission() As String

        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Checks run in order: super users always pass, and HOST then denies everyone else; god
        ''' mode passes, and ADMIN then denies; AUTHUSER needs a signed-in user (UserID above -1);
        ''' any other string must appear among the user's application permissions.
        ''' </summary>
        Friend ReadOnly Property CanView() As Boolean
            Get
                If User.IsSuperUser Then Return True
                If RequiredPermission = "HOST" Then Return False
                If User.IsInGodMode Then Return True
                If RequiredPermission = "ADMIN" Then Return False
                If RequiredPermission = "AUTHUSER" Then Return User.UserID > -1
                Return User.ApplicationPermissions.Contains(RequiredPermission)
            End Get
        End Property

        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' Runs on Load, so a denied user gets an exception before the page renders.
            If Not CanView Then Throw New Exception("No Access")
        End Sub
    End Class
End Namespace
