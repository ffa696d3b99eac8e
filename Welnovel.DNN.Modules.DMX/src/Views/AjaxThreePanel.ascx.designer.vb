Option Strict On
Option Explicit On


Namespace Views
Partial Public Class AjaxThreePanel

    '''<summary>
    '''MenuCallBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MenuCallBack As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''mnuMain control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mnuMain As Global.ComponentArt.Web.UI.Menu

    '''<summary>
    '''mnuAdmin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mnuAdmin As Global.ComponentArt.Web.UI.Menu

    '''<summary>
    '''Splitter1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Splitter1 As Global.ComponentArt.Web.UI.Splitter

    '''<summary>
    '''Regular control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Regular As Global.ComponentArt.Web.UI.SplitterLayout

    '''<summary>
    '''TreeViewContent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TreeViewContent As Global.ComponentArt.Web.UI.SplitterPaneContent

    '''<summary>
    '''TreeviewCallBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TreeviewCallBack As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''TreeView1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TreeView1 As Global.ComponentArt.Web.UI.TreeView

    '''<summary>
    '''GridContent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents GridContent As Global.ComponentArt.Web.UI.SplitterPaneContent

    '''<summary>
    '''GridCallBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents GridCallBack As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''Grid1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Grid1 As Global.ComponentArt.Web.UI.Grid

    '''<summary>
    '''IconColumnTemplate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IconColumnTemplate As Global.ComponentArt.Web.UI.ClientTemplate

    '''<summary>
    '''IsLockedColumnTemplate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IsLockedColumnTemplate As Global.ComponentArt.Web.UI.ClientTemplate

    '''<summary>
    '''DownloadColumnTemplate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DownloadColumnTemplate As Global.ComponentArt.Web.UI.ClientTemplate

    '''<summary>
    '''FirstColumnTemplate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FirstColumnTemplate As Global.ComponentArt.Web.UI.ClientTemplate

    '''<summary>
    '''SizeColumnTemplate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SizeColumnTemplate As Global.ComponentArt.Web.UI.ClientTemplate

    '''<summary>
    '''DragTemplate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DragTemplate As Global.ComponentArt.Web.UI.ClientTemplate

    '''<summary>
    '''DetailsContent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DetailsContent As Global.ComponentArt.Web.UI.SplitterPaneContent

    '''<summary>
    '''DetailsCallBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DetailsCallBack As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''plhDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plhDetails As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''ContextMenuCallBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContextMenuCallBack As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''mnuContext control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mnuContext As Global.ComponentArt.Web.UI.Menu

    '''<summary>
    '''CommandCallBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CommandCallBack As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''Dialog2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Dialog2 As Global.ComponentArt.Web.UI.Dialog

    '''<summary>
    '''TabStrip2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TabStrip2 As Global.ComponentArt.Web.UI.TabStrip

    '''<summary>
    '''tabQuickSearch control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabQuickSearch As Global.ComponentArt.Web.UI.TabStripTab

    '''<summary>
    '''tabRegularSearch control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tabRegularSearch As Global.ComponentArt.Web.UI.TabStripTab

    '''<summary>
    '''MultiPage2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MultiPage2 As Global.ComponentArt.Web.UI.MultiPage

    '''<summary>
    '''PageView0 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PageView0 As Global.ComponentArt.Web.UI.PageView

    '''<summary>
    '''txtQuickSearch control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtQuickSearch As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''rblFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rblFields As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''rblScopeQ control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rblScopeQ As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''PageView1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PageView1 As Global.ComponentArt.Web.UI.PageView

    '''<summary>
    '''plExact control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plExact As Global.System.Web.UI.UserControl

    '''<summary>
    '''dd1Field control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dd1Field As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''dd1Selection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dd1Selection As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txt1Search control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt1Search As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''chk1Exact control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chk1Exact As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''dd2Field control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dd2Field As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''dd2Selection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dd2Selection As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txt2Search control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt2Search As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''chk2Exact control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chk2Exact As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''dd3Field control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dd3Field As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''dd3Selection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dd3Selection As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txt3Search control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt3Search As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''chk3Exact control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chk3Exact As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''dd4Field control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dd4Field As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''dd4Selection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dd4Selection As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txt4Search control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt4Search As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''chk4Exact control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chk4Exact As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ddCombination control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddCombination As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''chkAllVersions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAllVersions As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plScope control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plScope As Global.System.Web.UI.UserControl

    '''<summary>
    '''rblScope control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rblScope As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''dlgFeedback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dlgFeedback As Global.ComponentArt.Web.UI.Dialog

    '''<summary>
    '''divFeedbackForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divFeedbackForm As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ViewCallBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewCallBack As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''hidStuff control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidStuff As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''divAdmin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divAdmin As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''cmdResetMenus control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdResetMenus As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''plField control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plField As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''plSelection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plSelection As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''plSearchString control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plSearchString As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''plCombination control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plCombination As Global.DotNetNuke.UI.UserControls.LabelControl
End Class
End Namespace
