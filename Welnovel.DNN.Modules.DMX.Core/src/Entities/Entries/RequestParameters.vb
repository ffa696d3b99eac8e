' Holds options for how much detail an entries request returns, read from an HTTP request's
' parameters. The property initializers run before the constructor body, so each option starts at
' its default before the request is read.
Imports System.Web
Imports Welnovel.DNN.Modules.DMX.Common.CollectionReadExtensions

Namespace Entities.Entries
    Public Class RequestParameters
        Public Property Levels As Integer = 1
        Public Property IncludeCategories As Boolean = True
        Public Property IncludeAttributes As Boolean = False
        Public Property IncludeExtension As Boolean = False
        Public Property IncludePermissions As Boolean = False
        Public Sub New(request As HttpRequest)
            ' Params merges the query string, form, cookies and server variables, so each key can
            ' come from any of them.
            request.Params.ReadValue("Levels", Levels)
            request.Params.ReadValue("Categories", IncludeCategories)
            request.Params.ReadValue("Attributes", IncludeAttributes)
            request.Params.ReadValue("Extension", IncludeExtension)
            request.Params.ReadValue("Permissions", IncludePermissions)
            ' The one-letter aliases are read after the full names, so any value read from an
            ' alias is applied last.
            request.Params.ReadValue("l", Levels)
            request.Params.ReadValue("c", IncludeCategories)
            request.Params.ReadValue("a", IncludeAttributes)
            request.Params.ReadValue("e", IncludeExtension)
            request.Params.ReadValue("p", IncludePermissions)
        End Sub
    End Class
End Namespace
