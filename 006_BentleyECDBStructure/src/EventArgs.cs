/*
 * Event argument classes that carry the objects involved in database-structure events: a named
 * object, a pair of swapped objects, a rename with old and new names, or a database, table,
 * foreign key, index or column. Each value is set once in the constructor and only read back
 * through a get-only property. The table-based classes form a chain in which each one passes its
 * table to TableEventArgs, and TableEventArgs derives the database from that table.
 */
using System;

namespace Bentley.EC.DBStructure {
    /// <summary>
    /// Argument for NamedObject event
    /// </summary>
    [CLSCompliant(false)]
    public class NamedObjectEventArgs : EventArgs {
        public NamedObjectEventArgs(NamedObject no) {
            _no = no;
        }
        public NamedObject Object {
            get { return _no; }
        }
        private NamedObject _no;
    }
    [CLSCompliant(false)]
    public class NamedObjectSwappedEventArgs : NamedObjectEventArgs {

        /// <summary>
        /// The first object goes to the base class and is read through Object, while the second is
        /// kept in this class's own private field. The base field is also private, so the two
        /// fields do not clash.
        /// </summary>
        public NamedObjectSwappedEventArgs(NamedObject a, NamedObject b) : base(a) {
            _no = b;
        }

        public NamedObject SecondNamedObject { get { return _no; } }
        private NamedObject _no;
    }
    [CLSCompliant(false)]
    public class NameChangedEventArgs : EventArgs {
        /// <summary>
        /// Both names are captured when the event is raised, so a handler can compare OldName with
        /// NewName even after the object has been renamed.
        /// </summary>
        public NameChangedEventArgs(NamedObject no, string oldName, string newName) {
            _oldName = oldName;
            _newName = newName;
            _no = no;
        }
        public NamedObject NamedObject { get { return _no; } }
        public string OldName { get { return _oldName; } }
        public string NewName { get { return _newName; } }
        private string _oldName, _newName;
        private NamedObject _no;
    }
    [CLSCompliant(false)]
    public class DatabaseEventArgs : EventArgs {
        public DatabaseEventArgs(Database db) {
            _db = db;
        }
        /// <summary>
        /// Database
        /// </summary>
        public Database Database {
            get { return _db; }
        }
        private Database _db;
    }

    /// <summary>
    /// Argument for table events
    /// </summary>
    [CLSCompliant(false)]
    public class TableEventArgs : DatabaseEventArgs {
        /// <summary>
        /// The database is taken from the table. A null table gives arguments whose Table and
        /// Database are both null instead of throwing.
        /// </summary>
        public TableEventArgs(Table table) : base(table == null ? null : table.Database) {
            _table = table;
        }
        public Table Table {
            get { return _table; }
        }
        private Table _table;
    }

    /// <summary>
    /// Argument for ForeignKey events 
    /// </summary>
    [CLSCompliant(false)]
    public class ForeignKeyEventArgs : TableEventArgs {
        /// <summary>
        /// Database comes from tbl, not from the foreign key, so both refer to the table passed in
        /// by the caller.
        /// </summary>
        public ForeignKeyEventArgs(Table tbl, ForeignKey idx) : base(tbl) {
            _idx = idx;
        }
        public ForeignKey ForeignKey {
            get { return _idx; }
        }
        private ForeignKey _idx;
    }

    /// <summary>
    /// Argument for Index events 
    /// </summary>
    [CLSCompliant(false)]
    public class IndexEventArgs : TableEventArgs {
        /// <summary>
        /// Like ForeignKeyEventArgs, Database is reached through tbl.
        /// </summary>
        public IndexEventArgs(Table tbl, Index idx) : base(tbl) {
            _idx = idx;
        }
        public Index Index { get { return _idx; } }
        private Index _idx;
    }

    /// <summary>
    /// Argument for column events
    /// </summary>
    [CLSCompliant(false)]
    public class ColumnEventArgs : TableEventArgs {
        public ColumnEventArgs(Table table, Column column) : base(table) {
            _column = column;
        }
        public Column Column {
            get { return _column; }
        }
        private Column _column;
    }
}
