Option Strict On
Option Explicit On

Namespace Admin
Partial Public Class ControlPanel

    '''<summary>
    '''rpButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpButtons As Global.System.Web.UI.WebControls.Repeater
End Class
End Namespace
