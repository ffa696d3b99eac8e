' Serves localized text to DotNetNuke token replacement: a token name is looked up first in the
' shared resource file and then in the menu resource file, and the values are declared fully
' cacheable.
Imports System.Web
Imports System.Globalization


Imports Welnovel.DNN.Modules.DMX.Common

Imports DotNetNuke
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Entities.Portals

Namespace UI
Public Class Resources
    Implements DotNetNuke.Services.Tokens.IPropertyAccess

    Public ReadOnly Property Cacheability As DotNetNuke.Services.Tokens.CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
        Get
            Return DotNetNuke.Services.Tokens.CacheLevel.fullyCacheable
        End Get
    End Property

    ''' <summary>
    ''' The text depends only on the property name and the current localization context. The format,
    ''' culture, user and scope arguments do not change it, and DotNetNuke's null string comes back
    ''' when neither file has the key.
    ''' </summary>
    Public Function GetProperty(strPropertyName As String, strFormat As String, formatProvider As System.Globalization.CultureInfo, AccessingUser As DotNetNuke.Entities.Users.UserInfo, AccessLevel As DotNetNuke.Services.Tokens.Scope, ByRef PropertyNotFound As Boolean) As String Implements DotNetNuke.Services.Tokens.IPropertyAccess.GetProperty
        Dim OutputFormat As String = String.Empty
        If strFormat = String.Empty Then OutputFormat = "g"

        Dim result As String

        result = Localization.GetString(strPropertyName, "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
        ' Falls back to the menu file only when the shared lookup returns Nothing.
        If result Is Nothing Then
            result = Localization.GetString(strPropertyName, "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
        End If

        If Not result Is Nothing Then
            Return result
        End If

        Return DotNetNuke.Common.Utilities.Null.NullString
    End Function

End Class
End Namespace
