/*
 * Named collections of indexes that belong to one table. Adding an index binds it to the
 * collection's table and raises the table's IndexAdded event. Removing an index unbinds it and
 * raises IndexRemoved. PrimaryKeyCollection reuses this behaviour for PrimaryKey elements and
 * throws if a second key is added.
 */
using System;

namespace Bentley.EC.DBStructure {
    [CLSCompliant(false)]
    public class IndexCollection : NamedObjectCollection, ITableChild {
        
        private Table _table;
        
        public IndexCollection() {
            ElementType = typeof(Index);
        }
        internal IndexCollection(Table table) : this() {
            _table = table;
        }
 
        public Table Table {
            get { return _table; }
        }
        /// <summary>
        /// The collection is cleared before it is rebound, so indexes from the previous table are
        /// not carried over.
        /// </summary>
        internal void SetTable(Table table) {
            Clear();
            _table = table;
        }
        public new Index this[int index] {
            get { return base[index] as Index; }
        }
        public new Index this[string name] {
            get { return base[name] as Index; }
        }
        public void Add(Index index) {
            // Adds first, then binds the index and raises the event on Table. The collection must
            // already have a table, which the parameterless constructor does not set.
            base.Add(index);
            index.SetTable(Table);
            Table.RaiseIndexAdded(index);
        }
        public Index Add(string indexName) {
            Index idx = new Index(_table, indexName);
            Add(idx);
            return idx;
        }

        public void Remove(string indexName) {
            Index index = (Index)base.Remove(indexName);
            // The removed index is unbound before the event is raised, so handlers receive an
            // index whose Table is null.
            index.SetTable(null);
            Table.RaiseIndexRemoved(index);

        }

        /// <summary>
        /// Makes a blank element: an unnamed Index bound to this collection's table.
        /// </summary>
        protected override NamedObject CreateObject() {
            return new Index(_table, string.Empty);
        }

    }

    [CLSCompliant(false)]
    public class PrimaryKeyCollection : IndexCollection {
        public PrimaryKeyCollection() {
            ElementType = typeof(PrimaryKey);
        }
        /// <summary>
        /// Binds through SetTable because _table is private to the base class; the clear inside it
        /// has nothing to remove yet.
        /// </summary>
        internal PrimaryKeyCollection(Table table) : this() {
            SetTable(table);
        }
        /// <summary>
        /// Indexer
        /// </summary>
        public new PrimaryKey this[int index] {
            get { return base[index] as PrimaryKey; }
        }
        /// <summary>
        /// Indexer by key name
        /// </summary>
        public new PrimaryKey this[string name] {
            get { return base[name] as PrimaryKey; }
        }
        public void Add(PrimaryKey index) {
            // A table has at most one primary key, so any existing element makes this call throw.
            if (Count > 0) throw new PrimaryKeyAlreadyExistException();
            base.Add(index);
            index.SetTable(Table);
        }
        public new PrimaryKey Add(string indexName) {
            if (Count > 0) throw new PrimaryKeyAlreadyExistException();
            // The check is repeated inside Add(PrimaryKey), so this path is guarded twice.
            PrimaryKey pk = new PrimaryKey(Table, indexName);
            Add(pk);
            return pk;
        }

        protected override NamedObject CreateObject() {
            return new PrimaryKey(Table, string.Empty);
        }

    }
}
