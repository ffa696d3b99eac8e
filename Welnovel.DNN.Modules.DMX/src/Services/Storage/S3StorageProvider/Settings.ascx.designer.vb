Option Strict On
Option Explicit On


Namespace Services.Storage.S3StorageProvider

Partial Public Class Settings

    '''<summary>
    '''lblRegion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRegion As Global.System.Web.UI.UserControl

    '''<summary>
    '''ddRegion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddRegion As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblUseAmazon control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUseAmazon As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkUseAmazon control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkUseAmazon As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''pnlNotAmazon control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlNotAmazon As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''plServiceUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plServiceUrl As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtServiceUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtServiceUrl As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblCustomRegion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCustomRegion As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtCustomRegion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCustomRegion As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblForcePathStyle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblForcePathStyle As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkForcePathStyle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkForcePathStyle As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblUseChunkEncoding control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUseChunkEncoding As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkUseChunkEncoding control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkUseChunkEncoding As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plBucketName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plBucketName As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtBucketName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtBucketName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''cmdTest control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdTest As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''cmdCreate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdCreate As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lblResponse control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblResponse As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''plAccessKeyId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plAccessKeyId As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtAccessKeyId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAccessKeyId As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''plSecretAccessKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plSecretAccessKey As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtSecretAccessKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSecretAccessKey As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''plRedirectionMechanism control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plRedirectionMechanism As Global.System.Web.UI.UserControl

    '''<summary>
    '''ddRedirectionMechanism control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddRedirectionMechanism As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblRedirectTimeout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRedirectTimeout As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtRedirectTimeout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtRedirectTimeout As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblSSE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSSE As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkSSE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSSE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plTimeout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plTimeout As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtTimeout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtTimeout As Global.System.Web.UI.WebControls.TextBox
End Class
End Namespace
