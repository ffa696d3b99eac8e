Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Data
Imports Xunit

Public Class CoreSettingsTableTests

    Private Const TestPortal As Integer = -7

    ''' <summary>A settings class like the provider settings: prefixed keys of one portal.</summary>
    Private Class ProbeSettings
        Inherits DMXSettingsTable

        Public Count As Integer = 1
        Public Since As DateTime = DateTime.MinValue
        Public Name As String = "none"

        Public Sub New()
            MyBase.New(TestPortal)
            Me.ReadValue(SettingPrefix & "Count", Count)
            Me.ReadValue(SettingPrefix & "Since", Since)
            Me.ReadValue(SettingPrefix & "Name", Name)
        End Sub

        Public Overrides ReadOnly Property SettingPrefix As String
            Get
                Return "CoreProbe_"
            End Get
        End Property

        Public Overrides ReadOnly Property ManagedKeys As String()
            Get
                Return {"Count", "Since", "Name"}
            End Get
        End Property

        Public Overrides Sub UpdateSettings()
            SetSetting("Count", Count.ToString)
            SetSetting("Since", Since.ToString("u"))
            SetSetting("Name", Name)
            SaveSettings()
        End Sub
    End Class

    <Fact>
    Public Sub SavedSettingsReadBackAndOnlyManagedKeysAreLoaded()
        DataProvider.Instance().DeleteSettings(TestPortal)
        DataProvider.Instance().SetSetting(TestPortal, "CoreProbe_Other", "kept out")
        Try
            Dim fresh As New ProbeSettings()
            Assert.Equal(1, fresh.Count)
            Assert.Equal("none", fresh.Name)
            Assert.False(fresh.ContainsKey("CoreProbe_Other"))

            fresh.Count = 42
            fresh.Since = New DateTime(2024, 5, 6, 7, 8, 9)
            fresh.Name = "Reports"
            fresh.UpdateSettings()

            Dim reread As New ProbeSettings()
            Assert.Equal(42, reread.Count)
            Assert.Equal(New DateTime(2024, 5, 6, 7, 8, 9), reread.Since)
            Assert.Equal("Reports", reread.Name)
            Assert.Equal("42", reread("CoreProbe_Count"))
        Finally
            DataProvider.Instance().DeleteSettings(TestPortal)
        End Try
    End Sub

End Class
