Option Strict On
Option Explicit On


Namespace Admin
Partial Public Class AddonSettings

    '''<summary>
    '''tsSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tsSettings As Global.ComponentArt.Web.UI.TabStrip

    '''<summary>
    '''SettingsPages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SettingsPages As Global.ComponentArt.Web.UI.MultiPage

    '''<summary>
    '''lblNoAddons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNoAddons As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''cmdUpdateOptions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdUpdateOptions As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''cmdCancelOptions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdCancelOptions As Global.System.Web.UI.WebControls.LinkButton
End Class
End Namespace
