using System;

namespace Bentley.EC.DBStructure {
    
    /// <summary>
    /// Foreign key collection - the base one
    /// </summary>
    [CLSCompliant(false)]
    public class BaseForeignKeyCollection : NamedObjectCollection, ITableChild {
        private Table _table;

        internal BaseForeignKeyCollection() {
            ElementType = typeof(ForeignKey);
        }
        internal BaseForeignKeyCollection(Table table) : this() {
            _table = table;
        }
       
        /// <summary>
        /// Referenced table
        /// </summary>
        public Table Table {
            get { return _table; }
        }
        /// <summary>
        /// Adds fk to collection
        /// </summary>
        /// <param name="fk"></param>
        public virtual void Add (ForeignKey fk) {
            base.Add(fk);
        }
        internal new ForeignKey Remove(string name) {
            return base.Remove(name) as ForeignKey;
        }
        /// <summary>
        /// Returns object at index
        /// </summary>
        public new ForeignKey this[int index] {
            get { return base[index] as ForeignKey; }
        }
        /// <summary>
        /// Returns object with specified name
        /// </summary>
        public new ForeignKey this[string name] {
            get { return base[name] as ForeignKey; }
        }
        protected override NamedObject CreateObject() {
            // This builds an empty placeholder with no parent table and no name, to be filled by
            // reading.
            return new ForeignKey(null, _table, string.Empty);
        }

    }

    /// <summary>
    /// Provides fk collection with Add, Remove and Delete methods that do modify
    /// parent Table foreign keys too.
    /// </summary>
    [CLSCompliant(false)]
    public class ForeignKeyCollection : BaseForeignKeyCollection {

        internal ForeignKeyCollection() {
        }

        internal ForeignKeyCollection(Table table) : base(table) {
        }

        /// <summary>
        /// Adds foreign key to this collection, modifies parent table too.
        /// Parent table must follow the child index
        /// </summary>
        /// <param name="fk">ForeignKey to add</param>
        public override void Add(ForeignKey fk) {
            // The key is added to the child table before it is registered with the parent as a
            // child key.
            base.Add(fk);
            fk.SetTable(Table);
            // With no parent table set, the parent's child list stays unchanged.
            if (fk.ParentTable != null)
                fk.ParentTable.ChildForeignKeys.Add(fk);
            Table.RaiseForeignKeyAdded(fk);
        }
        /// <summary>
        /// Creates new foreign key and adds it to collection
        /// </summary>
        /// <param name="name"></param>
        /// <param name="parentTable"></param>
        /// <returns></returns>
        public ForeignKey Add(string name, string parentTable) {
            Table parent;
            Table child = this.Table;
            // Any failure in the lookup gives null instead of an exception.
            try {
                parent = Table.Database.Tables[parentTable];
            } catch {
                return null;
            }
            ForeignKey fk = new ForeignKey(parent, child, name);
            Add(fk);
            return fk;
        }
        public void Remove(string name) {
            // If no key has this name, fk is null and the next line throws.
            ForeignKey fk = base.Remove(name);
            if (fk.ParentTable != null)
                fk.ParentTable.ChildForeignKeys.Remove(fk.Name);
            // The table is detached after the parent link is removed, because Name and ParentTable
            // are still needed there.
            fk.SetTable(null);
            Table.RaiseForeignKeyRemoved(fk);
        }

    }
}
