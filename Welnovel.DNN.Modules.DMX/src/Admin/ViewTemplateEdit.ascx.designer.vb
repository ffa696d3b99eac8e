Namespace Admin
Partial Public Class ViewTemplateEdit

    '''<summary>
    '''tblSelect control.
    '''</summary>
    Protected WithEvents tblSelect As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''plTemplates control.
    '''</summary>
    Protected WithEvents plTemplates As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''ddTemplates control.
    '''</summary>
    Protected WithEvents ddTemplates As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''cmdDownload control.
    '''</summary>
    Protected WithEvents cmdDownload As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''plCopy control.
    '''</summary>
    Protected WithEvents plCopy As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''txtCopy control.
    '''</summary>
    Protected WithEvents txtCopy As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''cmdCopy control.
    '''</summary>
    Protected WithEvents cmdCopy As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''plUpload control.
    '''</summary>
    Protected WithEvents plUpload As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''ctlUpload control.
    '''</summary>
    Protected WithEvents ctlUpload As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''txtUpload control.
    '''</summary>
    Protected WithEvents txtUpload As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''cmdUpload control.
    '''</summary>
    Protected WithEvents cmdUpload As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''cmdEdit control.
    '''</summary>
    Protected WithEvents cmdEdit As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''cmdDelete control.
    '''</summary>
    Protected WithEvents cmdDelete As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''tblEdit control.
    '''</summary>
    Protected WithEvents tblEdit As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''plFile control.
    '''</summary>
    Protected WithEvents plFile As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''ddFile control.
    '''</summary>
    Protected WithEvents ddFile As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''plContent control.
    '''</summary>
    Protected WithEvents plContent As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''ContentCallBack control.
    '''</summary>
    Protected WithEvents ContentCallBack As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''txtContent control.
    '''</summary>
    Protected WithEvents txtContent As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblError control.
    '''</summary>
    Protected WithEvents lblError As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''cmdReturn control.
    '''</summary>
    Protected WithEvents cmdReturn As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''SaveCallBack control.
    '''</summary>
    Protected WithEvents SaveCallBack As Global.ComponentArt.Web.UI.CallBack
End Class
End Namespace
