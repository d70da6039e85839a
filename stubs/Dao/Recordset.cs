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

        internal Recordset(Database db, string sql, RecordsetTypeEnum type)
        {
            _db = db;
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

        internal string Name(int i) { return _names[i]; }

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
            }
            else
            {
                string sql = set.Count == 0 ? "INSERT INTO [" + _table + "] DEFAULT VALUES"
                    : "INSERT INTO [" + _table + "] (" + string.Join(", ", set.Select(i => "[" + _names[i] + "]")) + ") VALUES (" + string.Join(", ", set.Select(i => "?")) + ")";
                using (SqliteCommand cmd = _db.Command(sql, values)) cmd.ExecuteNonQuery();
                using (SqliteCommand cmd = _db.Command("SELECT last_insert_rowid()")) _rowIds.Add(Convert.ToInt64(cmd.ExecuteScalar()));
                _rows.Add(_buffer.Select(Database.ToDb).ToArray());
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
    }

    public class Fields : IEnumerable
    {
        private readonly List<Field> _list;

        internal Fields(List<Field> list) { _list = list; }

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
        private readonly string _name;

        internal Field(string name) { _name = name; }

        internal Field(Recordset rs, int index) { _rs = rs; _index = index; }

        public string Name { get { return _rs == null ? _name : _rs.Name(_index); } }

        public object Value
        {
            get { return _rs == null ? null : _rs.Get(_index); }
            set { _rs.Set(_index, value); }
        }

        public Properties Properties { get { return new Properties(); } }
    }
}
