using System;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// Collection to hold columns belonging to a given table.
    /// </summary>
    /// <remarks>Initializes a new instance of the class.</remarks>
    /// @CompilerInternal@
    [CLSCompliant(false)]
    public class BaseColumnCollection : NamedObjectCollection, ITableChild
    { 
        protected Table _table;

        internal BaseColumnCollection()
            : base()
        {
            // This makes ReadXml look for elements named "Column".
            ElementType = typeof(Column);
        }

        internal BaseColumnCollection(Table table) : this()
        {
            _table = table;
        }

        /// <summary>
        /// Retrieves the table to which this column collection belongs.
        /// </summary>
        public Table Table
        {
            get { return _table; }
        }

        internal void SetTable(Table table)
        {
            _table = table;
        }

        /// <summary>
        /// Retrieves a column at the given index.
        /// </summary>
        /// <param name="index"></param>
        /// <returns>The column at the specified index.</returns>
        public Column this[int index]
        {
            get { return base[index] as Column; }
        }

        /// <summary>
        /// Retrieves a column by name.
        /// </summary>
        /// <param name="name">column name</param>
        /// <returns>The column with the specified name.</returns>
        public Column this[string name]
        {
            get { return base[name] as Column; }
        }

        protected override NamedObject CreateObject()
        {
            // Objects created this way are attached to the collection's table before ReadXml runs,
            // so the column can report changes while it is being read.
            return new Column(_table, string.Empty);
        }
    }

    /// <summary>
    /// This column collection explicitly contains columns and owns them that belong to a table
    /// </summary>
    /// <remarks>Initializes a new instance of this class for the given table and parent class.</remarks>
    /// @CompilerInternal@
    [CLSCompliant(false)]
    public class ColumnCollection : BaseColumnCollection
    {
        internal ColumnCollection()
            : base()
        {
        }

        internal ColumnCollection(Table table) : base(table)
        {
        }

        /// <summary>
        /// Appends a column to the end of the set.
        /// </summary>
        /// <param name="column"></param>
        /// <returns></returns>
        public void Add(Column column)
        {
            // A column that already belongs to this table, such as one from CreateObject, is
            // accepted. A column belonging to any other table is rejected.
            if (column.Table != null && column.Table != this.Table)
                throw new Exception(LocalizedStrings.ColumnIsAlreadyContainedInAnotherTable);
            base.Add(column);
            // The table is set after base.Add so that a rejected duplicate does not leave the
            // column pointing at this table.
            column.SetTable(this.Table);
            // This assumes the collection has a table. With the parameterless constructor and no
            // SetTable call, this line throws after the column has already been added.
            this.Table.RaiseColumnAdded(column);
        }

        /// <summary>
        /// Appends a new column with the given name to the end of the set.
        /// </summary>
        /// <param name="name">The name of the column to be added at the end.</param>
        public Column Add(string name)
        {
            Column newAttr = new Column(name);
            Add(newAttr);
            return newAttr;
        }

        /// <summary>
        /// Removes the column with the specified name
        /// </summary>
        /// <param name="name"></param>
        public void Remove(string name)
        {
            Column column = (Column) base.Remove(name);
            // The column is detached before the removal event is raised, so handlers see it with
            // no table.
            column.SetTable(null);
            this.Table.RaiseColumnRemoved(column);
        }
    }

    /// <summary>
    /// This kind of a column collection files references to columns of other tables, to create query definitions for these tables.
    /// </summary>
    /// <remarks>Initializes a new instance of this class for the given table and parent class.</remarks>
    /// @CompilerInternal@
    [CLSCompliant(false)]
    public class ColumnReferencesCollection : BaseColumnCollection
    {
        internal ColumnReferencesCollection()
            : base()
        {
        }

        internal ColumnReferencesCollection(Table table) : base(table)
        {
        }
        /// <summary>
        /// Appends a column to the end of the set.
        /// </summary>
        /// <param name="column"></param>
        /// <returns></returns>
        public void Add(Column column)
        {
            // Only columns of this collection's own table are accepted. A column with no table
            // throws on the Name access in the message.
            if (column.Table == this.Table)
                base.Add(column);
            else
                throw new Exception(string.Format(LocalizedStrings.TryingToAddAColumnFromTable0ToColumnReferenceCollectionOfTable1, column.Table.Name, Table.Name));
        }

        /// <summary>
        /// Appends a new column with the given name to the end of the set.
        /// </summary>
        /// <param name="name">The name of the column to be added at the end.</param>
        public Column Add(string name)
        {
            // Throws IndexOutOfRangeException when the table has no column with that name.
            Column column = Table.Columns[name];
            base.Add(column);
            return column;
        }

        /// <summary>
        /// Removes the specified column
        /// </summary>
        /// <param name="name"></param>
        public void Remove(string name)
        {
            // This only drops the reference. The column stays in its table and keeps its Table
            // link.
            base.Remove(name);
        }
    }
}
