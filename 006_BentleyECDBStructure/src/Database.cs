/*
 * Models a named database as a table collection plus a connection string, and relays change
 * notifications to subscribers through a set of events. Objects elsewhere in the model call the
 * internal Raise methods, and each one fires its event only when a handler is attached.
 * NotifyModified is routed to DatabaseChanged. XML round-trips in two steps: the base NamedObject
 * part comes first, then an optional Tables element. After tables are read, foreign keys are
 * rebuilt table by table.
 */
using System;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// Database entity.
    /// </summary>
    [CLSCompliant(false)]
    public class Database : Bentley.EC.DBStructure.NamedObject, IXmlSerializable
    {
        private const string _TablesTag = "Tables";

        private const string _ConnectionStringAttr = "connectionString";

        /// <summary>
        /// list of all tables in the database
        /// </summary>
        private TableCollection _tables;

        /// <summary>
        /// Constructs empty database
        /// </summary>
        public Database()
            : this(string.Empty)
        {
        }

        /// <summary>
        /// Constructs named database
        /// </summary>
        /// <param name="name">database name</param>
        public Database(string name)
            : base(name)
        {
            // The collection is created here, and this is the only assignment, so Tables is
            // non-null on every constructed Database; the collection receives this database as its
            // owner.
            this._tables = new TableCollection(this);
        }

        /// <summary>
        /// Returns collection of all tables in the database.
        /// </summary>
        public TableCollection Tables
        {
            get { return _tables; }
        }

        /// <summary>
        /// Gets the number of non-empty tables in the collection.
        /// A table is considerd empty if it does not define
        /// any columns.
        /// </summary>
        public int NumberOfNonEmptyTables
        {
            get
            {
                // The null check is defensive, since the constructor always sets _tables. Example:
                // three tables with 0, 2 and 5 columns give a count of 2.
                if (_tables == null || _tables.Count == 0)
                {
                    return 0;
                }

                int ret = 0;
                foreach (Table t in _tables)
                {
                    if (t.Columns.Count > 0)
                    {
                        ret++;
                    }
                }

                return ret;
            }
        }

        /// <summary>
        /// Starts empty. The setter does not call NotifyModified, so changing it raises no
        /// DatabaseChanged event. It is also not written by WriteXml in this class.
        /// </summary>
        private string _ConnectionString = string.Empty;
        /// <summary>
        /// Gets / Sets the connection string for this Database
        /// </summary>
        public string ConnectionString
        {
            get { return _ConnectionString; }
            set { _ConnectionString = value; }
        }

        /// <summary>
        /// gets invoked by container (collection) if it has been modified
        /// </summary>
        internal override void NotifyModified()
        {
            // Any modification reported by a contained collection surfaces to subscribers only as
            // DatabaseChanged.
            RaiseDatabaseChanged();
        }

        /// <summary>
        /// Handlers attach to these events; each one is raised only through its matching internal
        /// Raise method below.
        /// </summary>
        public event DatabaseEventHandler DatabaseChanged;
        public event TableEventHandler TableAdded;
        public event TableEventHandler TableChanged;
        public event TableEventHandler TableRemoved;
        public event ColumnEventHandler ColumnAdded;
        public event ColumnEventHandler ColumnRemoved;
        public event ColumnEventHandler ColumnChanged;
        public event IndexEventHandler IndexAdded;
        public event IndexEventHandler IndexRemoved;
        public event IndexEventHandler IndexChanged;
        public event ForeignKeyEventHandler ForeignKeyAdded;
        public event ForeignKeyEventHandler ForeignKeyRemoved;
        public event ForeignKeyEventHandler ForeignKeyChanged;

        internal void RaiseDatabaseChanged()
        {
            // Invoking a delegate with no subscribers would throw NullReferenceException, so every
            // Raise method checks for null first.
            if (DatabaseChanged != null)
            {
                DatabaseChanged(this, new DatabaseEventArgs(this));
            }
        }

        internal void RaiseTableAdded(Table table)
        {
            if (TableAdded != null)
            {
                TableAdded(this, new TableEventArgs(table));
            }
        }

        internal void RaiseTableChanged(Table table)
        {
            if (TableChanged != null)
            {
                TableChanged(this, new TableEventArgs(table));
            }
        }

        internal void RaiseTableRemoved(Table table)
        {
            if (TableRemoved != null)
            {
                TableRemoved(this, new TableEventArgs(table));
            }
        }

        internal void RaiseColumnAdded(Table table, Column col)
        {
            if (ColumnAdded != null)
            {
                ColumnAdded(this, new ColumnEventArgs(table, col));
            }
        }

        internal void RaiseColumnRemoved(Table table, Column col)
        {
            if (ColumnRemoved != null)
            {
                ColumnRemoved(this, new ColumnEventArgs(table, col));
            }
        }

        internal void RaiseColumnChanged(Table table, Column col)
        {
            if (ColumnChanged != null)
            {
                ColumnChanged(this, new ColumnEventArgs(table, col));
            }
        }

        internal void RaiseForeignKeyAdded(Table table, ForeignKey col)
        {
            if (ForeignKeyAdded != null)
            {
                ForeignKeyAdded(this, new ForeignKeyEventArgs(table, col));
            }
        }

        internal void RaiseForeignKeyRemoved(Table table, ForeignKey col)
        {
            if (ForeignKeyRemoved != null)
            {
                ForeignKeyRemoved(this, new ForeignKeyEventArgs(table, col));
            }
        }

        internal void RaiseForeignKeyChanged(Table table, ForeignKey col)
        {
            if (ForeignKeyChanged != null)
            {
                ForeignKeyChanged(this, new ForeignKeyEventArgs(table, col));
            }
        }

        internal void RaiseIndexAdded(Table table, Index col)
        {
            if (IndexAdded != null)
            {
                IndexAdded(this, new IndexEventArgs(table, col));
            }
        }

        internal void RaiseIndexRemoved(Table table, Index col)
        {
            if (IndexRemoved != null)
            {
                IndexRemoved(this, new IndexEventArgs(table, col));
            }
        }

        internal void RaiseIndexChanged(Table table, Index col)
        {
            if (IndexChanged != null)
            {
                IndexChanged(this, new IndexEventArgs(table, col));
            }
        }

        /// <summary>
        /// Write Database definition to XML
        /// </summary>
        public new void WriteXml(XmlWriter writer)
        {
            // The base part is written before the Tables element. ReadXml depends on this order,
            // because it calls base.ReadXml before looking for Tables.
            base.WriteXml(writer);

            // An empty table collection writes no Tables element at all. ReadXml accepts this
            // because it reads Tables as an optional tag.
            if (Tables.Count > 0)
            {
                XmlHelper.WriteToTag(writer, _TablesTag, new XmlHelper.WriteXmlDelegate(Tables.WriteXml));
            }
        }

        /// <summary>
        /// Reads Database definition from XML
        /// </summary>
        public new void ReadXml(XmlReader reader)
        {
            base.ReadXml(reader);

            //If this database element is an empty element, there is no need to read
            //more nested XML elements, i.e., the Tables element is optional.
            if (reader.IsEmptyElement)
            {
                return;
            }

            // Moves the reader past the database start element so that the next tag can be tested
            // for Tables.
            XmlHelper.GoToNextTag(reader);

            XmlHelper.ReadOptionalTag(reader, _TablesTag, new XmlHelper.ReadXmlDelegate(Tables.ReadXml), true);
            // Runs only after the Tables element has been handled, so each table's
            // BuildForeignKeys sees the complete table list. On the empty-element path above it is
            // skipped.
            BuildForeignKeys();
        }

        /// <summary>
        /// Not supported.
        /// </summary>
        /// <returns>null</returns>
        public XmlSchema GetSchema()
        {
            // Returning null is the usual IXmlSerializable answer when no schema is provided.
            return null;
        }

        /// <summary>
        /// Visits tables in collection order and calls BuildForeignKeys on each one, so any table
        /// added after a read needs this to be called again.
        /// </summary>
        internal void BuildForeignKeys()
        {
            foreach (Table t in Tables)
            {
                t.BuildForeignKeys();
            }
        }


    }
}
