// Part of the DAO stand-in: the definitions of a database kept in the SQLite file itself. Table
// definitions, their fields and indexes are SQLite's tables, columns and indexes; relations are its
// foreign keys; query definitions are its views; custom properties are rows of one catalog table.
// SQLite cannot add a key to a table that exists, so a primary key or relation appended later makes
// the table anew with the key and copies its rows over.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace Microsoft.Office.Interop.Access.Dao
{
    /// <summary>Field types (DAO's values) and the SQL type names they are written with.</summary>
    internal static class FieldTypes
    {
        private static readonly Dictionary<short, string> Names = new Dictionary<short, string>
        {
            { 1, "BOOLEAN" }, { 2, "BYTE" }, { 3, "SHORT" }, { 4, "LONG" }, { 5, "CURRENCY" }, { 6, "SINGLE" }, { 7, "DOUBLE" },
            { 8, "DATETIME" }, { 9, "BINARY" }, { 10, "TEXT" }, { 11, "LONGBINARY" }, { 12, "MEMO" }, { 15, "GUID" }, { 16, "BIGINT" }, { 20, "DECIMAL" }
        };

        private static readonly Dictionary<string, short> Read = new Dictionary<string, short>(StringComparer.OrdinalIgnoreCase)
        {
            { "BIT", 1 }, { "YESNO", 1 }, { "TINYINT", 2 }, { "SMALLINT", 3 }, { "INT", 4 }, { "INTEGER", 4 }, { "MONEY", 5 }, { "REAL", 7 },
            { "FLOAT", 7 }, { "DATE", 8 }, { "VARBINARY", 9 }, { "VARCHAR", 10 }, { "CHAR", 10 }, { "BLOB", 11 }, { "NUMERIC", 20 }
        };

        internal static string SqlType(Field f)
        {
            string name;
            if (!Names.TryGetValue(f.Type, out name)) throw new InvalidOperationException("Invalid field data type " + f.Type + " of field '" + f.Name + "'.");
            return f.Type == 10 ? name + "(" + (f.Size > 0 ? f.Size : 255) + ")" : name;
        }

        internal static void FromSql(Field f, string declared)
        {
            Match m = Regex.Match(declared ?? "", @"^\s*(\w+)\s*(?:\(\s*(\d+))?");
            string word = m.Success ? m.Groups[1].Value.ToUpperInvariant() : "";
            short type = Names.FirstOrDefault(p => p.Value == word).Key;
            if (type == 0 && !Read.TryGetValue(word, out type)) type = 10;
            f.Type = type;
            f.Size = type == 10 ? (m.Groups[2].Success ? int.Parse(m.Groups[2].Value) : 255) : Fixed(type);
        }

        internal static int Fixed(short type)
        {
            switch (type)
            {
                case 1: case 2: return 1;
                case 3: return 2;
                case 4: case 6: return 4;
                case 15: return 16;
                case 20: return 17;
                case 9: case 10: case 11: case 12: return 0;
                default: return 8;
            }
        }
    }

    /// <summary>Table definitions of the database, by name (any case) or position; appending one makes the table.</summary>
    public class TableDefs : IEnumerable
    {
        private readonly Database _db;
        private readonly List<string> _names;

        internal TableDefs(Database db) { _db = db; _names = db.Tables(false); }

        public int Count { get { return _names.Count; } }

        public TableDef this[object Item]
        {
            get
            {
                if (Item is string)
                {
                    string name = _names.Find(n => string.Equals(n, (string)Item, StringComparison.OrdinalIgnoreCase));
                    if (name == null) throw new KeyNotFoundException("Item not found in this collection.");
                    return new TableDef(_db, name, true);
                }
                return new TableDef(_db, _names[Convert.ToInt32(Item)], true);
            }
        }

        public IEnumerator GetEnumerator()
        {
            foreach (string n in _names) yield return new TableDef(_db, n, true);
        }

        public void Refresh() { }

        /// <summary>Makes the table with its fields, its primary key and its other indexes.</summary>
        public void Append(object Object)
        {
            TableDef t = (TableDef)Object;
            if (string.IsNullOrEmpty(t.Name)) throw new InvalidOperationException("The table definition has no name.");
            if (_names.Exists(n => string.Equals(n, t.Name, StringComparison.OrdinalIgnoreCase))) throw new InvalidOperationException("Table '" + t.Name + "' already exists.");
            if (t.Fields.Count == 0) throw new InvalidOperationException("The table definition '" + t.Name + "' has no fields.");
            List<string> parts = new List<string>();
            foreach (Field f in t.Fields) parts.Add(f.ColumnSql());
            foreach (Index i in t.Indexes)
                if (i.Primary) parts.Add("CONSTRAINT [" + i.Name + "] PRIMARY KEY (" + i.ColumnList() + ")");
            using (SqliteCommand cmd = _db.Command("CREATE TABLE [" + t.Name + "] (" + string.Join(", ", parts) + ")")) cmd.ExecuteNonQuery();
            foreach (Index i in t.Indexes)
                if (!i.Primary) i.Create(_db, t.Name);
            t.Persist();
            _names.Add(t.Name);
        }

        public void Delete(string Name)
        {
            string name = this[Name].Name;
            using (SqliteCommand cmd = _db.Command("DROP TABLE [" + name + "]")) cmd.ExecuteNonQuery();
            _names.Remove(name);
        }
    }

    public class TableDef
    {
        private readonly Database _db;
        private string _name;
        private bool _persisted;
        private Fields _fields;
        private Indexes _indexes;

        internal TableDef(Database db, string name, bool persisted) { _db = db; _name = name; _persisted = persisted; }

        internal Database Db { get { return _db; } }

        internal bool Persisted { get { return _persisted; } }

        public string Name
        {
            get { return _name; }
            set
            {
                if (_persisted)
                    using (SqliteCommand cmd = _db.Command("ALTER TABLE [" + _name + "] RENAME TO [" + value + "]")) cmd.ExecuteNonQuery();
                _name = value;
            }
        }

        public Fields Fields
        {
            get
            {
                if (_fields != null && !_persisted) return _fields;
                List<Field> list = new List<Field>();
                if (_persisted)
                {
                    string sql = _db.Scalar("SELECT sql FROM sqlite_master WHERE name = ? COLLATE NOCASE", _name) as string ?? "";
                    using (SqliteCommand cmd = _db.Command("PRAGMA table_info([" + _name + "])"))
                    using (SqliteDataReader r = cmd.ExecuteReader())
                        while (r.Read())
                        {
                            Field f = new Field(r.GetString(1)) { OrdinalPosition = (short)list.Count, Required = r.GetInt32(3) != 0, SourceTable = _name };
                            FieldTypes.FromSql(f, r.IsDBNull(2) ? "" : r.GetString(2));
                            if (!r.IsDBNull(4)) f.DefaultValue = r.GetValue(4);
                            if (r.GetInt32(5) > 0 && Regex.IsMatch(sql, @"\bAUTOINCREMENT\b", RegexOptions.IgnoreCase)) f.Attributes |= 16;
                            f.Bind(this);
                            list.Add(f);
                        }
                }
                _fields = new Fields(list) { Appending = AddColumn, Deleting = DropColumn };
                return _fields;
            }
        }

        public Indexes Indexes
        {
            get
            {
                if (_indexes != null && !_persisted) return _indexes;
                _indexes = new Indexes(this, _persisted ? ReadIndexes() : new List<Index>());
                return _indexes;
            }
        }

        public Properties Properties { get { return _persisted ? new Properties(_db, "T:" + _name) : new Properties(); } }

        public int Attributes { get; set; }

        public string Connect { get; set; } = "";

        public string SourceTableName { get { return _persisted ? _name : ""; } set { } }

        public string ValidationRule { get; set; } = "";

        public string ValidationText { get; set; } = "";

        public bool Updatable { get { return _db.Updatable; } }

        public object DateCreated { get { return File.GetCreationTime(_db.Name); } }

        public object LastUpdated { get { return File.GetLastWriteTime(_db.Name); } }

        public int RecordCount { get { return _persisted ? Convert.ToInt32(_db.Scalar("SELECT COUNT(*) FROM [" + _name + "]")) : 0; } }

        public Field CreateField(object Name = null, object Type = null, object Size = null)
        {
            Field f = new Field(Name as string);
            f.Type = Database.Given(Type) ? Convert.ToInt16(Type) : (short)0;
            int size = Database.Given(Size) ? Convert.ToInt32(Size) : -1;
            f.Size = size > 0 ? size : FieldTypes.Fixed(f.Type);
            if (f.Type == 10 && size <= 0) f.Size = 255;
            return f;
        }

        public Index CreateIndex(object Name = null) { return new Index(Name as string); }

        public Property CreateProperty(object Name = null, object Type = null, object Value = null, object DDL = null)
        {
            return _db.CreateProperty(Name, Type, Value, DDL);
        }

        public Recordset OpenRecordset(object Type = null, object Options = null) { return _db.OpenRecordset(_name, Type, Options); }

        internal void Persist() { _persisted = true; _fields = null; _indexes = null; }

        private void AddColumn(Field f)
        {
            if (_persisted)
                using (SqliteCommand cmd = _db.Command("ALTER TABLE [" + _name + "] ADD COLUMN " + f.ColumnSql())) cmd.ExecuteNonQuery();
            f.Bind(this);
        }

        private void DropColumn(Field f)
        {
            if (_persisted)
                using (SqliteCommand cmd = _db.Command("ALTER TABLE [" + _name + "] DROP COLUMN [" + f.Name + "]")) cmd.ExecuteNonQuery();
        }

        private List<Index> ReadIndexes()
        {
            List<Index> list = new List<Index>();
            string sql = _db.Scalar("SELECT sql FROM sqlite_master WHERE name = ? COLLATE NOCASE", _name) as string ?? "";
            Index pk = new Index(Regex.Match(sql, @"CONSTRAINT\s+\[?(\w+)\]?\s+PRIMARY\s+KEY", RegexOptions.IgnoreCase) is Match m && m.Success ? m.Groups[1].Value : "PrimaryKey")
            { Primary = true, Unique = true, Required = true };
            SortedList<int, string> keys = new SortedList<int, string>();
            using (SqliteCommand cmd = _db.Command("PRAGMA table_info([" + _name + "])"))
            using (SqliteDataReader r = cmd.ExecuteReader())
                while (r.Read())
                    if (r.GetInt32(5) > 0) keys.Add(r.GetInt32(5), r.GetString(1));
            foreach (string k in keys.Values) pk.Fields.Append(new Field(k));
            if (keys.Count > 0) list.Add(pk);
            List<object[]> indexes = new List<object[]>();
            using (SqliteCommand cmd = _db.Command("PRAGMA index_list([" + _name + "])"))
            using (SqliteDataReader r = cmd.ExecuteReader())
                while (r.Read())
                    if (r.GetString(3) != "pk") indexes.Add(new object[] { r.GetString(1), r.GetInt32(2) != 0 });
            foreach (object[] i in indexes)
            {
                Index index = new Index((string)i[0]) { Unique = (bool)i[1] };
                using (SqliteCommand cmd = _db.Command("PRAGMA index_xinfo([" + i[0] + "])"))
                using (SqliteDataReader r = cmd.ExecuteReader())
                    while (r.Read())
                        if (r.GetInt32(5) == 1) index.Fields.Append(new Field(r.GetString(2)) { Attributes = r.GetInt32(3) != 0 ? 1 : 0 });
                list.Add(index);
            }
            foreach (Index i in list) i.Bind(this);
            return list;
        }
    }

    /// <summary>The indexes of a table; appending one to a stored table makes it.</summary>
    public class Indexes : IEnumerable
    {
        private readonly TableDef _table;
        private readonly List<Index> _list;

        internal Indexes(TableDef table, List<Index> list) { _table = table; _list = list; }

        public int Count { get { return _list.Count; } }

        public Index this[object Item]
        {
            get
            {
                if (!(Item is string)) return _list[Convert.ToInt32(Item)];
                Index i = _list.Find(x => string.Equals(x.Name, (string)Item, StringComparison.OrdinalIgnoreCase));
                if (i == null) throw new KeyNotFoundException("Item '" + Item + "' not found in this collection.");
                return i;
            }
        }

        public IEnumerator GetEnumerator() { return _list.GetEnumerator(); }

        public void Refresh() { }

        public void Append(object Object)
        {
            Index i = (Index)Object;
            if (string.IsNullOrEmpty(i.Name)) throw new InvalidOperationException("The index has no name.");
            if (_list.Exists(x => string.Equals(x.Name, i.Name, StringComparison.OrdinalIgnoreCase))) throw new InvalidOperationException("Index '" + i.Name + "' already exists.");
            if (i.Fields.Count == 0) throw new InvalidOperationException("The index '" + i.Name + "' has no fields.");
            if (i.Primary && _list.Exists(x => x.Primary)) throw new InvalidOperationException("The table '" + _table.Name + "' already has a primary key.");
            if (_table.Persisted)
            {
                if (i.Primary) _table.Db.AddConstraint(_table.Name, "CONSTRAINT [" + i.Name + "] PRIMARY KEY (" + i.ColumnList() + ")");
                else i.Create(_table.Db, _table.Name);
            }
            i.Bind(_table);
            _list.Add(i);
        }

        public void Delete(string Name)
        {
            Index i = this[Name];
            if (_table.Persisted)
            {
                if (i.Primary) throw new NotSupportedException("The primary key of a stored table cannot be deleted.");
                using (SqliteCommand cmd = _table.Db.Command("DROP INDEX [" + i.Name + "]")) cmd.ExecuteNonQuery();
            }
            _list.Remove(i);
        }
    }

    public class Index
    {
        private TableDef _table;

        internal Index(string name) { Name = name; Fields = new IndexFields(new List<Field>()); }

        public string Name { get; set; }

        public bool Primary { get; set; }

        public bool Unique { get; set; }

        public bool IgnoreNulls { get; set; }

        public bool Required { get; set; }

        public bool Clustered { get; set; }

        public bool Foreign { get { return false; } }

        public IndexFields Fields { get; private set; }

        public Properties Properties { get { return _table != null && _table.Persisted ? new Properties(_table.Db, "I:" + _table.Name + "." + Name) : new Properties(); } }

        /// <summary>The number of distinct keys in the stored table.</summary>
        public int DistinctCount
        {
            get
            {
                if (_table == null || !_table.Persisted) return 0;
                return Convert.ToInt32(_table.Db.Scalar("SELECT COUNT(*) FROM (SELECT DISTINCT " + string.Join(", ", Fields.Cast<Field>().Select(f => "[" + f.Name + "]")) + " FROM [" + _table.Name + "])"));
            }
        }

        public Field CreateField(object Name = null, object Type = null, object Size = null) { return new Field(Name as string); }

        internal void Bind(TableDef table) { _table = table; }

        internal string ColumnList()
        {
            return string.Join(", ", Fields.Cast<Field>().Select(f => "[" + f.Name + "]" + ((f.Attributes & 1) != 0 ? " DESC" : "")));
        }

        internal void Create(Database db, string table)
        {
            using (SqliteCommand cmd = db.Command("CREATE " + (Unique ? "UNIQUE " : "") + "INDEX [" + Name + "] ON [" + table + "] (" + ColumnList() + ")")) cmd.ExecuteNonQuery();
        }
    }

    /// <summary>The fields of an index, by name or by position counted from 0; a field's Attributes 1
    /// (dbDescending) orders it descending.</summary>
    public class IndexFields : Fields
    {
        internal IndexFields(List<Field> list) : base(list) { }
    }

    /// <summary>Relations read from the SQLite foreign keys: Table is the parent, ForeignTable the child.</summary>
    public class Relations : IEnumerable
    {
        private readonly Database _db;
        private readonly List<Relation> _list = new List<Relation>();

        internal Relations(Database db)
        {
            _db = db;
            foreach (string child in db.Tables(false))
            {
                string sql = db.Scalar("SELECT sql FROM sqlite_master WHERE name = ?", child) as string ?? "";
                Relation rel = null;
                int id = -1;
                using (SqliteCommand cmd = db.Command("PRAGMA foreign_key_list([" + child + "])"))
                using (SqliteDataReader r = cmd.ExecuteReader())
                    while (r.Read())
                    {
                        if (r.GetInt32(0) != id)
                        {
                            id = r.GetInt32(0);
                            Match m = Regex.Match(sql, @"CONSTRAINT\s+\[?(\w+)\]?\s+FOREIGN\s+KEY\s*\(\s*\[?" + Regex.Escape(r.GetString(3)) + @"\b", RegexOptions.IgnoreCase);
                            rel = new Relation(db) { Name = m.Success ? m.Groups[1].Value : r.GetString(2) + child, Table = r.GetString(2), ForeignTable = child, Stored = true };
                            _list.Add(rel);
                        }
                        rel.Fields.Append(new Field(r.IsDBNull(4) ? r.GetString(3) : r.GetString(4)) { ForeignName = r.GetString(3) });
                    }
            }
        }

        public int Count { get { return _list.Count; } }

        public Relation this[object Item]
        {
            get
            {
                if (!(Item is string)) return _list[Convert.ToInt32(Item)];
                Relation rel = _list.Find(x => string.Equals(x.Name, (string)Item, StringComparison.OrdinalIgnoreCase));
                if (rel == null) throw new KeyNotFoundException("Item '" + Item + "' not found in this collection.");
                return rel;
            }
        }

        public IEnumerator GetEnumerator() { return _list.GetEnumerator(); }

        public void Refresh() { }

        /// <summary>Writes the relation as a foreign key of ForeignTable that references Table.</summary>
        public void Append(object Object)
        {
            Relation rel = (Relation)Object;
            if (string.IsNullOrEmpty(rel.Name)) throw new InvalidOperationException("The relation has no name.");
            if (_list.Exists(x => string.Equals(x.Name, rel.Name, StringComparison.OrdinalIgnoreCase))) throw new InvalidOperationException("Relationship '" + rel.Name + "' already exists.");
            if (rel.Fields.Count == 0) throw new InvalidOperationException("The relation '" + rel.Name + "' has no fields.");
            List<string> tables = _db.Tables();
            foreach (string t in new[] { rel.Table, rel.ForeignTable })
                if (!tables.Exists(n => string.Equals(n, t, StringComparison.OrdinalIgnoreCase))) throw new InvalidOperationException("Cannot find table '" + t + "'.");
            IEnumerable<Field> fields = rel.Fields.Cast<Field>();
            _db.AddConstraint(rel.ForeignTable, "CONSTRAINT [" + rel.Name + "] FOREIGN KEY (" + string.Join(", ", fields.Select(f => "[" + f.ForeignName + "]")) +
                ") REFERENCES [" + rel.Table + "] (" + string.Join(", ", fields.Select(f => "[" + f.Name + "]")) + ")");
            rel.Stored = true;
            _list.Add(rel);
        }

        public void Delete(string Name)
        {
            Relation rel = this[Name];
            string sql = (string)_db.Scalar("SELECT sql FROM sqlite_master WHERE name = ?", rel.ForeignTable);
            string without = Regex.Replace(sql, @",\s*CONSTRAINT\s+\[?" + Regex.Escape(rel.Name) + @"\]?\s+FOREIGN\s+KEY\s*\([^)]*\)\s*REFERENCES\s+[^(]+\([^)]*\)", "", RegexOptions.IgnoreCase);
            if (without == sql) throw new NotSupportedException("The relation '" + rel.Name + "' is not a named constraint and cannot be deleted.");
            _db.ReplaceTable(rel.ForeignTable, without);
            _list.Remove(rel);
        }
    }

    public class Relation : _Relation
    {
        internal Relation(Database db) : base(db) { }
    }

    /// <summary>A relation: Fields hold the Table's fields by Name and the ForeignTable's by ForeignName.</summary>
    public class _Relation
    {
        private readonly Database _db;

        internal _Relation(Database db) { _db = db; Fields = new Fields(new List<Field>()); }

        internal bool Stored;

        public string Name { get; set; }

        public string Table { get; set; }

        public string ForeignTable { get; set; }

        public int Attributes { get; set; }

        public Fields Fields { get; private set; }

        public Properties Properties { get { return Stored ? new Properties(_db, "R:" + Name) : new Properties(); } }

        public Field CreateField(object Name = null, object Type = null, object Size = null) { return new Field(Name as string); }
    }

    /// <summary>Query definitions: the views of the SQLite file.</summary>
    public class QueryDefs : IEnumerable
    {
        private readonly Database _db;
        private readonly List<string> _names = new List<string>();

        internal QueryDefs(Database db)
        {
            _db = db;
            using (SqliteCommand cmd = db.Command("SELECT name FROM sqlite_master WHERE type = 'view' ORDER BY name"))
            using (SqliteDataReader r = cmd.ExecuteReader())
                while (r.Read()) _names.Add(r.GetString(0));
        }

        public int Count { get { return _names.Count; } }

        public QueryDef this[object Item]
        {
            get
            {
                if (!(Item is string)) return new QueryDef(_db, _names[Convert.ToInt32(Item)], null, true);
                string name = _names.Find(n => string.Equals(n, (string)Item, StringComparison.OrdinalIgnoreCase));
                if (name == null) throw new KeyNotFoundException("Item '" + Item + "' not found in this collection.");
                return new QueryDef(_db, name, null, true);
            }
        }

        public IEnumerator GetEnumerator()
        {
            foreach (string n in _names) yield return new QueryDef(_db, n, null, true);
        }

        public void Refresh() { }

        public void Append(object Object)
        {
            QueryDef q = (QueryDef)Object;
            if (_names.Exists(n => string.Equals(n, q.Name, StringComparison.OrdinalIgnoreCase)) || _db.Tables().Exists(n => string.Equals(n, q.Name, StringComparison.OrdinalIgnoreCase)))
                throw new InvalidOperationException("Object '" + q.Name + "' already exists.");
            q.Store();
            _names.Add(q.Name);
        }

        public void Delete(string Name)
        {
            using (SqliteCommand cmd = _db.Command("DROP VIEW [" + this[Name].Name + "]")) cmd.ExecuteNonQuery();
            _names.RemoveAll(n => string.Equals(n, Name, StringComparison.OrdinalIgnoreCase));
        }
    }

    public class QueryDef : _QueryDef
    {
        internal QueryDef(Database db, string name, string sql, bool stored) : base(db, name, sql, stored) { }
    }

    /// <summary>A query definition; stored, it is a view whose SELECT is its SQL.</summary>
    public class _QueryDef
    {
        private readonly Database _db;
        private bool _stored;
        private string _sql;

        internal _QueryDef(Database db, string name, string sql, bool stored) { _db = db; Name = name; _sql = sql; _stored = stored; }

        public string Name { get; set; }

        public string SQL
        {
            get
            {
                if (!_stored) return _sql;
                string create = (string)_db.Scalar("SELECT sql FROM sqlite_master WHERE type = 'view' AND name = ?", Name);
                return Regex.Replace(create, @"^\s*CREATE\s+VIEW\s+(\[[^\]]*\]|\S+)\s+AS\s+", "", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            }
            set
            {
                _sql = value;
                if (!_stored) return;
                using (SqliteCommand cmd = _db.Command("DROP VIEW [" + Name + "]")) cmd.ExecuteNonQuery();
                Store();
            }
        }

        public string Connect { get; set; } = "";

        /// <summary>0: a select query (dbQSelect).</summary>
        public short Type { get { return 0; } }

        public bool Updatable { get { return _db.Updatable; } }

        public object DateCreated { get { return File.GetCreationTime(_db.Name); } }

        public object LastUpdated { get { return File.GetLastWriteTime(_db.Name); } }

        public Fields Fields
        {
            get
            {
                List<Field> list = new List<Field>();
                if (_stored)
                    using (SqliteCommand cmd = _db.Command("PRAGMA table_info([" + Name + "])"))
                    using (SqliteDataReader r = cmd.ExecuteReader())
                        while (r.Read()) { Field f = new Field(r.GetString(1)) { OrdinalPosition = (short)list.Count }; FieldTypes.FromSql(f, r.IsDBNull(2) ? "" : r.GetString(2)); list.Add(f); }
                return new Fields(list);
            }
        }

        public Properties Properties { get { return _stored ? new Properties(_db, "Q:" + Name) : new Properties(); } }

        public Property CreateProperty(object Name = null, object Type = null, object Value = null, object DDL = null) { return _db.CreateProperty(Name, Type, Value, DDL); }

        public void Execute(object Options = null) { _db.Execute(SQL, Options); }

        public Recordset OpenRecordset(object Type = null, object Options = null, object LockEdit = null) { return _db.OpenRecordset(SQL, Type, Options, LockEdit); }

        public void Close() { }

        internal void Store()
        {
            using (SqliteCommand cmd = _db.Command("CREATE VIEW [" + Name + "] AS " + JetSql.ToSqlite(_sql, _db))) cmd.ExecuteNonQuery();
            _stored = true;
        }
    }

    /// <summary>Custom properties of an object, kept as rows (Owner, Name, Type, Value) of one catalog table;
    /// those of an object not yet stored are kept in memory. A name not there gives Nothing.</summary>
    public class Properties : IEnumerable
    {
        internal const string Table = "MSysDaoProperties";
        private readonly Database _db;
        private readonly string _owner;
        private readonly List<Property> _list = new List<Property>();

        public Properties() { }

        internal Properties(Database db, string owner)
        {
            _db = db;
            _owner = owner;
            if (db.Scalar("SELECT name FROM sqlite_master WHERE name = ?", Table) == null) return;
            using (SqliteCommand cmd = db.Command("SELECT Name, Type, Value FROM [" + Table + "] WHERE Owner = ? ORDER BY rowid", owner))
            using (SqliteDataReader r = cmd.ExecuteReader())
                while (r.Read()) _list.Add(new Property { Name = r.GetString(0), Type = (short)r.GetInt32(1), Value = r.GetValue(2), Bound = this });
        }

        public int Count { get { return _list.Count; } }

        public Property this[object Item]
        {
            get
            {
                if (Item is string) return _list.Find(p => string.Equals(p.Name, (string)Item, StringComparison.OrdinalIgnoreCase));
                return _list[Convert.ToInt32(Item)];
            }
        }

        public IEnumerator GetEnumerator() { return _list.GetEnumerator(); }

        public void Refresh() { }

        public void Append(object Object)
        {
            Property p = (Property)Object;
            if (string.IsNullOrEmpty(p.Name)) throw new InvalidOperationException("The property has no name.");
            if (this[p.Name] != null) throw new InvalidOperationException("Property '" + p.Name + "' already exists.");
            if (_db != null)
            {
                using (SqliteCommand cmd = _db.Command("CREATE TABLE IF NOT EXISTS [" + Table + "] (Owner TEXT, Name TEXT, Type INTEGER, Value)")) cmd.ExecuteNonQuery();
                using (SqliteCommand cmd = _db.Command("INSERT INTO [" + Table + "] (Owner, Name, Type, Value) VALUES (?, ?, ?, ?)", _owner, p.Name, p.Type, p.Value)) cmd.ExecuteNonQuery();
            }
            p.Bound = this;
            _list.Add(p);
        }

        public void Delete(string Name)
        {
            Property p = this[Name];
            if (p == null) throw new KeyNotFoundException("Property '" + Name + "' not found.");
            if (_db != null)
                using (SqliteCommand cmd = _db.Command("DELETE FROM [" + Table + "] WHERE Owner = ? AND Name = ?", _owner, p.Name)) cmd.ExecuteNonQuery();
            _list.Remove(p);
        }

        internal void Write(Property p)
        {
            if (_db != null)
                using (SqliteCommand cmd = _db.Command("UPDATE [" + Table + "] SET Value = ? WHERE Owner = ? AND Name = ?", p.Value, _owner, p.Name)) cmd.ExecuteNonQuery();
        }
    }

    public class Property
    {
        private object _value;
        internal Properties Bound;

        public string Name { get; set; }

        public short Type { get; set; }

        public object Value
        {
            get { return _value; }
            set { _value = value; if (Bound != null) Bound.Write(this); }
        }

        public bool Inherited { get { return false; } }
    }

    /// <summary>The recordsets opened on a database.</summary>
    public class Recordsets : IEnumerable
    {
        private readonly List<Recordset> _list;

        internal Recordsets(List<Recordset> list) { _list = list; }

        public int Count { get { return _list.Count; } }

        public Recordset this[object Item] { get { return _list[Convert.ToInt32(Item)]; } }

        public IEnumerator GetEnumerator() { return _list.GetEnumerator(); }
    }
}
