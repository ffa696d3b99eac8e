Namespace Controls.Admin

    Partial Public Class Settings

        '''<summary>
        '''plRootColl control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plRootColl As Global.System.Web.UI.UserControl

        '''<summary>
        '''plRootPattern control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plRootPattern As Global.System.Web.UI.UserControl

        '''<summary>
        '''txtRootPattern control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtRootPattern As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''plAutoCreateRoot control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plAutoCreateRoot As Global.System.Web.UI.UserControl

        '''<summary>
        '''chkAutoCreateRoot control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkAutoCreateRoot As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''plAutoInheritPermission control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plAutoInheritPermission As Global.System.Web.UI.UserControl

        '''<summary>
        '''chkAutoInheritPermission control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkAutoInheritPermission As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''plAutoAddViewPermission control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plAutoAddViewPermission As Global.System.Web.UI.UserControl

        '''<summary>
        '''chkAutoAddViewPermission control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkAutoAddViewPermission As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''plAutoAddAddPermission control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plAutoAddAddPermission As Global.System.Web.UI.UserControl

        '''<summary>
        '''chkAutoAddAddPermission control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkAutoAddAddPermission As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''plAutoAddSubscription control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plAutoAddSubscription As Global.System.Web.UI.UserControl

        '''<summary>
        '''chkAutoAddSubscription control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkAutoAddSubscription As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''plAutoUnifyChildren control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plAutoUnifyChildren As Global.System.Web.UI.UserControl

        '''<summary>
        '''chkAutoUnifyChildren control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkAutoUnifyChildren As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''plDefaultSortOrder control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plDefaultSortOrder As Global.System.Web.UI.UserControl

        '''<summary>
        '''txtDefaultSortOrder control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtDefaultSortOrder As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''plRootCat control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plRootCat As Global.System.Web.UI.UserControl

        '''<summary>
        '''plLimitCategoriesToCollection control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plLimitCategoriesToCollection As Global.System.Web.UI.UserControl

        '''<summary>
        '''chkLimitCategoriesToCollection control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkLimitCategoriesToCollection As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''plShowDeletedInline control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plShowDeletedInline As Global.System.Web.UI.UserControl

        '''<summary>
        '''chkShowDeletedInline control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkShowDeletedInline As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''plStartup control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plStartup As Global.System.Web.UI.UserControl

        '''<summary>
        '''ddStartup control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddStartup As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''plDefaultEditPane control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plDefaultEditPane As Global.System.Web.UI.UserControl

        '''<summary>
        '''ddDefaultEditPane control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddDefaultEditPane As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''plStartupOther control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plStartupOther As Global.System.Web.UI.UserControl

        '''<summary>
        '''txtStartup control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtStartup As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''plDefaultEditPaneOther control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plDefaultEditPaneOther As Global.System.Web.UI.UserControl

        '''<summary>
        '''txtDefaultEditPane control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtDefaultEditPane As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''plServeBootstrap control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plServeBootstrap As Global.System.Web.UI.UserControl

        '''<summary>
        '''chkServeBootstrap control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkServeBootstrap As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''pnlViewSettings control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents pnlViewSettings As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''ddRootSelect control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddRootSelect As Global.Welnovel.DNN.Modules.DMX.FileDropDownSelect

        '''<summary>
        '''ddCatRootSelect control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddCatRootSelect As Global.Welnovel.DNN.Modules.DMX.Controls.CategoryDropDownSelect

        '''<summary>
        '''objSettings control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents objSettings As Global.Welnovel.DNN.Modules.DMX.UI.ViewSettingsBase
    End Class
End Namespace
