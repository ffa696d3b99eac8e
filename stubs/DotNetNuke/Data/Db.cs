// Stand-in for DotNetNuke's data access: the helper the stand-in's controllers use to reach the DNN
// tables (schema dbo, see Schema.sql) in PostgreSQL through Npgsql, always with parameters.
using System;
using System.Collections.Generic;
using System.Data;
using Npgsql;

namespace DotNetNuke.Data
{
    internal static class Db
    {
        // args are name/value pairs: "@PortalId", 0, "@Name", "x"
        private static NpgsqlCommand Command(NpgsqlConnection connection, string sql, object[] args)
        {
            var cmd = new NpgsqlCommand(sql, connection);
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                // Text goes untyped, so the server takes the column's type (citext compares without case).
                if (args[i + 1] is string text) cmd.Parameters.Add(new NpgsqlParameter((string)args[i], NpgsqlTypes.NpgsqlDbType.Unknown) { Value = text });
                else cmd.Parameters.AddWithValue((string)args[i], args[i + 1] ?? DBNull.Value);
            }
            return cmd;
        }

        private static NpgsqlConnection Open()
        {
            var connection = new NpgsqlConnection(Common.Utilities.Config.GetConnectionString());
            connection.Open();
            return connection;
        }

        public static DataTable Table(string sql, params object[] args)
        {
            using (var connection = Open())
            using (var cmd = Command(connection, sql, args))
            using (var reader = cmd.ExecuteReader())
            {
                var table = new DataTable();
                table.Load(reader);
                return table;
            }
        }

        public static IDataReader Reader(string sql, params object[] args)
        {
            return Table(sql, args).CreateDataReader();
        }

        public static List<T> List<T>(string sql, Func<DataRow, T> map, params object[] args)
        {
            var list = new List<T>();
            foreach (DataRow row in Table(sql, args).Rows) list.Add(map(row));
            return list;
        }

        public static T First<T>(string sql, Func<DataRow, T> map, params object[] args) where T : class
        {
            var table = Table(sql, args);
            return table.Rows.Count == 0 ? null : map(table.Rows[0]);
        }

        public static int Execute(string sql, params object[] args)
        {
            using (var connection = Open())
            using (var cmd = Command(connection, sql, args))
                return cmd.ExecuteNonQuery();
        }

        public static object Scalar(string sql, params object[] args)
        {
            using (var connection = Open())
            using (var cmd = Command(connection, sql, args))
            {
                var value = cmd.ExecuteScalar();
                return value == DBNull.Value ? null : value;
            }
        }

        // Column readers that turn NULL into the DNN null values.
        public static int Int(DataRow row, string column)
        {
            if (!row.Table.Columns.Contains(column) || row.IsNull(column)) return -1;
            return Convert.ToInt32(row[column]);
        }

        public static string Str(DataRow row, string column)
        {
            if (!row.Table.Columns.Contains(column) || row.IsNull(column)) return "";
            return Convert.ToString(row[column]);
        }

        public static bool Bool(DataRow row, string column)
        {
            if (!row.Table.Columns.Contains(column) || row.IsNull(column)) return false;
            return Convert.ToInt32(row[column]) != 0;
        }

        public static DateTime Date(DataRow row, string column)
        {
            if (!row.Table.Columns.Contains(column) || row.IsNull(column)) return DateTime.MinValue;
            return Convert.ToDateTime(row[column]);
        }
    }
}
