Imports Welnovel.DNN.Modules.DMX.Data

Namespace Common.Settings

    ''' <summary>
    ''' Notification settings of one user in one portal, kept in the module's settings table under
    ''' "User{UserId}_" names. EmailInterval is in minutes; -1 means the portal interval applies.
    ''' </summary>
    Public Class UserSettings

        ''' <summary>
        ''' Portal used as the first key of every settings read and write for this user.
        ''' </summary>
        Private ReadOnly _portalId As Integer
        Private ReadOnly _userId As Integer

        Public Sub New(ByVal PortalId As Integer, ByVal UserId As Integer)
            _portalId = PortalId
            _userId = UserId
            Dim value As String = ReadSetting("LastEmail")
            ' ReadSetting returns Nothing when no row exists or the value is a database null, so
            ' LastEmail then keeps its initializer value DateTime.MinValue.
            If value IsNot Nothing Then LastEmail = Globals.DateDeserialize(value)
            value = ReadSetting("EmailInterval")
            ' On text that does not parse, Integer.TryParse writes 0 back into EmailInterval, not
            ' the default -1.
            If value IsNot Nothing Then Integer.TryParse(value, EmailInterval)
        End Sub

        Public Property LastEmail() As DateTime = DateTime.MinValue

        Public Property EmailInterval() As Integer = -1

        Private ReadOnly Property Prefix() As String
            Get
                ' Example: user 42 gives "User42_", so the stored names are "User42_LastEmail" and
                ' "User42_EmailInterval".
                Return "User" & _userId.ToString & "_"
            End Get
        End Property

        Private Function ReadSetting(ByVal name As String) As String
            Using dr As IDataReader = DataProvider.Instance().GetSetting(_portalId, Prefix & name)
                ' Only the first row is read, and the Using block closes the reader on every
                ' return path.
                If dr.Read AndAlso Not IsDBNull(dr("SettingValue")) Then Return Convert.ToString(dr("SettingValue"))
            End Using
            Return Nothing
        End Function

        Public Sub UpdateSettings()
            ' Both values are written on every call, LastEmail in the Globals.DateSerialize form
            ' that the constructor reads back with DateDeserialize.
            DataProvider.Instance().SetSetting(_portalId, Prefix & "LastEmail", Globals.DateSerialize(LastEmail))
            DataProvider.Instance().SetSetting(_portalId, Prefix & "EmailInterval", EmailInterval.ToString)
        End Sub

    End Class

End Namespace
