// Stand-in for DAO (Microsoft.Office.Interop.Access.Dao): a project database kept in a SQLite file,
// opened through Mono.Data.Sqlite. Only the members that the parts call are here. The Jet SQL they send
// is turned into SQLite's dialect by JetSql; TRANSFORM ... PIVOT cross-tabs are pivoted by Recordset.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace Microsoft.Office.Interop.Access.Dao
{
    public enum RecordsetTypeEnum { dbOpenTable = 1, dbOpenDynaset = 2, dbOpenSnapshot = 4, dbOpenForwardOnly = 8, dbOpenDynamic = 16 }

    public enum RecordsetOptionEnum { dbFailOnError = 128, dbSeeChanges = 512 }

    public enum UpdateCriteriaEnum { dbUpdateRegular = 1 }

    /// <summary>A project database: a SQLite file.</summary>
    public class Database : IDisposable
    {
        static Database()
        {
            foreach (Type t in typeof(JetSql).GetNestedTypes(BindingFlags.Public | BindingFlags.NonPublic))
                if (typeof(SqliteFunction).IsAssignableFrom(t)) SqliteFunction.RegisterFunction(t);
        }

        private readonly SqliteConnection _connection;
        private readonly Dictionary<string, string> _attached = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        private readonly bool _readOnly;
        private readonly List<Recordset> _recordsets = new List<Recordset>();
        internal Workspace Workspace;

        public Database(string path) : this(path, false) { }

        internal Database(string path, bool readOnly)
        {
            Name = path;
            _readOnly = readOnly;
            _connection = new SqliteConnection("Data Source=" + path + (readOnly ? ";Read Only=True" : ""));
            _connection.Open();
        }

        public string Name { get; private set; }

        public string Connect { get; set; } = "";

        internal SqliteConnection Connection { get { return _connection; } }

        /// <summary>Without dbFailOnError the rows that fail are skipped and the others changed, with no error, as in DAO.</summary>
        public void Execute(string Query, object Options = null)
        {
            string sql = JetSql.ToSqlite(Query, this);
            if (!(Options is IConvertible) || (Convert.ToInt32(Options) & (int)RecordsetOptionEnum.dbFailOnError) == 0)
                sql = Regex.Replace(sql, @"^\s*(INSERT|UPDATE)\b", "$1 OR IGNORE", RegexOptions.IgnoreCase);
            using (SqliteCommand cmd = Command(sql))
                cmd.ExecuteNonQuery();
        }

        public Recordset OpenRecordset(string Name, object Type = null, object Options = null, object LockEdit = null)
        {
            string sql = Name.Trim();
            if (sql.IndexOf(' ') < 0) sql = "SELECT * FROM [" + sql + "]";
            RecordsetTypeEnum type = Type == null ? RecordsetTypeEnum.dbOpenDynaset : (RecordsetTypeEnum)Convert.ToInt32(Type);
            Recordset rs = new Recordset(this, sql, type);
            _recordsets.Add(rs);
            return rs;
        }

        public TableDefs TableDefs { get { return new TableDefs(this); } }

        public Relations Relations { get { return new Relations(this); } }

        public QueryDefs QueryDefs { get { return new QueryDefs(this); } }

        public Properties Properties { get { return new Properties(this, "D:"); } }

        public Recordsets Recordsets { get { return new Recordsets(_recordsets); } }

        public bool Transactions { get { return true; } }

        public bool Updatable { get { return !_readOnly; } }

        /// <summary>The SQLite engine's version.</summary>
        public string Version { get { return _connection.ServerVersion; } }

        public TableDef CreateTableDef(object Name = null, object Attributes = null, object SourceTableName = null, object Connect = null)
        {
            return new TableDef(this, Name as string, false);
        }

        public Relation CreateRelation(object Name = null, object Table = null, object ForeignTable = null, object Attributes = null)
        {
            return new Relation(this) { Name = Name as string, Table = Table as string, ForeignTable = ForeignTable as string, Attributes = Given(Attributes) ? Convert.ToInt32(Attributes) : 0 };
        }

        /// <summary>A named query definition is stored at once (as a view), as DAO appends it.</summary>
        public QueryDef CreateQueryDef(object Name = null, object SQLText = null)
        {
            QueryDef q = new QueryDef(this, Name as string, SQLText as string, false);
            if (!string.IsNullOrEmpty(q.Name)) QueryDefs.Append(q);
            return q;
        }

        public Property CreateProperty(object Name = null, object Type = null, object Value = null, object DDL = null)
        {
            return new Property { Name = Name as string, Type = Given(Type) ? Convert.ToInt16(Type) : (short)0, Value = Given(Value) ? Value : null };
        }

        /// <summary>A SQLite file holds no password.</summary>
        public void NewPassword(string bstrOld, string bstrNew)
        {
            throw new NotSupportedException("A SQLite database has no password.");
        }

        public void Close()
        {
            _connection.Close();
            if (Workspace != null) Workspace.Databases.Remove(this);
        }

        public void Dispose() { Close(); }

        internal SqliteCommand Command(string sql, params object[] values)
        {
            SqliteCommand cmd = _connection.CreateCommand();
            cmd.CommandText = sql;
            foreach (object v in values) cmd.Parameters.Add(new SqliteParameter { Value = ToDb(v) });
            return cmd;
        }

        /// <summary>Values written as Jet keeps them: True is -1, dates are text.</summary>
        internal static object ToDb(object v)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            if (v is bool) return (bool)v ? -1L : 0L;
            if (v is DateTime) return ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss");
            if (v is short || v is int || v is byte) return Convert.ToInt64(v);
            if (v is float || v is decimal) return Convert.ToDouble(v);
            return v;
        }

        internal List<string> Columns(string table, bool numericOnly = false)
        {
            List<string> names = new List<string>();
            using (SqliteCommand cmd = Command("PRAGMA table_info([" + table + "])"))
            using (SqliteDataReader r = cmd.ExecuteReader())
                while (r.Read())
                    if (!numericOnly || System.Text.RegularExpressions.Regex.IsMatch(r.GetString(2), "INT|REAL|DOUB|FLOA|NUM|BIT", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                        names.Add(r.GetString(1));
            return names;
        }

        internal List<string> Tables(bool views = true)
        {
            List<string> names = new List<string>();
            using (SqliteCommand cmd = Command("SELECT name FROM sqlite_master WHERE type IN ('table'" + (views ? ",'view'" : "") + ") AND name NOT LIKE 'sqlite_%' AND name <> '" + Properties.Table + "' ORDER BY name"))
            using (SqliteDataReader r = cmd.ExecuteReader())
                while (r.Read()) names.Add(r.GetString(0));
            return names;
        }

        /// <summary>An optional argument left out (Nothing, or Type.Missing as COM callers pass).</summary>
        internal static bool Given(object arg) { return arg != null && !(arg is Missing); }

        internal object Scalar(string sql, params object[] values)
        {
            using (SqliteCommand cmd = Command(sql, values)) return cmd.ExecuteScalar();
        }

        /// <summary>SQLite adds no key to a table that exists: the table is made anew with the clause added.</summary>
        internal void AddConstraint(string table, string clause)
        {
            string sql = (string)Scalar("SELECT sql FROM sqlite_master WHERE type = 'table' AND name = ? COLLATE NOCASE", table);
            int close = sql.LastIndexOf(')');
            ReplaceTable(table, sql.Substring(0, close) + ", " + clause + sql.Substring(close));
        }

        /// <summary>Makes the table anew from its new CREATE statement, keeping its rows and indexes.</summary>
        internal void ReplaceTable(string table, string createSql)
        {
            string temp = "__new_" + table;
            List<string> indexes = new List<string>();
            using (SqliteCommand cmd = Command("SELECT sql FROM sqlite_master WHERE type = 'index' AND tbl_name = ? COLLATE NOCASE AND sql IS NOT NULL", table))
            using (SqliteDataReader r = cmd.ExecuteReader())
                while (r.Read()) indexes.Add(r.GetString(0));
            List<string> steps = new List<string>
            {
                "SAVEPOINT replace_table",
                System.Text.RegularExpressions.Regex.Replace(createSql, @"^\s*CREATE\s+TABLE\s+(\[[^\]]*\]|""[^""]*""|\S+)", "CREATE TABLE [" + temp + "]"),
                "INSERT INTO [" + temp + "] SELECT * FROM [" + table + "]",
                "DROP TABLE [" + table + "]",
                "ALTER TABLE [" + temp + "] RENAME TO [" + table + "]"
            };
            steps.AddRange(indexes);
            steps.Add("RELEASE replace_table");
            try
            {
                foreach (string step in steps)
                    using (SqliteCommand cmd = Command(step)) cmd.ExecuteNonQuery();
            }
            catch
            {
                using (SqliteCommand cmd = Command("ROLLBACK TO replace_table; RELEASE replace_table")) cmd.ExecuteNonQuery();
                throw;
            }
        }

        /// <summary>Jet's "T In 'file'" names a table of another database: attach the file once.</summary>
        internal string Attach(string file)
        {
            string alias;
            if (!_attached.TryGetValue(file, out alias))
            {
                alias = "ext" + _attached.Count;
                using (SqliteCommand cmd = Command("ATTACH DATABASE ? AS " + alias, file)) cmd.ExecuteNonQuery();
                _attached[file] = alias;
            }
            return alias;
        }
    }
}
