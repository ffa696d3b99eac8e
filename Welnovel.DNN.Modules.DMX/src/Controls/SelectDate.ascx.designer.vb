Option Strict On
Option Explicit On


Namespace Controls
Partial Public Class SelectDate

    '''<summary>
    '''datePicker control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents datePicker As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''datePopup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents datePopup As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''tcTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tcTime As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''txtTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtTime As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valTime As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''tcClear control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tcClear As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''reqDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents reqDate As Global.System.Web.UI.WebControls.CustomValidator
End Class
End Namespace
