// Stand-in for DotNetNuke.Entities.Users (DNN host): users of the dbo.Users table with salted password
// hashes, their roles, the current (forms-authenticated) user, sign-in; only the members the module calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Web.Security;
using DotNetNuke.Data;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Security.Membership;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Tokens;

namespace DotNetNuke.Entities.Users
{
    [Serializable]
    public class UserMembership
    {
        public bool Approved { get; set; } = true;
        public bool LockedOut { get; set; }
        public string Password { get; set; } = "";
    }

    [Serializable]
    public class UserProfile
    {
        public string FirstName { get; set; } = "";
        public string LastName { get; set; } = "";
        public string PreferredLocale { get; set; } = "";
        public string FullName => (FirstName + " " + LastName).Trim();
    }

    [Serializable]
    public class UserInfo : IPropertyAccess
    {
        private string[] _roles;

        public int UserID { get; set; } = -1;
        public int PortalID { get; set; } = -1;
        public string Username { get; set; } = "";
        public string DisplayName { get; set; } = "";
        public string FirstName { get; set; } = "";
        public string LastName { get; set; } = "";
        public string Email { get; set; } = "";
        public bool IsSuperUser { get; set; }
        public int AffiliateID { get; set; } = -1;
        public UserMembership Membership { get; set; } = new UserMembership();
        public UserProfile Profile { get; set; } = new UserProfile();

        // Names of the roles the user holds now in the user's portal (loaded on first use).
        public string[] Roles
        {
            get
            {
                if (_roles == null)
                    _roles = UserID < 0 ? new string[0] : RoleProvider.Instance().GetUserRoles(this, true).Select(r => r.RoleName).ToArray();
                return _roles;
            }
            set { _roles = value; }
        }

        public bool IsInRole(string role)
        {
            if (IsSuperUser || role == Common.Globals.glbRoleAllUsersName) return true;
            if (role == Common.Globals.glbRoleUnauthUserName) return UserID < 0;
            return UserID > -1 && Roles.Any(r => string.Equals(r, role, StringComparison.OrdinalIgnoreCase));
        }

        public CacheLevel Cacheability => CacheLevel.notCacheable;

        public string GetProperty(string propertyName, string format, CultureInfo formatProvider, UserInfo accessingUser, Scope accessLevel, ref bool propertyNotFound)
        {
            // accessingUser and accessLevel are ignored in this stub, so every property listed
            // below is returned to any caller. DNN instead withholds properties when the accessing
            // user's scope is too low, and it knows many more property names.
            propertyNotFound = false;
            switch ((propertyName ?? "").ToLowerInvariant())
            {
                case "userid": return UserID.ToString(string.IsNullOrEmpty(format) ? "g" : format, formatProvider);
                case "portalid": return PortalID.ToString(string.IsNullOrEmpty(format) ? "g" : format, formatProvider);
                case "username": return PropertyAccess.FormatString(Username, format);
                case "displayname": return PropertyAccess.FormatString(DisplayName, format);
                case "firstname": return PropertyAccess.FormatString(FirstName, format);
                case "lastname": return PropertyAccess.FormatString(LastName, format);
                case "fullname": return PropertyAccess.FormatString((FirstName + " " + LastName).Trim(), format);
                case "email": return PropertyAccess.FormatString(Email, format);
                case "issuperuser": return PropertyAccess.Boolean2LocalizedYesNo(IsSuperUser, formatProvider);
                case "preferredlocale": return PropertyAccess.FormatString(Profile.PreferredLocale, format);
            }
            propertyNotFound = true;
            return "";
        }

        internal const string Select = "SELECT u.*, COALESCE(up.PortalId, -1) AS PortalID FROM dbo.Users u LEFT JOIN dbo.UserPortals up ON up.UserId = u.UserID";

        internal static UserInfo FromRow(DataRow row)
        {
            var user = new UserInfo
            {
                UserID = Db.Int(row, "UserID"),
                Username = Db.Str(row, "Username"),
                DisplayName = Db.Str(row, "DisplayName"),
                FirstName = Db.Str(row, "FirstName"),
                LastName = Db.Str(row, "LastName"),
                Email = Db.Str(row, "Email"),
                IsSuperUser = Db.Bool(row, "IsSuperUser"),
                AffiliateID = Db.Int(row, "AffiliateId"),
                PortalID = Db.Int(row, "PortalID"),
            };
            user.Membership = new UserMembership
            {
                Approved = Db.Bool(row, "IsApproved"),
                LockedOut = Db.Bool(row, "IsLockedOut"),
            };
            user.Profile = new UserProfile { FirstName = user.FirstName, LastName = user.LastName, PreferredLocale = Db.Str(row, "PreferredLocale") };
            return user;
        }
    }

