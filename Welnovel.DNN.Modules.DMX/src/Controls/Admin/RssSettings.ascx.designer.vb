#Region "Option Statements"

Option Strict On
Option Explicit On

#End Region

Namespace Controls.Admin

    Partial Public Class RssSettings
        
        '''<summary>
        '''lblNoteModule control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblNoteModule As Global.System.Web.UI.WebControls.Label
        
        '''<summary>
        '''plEnabled control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plEnabled As Global.DotNetNuke.UI.UserControls.LabelControl
        
        '''<summary>
        '''chkEnabled control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkEnabled As Global.System.Web.UI.WebControls.CheckBox
        
        '''<summary>
        '''plShowIcon control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plShowIcon As Global.DotNetNuke.UI.UserControls.LabelControl
        
        '''<summary>
        '''chkShowIcon control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkShowIcon As Global.System.Web.UI.WebControls.CheckBox
        
        '''<summary>
        '''plOnlyAnon control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plOnlyAnon As Global.DotNetNuke.UI.UserControls.LabelControl
        
        '''<summary>
        '''chkOnlyAnon control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkOnlyAnon As Global.System.Web.UI.WebControls.CheckBox
        
        '''<summary>
        '''plDownloadLinks control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plDownloadLinks As Global.DotNetNuke.UI.UserControls.LabelControl
        
        '''<summary>
        '''chkDownloadLinks control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkDownloadLinks As Global.System.Web.UI.WebControls.CheckBox
        
        '''<summary>
        '''plNumberOfItems control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plNumberOfItems As Global.DotNetNuke.UI.UserControls.LabelControl
        
        '''<summary>
        '''txtNumberOfItems control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtNumberOfItems As Global.System.Web.UI.WebControls.TextBox
        
        '''<summary>
        '''Comparevalidator1 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents Comparevalidator1 As Global.System.Web.UI.WebControls.CompareValidator
        
        '''<summary>
        '''Requiredfieldvalidator1 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents Requiredfieldvalidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator
        
        '''<summary>
        '''plMaxAge control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plMaxAge As Global.DotNetNuke.UI.UserControls.LabelControl
        
        '''<summary>
        '''txtMaxAge control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtMaxAge As Global.System.Web.UI.WebControls.TextBox
        
        '''<summary>
        '''Comparevalidator2 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents Comparevalidator2 As Global.System.Web.UI.WebControls.CompareValidator
        
        '''<summary>
        '''Requiredfieldvalidator2 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents Requiredfieldvalidator2 As Global.System.Web.UI.WebControls.RequiredFieldValidator
        
        '''<summary>
        '''plCategoryId control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plCategoryId As Global.DotNetNuke.UI.UserControls.LabelControl
        
        '''<summary>
        '''ddCategory control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddCategory As Global.System.Web.UI.WebControls.DropDownList
        
        '''<summary>
        '''plRowFilter control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plRowFilter As Global.DotNetNuke.UI.UserControls.LabelControl
        
        '''<summary>
        '''txtRowFilter control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtRowFilter As Global.System.Web.UI.WebControls.TextBox
        
        '''<summary>
        '''plSortOrder control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plSortOrder As Global.DotNetNuke.UI.UserControls.LabelControl
        
        '''<summary>
        '''txtSortOrder control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtSortOrder As Global.System.Web.UI.WebControls.TextBox
        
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
        Protected WithEvents cmdCancel As Global.System.Web.UI.WebControls.LinkButton
    End Class
End Namespace
