// Stand-in for DotNetNuke.Security.Permissions.Controls.PermissionsGrid (DNN host): a table with one row per
// role of the portal (plus All Users and Unauthenticated Users) and one check box per permission; the
// subclass says which boxes are checked and enabled, and receives the user's choices.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Common;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Localization;

namespace DotNetNuke.Security.Permissions.Controls
{
    /// <summary>
    /// The grid here is a plain table of roles by permissions: it lists every role of the portal
    /// with no role-group filter and has no rows for single users, while DNN's grid also offers a
    /// group filter and a section for individual users' permissions.
    /// </summary>
    public abstract class PermissionsGrid : Control, INamingContainer
    {
        private int _portalId = -1;
        private ArrayList _permissions;
        private List<RoleInfo> _roles;

        public int PortalId
        {
            get { return _portalId > -1 ? _portalId : PortalSettings.Current?.PortalId ?? -1; }
            set { _portalId = value; }
        }

        public int AdministratorRoleId => new PortalController().GetPortal(PortalId)?.AdministratorRoleId ?? -1;

        protected abstract bool GetEnabled(PermissionInfo objPerm, RoleInfo role, int column);
        protected abstract bool GetPermission(PermissionInfo objPerm, RoleInfo role, int column);
        protected abstract ArrayList GetPermissions();
        /// <summary>
        /// GetUsers is never called in this stub, so users that a subclass returns get no rows and
        /// no check boxes.
        /// </summary>
        protected abstract ArrayList GetUsers();
        protected abstract void UpdatePermission(PermissionInfo permission, int roleId, string roleName, bool allowAccess);
        public abstract void GenerateDataGrid();

        // One view-state key of a grant: allowAccess|permissionId|objectPermissionId|roleName|roleId.
        protected string BuildKey(bool allowAccess, int permissionId, int objectPermissionId, int roleId, string roleName)
        {
            return string.Join("|", allowAccess, permissionId, objectPermissionId == -1 ? "" : objectPermissionId.ToString(), roleName, roleId);
        }

        private ArrayList Permissions => _permissions ?? (_permissions = GetPermissions() ?? new ArrayList());

        private List<RoleInfo> Roles
        {
            get
            {
                if (_roles != null) return _roles;
                _roles = new List<RoleInfo>
                {
                    new RoleInfo { RoleID = int.Parse(Globals.glbRoleAllUsers), RoleName = Globals.glbRoleAllUsersName, PortalID = PortalId },
                    new RoleInfo { RoleID = int.Parse(Globals.glbRoleUnauthUser), RoleName = Globals.glbRoleUnauthUserName, PortalID = PortalId },
                };
                _roles.AddRange(RoleProvider.Instance().GetRoles(PortalId).Cast<RoleInfo>());
                return _roles;
            }
        }

        private string CheckBoxId(RoleInfo role, int column) => "chk" + (role.RoleID < 0 ? "m" + -role.RoleID : role.RoleID.ToString()) + "_" + column;

        private static string PermissionTitle(PermissionInfo permission)
        {
            return string.IsNullOrEmpty(permission.PermissionName) ? permission.PermissionKey : permission.PermissionName;
        }

        protected override void CreateChildControls()
        {
            Controls.Clear();
            var table = new Table { CssClass = "dnnPermissionsGrid" };
            var header = new TableHeaderRow();
            header.Cells.Add(new TableHeaderCell { Text = Localization.GetString("Role", Localization.SharedResourceFile) is var r && r != "" ? r : "Role" });
            foreach (PermissionInfo permission in Permissions)
                header.Cells.Add(new TableHeaderCell { Text = System.Web.HttpUtility.HtmlEncode(PermissionTitle(permission)) });
            table.Rows.Add(header);

            foreach (var role in Roles)
            {
                var row = new TableRow();
                row.Cells.Add(new TableCell { Text = System.Web.HttpUtility.HtmlEncode(role.RoleName) });
                for (int i = 0; i < Permissions.Count; i++)
                {
                    var permission = (PermissionInfo)Permissions[i];
                    var cell = new TableCell();
                    cell.Controls.Add(new CheckBox
                    {
                        ID = CheckBoxId(role, i + 1),
                        Checked = GetPermission(permission, role, i + 1),
                        Enabled = GetEnabled(permission, role, i + 1),
                    });
                    row.Cells.Add(cell);
                }
                table.Rows.Add(row);
            }
            Controls.Add(table);
        }

        // Hands every enabled check box's state to UpdatePermission.
        protected void UpdatePermissions()
        {
            EnsureChildControls();
            foreach (var role in Roles)
                for (int i = 0; i < Permissions.Count; i++)
                {
                    if (FindControl(CheckBoxId(role, i + 1)) is CheckBox box && box.Enabled)
                        UpdatePermission((PermissionInfo)Permissions[i], role.RoleID, role.RoleName, box.Checked);
                }
        }
    }
}
