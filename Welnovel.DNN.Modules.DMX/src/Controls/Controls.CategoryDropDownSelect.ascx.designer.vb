Namespace Controls
Partial Public Class CategoryDropDownSelect

    '''<summary>
    '''cbSelectCategory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbSelectCategory As Global.ComponentArt.Web.UI.ComboBox

    '''<summary>
    '''tvCategories control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tvCategories As Global.ComponentArt.Web.UI.TreeView

    '''<summary>
    '''test_template control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents test_template As Global.ComponentArt.Web.UI.ClientTemplate

    '''<summary>
    '''txtCategoryId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCategoryId As Global.System.Web.UI.WebControls.TextBox
End Class
End Namespace
