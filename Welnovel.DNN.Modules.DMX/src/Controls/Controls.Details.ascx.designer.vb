Namespace Controls
Partial Public Class Details

    '''<summary>
    '''rpAttributes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpAttributes As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''pnlSyncFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlSyncFolder As Global.Welnovel.DNN.Modules.DMX.UI.WebControls.DMXPanel

    '''<summary>
    '''pnlPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlPermissions As Global.Welnovel.DNN.Modules.DMX.UI.WebControls.DMXPanel

    '''<summary>
    '''ctlVersions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlVersions As Global.Welnovel.DNN.Modules.DMX.Controls.VersionList

    '''<summary>
    '''pnlLog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlLog As Global.Welnovel.DNN.Modules.DMX.UI.WebControls.DMXPanel

    '''<summary>
    '''ctlLog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlLog As Global.Welnovel.DNN.Modules.DMX.Controls.EntryLog
End Class
End Namespace
