// Part of the DAO stand-in: turns the Jet SQL the parts send into SQLite's dialect (DELETE *, & for
// joining text, True/False, * and ? in LIKE patterns, "T In 'file'") and registers the Jet functions
// SQLite lacks (IIf, natural Log, First, StDev).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace Microsoft.Office.Interop.Access.Dao
{
    internal static class JetSql
    {
        internal static string ToSqlite(string sql, Database db)
        {
            sql = Regex.Replace(sql, @"\[?(\w+)\]?\s+IN\s+'([^']*)'", m => db.Attach(m.Groups[2].Value) + ".[" + m.Groups[1].Value + "]", RegexOptions.IgnoreCase);
            Match update = Regex.Match(sql, @"^\s*UPDATE\s+\[?(\w+)\]?\s+SET\s", RegexOptions.IgnoreCase);
            if (update.Success)
            {
                // Jet stores an empty text given to a number field as Null.
                List<string> numeric = db.Columns(update.Groups[1].Value, true);
                Match where = Regex.Match(sql, @"\sWHERE\s", RegexOptions.IgnoreCase);
                int end = where.Success ? where.Index : sql.Length;
                sql = Regex.Replace(sql.Substring(0, end), @"\[?(\w+)\]?\s*=\s*''",
                    m => numeric.Contains(m.Groups[1].Value, StringComparer.OrdinalIgnoreCase) ? m.Groups[1].Value + " = NULL" : m.Value) + sql.Substring(end);
            }
            StringBuilder sb = new StringBuilder();
            bool likeNext = false;
            int i = 0;
            while (i < sql.Length)
            {
                char c = sql[i];
                if (c == '\'' || c == '"')
                {
                    int end = i + 1;
                    while (end < sql.Length)
                    {
                        if (sql[end] == c)
                        {
                            if (end + 1 < sql.Length && sql[end + 1] == c) { end += 2; continue; }
                            break;
                        }
                        end++;
                    }
                    string literal = sql.Substring(i + 1, Math.Min(end, sql.Length) - i - 1);
                    if (c == '"') literal = literal.Replace("\"\"", "\"").Replace("'", "''");
                    if (likeNext) literal = literal.Replace('*', '%').Replace('?', '_');
                    sb.Append('\'').Append(literal).Append('\'');
                    i = end + 1;
                    likeNext = false;
                    continue;
                }
                int next = i;
                while (next < sql.Length && sql[next] != '\'' && sql[next] != '"') next++;
                string code = sql.Substring(i, next - i);
                code = Regex.Replace(code, @"\bDELETE\s+\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase);
                code = code.Replace("&", "||");
                code = Regex.Replace(code, @"(?<![\w.\[])True\b", "-1", RegexOptions.IgnoreCase);
                code = Regex.Replace(code, @"(?<![\w.\[])False\b", "0", RegexOptions.IgnoreCase);
                likeNext = Regex.IsMatch(code, @"\bLIKE\s*$", RegexOptions.IgnoreCase);
                sb.Append(code);
                i = next;
            }
            return sb.ToString();
        }

        private static bool Truth(object v)
        {
            if (v == null || v is DBNull) return false;
            if (v is string) { double d; return double.TryParse((string)v, out d) ? d != 0 : ((string)v).Length > 0; }
            return Convert.ToDouble(v) != 0;
        }

        [SqliteFunction(Name = "IIF", Arguments = 3, FuncType = FunctionType.Scalar)]
        public class IIf : SqliteFunction
        {
            public override object Invoke(object[] args) { return Truth(args[0]) ? args[1] : args[2]; }
        }

        [SqliteFunction(Name = "LOG", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class Log : SqliteFunction
        {
            public override object Invoke(object[] args) { return args[0] is DBNull || args[0] == null ? (object)DBNull.Value : Math.Log(Convert.ToDouble(args[0])); }
        }

        [SqliteFunction(Name = "FIRST", Arguments = 1, FuncType = FunctionType.Aggregate)]
        public class First : SqliteFunction
        {
            public override void Step(object[] args, int stepNumber, ref object contextData) { if (stepNumber == 1) contextData = args[0]; }

            public override object Final(object contextData) { return contextData ?? DBNull.Value; }
        }

        /// <summary>Sample standard deviation of the non-null values; Null under two values, as in Jet.</summary>
        [SqliteFunction(Name = "STDEV", Arguments = 1, FuncType = FunctionType.Aggregate)]
        public class StDev : SqliteFunction
        {
            public override void Step(object[] args, int stepNumber, ref object contextData)
            {
                List<double> values = (List<double>)(contextData ?? (contextData = new List<double>()));
                if (!(args[0] is DBNull) && args[0] != null) values.Add(Convert.ToDouble(args[0]));
            }

            public override object Final(object contextData)
            {
                List<double> v = (List<double>)contextData;
                if (v == null || v.Count < 2) return DBNull.Value;
                double mean = 0, ss = 0;
                foreach (double x in v) mean += x / v.Count;
                foreach (double x in v) ss += (x - mean) * (x - mean);
                return Math.Sqrt(ss / (v.Count - 1));
            }
        }
    }
}
