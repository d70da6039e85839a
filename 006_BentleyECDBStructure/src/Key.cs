/*
 * A named, ordered set of column references that belongs to one table. The table is not stored in
 * a field of its own but read from the column collection, so the columns and the key always report
 * the same table. Rebinding to another table clears the columns and raises TableReferenceChanged.
 * The XML methods write and read the columns by name, and reading resolves each name against
 * Table.Columns, so the table must be set before ReadXml runs.
 */
using System;
using System.Xml;

namespace Bentley.EC.DBStructure {
    /// <summary>
    /// Base class for Index and ForeignKey tables
    /// </summary>
    [CLSCompliant(false)]
    public class Key : NamedObject, ITableChild{
        
        private const string _ColumnRefTag = "ColumnReference";
        private const string _ColumnReferencesTag = "ColumnReferences";


        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="table">Parent table</param>
        /// <param name="name">Name of the index</param>
        public Key(Table table, string name) : base(name) {
            _columns = new ColumnReferencesCollection(table);
        }
        /// <summary>
        /// Table property
        /// </summary>
        public Table Table {
            // Table is derived from the column collection and gives null only if _columns is null.
            get { return _columns == null ? null : _columns.Table; }
        }
        /// <summary>
        /// Sets the table where this key belongs to
        /// </summary>
        internal void SetTable(Table table) {
            // Setting the same table again does nothing and keeps the columns. A different table
            // clears them, because they belong to the old one, and the event is raised after
            // rebinding so handlers see the new Table.
            if (table != Table) {
                _columns.Clear();
                _columns.SetTable(table);
                RaiseTableReferenceChanged();
            }
        }
        /// <summary>
        /// Columns
        /// </summary>
        public ColumnReferencesCollection Columns {
            get { return _columns; }
        }
        public event TableEventHandler TableReferenceChanged;
        internal void RaiseTableReferenceChanged() {
            // With no subscribers the call does nothing.
            if (TableReferenceChanged != null) 
                TableReferenceChanged(this, new TableEventArgs(Table));
        }
        protected ColumnReferencesCollection _columns;

        protected internal override void WriteXml(XmlWriter writer) {
            base.WriteXml(writer);
            // An empty key writes no ColumnReferences element, which is why ReadXml treats that
            // element as optional.
            if (Columns.Count > 0) {
                writer.WriteStartElement(_ColumnReferencesTag);
                foreach (Column col in Columns) {
                    writer.WriteStartElement(_ColumnRefTag);
                    writer.WriteAttributeString(_NameAttr, col.Name);
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }
        }
        private void ReadColumnReference(XmlReader reader) {
            string colName = XmlHelper.GetAttribute(reader, _NameAttr, true);
            // A name that is not among the table's columns throws, with a message naming both the
            // column and this key.
            Column col = Table.Columns[colName];
            if (col == null) throw new Exception(string.Format(LocalizedStrings.Column0ReferencedInIndex1IsNotFound, colName, this.Name));
            Columns.Add(col);
        }
        private void ReadColumnReferences(XmlReader reader) {
            XmlHelper.ReadConsecutiveOneNameTags(reader, _ColumnRefTag, new XmlHelper.ReadXmlDelegate(ReadColumnReference));
        }

        protected internal override void ReadXml(XmlReader reader) {
            base.ReadXml(reader);
            // An empty element has no children, so the method returns before the reader moves.
            if (reader.IsEmptyElement) return;
            // Steps into the children so the optional ColumnReferences tag can be checked.
            XmlHelper.GoToNextTag(reader);
            XmlHelper.ReadOptionalTag(reader, _ColumnReferencesTag, new XmlHelper.ReadXmlDelegate(ReadColumnReferences), true);
        }

    }
}
