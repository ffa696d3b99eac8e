// Stand-in for DotNetNuke.Data.DataProvider (DNN host's own data provider): runs SQL text against the DNN
// database (PostgreSQL) after replacing {databaseOwner}/{objectQualifier}; only the members the module calls.
using System;
using System.Data;

namespace DotNetNuke.Data
{
    public class DataProvider
    {
        private static readonly DataProvider _instance = new DataProvider();

        public static DataProvider Instance() => _instance;

        public string DatabaseOwner => "dbo.";
        public string ObjectQualifier => "";

        private string Replace(string sql)
        {
            return sql.Replace("{databaseOwner}", DatabaseOwner).Replace("{objectQualifier}", ObjectQualifier);
        }

        // The rows of the query, or Nothing when it fails.
        public IDataReader ExecuteSQL(string sql)
        {
            try { return Db.Reader(Replace(sql)); }
            catch (Exception exc)
            {
                Services.Exceptions.Exceptions.LogException(exc);
                return null;
            }
        }

        public IDataReader GetDesktopModules()
        {
            return Db.Reader("SELECT * FROM dbo.DesktopModules ORDER BY ModuleName");
        }

        // The installed packages (all of them for portalId -1).
        public IDataReader GetPackages(int portalId)
        {
            return Db.Reader("SELECT * FROM dbo.Packages WHERE @PortalID = -1 OR PortalID = @PortalID OR PortalID IS NULL ORDER BY Name", "@PortalID", portalId);
        }
    }
}
