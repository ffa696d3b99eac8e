Namespace Controls
Partial Public Class EditCategories

    '''<summary>
    '''ctlCategories control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlCategories As Global.ComponentArt.Web.UI.TreeView
End Class
End Namespace
