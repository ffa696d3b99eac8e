' Static helpers read a named value from a Hashtable, NameValueCollection, CustomSettings or
' Dictionary and convert it into a ByRef variable of the requested type. The helpers write to the
' variable only when the key is present and the conversion succeeds, so the caller puts the
' default into the variable first, and that default survives a missing or malformed value. The one
' exception is the NameValueCollection Boolean overload, which overwrites the variable on failure.
' MigrateSettingsFile copies Key/Value pairs from an XML settings file into per-portal storage
' through DataProvider, logging each one.
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Services
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports System.Collections.Specialized

Namespace Common.Settings

Public Class SettingsController

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A missing key or a null value leaves Variable unchanged, and a failed CInt is swallowed.
    ''' CInt rounds half to even, so "2.5" gives 2 and "3.5" gives 4.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByRef ValueTable As Hashtable, ByVal ValueName As String, ByRef Variable As Integer)
        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                Variable = CInt(ValueTable.Item(ValueName))
            Catch exc As Exception


            End Try
        End If
    End Sub
    ''' <summary>
    ''' Follows the same rules as the Integer overload, using CLng, so out-of-range text leaves
    ''' Variable unchanged.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByRef ValueTable As Hashtable, ByVal ValueName As String, ByRef Variable As Long)
        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                Variable = CLng(ValueTable.Item(ValueName))
            Catch exc As Exception


            End Try
        End If
    End Sub

    ''' <summary>
    ''' CStr turns non-string values into text; for example, a stored Integer 5 becomes "5".
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByRef ValueTable As Hashtable, ByVal ValueName As String, ByRef Variable As String)
        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                Variable = CStr(ValueTable.Item(ValueName))
            Catch exc As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' CBool accepts "True", "False" or numeric text, so "0" gives False and "1" gives True. Text
    ''' such as "yes" throws, and Variable keeps its prior value.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByRef ValueTable As Hashtable, ByVal ValueName As String, ByRef Variable As Boolean)
        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                Variable = CBool(ValueTable.Item(ValueName))
            Catch exc As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' CDate parses using the current culture, so the same text can give different dates on
    ''' differently configured servers.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByRef ValueTable As Hashtable, ByVal ValueName As String, ByRef Variable As DateTime)
        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                Variable = CDate(ValueTable.Item(ValueName))
            Catch exc As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' TimeSpan.Parse reads "01:30:00" as ninety minutes, while a bare "2" is read as two days.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByRef ValueTable As Hashtable, ByVal ValueName As String, ByRef Variable As TimeSpan)
        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                Variable = TimeSpan.Parse(CStr(ValueTable.Item(ValueName)))
            Catch exc As Exception

            End Try
        End If
    End Sub


    ''' <summary>
    ''' NameValueCollection.Item returns Nothing for a missing key, so the same rules apply as for
    ''' the Hashtable overloads.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByRef ValueTable As NameValueCollection, ByVal ValueName As String, ByRef Variable As Integer)
        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                Variable = CInt(ValueTable.Item(ValueName))
            Catch exc As Exception


            End Try
        End If
    End Sub
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByRef ValueTable As NameValueCollection, ByVal ValueName As String, ByRef Variable As Long)
        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                Variable = CLng(ValueTable.Item(ValueName))
            Catch exc As Exception


            End Try
        End If
    End Sub

    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByRef ValueTable As NameValueCollection, ByVal ValueName As String, ByRef Variable As String)
        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                Variable = CStr(ValueTable.Item(ValueName))
            Catch exc As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other Boolean overloads, this one overwrites Variable when conversion fails. "on"
    ''' or "yes" in any casing gives True, and any other text gives False. For example, "Yes" gives
    ''' True, while "enabled" gives False and loses the caller's default.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByRef ValueTable As NameValueCollection, ByVal ValueName As String, ByRef Variable As Boolean)
        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                Variable = CBool(ValueTable.Item(ValueName))
            Catch exc As Exception
                Select Case ValueTable.Item(ValueName).ToLower
                    Case "on", "yes"
                        Variable = True
                    Case Else
                        Variable = False
                End Select
            End Try
        End If
    End Sub

    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByRef ValueTable As NameValueCollection, ByVal ValueName As String, ByRef Variable As DateTime)
        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                Variable = CDate(ValueTable.Item(ValueName))
            Catch exc As Exception

            End Try
        End If
    End Sub

    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByRef ValueTable As NameValueCollection, ByVal ValueName As String, ByRef Variable As TimeSpan)
        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                Variable = TimeSpan.Parse(CStr(ValueTable.Item(ValueName)))
            Catch exc As Exception

            End Try
        End If
    End Sub


    ''' <summary>
    ''' CustomSettings is passed ByVal. The value is looked up twice with the same arguments: once
    ''' for the null check and once for the conversion.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByVal ValueTable As CustomSettings, ByVal ValueName As String, ByRef Variable As Integer)
        If ValueTable.Item(ValueName, True) Is Nothing = False Then
            Try
                Variable = CInt(ValueTable.Item(ValueName, True))
            Catch exc As Exception


            End Try
        End If
    End Sub

    ''' <summary>
    ''' A missing or null entry leaves Variable unchanged.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByVal ValueTable As CustomSettings, ByVal ValueName As String, ByRef Variable As String)
        If ValueTable.Item(ValueName, True) Is Nothing = False Then
            Try
                Variable = CStr(ValueTable.Item(ValueName, True))
            Catch exc As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Has no "on"/"yes" fallback, so unrecognised text leaves the caller's default in place.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByVal ValueTable As CustomSettings, ByVal ValueName As String, ByRef Variable As Boolean)
        If ValueTable.Item(ValueName, True) Is Nothing = False Then
            Try
                Variable = CBool(ValueTable.Item(ValueName, True))
            Catch exc As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Parses the date using the current culture. A failure leaves Variable unchanged.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByVal ValueTable As CustomSettings, ByVal ValueName As String, ByRef Variable As DateTime)
        If ValueTable.Item(ValueName, True) Is Nothing = False Then
            Try
                Variable = CDate(ValueTable.Item(ValueName, True))
            Catch exc As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' The looked-up value goes straight to TimeSpan.Parse, so the same formats apply as in the
    ''' other TimeSpan overloads.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByVal ValueTable As CustomSettings, ByVal ValueName As String, ByRef Variable As TimeSpan)
        If ValueTable.Item(ValueName, True) Is Nothing = False Then
            Try
                Variable = TimeSpan.Parse(ValueTable.Item(ValueName, True))
            Catch exc As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' The Dictionary overloads check ContainsKey instead of testing for Nothing. A key that is
    ''' present but holds Nothing reaches CInt, which turns it into 0 and overwrites the default.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByVal ValueTable As Dictionary(Of String, String), ByVal ValueName As String, ByRef Variable As Integer)
        If ValueTable.ContainsKey(ValueName) Then
            Try
                Variable = CInt(ValueTable.Item(ValueName))
            Catch exc As Exception


            End Try
        End If
    End Sub

    ''' <summary>
    ''' If the key is present, its stored value is copied even when that value is Nothing.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByVal ValueTable As Dictionary(Of String, String), ByVal ValueName As String, ByRef Variable As String)
        If ValueTable.ContainsKey(ValueName) Then
            Try
                Variable = CStr(ValueTable.Item(ValueName))
            Catch exc As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Numeric text such as "0" or "1" converts as in the Hashtable overload. Other non-Boolean
    ''' text leaves Variable unchanged.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByVal ValueTable As Dictionary(Of String, String), ByVal ValueName As String, ByRef Variable As Boolean)
        If ValueTable.ContainsKey(ValueName) Then
            Try
                Variable = CBool(ValueTable.Item(ValueName))
            Catch exc As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' A value that CDate cannot parse leaves Variable unchanged.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByVal ValueTable As Dictionary(Of String, String), ByVal ValueName As String, ByRef Variable As DateTime)
        If ValueTable.ContainsKey(ValueName) Then
            Try
                Variable = CDate(ValueTable.Item(ValueName))
            Catch exc As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' A Nothing value makes TimeSpan.Parse throw, and the catch leaves Variable unchanged.
    ''' </summary>
    <Obsolete("Deprecated in DMX 6.1 by extension methods like Collection.ReadValue(valueName, variable)")>
    Public Shared Sub ReadValue(ByVal ValueTable As Dictionary(Of String, String), ByVal ValueName As String, ByRef Variable As TimeSpan)
        If ValueTable.ContainsKey(ValueName) Then
            Try
                Variable = TimeSpan.Parse(ValueTable.Item(ValueName))
            Catch exc As Exception

            End Try
        End If
    End Sub


    ''' <summary>
    ''' Reads each Setting child of the settings file's document element, taking the text of its Key
    ''' and Value children. Each pair is written through DataProvider.SetSetting for the given
    ''' portal and logged at Info level, including the value.
    ''' </summary>
    Public Shared Sub MigrateSettingsFile(SettingsFile As String, PortalId As Integer)
        Dim rSettings As New CustomSettings
        rSettings.LoadConfiguration(SettingsFile)
        For Each cSetting As System.Xml.XmlNode In rSettings.DocumentElement.SelectNodes("Setting")
            Dim sKey As String = cSetting.SelectSingleNode("Key").InnerText
            ' Empty keys are skipped. A key made only of whitespace is not empty, so it is still
            ' migrated.
            If String.IsNullOrEmpty(sKey) = False Then
                Dim sValue As String = cSetting.SelectSingleNode("Value").InnerText
                DataProvider.Instance.SetSetting(PortalId, sKey, sValue)
                LoggingController.LogMessage(SimpleLogger.Level.Info, String.Format("Migrating setting for portal {0}: {1}={2}", PortalId, sKey, sValue))
            End If
        Next
    End Sub

End Class
End Namespace
