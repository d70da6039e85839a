// Stand-in for DAO (Microsoft.Office.Interop.Access.Dao): a project database kept in a SQLite file,
// opened through Mono.Data.Sqlite. Only the members that the parts call are here. The Jet SQL they send
// is turned into SQLite's dialect by JetSql; TRANSFORM ... PIVOT cross-tabs are pivoted by Recordset.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using Mono.Data.Sqlite;

namespace Microsoft.Office.Interop.Access.Dao
{
    public enum RecordsetTypeEnum { dbOpenTable = 1, dbOpenDynaset = 2, dbOpenSnapshot = 4, dbOpenForwardOnly = 8, dbOpenDynamic = 16 }

    public enum RecordsetOptionEnum { dbDenyWrite = 1, dbDenyRead = 2, dbReadOnly = 4, dbAppendOnly = 8, dbInconsistent = 16, dbConsistent = 32, dbSQLPassThrough = 64, dbFailOnError = 128, dbForwardOnly = 256, dbSeeChanges = 512, dbRunAsync = 1024, dbExecDirect = 2048 }

    public enum UpdateCriteriaEnum { dbUpdateBatch = 4, dbUpdateRegular = 1, dbUpdateCurrentRecord = 2 }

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

        public Database(string path)
        {
            Name = path;
            _connection = new SqliteConnection("Data Source=" + path);
            _connection.Open();
        }

        public string Name { get; private set; }

        public string Connect { get; set; } = "";

        public int RecordsAffected { get; private set; }

        internal SqliteConnection Connection { get { return _connection; } }

        public void Execute(string Query, object Options = null)
        {
            using (SqliteCommand cmd = Command(JetSql.ToSqlite(Query, this)))
                RecordsAffected = cmd.ExecuteNonQuery();
        }

        public Recordset OpenRecordset(string Name, object Type = null, object Options = null, object LockEdit = null)
        {
            string sql = Name.Trim();
            if (sql.IndexOf(' ') < 0) sql = "SELECT * FROM [" + sql + "]";
            RecordsetTypeEnum type = Type == null ? RecordsetTypeEnum.dbOpenDynaset : (RecordsetTypeEnum)Convert.ToInt32(Type);
            return new Recordset(this, sql, type);
        }

        public TableDefs TableDefs { get { return new TableDefs(this); } }

        public Relations Relations { get { return new Relations(this); } }

        public void Close() { _connection.Close(); }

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

        internal List<string> Tables()
        {
            List<string> names = new List<string>();
            using (SqliteCommand cmd = Command("SELECT name FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite_%' ORDER BY name"))
            using (SqliteDataReader r = cmd.ExecuteReader())
                while (r.Read()) names.Add(r.GetString(0));
            return names;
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

    /// <summary>Table definitions of the database, by name (any case) or position.</summary>
    public class TableDefs : IEnumerable
    {
        private readonly Database _db;
        private readonly List<string> _names;

        internal TableDefs(Database db) { _db = db; _names = db.Tables(); }

        public int Count { get { return _names.Count; } }

        public TableDef this[object Item]
        {
            get
            {
                if (Item is string)
                {
                    string name = _names.Find(n => string.Equals(n, (string)Item, StringComparison.OrdinalIgnoreCase));
                    if (name == null) throw new KeyNotFoundException("Item not found in this collection.");
                    return new TableDef(_db, name);
                }
                return new TableDef(_db, _names[Convert.ToInt32(Item)]);
            }
        }

        public IEnumerator GetEnumerator()
        {
            foreach (string n in _names) yield return new TableDef(_db, n);
        }
    }

    public class TableDef
    {
        private readonly Database _db;

        internal TableDef(Database db, string name) { _db = db; Name = name; }

        public string Name { get; private set; }

        public Fields Fields
        {
            get
            {
                List<Field> list = new List<Field>();
                foreach (string c in _db.Columns(Name)) list.Add(new Field(c));
                return new Fields(list);
            }
        }

        /// <summary>Custom properties (captions) are not kept: a name asked for gives Nothing.</summary>
        public Properties Properties { get { return new Properties(); } }
    }

    public class Properties : IEnumerable
    {
        public Property this[object Item] { get { return null; } }

        public IEnumerator GetEnumerator() { yield break; }
    }

    public class Property
    {
        public string Name { get; set; }

        public object Value { get; set; }
    }

    /// <summary>Relations read from the SQLite foreign keys: Table is the parent, ForeignTable the child.</summary>
    public class Relations : IEnumerable
    {
        private readonly List<Relation> _list = new List<Relation>();

        internal Relations(Database db)
        {
            foreach (string child in db.Tables())
                using (SqliteCommand cmd = db.Command("PRAGMA foreign_key_list([" + child + "])"))
                using (SqliteDataReader r = cmd.ExecuteReader())
                    while (r.Read())
                        _list.Add(new Relation { Name = r.GetString(2) + child, Table = r.GetString(2), ForeignTable = child });
        }

        public int Count { get { return _list.Count; } }

        public IEnumerator GetEnumerator() { return _list.GetEnumerator(); }
    }

    public class Relation
    {
        public string Name { get; set; }

        public string Table { get; set; }

        public string ForeignTable { get; set; }
    }
}
