' Lists the three kinds of view: collection, category and details.
Namespace Framework

    Public Enum ViewType
        CollectionView
        CategoryView
        DetailsView
    End Enum

End Namespace
