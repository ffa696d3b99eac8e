Imports DotNetNuke.Common.Utilities
Imports Welnovel.DNN.Modules.DMX.Data

Namespace Common.Settings

    ''' <summary>
    ''' Installation-wide facts: the version of this assembly and the key that identifies this
    ''' installation. The key is made once and kept in the host settings (portal -1).
    ''' </summary>
    Public Class Configuration

        ''' <summary>
        ''' Stored with portal id -1 both when it is read and when it is written, so every portal of
        ''' the installation shares one key.
        ''' </summary>
        Private Const InstallationKeySetting As String = "InstallationKey"

        ''' <summary>
        ''' Returns the instance held in the platform's data cache under "DMXConfiguration". After a
        ''' cache miss a new instance is made, and its key is read back from the store on first use,
        ''' so the value stays the same.
        ''' </summary>
        Public Shared Function GetConfiguration() As Configuration
            Dim config As Configuration = CType(DataCache.GetCache("DMXConfiguration"), Configuration)
            If config Is Nothing Then
                config = New Configuration()
                DataCache.SetCache("DMXConfiguration", config)
            End If
            Return config
        End Function

        Public ReadOnly Property DmxVersion() As String
            Get
                ' Taken from the assembly that contains this class, in the form Version.ToString
                ' writes.
                Return GetType(Configuration).Assembly.GetName.Version.ToString
            End Get
        End Property

        Private _installationKey As String = Nothing
        Public ReadOnly Property InstallationKey() As String
            Get
                If _installationKey Is Nothing Then
                    Using dr As IDataReader = DataProvider.Instance().GetSetting(-1, InstallationKeySetting)
                        ' No row, or a DBNull value, leaves the field Nothing.
                        If dr.Read AndAlso Not IsDBNull(dr("SettingValue")) Then _installationKey = Convert.ToString(dr("SettingValue"))
                    End Using
                    If String.IsNullOrEmpty(_installationKey) Then
                        ' The "N" format gives thirty-two hex digits with no hyphens.
                        _installationKey = Guid.NewGuid.ToString("N")
                        DataProvider.Instance().SetSetting(-1, InstallationKeySetting, _installationKey)
                    End If
                End If
                Return _installationKey
            End Get
        End Property

    End Class

End Namespace
