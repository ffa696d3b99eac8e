Option Strict On
Option Explicit On

Namespace Controls
Partial Public Class ItemCreate

    '''<summary>
    '''tsUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tsUpload As Global.ComponentArt.Web.UI.TabStrip

    '''<summary>
    '''File control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents File As Global.ComponentArt.Web.UI.TabStripTab

    '''<summary>
    '''Collection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Collection As Global.ComponentArt.Web.UI.TabStripTab

    '''<summary>
    '''Hyperlink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Hyperlink As Global.ComponentArt.Web.UI.TabStripTab

    '''<summary>
    '''mpUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mpUpload As Global.ComponentArt.Web.UI.MultiPage

    '''<summary>
    '''pgFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pgFile As Global.ComponentArt.Web.UI.PageView

    '''<summary>
    '''divUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divUpload As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblFileUploaded control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFileUploaded As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''cmdRemoveUploadedFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdRemoveUploadedFile As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''pgCollection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pgCollection As Global.ComponentArt.Web.UI.PageView

    '''<summary>
    '''pgHyperlink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pgHyperlink As Global.ComponentArt.Web.UI.PageView

    '''<summary>
    '''ctlURL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlURL As Global.Welnovel.DNN.Modules.DMX.Controls.Url

    '''<summary>
    '''_uploadControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents _uploadControl As Global.Welnovel.DNN.Modules.DMX.Services.Upload.UploadControl
End Class
End Namespace
