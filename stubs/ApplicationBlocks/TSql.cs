// Part of the SqlHelper stand-in: turns the module's inline T-SQL (the text it hands to SqlHelper with
// CommandType.Text) into PostgreSQL. Only the constructs that SQL uses are rewritten, outside string literals:
//   DECLARE @v ... / SELECT @v = (expr) / SET @v = expr   the lines go; later @v become (expr)
//   [name]                  "name" in lower case (the schema's identifiers are unquoted, so lower case)
//   ISNULL(a, b)            COALESCE(a, b)
//   GETDATE()               LOCALTIMESTAMP (.NET's Now is local time too)
//   DATEADD(unit, n, d)     (d + (n) * INTERVAL '1 unit')
//   CAST(x AS BIT)          CAST(x AS smallint) (bit columns are smallint 0/1 in the schema)
//   'a' + x, x + 'a'        'a' || x, x || 'a' (a + next to a string literal joins strings)
//   statements on their own lines  a ; before a line starting INSERT, DELETE, UPDATE or END, so a
//                           BEGIN ... END block runs as one transaction (SqlDataProvider.SetEntryCategories)
// T-SQL that only code outside SqlHelper sends (SqlStorageProvider's DATALENGTH/SCOPE_IDENTITY) never
// reaches here; the script runner (ExecuteScript) splits its GO batches before.
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

namespace Microsoft.ApplicationBlocks.Data
{
    internal static class TSql
    {
        private static readonly Regex Declare = new Regex(@"^[ \t]*DECLARE[ \t]+@\w+[^\r\n]*\r?\n?", RegexOptions.IgnoreCase | RegexOptions.Multiline);
        private static readonly Regex Assign = new Regex(@"^[ \t]*(?:SELECT|SET)[ \t]+@(\w+)[ \t]*=[ \t]*([^\r\n]*?)[ \t]*\r?\n", RegexOptions.IgnoreCase | RegexOptions.Multiline);
        private static readonly Regex Bracket = new Regex(@"\[([^\]]+)\]");
        private static readonly Regex IsNull = new Regex(@"\bISNULL\s*\(", RegexOptions.IgnoreCase);
        private static readonly Regex GetDate = new Regex(@"\bGETDATE\s*\(\s*\)", RegexOptions.IgnoreCase);
        private static readonly Regex DateAdd = new Regex(@"\bDATEADD\s*\(", RegexOptions.IgnoreCase);
        private static readonly Regex AsBit = new Regex(@"\bAS\s+BIT\b", RegexOptions.IgnoreCase);
        private static readonly Regex NextStatement = new Regex(@"(?<=\S)(?=[ \t]*(?:\r?\n[ \t]*)+(?:INSERT|DELETE|UPDATE|END)\b)", RegexOptions.IgnoreCase);

        public static string Rewrite(string sql)
        {
            sql = NextStatement.Replace(Variables(sql), ";");
            var parts = Split(sql);
            for (int i = 0; i < parts.Count; i += 2)
            {
                string code = parts[i];
                code = Bracket.Replace(code, m => "\"" + m.Groups[1].Value.ToLowerInvariant() + "\"");
                code = IsNull.Replace(code, "COALESCE(");
                code = GetDate.Replace(code, "LOCALTIMESTAMP");
                code = AsBit.Replace(code, "AS smallint");
                parts[i] = code;
            }
            Concatenation(parts);
            return DateAdds(string.Concat(parts));
        }

        // T-SQL variables set once from a value: the value takes the variable's place.
        private static string Variables(string sql)
        {
            var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            sql = Declare.Replace(sql, "");
            sql = Assign.Replace(sql, m => { values[m.Groups[1].Value] = "(" + m.Groups[2].Value + ")"; return ""; });
            foreach (var v in values)
                sql = Regex.Replace(sql, "@" + v.Key + @"\b", v.Value.Replace("$", "$$"), RegexOptions.IgnoreCase);
            return sql;
        }

        // Alternating pieces: code, 'literal', code, 'literal', ..., code.
        private static List<string> Split(string sql)
        {
            var parts = new List<string>();
            int start = 0, i = 0;
            while (i < sql.Length)
            {
                if (sql[i] != '\'') { i++; continue; }
                parts.Add(sql.Substring(start, i - start));
                int end = i + 1;
                while (end < sql.Length && !(sql[end] == '\'' && (end + 1 >= sql.Length || sql[end + 1] != '\''))) end += sql[end] == '\'' ? 2 : 1;
                end = Math.Min(end + 1, sql.Length);
                parts.Add(sql.Substring(i, end - i));
                start = i = end;
            }
            parts.Add(sql.Substring(start));
            return parts;
        }

        private static void Concatenation(List<string> parts)
        {
            for (int i = 0; i < parts.Count; i += 2)
            {
                var code = new StringBuilder(parts[i]);
                for (int k = 0; k < code.Length; k++)
                {
                    if (code[k] != '+') continue;
                    bool literalBefore = i > 0 && code.ToString(0, k).Trim().Length == 0;
                    bool literalAfter = i + 1 < parts.Count && code.ToString(k + 1, code.Length - k - 1).Trim().Length == 0;
                    if (!literalBefore && !literalAfter) continue;
                    code.Remove(k, 1).Insert(k, "||");
                    k++;
                }
                parts[i] = code.ToString();
            }
        }

        private static string DateAdds(string sql)
        {
            Match m;
            while ((m = DateAdd.Match(sql)).Success)
            {
                var args = new List<string>();
                int depth = 0, from = m.Index + m.Length, k = from;
                for (; k < sql.Length; k++)
                {
                    char c = sql[k];
                    if (c == '(') depth++;
                    else if (c == ')' && depth-- == 0) break;
                    else if (c == ',' && depth == 0) { args.Add(sql.Substring(from, k - from).Trim()); from = k + 1; }
                }
                args.Add(sql.Substring(from, k - from).Trim());
                string pg = "(" + args[2] + " + (" + args[1] + ") * INTERVAL '1 " + args[0].ToLowerInvariant() + "')";
                sql = sql.Substring(0, m.Index) + pg + sql.Substring(Math.Min(k + 1, sql.Length));
            }
            return sql;
        }
    }
}
