// Stand-in for DotNetNuke.Security (DNN host): input filtering, role checks of the current user, roles
// and user roles (dbo.Roles/UserRoles), login status, permission definitions; only the members the
// module calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Text.RegularExpressions;
using DotNetNuke.Data;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Security
{
    public enum SecurityAccessLevel
    {
        View = 0,
        Edit = 1,
        Host = 3,
    }

    public class PortalSecurity
    {
        [Flags]
        public enum FilterFlag
        {
            NoMarkup = 2,
            NoScripting = 4,
            NoSQL = 8,
        }

        private static readonly Regex ScriptBlock = new Regex(@"<script[^>]*>.*?</script\s*>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex ScriptTag = new Regex(@"</?(script|object|embed|applet|iframe|frame|frameset|meta|link|style)\b[^>]*>", RegexOptions.IgnoreCase);
        private static readonly Regex EventAttribute = new Regex(@"\son\w+\s*=\s*(""[^""]*""|'[^']*'|[^\s>]*)", RegexOptions.IgnoreCase);
        private static readonly Regex ScriptUrl = new Regex(@"(java|vb)script\s*:", RegexOptions.IgnoreCase);
        private static readonly Regex Markup = new Regex(@"<[^>]*>", RegexOptions.Singleline);

        public string InputFilter(string userInput, FilterFlag filterType)
        {
            if (userInput == null) return "";
            var text = userInput;
            if ((filterType & FilterFlag.NoScripting) != 0)
            {
                text = ScriptBlock.Replace(text, "");
                text = ScriptTag.Replace(text, "");
                text = EventAttribute.Replace(text, "");
                text = ScriptUrl.Replace(text, "");
            }
            // NoMarkup strips every tag in this stub, whereas DNN HTML-encodes input that contains
            // markup.
            if ((filterType & FilterFlag.NoMarkup) != 0) text = Markup.Replace(text, "");
            // NoSQL only doubles single quotes in this stub, whereas DNN's filter also removes SQL
            // keywords such as select or drop.
            if ((filterType & FilterFlag.NoSQL) != 0) text = text.Replace("'", "''");
            return text;
        }

        // Whether the current user holds the role ("All Users" always, "Unauthenticated Users" when anonymous).
        public static bool IsInRole(string role)
        {
            return !string.IsNullOrEmpty(role) && UserController.GetCurrentUserInfo().IsInRole(role);
        }

        // roles: names separated by ';'; a name starting with '!' denies.
        public static bool IsInRoles(string roles)
        {
            if (string.IsNullOrEmpty(roles)) return false;
            var user = UserController.GetCurrentUserInfo();
            if (user.IsSuperUser) return true;
            foreach (var role in roles.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (role.StartsWith("!")) { if (user.IsInRole(role.Substring(1))) return false; }
                else if (user.IsInRole(role)) return true;
            }
            return false;
        }
    }
}

namespace DotNetNuke.Security.Membership
{
    public enum UserLoginStatus
    {
        LOGIN_FAILURE = 0,
        LOGIN_SUCCESS = 1,
        LOGIN_SUPERUSER = 2,
        LOGIN_USERLOCKEDOUT = 3,
        LOGIN_USERNOTAPPROVED = 4,
        LOGIN_INSECUREADMINPASSWORD = 5,
        LOGIN_INSECUREHOSTPASSWORD = 6,
    }

    public enum UserCreateStatus
    {
        Success = 0,
        InvalidUserName = 1,
        InvalidPassword = 2,
        DuplicateUserName = 3,
    }

    /// <summary>
    /// PasswordRetrievalEnabled is fixed to false in this stub, whereas DNN takes it from the
    /// configured membership provider's settings.
    /// </summary>
    public static class MembershipProviderConfig
    {
        // Passwords are kept as salted hashes, so they cannot be read back.
        public static bool PasswordRetrievalEnabled => false;
    }
}

namespace DotNetNuke.Security.Roles
{
    public class RoleInfo
    {
        public int RoleID { get; set; } = -1;
        public int PortalID { get; set; } = -1;
        public string RoleName { get; set; } = "";

        internal static T Fill<T>(T role, DataRow row) where T : RoleInfo
        {
            role.RoleID = Db.Int(row, "RoleID");
            role.PortalID = Db.Int(row, "PortalID");
            role.RoleName = Db.Str(row, "RoleName");
            return role;
        }
    }

    public interface IRoleController
    {
        IList<UserInfo> GetUsersByRole(int portalId, string roleName);
    }

    public class RoleController : IRoleController
    {
        public RoleInfo GetRoleById(int portalId, int roleId)
        {
            return Db.First("SELECT * FROM dbo.Roles WHERE RoleID = @RoleID AND PortalID = @PortalID", r => RoleInfo.Fill(new RoleInfo(), r),
                "@RoleID", roleId, "@PortalID", portalId);
        }

        public RoleInfo GetRoleByName(int portalId, string roleName)
        {
            return Db.First("SELECT * FROM dbo.Roles WHERE RoleName = @RoleName AND PortalID = @PortalID", r => RoleInfo.Fill(new RoleInfo(), r),
                "@RoleName", roleName, "@PortalID", portalId);
        }

        public IList<UserInfo> GetUsersByRole(int portalId, string roleName)
        {
            return Db.List(UserInfo.Select + " JOIN dbo.UserRoles ur ON ur.UserID = u.UserID JOIN dbo.Roles r ON r.RoleID = ur.RoleID" +
                           " WHERE r.PortalID = @PortalID AND up.PortalId = @PortalID AND r.RoleName = @RoleName AND u.IsDeleted = 0" + RoleProvider.Current,
                UserInfo.FromRow, "@PortalID", portalId, "@RoleName", roleName);
        }
    }

    public class RoleProvider
    {
        private static readonly RoleProvider _instance = new RoleProvider();

        public static RoleProvider Instance() => _instance;

        // Only user roles in force now.
        internal const string Current = " AND (ur.EffectiveDate IS NULL OR ur.EffectiveDate <= now()) AND (ur.ExpiryDate IS NULL OR ur.ExpiryDate > now())";

        public ArrayList GetRoles(int portalId)
        {
            return new ArrayList(Db.List("SELECT * FROM dbo.Roles WHERE PortalID = @PortalID ORDER BY RoleName", r => RoleInfo.Fill(new RoleInfo(), r),
                "@PortalID", portalId));
        }

        public IList<UserRoleInfo> GetUserRoles(UserInfo user, bool includePrivate)
        {
            return Db.List("SELECT r.* FROM dbo.UserRoles ur JOIN dbo.Roles r ON r.RoleID = ur.RoleID" +
                           " WHERE ur.UserID = @UserID AND r.PortalID = @PortalID" + Current + " ORDER BY r.RoleName",
                r => RoleInfo.Fill(new UserRoleInfo(), r), "@UserID", user.UserID, "@PortalID", user.PortalID);
        }
    }
}

namespace DotNetNuke.Security.Permissions
{
    public class PermissionInfo
    {
        public int PermissionID { get; set; } = -1;
        public string PermissionCode { get; set; } = "";
        public int ModuleDefID { get; set; } = -1;
        public string PermissionKey { get; set; } = "";
        public string PermissionName { get; set; } = "";
    }

    /// <summary>
    /// The class is empty in this stub, whereas DNN's PermissionController has methods that look up
    /// and save permission definitions.
    /// </summary>
    public class PermissionController
    {
    }
}
