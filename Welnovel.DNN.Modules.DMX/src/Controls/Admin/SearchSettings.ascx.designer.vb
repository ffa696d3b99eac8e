Option Strict On
Option Explicit On

Namespace Controls.Admin
    
    Partial Public Class SearchSettings

        '''<summary>
        '''lblNotePortal control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblNotePortal As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''plMaxSearchResults control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plMaxSearchResults As Global.DotNetNuke.UI.UserControls.LabelControl

        '''<summary>
        '''txtMaxSearchResults control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtMaxSearchResults As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''valMaxSearchResults control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents valMaxSearchResults As Global.System.Web.UI.WebControls.CompareValidator

        '''<summary>
        '''ddSearchProvider control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddSearchProvider As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''plhSettings control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plhSettings As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''cmdUpdate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdUpdate As Global.System.Web.UI.WebControls.LinkButton

        '''<summary>
        '''cmdCancel control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdCancel As Global.System.Web.UI.WebControls.HyperLink

        '''<summary>
        '''plSearchProvider control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plSearchProvider As Global.DotNetNuke.UI.UserControls.LabelControl
    End Class
End Namespace
