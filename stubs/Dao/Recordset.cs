// Stand-in for DAO's Recordset, Fields and Field: the rows of a query read into memory. Rows of a
// query on one table (or whose first table is the one edited) carry that table's rowid, so Edit,
// AddNew and Update write back to SQLite; rows added through AddNew join the end of the set.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace Microsoft.Office.Interop.Access.Dao
{
    public class Recordset
    {
        private const string RowId = "__rid";
        private readonly Database _db;
        private string[] _names;
        private List<object[]> _rows = new List<object[]>();
        private List<long> _rowIds = new List<long>();
        private string _table;
        private int _pos;
        private int _mode; // 0 none, 1 Edit, 2 AddNew
        private object[] _buffer;
        private bool[] _dirty;

        private string _source;
        private RecordsetTypeEnum _type;
        private int _lastModified = -1;

        internal Recordset(Database db, string sql, RecordsetTypeEnum type)
        {
            _db = db;
            _source = sql;
            _type = type;
            Match t = Regex.Match(sql, @"^\s*TRANSFORM\s+(?<agg>.+?)\s+SELECT\s+(?<sel>.+?)\s+FROM\s+(?<from>.+?)\s+GROUP\s+BY\s+(?<grp>.+?)\s+PIVOT\s+(?<piv>.+?)\s*;?\s*$",
                RegexOptions.IgnoreCase | RegexOptions.Singleline);
            if (t.Success)
            {
                Pivot(t);
                return;
            }
            bool editable = type != RecordsetTypeEnum.dbOpenSnapshot && type != RecordsetTypeEnum.dbOpenForwardOnly
                && !Regex.IsMatch(sql, @"\b(DISTINCT|GROUP\s+BY|UNION)\b|\b(COUNT|SUM|AVG|MIN|MAX|FIRST|STDEV)\s*\(", RegexOptions.IgnoreCase);
            Match from = Regex.Match(sql, @"\bFROM\s+[\(\s]*\[?([A-Za-z_]\w*)\]?", RegexOptions.IgnoreCase);
            if (editable && from.Success)
            {
                string table = from.Groups[1].Value;
                string withId = Regex.Replace(sql, @"^\s*SELECT\s+", "SELECT [" + table + "].rowid AS " + RowId + ", ", RegexOptions.IgnoreCase);
                try
                {
                    Load(withId);
                    _table = table;
                    return;
                }
                catch (SqliteException) { _rows.Clear(); _rowIds.Clear(); }
            }
            Load(sql);
        }

        private Recordset(Database db) { _db = db; }

        private void Load(string sql)
        {
            using (SqliteCommand cmd = _db.Command(JetSql.ToSqlite(sql, _db)))
            using (SqliteDataReader r = cmd.ExecuteReader())
            {
                int first = r.FieldCount > 0 && r.GetName(0) == RowId ? 1 : 0;
                _names = Enumerable.Range(first, r.FieldCount - first).Select(r.GetName).ToArray();
                while (r.Read())
                {
                    object[] row = new object[_names.Length];
                    for (int i = 0; i < row.Length; i++) row[i] = r.GetValue(i + first);
                    _rows.Add(row);
                    if (first == 1) _rowIds.Add(Convert.ToInt64(r.GetValue(0)));
                }
            }
        }

        /// <summary>Jet's cross-tab: one row per row heading, one column per pivot value (ascending).</summary>
        private void Pivot(Match t)
        {
            string grp = t.Groups["grp"].Value, piv = t.Groups["piv"].Value;
            Load("SELECT " + t.Groups["sel"].Value + ", (" + piv + ") AS __pv, " + t.Groups["agg"].Value + " AS __val FROM " +
                t.Groups["from"].Value + " GROUP BY " + grp + ", (" + piv + ") ORDER BY " + grp);
            int heads = _names.Length - 2;
            List<string> columns = _rows.Select(r => Convert.ToString(r[heads])).Distinct().OrderBy(s => s, StringComparer.Ordinal).ToList();
            List<object[]> rows = new List<object[]>();
            object[] last = null;
            foreach (object[] r in _rows)
            {
                if (last == null || !Enumerable.Range(0, heads).All(i => Equals(last[i], r[i])))
                {
                    last = new object[heads + columns.Count];
                    Array.Copy(r, last, heads);
                    for (int i = heads; i < last.Length; i++) last[i] = DBNull.Value;
                    rows.Add(last);
                }
                last[heads + columns.IndexOf(Convert.ToString(r[heads]))] = r[heads + 1];
            }
            _names = _names.Take(heads).Concat(columns).ToArray();
            _rows = rows;
        }

        public bool EOF { get { return _pos >= _rows.Count || _rows.Count == 0; } }

        public bool BOF { get { return _pos < 0 || _rows.Count == 0; } }

        public int RecordCount { get { return _rows.Count; } }

        public int AbsolutePosition { get { return _pos; } set { _pos = value; } }

        public string Sort { get; set; }

        public string Filter { get; set; }

        public Fields Fields { get { return new Fields(Enumerable.Range(0, _names.Length).Select(i => new Field(this, i)).ToList()); } }

        internal string ColumnName(int i) { return _names[i]; }

        public void MoveFirst() { _mode = 0; _pos = 0; }

        public void MoveLast(int Options = 0) { _mode = 0; _pos = Math.Max(0, _rows.Count - 1); }

        public void MoveNext() { _mode = 0; if (_pos < _rows.Count) _pos++; }

        public void MovePrevious() { _mode = 0; if (_pos >= 0) _pos--; }

        internal object Get(int i)
        {
            if (_mode != 0) return _buffer[i];
            if (EOF || BOF) throw new InvalidOperationException("No current record.");
            return _rows[_pos][i];
        }

        internal void Set(int i, object value)
        {
            if (_mode == 0) throw new InvalidOperationException("Update or CancelUpdate without AddNew or Edit.");
            _buffer[i] = value ?? DBNull.Value;
            _dirty[i] = true;
        }

        public void Edit()
        {
            if (EOF || BOF) throw new InvalidOperationException("No current record.");
            _buffer = (object[])_rows[_pos].Clone();
            _dirty = new bool[_names.Length];
            _mode = 1;
        }

        public void AddNew()
        {
            _buffer = Enumerable.Repeat((object)DBNull.Value, _names.Length).ToArray();
            _dirty = new bool[_names.Length];
            _mode = 2;
        }

        public void CancelUpdate() { _mode = 0; }

        public void Update(int UpdateType = 1, bool Force = false)
        {
            if (_mode == 0) throw new InvalidOperationException("Update or CancelUpdate without AddNew or Edit.");
            if (_table == null) throw new InvalidOperationException("Operation is not supported for this type of object (the recordset is not updatable).");
            List<string> columns = _db.Columns(_table);
            List<int> set = Enumerable.Range(0, _names.Length).Where(i => _dirty[i] && columns.Contains(_names[i], StringComparer.OrdinalIgnoreCase)).ToList();
            object[] values = set.Select(i => _buffer[i]).ToArray();
            if (_mode == 1)
            {
                if (set.Count > 0)
                    using (SqliteCommand cmd = _db.Command("UPDATE [" + _table + "] SET " + string.Join(", ", set.Select(i => "[" + _names[i] + "] = ?")) +
                        " WHERE rowid = ?", values.Concat(new object[] { _rowIds[_pos] }).ToArray()))
                        cmd.ExecuteNonQuery();
                _rows[_pos] = _buffer;
                _lastModified = _pos;
            }
            else
            {
                string sql = set.Count == 0 ? "INSERT INTO [" + _table + "] DEFAULT VALUES"
                    : "INSERT INTO [" + _table + "] (" + string.Join(", ", set.Select(i => "[" + _names[i] + "]")) + ") VALUES (" + string.Join(", ", set.Select(i => "?")) + ")";
                using (SqliteCommand cmd = _db.Command(sql, values)) cmd.ExecuteNonQuery();
                using (SqliteCommand cmd = _db.Command("SELECT last_insert_rowid()")) _rowIds.Add(Convert.ToInt64(cmd.ExecuteScalar()));
                _rows.Add(_buffer.Select(Database.ToDb).ToArray());
                _lastModified = _rows.Count - 1;
            }
            _mode = 0;
        }

        public void Delete()
        {
            if (_table == null) throw new InvalidOperationException("The recordset is not updatable.");
            using (SqliteCommand cmd = _db.Command("DELETE FROM [" + _table + "] WHERE rowid = ?", _rowIds[_pos])) cmd.ExecuteNonQuery();
        }

        /// <summary>Up to NumRows rows from the current one, as an array indexed (field, row).</summary>
        public object GetRows(object NumRows = null)
        {
            int n = Math.Min(NumRows == null ? 1 : Convert.ToInt32(NumRows), _rows.Count - _pos);
            object[,] a = new object[_names.Length, Math.Max(n, 0)];
            for (int r = 0; r < n; r++, _pos++)
                for (int f = 0; f < _names.Length; f++) a[f, r] = _rows[_pos][f];
            return a;
        }

        /// <summary>A new recordset over the same rows, ordered by Sort ("Field [DESC], ...").</summary>
        public Recordset OpenRecordset(object Type = null, object Options = null)
        {
            Recordset copy = new Recordset(_db) { _names = _names, _table = _table };
            IEnumerable<int> order = Enumerable.Range(0, _rows.Count);
            if (!string.IsNullOrEmpty(Sort))
            {
                IOrderedEnumerable<int> sorted = null;
                foreach (string part in Sort.Split(','))
                {
                    string[] words = part.Trim().Split(' ');
                    int f = Array.FindIndex(_names, n => string.Equals(n, words[0].Trim('[', ']'), StringComparison.OrdinalIgnoreCase));
                    bool desc = words.Length > 1 && words[1].Equals("DESC", StringComparison.OrdinalIgnoreCase);
                    Func<int, object> key = i => _rows[i][f] is DBNull ? null : _rows[i][f];
                    sorted = sorted == null ? (desc ? order.OrderByDescending(key, Comparer<object>.Default) : order.OrderBy(key, Comparer<object>.Default))
                        : (desc ? sorted.ThenByDescending(key, Comparer<object>.Default) : sorted.ThenBy(key, Comparer<object>.Default));
                }
                order = sorted;
            }
            foreach (int i in order)
            {
                copy._rows.Add(_rows[i]);
                if (_rowIds.Count > 0) copy._rowIds.Add(_rowIds[i]);
            }
            return copy;
        }

        public void Close() { _rows = new List<object[]>(); _mode = 0; }

        /// <summary>The SQL or table the rows were read from.</summary>
        public string Name { get { return _source; } }

        public short Type { get { return (short)_type; } }

        public bool Updatable { get { return _table != null; } }

        public bool Transactions { get { return true; } }

        public string ValidationRule { get { return ""; } }

        public string ValidationText { get { return ""; } }

        public object DateCreated { get { return System.IO.File.GetCreationTime(_db.Name); } }

        public object LastUpdated { get { return System.IO.File.GetLastWriteTime(_db.Name); } }

        public Properties Properties { get { return new Properties(); } }

        /// <summary>0 none, 1 Edit, 2 AddNew (dbEditNone, dbEditInProgress, dbEditAdd).</summary>
        public short EditMode { get { return (short)_mode; } }

        /// <summary>A bookmark is the record's position in the set, given as a byte array as DAO gives it.</summary>
        public object Bookmark { get { return BitConverter.GetBytes(_pos); } set { _mode = 0; _pos = Position(value); } }

        public object LastModified { get { return BitConverter.GetBytes(_lastModified); } }

        private static int Position(object bookmark) { return BitConverter.ToInt32((byte[])bookmark, 0); }

        public bool NoMatch { get; private set; }

        /// <summary>The index Seek looks up by: an index name of the table, or PrimaryKey.</summary>
        public string Index { get; set; }

        public void Move(int Rows, object StartBookmark = null)
        {
            _mode = 0;
            _pos = Math.Max(-1, Math.Min(_rows.Count, (StartBookmark == null ? _pos : Position(StartBookmark)) + Rows));
        }

        public Recordset Clone()
        {
            Recordset copy = new Recordset(_db) { _names = _names, _table = _table, _rows = _rows, _rowIds = _rowIds, _source = _source, _type = _type };
            return copy;
        }

        public void Requery(object NewQueryDef = null)
        {
            Recordset fresh = new Recordset(_db, _source, _type);
            _names = fresh._names; _rows = fresh._rows; _rowIds = fresh._rowIds; _table = fresh._table; _pos = 0; _mode = 0;
        }

        public void Cancel() { }

        public void FindFirst(string Criteria) { Find(Criteria, 0, 1); }

        public void FindLast(string Criteria) { Find(Criteria, _rows.Count - 1, -1); }

        public void FindNext(string Criteria) { Find(Criteria, _pos + 1, 1); }

        public void FindPrevious(string Criteria) { Find(Criteria, _pos - 1, -1); }

        /// <summary>Moves to the first record from start on (in the step's direction) that meets the
        /// criteria, SQLite judging them over the record's values; NoMatch when none does.</summary>
        private void Find(string criteria, int start, int step)
        {
            _mode = 0;
            string from = "(SELECT " + string.Join(", ", _names.Select((n, i) => "? AS [" + n + "]")) + ")";
            for (int i = start; i >= 0 && i < _rows.Count; i += step)
                using (SqliteCommand cmd = _db.Command("SELECT CASE WHEN (" + JetSql.ToSqlite(criteria, _db) + ") THEN 1 ELSE 0 END FROM " + from, _rows[i]))
                    if (Convert.ToInt32(cmd.ExecuteScalar()) == 1) { _pos = i; NoMatch = false; return; }
            NoMatch = true;
        }

        /// <summary>Table-type lookup on the current Index: the first record in index order whose keys
        /// compare as asked ("=", "&gt;=", "&gt;"), or the last for "&lt;=" and "&lt;".</summary>
        public void Seek(string Comparison, object Key1, object Key2 = null, object Key3 = null, object Key4 = null, object Key5 = null, object Key6 = null,
            object Key7 = null, object Key8 = null, object Key9 = null, object Key10 = null, object Key11 = null, object Key12 = null, object Key13 = null)
        {
            if (_table == null || string.IsNullOrEmpty(Index)) throw new InvalidOperationException("Operation is not supported for this type of object (no current index).");
            Index index = new TableDef(_db, _table, true).Indexes[Index];
            object[] keys = new[] { Key1, Key2, Key3, Key4, Key5, Key6, Key7, Key8, Key9, Key10, Key11, Key12, Key13 }.Take(index.Fields.Count).Where(k => k != null).ToArray();
            int[] cols = index.Fields.Cast<Field>().Take(keys.Length).Select(f => Array.FindIndex(_names, n => string.Equals(n, f.Name, StringComparison.OrdinalIgnoreCase))).ToArray();
            string op = Comparison.Trim();
            string criteria = string.Join(" AND ", cols.Select((c, k) => "[" + _names[c] + "] " + (k == cols.Length - 1 ? op : "=") + " ?"));
            string from = "(SELECT " + string.Join(", ", _names.Select(n => "? AS [" + n + "]")) + ")";
            List<int> order = Enumerable.Range(0, _rows.Count).OrderBy(i => cols.Select(c => _rows[i][c] is DBNull ? null : _rows[i][c]).ToArray(), new KeyComparer()).ToList();
            if (op.StartsWith("<")) order.Reverse();
            foreach (int i in order)
                using (SqliteCommand cmd = _db.Command("SELECT CASE WHEN (" + criteria + ") THEN 1 ELSE 0 END FROM " + from, _rows[i].Concat(keys).ToArray()))
                    if (Convert.ToInt32(cmd.ExecuteScalar()) == 1) { _pos = i; NoMatch = false; return; }
            NoMatch = true;
        }

        private class KeyComparer : IComparer<object[]>
        {
            public int Compare(object[] a, object[] b)
            {
                for (int i = 0; i < a.Length; i++)
                {
                    int c = Comparer<object>.Default.Compare(a[i], b[i]);
                    if (c != 0) return c;
                }
                return 0;
            }
        }
    }

    public class Fields : IEnumerable
    {
        private readonly List<Field> _list;
        internal Action<Field> Appending;
        internal Action<Field> Deleting;

        internal Fields(List<Field> list) { _list = list; }

        /// <summary>Adds a field; on a stored table's fields that adds the column. A name there already is refused.</summary>
        public void Append(object Object)
        {
            Field f = (Field)Object;
            if (string.IsNullOrEmpty(f.Name)) throw new InvalidOperationException("The field has no name.");
            if (_list.Exists(x => string.Equals(x.Name, f.Name, StringComparison.OrdinalIgnoreCase))) throw new InvalidOperationException("Field '" + f.Name + "' already exists.");
            if (Appending != null) Appending(f);
            f.OrdinalPosition = (short)_list.Count;
            _list.Add(f);
        }

        public void Delete(string Name)
        {
            Field f = this[Name];
            if (Deleting != null) Deleting(f);
            _list.Remove(f);
        }

        public void Refresh() { }

        public int Count { get { return _list.Count; } }

        public Field this[object Item]
        {
            get
            {
                if (Item is string)
                {
                    Field f = _list.Find(x => string.Equals(x.Name, ((string)Item).Trim('[', ']'), StringComparison.OrdinalIgnoreCase));
                    if (f == null) throw new KeyNotFoundException("Item '" + Item + "' not found in this collection.");
                    return f;
                }
                return _list[Convert.ToInt32(Item)];
            }
        }

        public IEnumerator GetEnumerator() { return _list.GetEnumerator(); }
    }

    public class Field
    {
        private readonly Recordset _rs;
        private readonly int _index;
        private string _name;

        internal Field(string name) { _name = name; }

        internal Field(Recordset rs, int index) { _rs = rs; _index = index; }

        private string _tableName;
        private TableDef _table;

        public string Name
        {
            get { return _rs == null ? _name : _rs.ColumnName(_index); }
            set
            {
                if (_table != null && _table.Persisted)
                    using (SqliteCommand cmd = _table.Db.Command("ALTER TABLE [" + _table.Name + "] RENAME COLUMN [" + _name + "] TO [" + value + "]")) cmd.ExecuteNonQuery();
                _name = value;
            }
        }

        public object Value
        {
            get { return _rs == null ? null : _rs.Get(_index); }
            set { _rs.Set(_index, value); }
        }

        public Properties Properties { get { return _table != null && _table.Persisted ? new Properties(_table.Db, "F:" + _tableName + "." + _name) : new Properties(); } }

        /// <summary>DAO's type code (dbText 10, dbLong 4, ...).</summary>
        public short Type { get; set; }

        public int Size { get; set; }

        /// <summary>16 (dbAutoIncrField) makes a stored column autonumbered.</summary>
        public int Attributes { get; set; }

        public bool Required { get; set; }

        public bool AllowZeroLength { get; set; }

        public object DefaultValue { get; set; }

        public short OrdinalPosition { get; set; }

        /// <summary>In a relation, the field of the foreign table.</summary>
        public string ForeignName { get; set; }

        public string SourceField { get { return _rs == null ? _name : Name; } }

        public string SourceTable { get; internal set; }

        public bool DataUpdatable { get { return _rs != null; } }

        public int FieldSize { get { return _rs == null ? 0 : Convert.ToString(Value).Length; } }

        public bool ValidateOnSet { get; set; }

        public string ValidationRule { get; set; } = "";

        public string ValidationText { get; set; } = "";

        public Property CreateProperty(object Name = null, object Type = null, object Value = null, object DDL = null)
        {
            return new Property { Name = Name as string, Type = Type == null ? (short)0 : Convert.ToInt16(Type), Value = Value };
        }

        internal void Bind(TableDef table) { _table = table; _tableName = table.Name; SourceTable = table.Name; }

        internal string ColumnSql()
        {
            if ((Attributes & 16) != 0) return "[" + _name + "] INTEGER PRIMARY KEY AUTOINCREMENT";
            string sql = "[" + _name + "] " + FieldTypes.SqlType(this) + (Required ? " NOT NULL" : "");
            if (DefaultValue != null && Convert.ToString(DefaultValue) != "") sql += " DEFAULT " + DefaultValue;
            return sql;
        }
    }
}
