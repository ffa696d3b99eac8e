' Supplies URL tokens to the DNN token replacer through IPropertyAccess. The constructor
' precomputes a navigation URL for the module's tab with the extra query parameters already
' appended, plus the site root and the DMX module folder. GetProperty returns these by
' case-insensitive name.
Imports System.Globalization
Imports System.IO.Compression
Imports System.Reflection
Imports System.Web
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Content
Imports DotNetNuke.Entities.Host
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Cache
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Tokens
Imports DotNetNuke.UI.Skins.Controls
Imports DotNetNuke.Common.Lists
Imports System.Net.Mail


Namespace UI

Public Class UIContext
    Implements IPropertyAccess

    Private _module As ModuleInfo = Nothing
    Private _baseUrl As String = ""
    Private _moduleUrl As String = ""
    Private _rootUrl As String = ""

    Public Property BaseUrl As String
        Get
            Return _baseUrl
        End Get
        Set(value As String)
            _baseUrl = value
        End Set
    End Property

    Sub New(ByVal ModuleConfiguration As ModuleInfo, ByVal ParamArray urlParameters() As String)
        _module = ModuleConfiguration
        _baseUrl = DotNetNuke.Common.Globals.NavigateURL(_module.TabID)
        ' The URL always ends with "?" or "&" so callers can append further parameters directly. A
        ' tab URL "/Home" with parameters "a=1" and "b=2" becomes "/Home?a=1&b=2&".
        _baseUrl &= CStr(IIf(_baseUrl.Contains("?"), "&", "?"))

        For Each p As String In urlParameters
            _baseUrl &= p & "&"
        Next

        ' _moduleUrl is built from the resolved root, e.g. "/" gives
        ' "/DesktopModules/Welnovel/DMX/".
        _rootUrl = DotNetNuke.Common.Globals.ResolveUrl("~/")
        _moduleUrl = (_rootUrl) & "DesktopModules/Welnovel/DMX/"

    End Sub

    Public ReadOnly Property Cacheability As CacheLevel Implements IPropertyAccess.Cacheability
        Get
            ' The values depend only on the module and the constructor arguments, so replaced
            ' tokens may be fully cached.
            Return CacheLevel.fullyCacheable
        End Get
    End Property


    Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As CultureInfo, ByVal AccessingUser As UserInfo, ByVal AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
        Dim output As String = String.Empty

        ' Names are lower-cased first, so "RootURL" and "rooturl" match the same case.
        Select Case strPropertyName.ToLower
            Case "url", "navigateurl"
                'Return a navigatable url
                output = _baseUrl

            Case "rooturl"
                output = (_rootUrl)

            Case "moduleurl"
                output = (_moduleUrl)

            ' Example: a root URL of "/" gives "/DesktopModules/Welnovel/DMX/images/".
            Case "imageurl"
                output = (_moduleUrl) & "images/"

            Case Else
                ' Any other name yields an empty string.
                output = Null.NullString

        End Select

        Return output

    End Function


End Class

End Namespace
