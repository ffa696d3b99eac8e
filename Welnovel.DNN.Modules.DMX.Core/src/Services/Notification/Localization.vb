Namespace Services.Notification

    ''' <summary>Texts of notification mails in the recipient's language.</summary>
    Public Class Localization

        ''' <summary>
        ''' The text in the given locale, else in the portal's default language; "" when neither
        ''' resource file holds the key.
        ''' </summary>
        Public Shared Function GetString(ByVal PortalId As Integer, ByVal DefaultLanguage As String, ByVal Key As String, ByVal ResourceFile As String, ByVal Locale As String) As String
            Dim text As String = DotNetNuke.Services.Localization.Localization.GetString(Key, ResourceFile, Locale)
            If String.IsNullOrEmpty(text) AndAlso Not String.Equals(Locale, DefaultLanguage, StringComparison.OrdinalIgnoreCase) Then
                text = DotNetNuke.Services.Localization.Localization.GetString(Key, ResourceFile, DefaultLanguage)
            End If
            Return If(text, "")
        End Function

    End Class

End Namespace
