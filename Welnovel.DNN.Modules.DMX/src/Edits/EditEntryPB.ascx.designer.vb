Option Strict On
Option Explicit On

Namespace Edits

    Partial Public Class EditEntryPB

        '''<summary>
        '''lblTitle control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''divUpload control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents divUpload As Global.System.Web.UI.HtmlControls.HtmlGenericControl

        '''<summary>
        '''divCoreMetaData control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents divCoreMetaData As Global.System.Web.UI.HtmlControls.HtmlGenericControl

        '''<summary>
        '''divCustomAttributes control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents divCustomAttributes As Global.System.Web.UI.HtmlControls.HtmlGenericControl

        '''<summary>
        '''divPermissions control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents divPermissions As Global.System.Web.UI.HtmlControls.HtmlGenericControl

        '''<summary>
        '''divCategories control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents divCategories As Global.System.Web.UI.HtmlControls.HtmlGenericControl

        '''<summary>
        '''lblErrorMsg control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblErrorMsg As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''cmdCancel control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdCancel As Global.System.Web.UI.WebControls.LinkButton

        '''<summary>
        '''cmdNext control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdNext As Global.System.Web.UI.WebControls.LinkButton

        '''<summary>
        '''cmdUpdate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdUpdate As Global.System.Web.UI.WebControls.LinkButton

        '''<summary>
        '''ctlUpload control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ctlUpload As Global.Welnovel.DNN.Modules.DMX.Controls.ItemCreate

        '''<summary>
        '''ctlCoreMetaData control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ctlCoreMetaData As Global.Welnovel.DNN.Modules.DMX.Controls.EditCoreMetaData

        '''<summary>
        '''ctlPermissions control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ctlPermissions As Global.Welnovel.DNN.Modules.DMX.Security.Controls.EntryPermissionsGrid

        '''<summary>
        '''ctlCategories control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ctlCategories As Global.Welnovel.DNN.Modules.DMX.Controls.EditCategories

        '''<summary>
        '''ctlCustomAttributes control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ctlCustomAttributes As Global.Welnovel.DNN.Modules.DMX.UI.WebControls.CustomAttributes

        '''<summary>
        '''dshCoreMetaData control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dshCoreMetaData As Global.DotNetNuke.UI.UserControls.SectionHeadControl

        '''<summary>
        '''dshCustomAttributes control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dshCustomAttributes As Global.DotNetNuke.UI.UserControls.SectionHeadControl

        '''<summary>
        '''dshPermissions control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dshPermissions As Global.DotNetNuke.UI.UserControls.SectionHeadControl

        '''<summary>
        '''dshCategories control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dshCategories As Global.DotNetNuke.UI.UserControls.SectionHeadControl
    End Class
End Namespace