    public class ProfilePropertyAccess : IPropertyAccess
    {
        private readonly UserInfo _user;

        public ProfilePropertyAccess(UserInfo user)
        {
            _user = user;
        }

        public CacheLevel Cacheability => CacheLevel.notCacheable;

        public string GetProperty(string propertyName, string format, CultureInfo formatProvider, UserInfo accessingUser, Scope accessLevel, ref bool propertyNotFound)
        {
            // This stub knows only these four names and ignores accessingUser and accessLevel.
            // DNN's ProfilePropertyAccess reads any defined profile property and checks its
            // visibility against the accessing user.
            propertyNotFound = false;
            switch ((propertyName ?? "").ToLowerInvariant())
            {
                case "firstname": return PropertyAccess.FormatString(_user.Profile.FirstName, format);
                case "lastname": return PropertyAccess.FormatString(_user.Profile.LastName, format);
                case "fullname": return PropertyAccess.FormatString(_user.Profile.FullName, format);
                case "preferredlocale": return PropertyAccess.FormatString(_user.Profile.PreferredLocale, format);
            }
            propertyNotFound = true;
            return "";
        }
    }

    public interface IUserController
    {
        UserInfo GetCurrentUserInfo();
        UserInfo GetUserById(int portalId, int userId);
    }

    public class UserController : IUserController
    {
        public static IUserController Instance => Framework.ServiceLocator<IUserController, UserController>.Instance;

        UserInfo IUserController.GetCurrentUserInfo() => GetCurrentUserInfo();

        UserInfo IUserController.GetUserById(int portalId, int userId) => GetUserById(portalId, userId);

        public UserInfo GetUser(int portalId, int userId) => GetUserById(portalId, userId);

        // A user of the portal, or a superuser (who belongs to every portal, so is read as the portal's).
        private static UserInfo Find(int portalId, string where, params object[] args)
        {
            var all = new List<object>(args) { "@PortalId", portalId };
            var user = Db.First(UserInfo.Select + " WHERE " + where + " AND (up.PortalId = @PortalId OR u.IsSuperUser = 1) AND u.IsDeleted = 0" +
                                " ORDER BY (up.PortalId = @PortalId) DESC NULLS LAST", UserInfo.FromRow, all.ToArray());
            if (user != null && user.IsSuperUser) user.PortalID = portalId;
            return user;
        }

        public static UserInfo GetUserById(int portalId, int userId)
        {
            return RequestCache.Get("user" + portalId + ":" + userId, () => Find(portalId, "u.UserID = @UserID", "@UserID", userId));
        }

        public static UserInfo GetUserByName(int portalId, string username)
        {
            return Find(portalId, "u.Username = @Username", "@Username", username);
        }

        public static ArrayList GetUsersByEmail(int portalId, string emailToMatch, int pageIndex, int pageSize, ref int totalRecords)
        {
            var users = Db.List(UserInfo.Select + " WHERE u.Email = @Email AND up.PortalId = @PortalId AND u.IsDeleted = 0 ORDER BY u.UserID",
                UserInfo.FromRow, "@Email", emailToMatch, "@PortalId", portalId);
            totalRecords = users.Count;
            return new ArrayList(pageSize > 0 ? users.Skip(pageIndex * pageSize).Take(pageSize).ToList() : users);
        }

        // The signed-in user of this request (set by UserLogin, else from the forms-authentication
        // identity); a new UserInfo with UserID -1 for anonymous requests.
        public static UserInfo GetCurrentUserInfo()
        {
            var context = HttpContext.Current;
            if (context == null) return new UserInfo();
            if (context.Items["UserInfo"] is UserInfo current) return current;
            UserInfo user = null;
            if (context.Request.IsAuthenticated && context.User?.Identity?.Name is string name && name != "")
            {
                var portal = PortalSettings.Current;
                user = GetUserByName(portal == null ? -1 : portal.PortalId, name);
            }
            user = user ?? new UserInfo { PortalID = PortalSettings.Current?.PortalId ?? -1 };
            context.Items["UserInfo"] = user;
            return user;
        }

