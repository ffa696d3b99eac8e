Option Strict On
Option Explicit On


Namespace Admin

    Partial Public Class WebConfig

        '''<summary>
        '''lblNoteHost control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblNoteHost As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''lblAspect control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblAspect As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''plIIS6 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plIIS6 As Global.DotNetNuke.UI.UserControls.LabelControl

        '''<summary>
        '''plIIS7 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plIIS7 As Global.DotNetNuke.UI.UserControls.LabelControl

        '''<summary>
        '''plWebDAV control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plWebDAV As Global.DotNetNuke.UI.UserControls.LabelControl

        '''<summary>
        '''cmdToggleWebDAVIIS6 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdToggleWebDAVIIS6 As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''cmdToggleWebDAVIIS7 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdToggleWebDAVIIS7 As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''lblNoWebDAV control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblNoWebDAV As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''plTelerik control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plTelerik As Global.DotNetNuke.UI.UserControls.LabelControl

        '''<summary>
        '''cmdToggleTelerikIIS6 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdToggleTelerikIIS6 As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''cmdToggleTelerikIIS7 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdToggleTelerikIIS7 As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''plCA control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plCA As Global.DotNetNuke.UI.UserControls.LabelControl

        '''<summary>
        '''cmdToggleCAIIS6 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdToggleCAIIS6 As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''cmdToggleCAIIS7 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdToggleCAIIS7 As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''plMaxUpload control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plMaxUpload As Global.DotNetNuke.UI.UserControls.LabelControl

        '''<summary>
        '''txtMaxUploadIIS6 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtMaxUploadIIS6 As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''Comparevalidator1 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents Comparevalidator1 As Global.System.Web.UI.WebControls.CompareValidator

        '''<summary>
        '''txtMaxUploadIIS7 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtMaxUploadIIS7 As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''Comparevalidator2 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents Comparevalidator2 As Global.System.Web.UI.WebControls.CompareValidator

        '''<summary>
        '''plExecutionTimeout control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plExecutionTimeout As Global.DotNetNuke.UI.UserControls.LabelControl

        '''<summary>
        '''txtExecutionTimeout control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtExecutionTimeout As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''valcompVersions control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents valcompVersions As Global.System.Web.UI.WebControls.CompareValidator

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
    End Class
End Namespace
