Imports Welnovel.DNN.Modules.DMX.Entities.Categories

Namespace Common

    Public Class CategoryUtils

        ''' <summary>
        ''' The category and its ancestors up to the root, keyed by id with the tree node ids
        ''' ("cat" plus id) as values, e.g. for opening the category tree at the category.
        ''' </summary>
        Public Shared Function GetCategoryNodeChain(ByVal PortalId As Integer, ByVal CategoryId As Integer) As Hashtable
            Dim nodeChain As New Hashtable
            Dim category As CategoryInfo = CategoriesController.GetCategory(CategoryId, PortalId, "")
            While category IsNot Nothing AndAlso Not nodeChain.ContainsKey(category.CategoryId)
                nodeChain.Add(category.CategoryId, "cat" & category.CategoryId.ToString)
                If category.CategoryId = 0 Then Exit While
                category = CategoriesController.GetCategory(category.ParentId, PortalId, "")
            End While
            If Not nodeChain.ContainsKey(0) Then nodeChain.Add(0, "cat0")
            Return nodeChain
        End Function

    End Class

End Namespace