        internal static string HashPassword(string salt, string password)
        {
            // This stub stores an SHA-256 hash of salt plus password in dbo.Users. DNN leaves
            // password storage to the ASP.NET membership provider.
            using (var sha = SHA256.Create())
                return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(salt + password)));
        }

        public static UserInfo ValidateUser(int portalId, string username, string password, string verificationCode, string portalName, string ip, ref UserLoginStatus loginStatus)
        {
            loginStatus = UserLoginStatus.LOGIN_FAILURE;
            var user = GetUserByName(portalId, username);
            if (user == null) return null;
            var row = Db.Table("SELECT PasswordSalt, PasswordHash FROM dbo.Users WHERE UserID = @UserID", "@UserID", user.UserID).Rows[0];
            if (user.Membership.LockedOut) { loginStatus = UserLoginStatus.LOGIN_USERLOCKEDOUT; return null; }
            if (!user.Membership.Approved) { loginStatus = UserLoginStatus.LOGIN_USERNOTAPPROVED; return null; }
            if (HashPassword(Db.Str(row, "PasswordSalt"), password ?? "") != Db.Str(row, "PasswordHash")) return null;
            loginStatus = user.IsSuperUser ? UserLoginStatus.LOGIN_SUPERUSER : UserLoginStatus.LOGIN_SUCCESS;
            return user;
        }

        // Signs the user in: forms-authentication cookie, and the user becomes this request's user.
        public static void UserLogin(int portalId, UserInfo user, string portalName, string ip, bool createPersistentCookie)
        {
            Db.Execute("UPDATE dbo.Users SET LastLoginDate = now() WHERE UserID = @UserID", "@UserID", user.UserID);
            var context = HttpContext.Current;
            if (context == null) return;
            FormsAuthentication.SetAuthCookie(user.Username, createPersistentCookie);
            context.Items["UserInfo"] = user;
            context.User = new System.Security.Principal.GenericPrincipal(new System.Security.Principal.GenericIdentity(user.Username, "Forms"), user.Roles);
        }

        // Adds the user (password from Membership.Password, kept as a salted hash); a portal user joins
        // the portal and its registered-users role.
        public static UserCreateStatus CreateUser(ref UserInfo user)
        {
            if (string.IsNullOrEmpty(user.Username)) return UserCreateStatus.InvalidUserName;
            if (string.IsNullOrEmpty(user.Membership.Password)) return UserCreateStatus.InvalidPassword;
            if (Db.Scalar("SELECT 1 FROM dbo.Users WHERE Username = @Username", "@Username", user.Username) != null) return UserCreateStatus.DuplicateUserName;
            var salt = Convert.ToBase64String(Guid.NewGuid().ToByteArray());
            user.UserID = Convert.ToInt32(Db.Scalar(
                "INSERT INTO dbo.Users (Username, FirstName, LastName, DisplayName, Email, IsSuperUser, AffiliateId, IsApproved, IsLockedOut, PasswordSalt, PasswordHash, PreferredLocale)" +
                " VALUES (@Username, @FirstName, @LastName, @DisplayName, @Email, @IsSuperUser, @AffiliateId, @IsApproved, 0, @Salt, @Hash, @PreferredLocale) RETURNING UserID",
                "@Username", user.Username, "@FirstName", user.FirstName, "@LastName", user.LastName, "@DisplayName", user.DisplayName, "@Email", user.Email,
                "@IsSuperUser", (short)(user.IsSuperUser ? 1 : 0), "@AffiliateId", user.AffiliateID < 0 ? null : (object)user.AffiliateID,
                "@IsApproved", (short)(user.Membership.Approved ? 1 : 0), "@Salt", salt, "@Hash", HashPassword(salt, user.Membership.Password),
                "@PreferredLocale", user.Profile.PreferredLocale));
            if (user.PortalID > -1)
            {
                Db.Execute("INSERT INTO dbo.UserPortals (UserId, PortalId) VALUES (@UserId, @PortalId)", "@UserId", user.UserID, "@PortalId", user.PortalID);
                Db.Execute("INSERT INTO dbo.UserRoles (UserID, RoleID) SELECT @UserId, RegisteredRoleId FROM dbo.Portals WHERE PortalID = @PortalId AND RegisteredRoleId IS NOT NULL",
                    "@UserId", user.UserID, "@PortalId", user.PortalID);
            }
            return UserCreateStatus.Success;
        }

        // Removes the user with its portal memberships and roles.
        public static bool DeleteUser(ref UserInfo user, bool notify, bool deleteAdmin)
        {
            // notify and deleteAdmin are ignored here, and the user's rows are removed outright.
            // DNN marks the user as deleted instead, sends a notification when notify is true, and
            // refuses to delete the portal administrator unless deleteAdmin is true.
            Db.Execute("DELETE FROM dbo.UserRoles WHERE UserID = @UserID", "@UserID", user.UserID);
            Db.Execute("DELETE FROM dbo.UserPortals WHERE UserId = @UserID", "@UserID", user.UserID);
            return Db.Execute("DELETE FROM dbo.Users WHERE UserID = @UserID", "@UserID", user.UserID) > 0;
        }

        // Passwords are stored as salted hashes and cannot be read back.
        public static string GetPassword(UserInfo user, string passwordAnswer)
        {
            throw new InvalidOperationException("Passwords are stored as hashes and cannot be retrieved");
        }
    }

    public class UserRoleInfo : RoleInfo
    {
    }
}
