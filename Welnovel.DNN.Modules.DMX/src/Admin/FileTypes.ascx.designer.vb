Option Strict On
Option Explicit On


Namespace Admin
        Partial Public Class FileTypes

                '''<summary>
                '''cmdBackTop control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents cmdBackTop As Global.System.Web.UI.WebControls.HyperLink

                '''<summary>
                '''pnlList control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents pnlList As Global.System.Web.UI.WebControls.Panel

                '''<summary>
                '''dgExtensions control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents dgExtensions As Global.System.Web.UI.WebControls.DataGrid

                '''<summary>
                '''cmdAdd control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents cmdAdd As Global.System.Web.UI.WebControls.LinkButton

                '''<summary>
                '''cmdBackBottom control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents cmdBackBottom As Global.System.Web.UI.WebControls.HyperLink

                '''<summary>
                '''pnlEdit control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents pnlEdit As Global.System.Web.UI.WebControls.Panel

                '''<summary>
                '''plResourceFile control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents plResourceFile As Global.DotNetNuke.UI.UserControls.LabelControl

                '''<summary>
                '''txtResourceFile control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents txtResourceFile As Global.System.Web.UI.WebControls.TextBox

                '''<summary>
                '''plBaseType control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents plBaseType As Global.DotNetNuke.UI.UserControls.LabelControl

                '''<summary>
                '''ddTypes control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents ddTypes As Global.System.Web.UI.WebControls.DropDownList

                '''<summary>
                '''plSpecificType control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents plSpecificType As Global.DotNetNuke.UI.UserControls.LabelControl

                '''<summary>
                '''txtType control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents txtType As Global.System.Web.UI.WebControls.TextBox

                '''<summary>
                '''plExtension control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents plExtension As Global.DotNetNuke.UI.UserControls.LabelControl

                '''<summary>
                '''txtExtensions control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents txtExtensions As Global.System.Web.UI.WebControls.TextBox

                '''<summary>
                '''plMimeType control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents plMimeType As Global.DotNetNuke.UI.UserControls.LabelControl

                '''<summary>
                '''txtMimeType control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents txtMimeType As Global.System.Web.UI.WebControls.TextBox

                '''<summary>
                '''plDefaultAction control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents plDefaultAction As Global.DotNetNuke.UI.UserControls.LabelControl

                '''<summary>
                '''optView control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents optView As Global.System.Web.UI.WebControls.RadioButton

                '''<summary>
                '''optDownload control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents optDownload As Global.System.Web.UI.WebControls.RadioButton

                '''<summary>
                '''plIcon16 control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents plIcon16 As Global.DotNetNuke.UI.UserControls.LabelControl

                '''<summary>
                '''txtIcon16 control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents txtIcon16 As Global.System.Web.UI.WebControls.TextBox

                '''<summary>
                '''plIcon32 control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents plIcon32 As Global.DotNetNuke.UI.UserControls.LabelControl

                '''<summary>
                '''txtIcon32 control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents txtIcon32 As Global.System.Web.UI.WebControls.TextBox

                '''<summary>
                '''plControl control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents plControl As Global.DotNetNuke.UI.UserControls.LabelControl

                '''<summary>
                '''ddControls control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents ddControls As Global.System.Web.UI.WebControls.DropDownList

                '''<summary>
                '''plDownloadUrl control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents plDownloadUrl As Global.DotNetNuke.UI.UserControls.LabelControl

                '''<summary>
                '''txtDownloadUrl control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents txtDownloadUrl As Global.System.Web.UI.WebControls.TextBox

                '''<summary>
                '''plReparse control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents plReparse As Global.DotNetNuke.UI.UserControls.LabelControl

                '''<summary>
                '''cmdReparse control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents cmdReparse As Global.System.Web.UI.WebControls.LinkButton

                '''<summary>
                '''cmdUpdate control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents cmdUpdate As Global.System.Web.UI.WebControls.LinkButton

                '''<summary>
                '''cmdDelete control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents cmdDelete As Global.System.Web.UI.WebControls.LinkButton

                '''<summary>
                '''cmdCancel control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents cmdCancel As Global.System.Web.UI.WebControls.LinkButton

                '''<summary>
                '''hidId control.
                '''</summary>
                '''<remarks>
                '''Auto-generated field.
                '''To modify move field declaration from designer file to code-behind file.
                '''</remarks>
                Protected WithEvents hidId As Global.System.Web.UI.HtmlControls.HtmlInputHidden
        End Class
End Namespace
