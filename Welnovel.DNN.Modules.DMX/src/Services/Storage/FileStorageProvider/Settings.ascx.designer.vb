Option Strict On
Option Explicit On


Namespace Services.Storage.FileStorageProvider
Partial Public Class Settings

    '''<summary>
    '''plRepLoc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plRepLoc As Global.System.Web.UI.UserControl

    '''<summary>
    '''optDMXDefault control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optDMXDefault As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''lblDefText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDefText As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''optDMXExternal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optDMXExternal As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''txtDMXExternal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDMXExternal As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valDMXExternal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valDMXExternal As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''plSubDir control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plSubDir As Global.System.Web.UI.UserControl

    '''<summary>
    '''cboSubDir control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cboSubDir As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''plChangeFileExtensions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plChangeFileExtensions As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkChangeFileExtensions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkChangeFileExtensions As Global.System.Web.UI.WebControls.CheckBox
End Class
End Namespace
