// Stands in for Microsoft.ApplicationBlocks.Data.SqlHelper (the Data Access Application Block): the four
// members the module calls, handing on to PostgreSQL through Npgsql instead of SQL Server.
//
// A stored procedure "owner.name" called with values becomes  SELECT * FROM owner.name(@p0, @p1, ...)
// with the values in the caller's order (the module's schema has one function per procedure, taking the
// procedure's arguments by position). How values are sent, in both forms of call:
//   Boolean  -> smallint 1/0 (every SQL Server bit is a smallint in the PostgreSQL schema)
//   String   -> citext (compares without case, as SQL Server's collation does)
//   rows of SqlDataRecord (a table-valued parameter) -> jsonb: an array of objects, one per row, keyed by
//            the column names
//   Nothing / DBNull -> NULL (untyped, so PostgreSQL takes the function's parameter type)
// CommandType.Text runs the given T-SQL after the rewrite in TSql.cs.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using Microsoft.SqlServer.Server;
using Npgsql;
using NpgsqlTypes;

namespace Microsoft.ApplicationBlocks.Data
{
    public sealed class SqlHelper
    {
        private SqlHelper() { }

        public static IDataReader ExecuteReader(string connectionString, string spName, params object[] parameterValues)
        {
            return Reader(connectionString, ProcedureCall(spName, parameterValues));
        }

        public static IDataReader ExecuteReader(string connectionString, CommandType commandType, string commandText)
        {
            return ExecuteReader(connectionString, commandType, commandText, null);
        }

        public static IDataReader ExecuteReader(string connectionString, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            return Reader(connectionString, TextCommand(commandType, commandText, commandParameters));
        }

        public static int ExecuteNonQuery(string connectionString, string spName, params object[] parameterValues)
        {
            return Run(connectionString, ProcedureCall(spName, parameterValues), c => c.ExecuteNonQuery());
        }

        public static int ExecuteNonQuery(string connectionString, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            return Run(connectionString, TextCommand(commandType, commandText, commandParameters), c => c.ExecuteNonQuery());
        }

        public static object ExecuteScalar(string connectionString, string spName, params object[] parameterValues)
        {
            return Run(connectionString, ProcedureCall(spName, parameterValues), c => c.ExecuteScalar());
        }

        public static object ExecuteScalar(string connectionString, CommandType commandType, string commandText)
        {
            return ExecuteScalar(connectionString, commandType, commandText, null);
        }

        public static object ExecuteScalar(string connectionString, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            return Run(connectionString, TextCommand(commandType, commandText, commandParameters), c => c.ExecuteScalar());
        }

        // The procedure returns its XML as text (one or more rows, as FOR XML does); the callers read
        // either one document or a run of fragments. Only the connection's connection string is used.
        public static XmlReader ExecuteXmlReader(SqlConnection connection, string spName, params object[] parameterValues)
        {
            var xml = new StringBuilder();
            using (var reader = ExecuteReader(connection.ConnectionString, spName, parameterValues))
                while (reader.Read())
                    if (!reader.IsDBNull(0)) xml.Append(reader.GetValue(0));
            return XmlReader.Create(new StringReader(xml.ToString()), new XmlReaderSettings { ConformanceLevel = ConformanceLevel.Fragment });
        }

        private static NpgsqlCommand ProcedureCall(string spName, object[] values)
        {
            var command = new NpgsqlCommand();
            var names = new List<string>();
            for (int i = 0; values != null && i < values.Length; i++)
            {
                names.Add("@p" + i);
                command.Parameters.Add(Parameter("p" + i, values[i]));
            }
            command.CommandText = "SELECT * FROM " + spName + "(" + string.Join(", ", names) + ")";
            return command;
        }

        private static NpgsqlCommand TextCommand(CommandType commandType, string commandText, SqlParameter[] parameters)
        {
            if (commandType != CommandType.Text)
                throw new NotSupportedException("SqlHelper stand-in: only CommandType.Text or a procedure name with values");
            var command = new NpgsqlCommand(TSql.Rewrite(commandText));
            if (parameters != null)
                foreach (var p in parameters)
                    if (p != null) command.Parameters.Add(Parameter(p.ParameterName.TrimStart('@'), p.Value));
            return command;
        }

        private static NpgsqlParameter Parameter(string name, object value)
        {
            if (value == null || value is DBNull) return new NpgsqlParameter(name, DBNull.Value);
            if (value is bool b) return new NpgsqlParameter(name, NpgsqlDbType.Smallint) { Value = (short)(b ? 1 : 0) };
            if (value is string || value is char) return new NpgsqlParameter(name, NpgsqlDbType.Citext) { Value = value.ToString() };
            if (value is Enum) return new NpgsqlParameter(name, NpgsqlDbType.Integer) { Value = Convert.ToInt32(value) };
            if (value is IEnumerable<SqlDataRecord> rows)
                return new NpgsqlParameter(name, NpgsqlDbType.Jsonb) { Value = Rows(rows) };
            if (value is DateTime) return new NpgsqlParameter(name, NpgsqlDbType.Timestamp) { Value = value };
            return new NpgsqlParameter(name, value);
        }

        // A table-valued parameter as a JSON array of row objects.
        private static string Rows(IEnumerable<SqlDataRecord> records)
        {
            var json = new StringBuilder("[");
            foreach (var record in records)
            {
                if (json.Length > 1) json.Append(',');
                json.Append('{');
                for (int i = 0; i < record.FieldCount; i++)
                {
                    if (i > 0) json.Append(',');
                    JsonString(json, record.GetName(i));
                    json.Append(':');
                    object v = record.GetValue(i);
                    if (v == null || v is DBNull) json.Append("null");
                    else if (v is bool b) json.Append(b ? '1' : '0');
                    else if (v is DateTime d) JsonString(json, d.ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture));
                    else if (v is string || v is Guid || v is char) JsonString(json, v.ToString());
                    else json.Append(Convert.ToString(v, CultureInfo.InvariantCulture));
                }
                json.Append('}');
            }
            return json.Append(']').ToString();
        }

        private static void JsonString(StringBuilder json, string s)
        {
            json.Append('"');
            foreach (char c in s)
            {
                if (c == '"' || c == '\\') json.Append('\\').Append(c);
                else if (c < ' ') json.Append("\\u").Append(((int)c).ToString("x4"));
                else json.Append(c);
            }
            json.Append('"');
        }

        // The reader owns the connection: closing it closes the connection.
        private static IDataReader Reader(string connectionString, NpgsqlCommand command)
        {
            var connection = new NpgsqlConnection(connectionString);
            try
            {
                connection.Open();
                command.Connection = connection;
                return command.ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch
            {
                connection.Dispose();
                throw;
            }
        }

        private static T Run<T>(string connectionString, NpgsqlCommand command, Func<NpgsqlCommand, T> run)
        {
            using (var connection = new NpgsqlConnection(connectionString))
            using (command)
            {
                connection.Open();
                command.Connection = connection;
                return run(command);
            }
        }
    }
}
