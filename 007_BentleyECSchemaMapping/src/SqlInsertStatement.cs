/*
 * Extends a SQL statement map with two insert-time maps: a primary key generator name per table,
 * and columns that must be given explicit values on insert. Empty and Clear combine the base state
 * with both maps. The maps are saved in, and loaded from, the base class's auto section as XML.
 * Reading expects the same element order the writer produces.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using Bentley.EC.DBStructure;

namespace Bentley.EC.SchemaMapping
{
    /// <summary>
    /// An insert statement describes default values for columns (mostly, not null), special sequences for primary keys etc.
    /// </summary>
    [CLSCompliant(false)]
    public class SQLInsertStatement : SQLStatementMap
    {
        #region Private members named for xml format, containing primary key generators (namely, labels) and database columns obligatory to be set

        /// <summary>
        /// These names set the XML layout: a PrimaryKeyGeneratorsMap containing
        /// TablePrimaryKeyGenerator elements with table and generator attributes, then a
        /// ColumnsObligatoryToBeSet element containing Column elements with name and value
        /// attributes.
        /// </summary>
        private const string _pkGeneratorsTag = "PrimaryKeyGeneratorsMap";
        private const string _tablePKGeneratorTag = "TablePrimaryKeyGenerator";
        private const string _obligatoryDefaultValuesTag = "ColumnsObligatoryToBeSet";
        private const string _columnTag = "Column";
        private const string _tableNameAttr = "table";
        private const string _pkGenAttr = "generator";
        private const string _colNameAttr = "name";
        private const string _colValueAttr = "value";
        /// <summary>
        /// Keyed by table name, so a table can have only one generator. A repeated table in the XML
        /// makes Add throw.
        /// </summary>
        private readonly Dictionary<string, string> _pkGenerators = new Dictionary<string, string>();
        /// <summary>
        /// Keyed by each column's FullName, the same string written to the name attribute.
        /// </summary>
        private readonly Dictionary<string, TableColumnWithValue> _defaultValues = new Dictionary<string, TableColumnWithValue>();

        #endregion

        public override bool Empty
        {
            get
            {
                // True only when the base state and both maps are empty; WriteAutoSectionXml
                // relies on this to skip writing.
                return base.Empty && _pkGenerators.Count == 0 && _defaultValues.Count == 0;
            }
        }

        public override void Clear()
        {
            base.Clear();

            _pkGenerators.Clear();
            _defaultValues.Clear();
        }

        /// <summary>
        /// Should contain one entry per insertion table in insert statement
        /// </summary>
        public Dictionary<string, string> PrimaryKeyGenerators
        {
            get { return _pkGenerators; }
        }

        /// <summary>
        /// All not-null columns without default values and without explicit values 
        /// should be listed here
        /// </summary>
        public Dictionary<string, TableColumnWithValue> ObligatoryDefaultValues
        {
            get { return _defaultValues; }
        }

        /// <summary>
        /// Finds the column in the list of mapped not-null, explicitly set columns (<see cref="ObligatoryDefaultValues">Default Values</see>).
        /// </summary>
        /// <param name="col">Column that not significant in the mapping (primary key, class specification, PK generator table)</param>
        /// <returns>An object including the data for the database column and its default value.</returns>
        public TableColumnWithValue LookUpObligatoryColumn(TableColumn col)
        {
            // This is a linear scan using col.Equals rather than a key lookup. It returns the
            // first match, or null when nothing matches or the map is empty.
            foreach (TableColumnWithValue insertCol in _defaultValues.Values)
            {
                if (col.Equals(insertCol))
                    return insertCol;
            }
            return null;
        }

        protected override void WriteAutoSectionXml(XmlWriter writer)
        {
            // Empty includes the base state, so when only the base holds data an empty auto
            // element is still written.
            if (Empty)
                return;

            writer.WriteStartElement(_csAuto);
            // Each child block is written only when its map has entries; the reader treats both as
            // optional.
            if (_pkGenerators.Count > 0)
            {
                writer.WriteStartElement(_pkGeneratorsTag);
                foreach (string table in _pkGenerators.Keys)
                {
                    writer.WriteStartElement(_tablePKGeneratorTag);
                    writer.WriteAttributeString(_tableNameAttr, table);
                    writer.WriteAttributeString(_pkGenAttr, _pkGenerators[table]);
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }
            if (_defaultValues.Count > 0)
            {
                writer.WriteStartElement(_obligatoryDefaultValuesTag);
                foreach (TableColumnWithValue mappedCol in _defaultValues.Values)
                {
                    writer.WriteStartElement(_columnTag);
                    // FullName is written as a single attribute and read back into FullName, so
                    // table and column travel together.
                    writer.WriteAttributeString(_colNameAttr, mappedCol.FullName);
                    writer.WriteAttributeString(_colValueAttr, mappedCol.Value);
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }
        protected override void ReadAutoSectionXml(XmlReader reader)
        {
            // Generators must come before obligatory columns, matching the order
            // WriteAutoSectionXml writes them.
            XmlHelper.GoToNextTag(reader);
            XmlHelper.ReadOptionalTag(reader, _pkGeneratorsTag, ReadPKGenerators, true);
            XmlHelper.ReadOptionalTag(reader, _obligatoryDefaultValuesTag, ReadObligatoryColumns, true);
            XmlHelper.GoToNextTag(reader);
        }

        private void ReadPKGenerators(XmlReader reader)
        {
            XmlHelper.ReadConsecutiveOneNameTags(reader, _tablePKGeneratorTag, ReadTablePKGenerator);
        }
        private void ReadTablePKGenerator(XmlReader reader)
        {
            string tableName = XmlHelper.GetAttribute(reader, _tableNameAttr, true);
            string pkGenName = XmlHelper.GetAttribute(reader, _pkGenAttr, true);
            // Reading adds to the existing entries without clearing them, so loading into a
            // non-empty map can hit a duplicate key and throw.
            _pkGenerators.Add(tableName, pkGenName);
        }
        private void ReadObligatoryColumns(XmlReader reader)
        {
            XmlHelper.ReadConsecutiveOneNameTags(reader, _columnTag, ReadOneObligatoryColumn);
        }
        private void ReadOneObligatoryColumn(XmlReader reader)
        {
            string name = XmlHelper.GetAttribute(reader, _colNameAttr, true);
            string val = XmlHelper.GetAttribute(reader, _colValueAttr, true);
            TableColumnWithValue column = new TableColumnWithValue();
            column.FullName = name;
            column.Value = val;
            // The key is the FullName read back after it is set, so it matches the key used
            // elsewhere in this map.
            _defaultValues.Add(column.FullName, column);
        }
    }

}
