/*
 * Corrects an existing schema map in place after a database, table or column has been renamed, and
 * removes property maps whose properties no longer exist in the schema. The rename methods walk
 * every class map of the stored schema map and rewrite each place that holds a table or column
 * name: the table list, instance ID columns, constant columns, join ends, selected extended-data
 * columns, primary key generators, obligatory insert columns and property map columns. Plain
 * collections are edited through FixTable and FixColumn. Dictionaries keyed by names are rebuilt
 * so that their keys follow the renamed values.
 */
using System.Collections;
using System.Collections.Generic;
using Bentley.EC.DBStructure;
using Bentley.ECObjects.Schema;

namespace Bentley.EC.SchemaMapping
{
    /// <summary>
    /// Contains methods for fixing common errors of existing mapping - existance of removed columns, tables, or weird database names.
    /// </summary>
    [System.CLSCompliant(false)]
    public class MappingFixer
    {
        private DatabaseCollection m_databases;
        /// <summary>
        /// Schema map whose class maps the rename methods edit directly; nothing is copied, so
        /// callers see the changes at once.
        /// </summary>
        private readonly ECSchemaMap m_schemaMap;

        public MappingFixer(DatabaseCollection databases, ECSchemaMap schemaMap)
        {
            m_databases = databases;
            m_schemaMap = schemaMap;
        }

        /// <summary>
        /// Only the DatabaseName of each class map changes; table and column references inside the
        /// map are not touched. The match uses ordinal, case-sensitive string equality, so "DB1"
        /// does not match "db1".
        /// </summary>
        public void FixDatabaseName(string oldDatabaseName, string newDatabaseName)
        {
            foreach (ECClassMap classMap in m_schemaMap.ClassMaps)
            {
                if (classMap.DatabaseName == oldDatabaseName)
                    classMap.DatabaseName = newDatabaseName;
            }
        }
        /// <summary>
        /// Only class maps whose DatabaseName equals databaseName are changed, so a table with the
        /// same name in another database keeps its references.
        /// </summary>
        public void FixTableName(string databaseName, string oldTableName, string newTableName)
        {
            foreach (ECClassMap classMap in m_schemaMap.ClassMaps)
            {
                if (classMap.DatabaseName == databaseName)
                {
                    // The new name is added only when the old one was listed, so a class map that
                    // never used the table gains no entry.
                    if (classMap.Tables != null && classMap.Tables.Contains(oldTableName))
                    {
                        classMap.Tables.Remove(oldTableName);
                        classMap.Tables.Add(newTableName);
                    }
                    // The ID columns are renamed in place through FixTable, because that
                    // collection is not keyed by name.
                    if (classMap.Instance.ID.Columns != null)
                        FixTable(classMap.Instance.ID.Columns, oldTableName, newTableName);
                    if (classMap.ConstantColumns != null)
                    {
                        // Keys cannot be changed while the dictionary is being enumerated, so each
                        // entry is copied to temp under its value's FullName, read after the
                        // rename. The original is cleared only after temp is complete, so a
                        // duplicate FullName (Add throws ArgumentException) leaves the original
                        // keys intact, although values renamed so far stay renamed.
                        Dictionary<string, ClassSpecificationColumn> temp = new Dictionary<string, ClassSpecificationColumn>();
                        foreach (KeyValuePair<string, ClassSpecificationColumn> cc in classMap.ConstantColumns)
                        {
                            if (cc.Value.TableName == oldTableName)
                                cc.Value.TableName = newTableName;
                            temp.Add(cc.Value.FullName, cc.Value);
                        }
                        // temp holds as many entries as the source, so this check only skips
                        // rebuilding a dictionary that was already empty.
                        if (temp.Count > 0)
                        {
                            classMap.ConstantColumns.Clear();
                            foreach (KeyValuePair<string, ClassSpecificationColumn> cc in temp)
                                classMap.ConstantColumns.Add(cc.Key, cc.Value);
                        }
                    }
                    // Each join end is checked on its own, so a self-join with both ends on the
                    // old table has both ends renamed.
                    if (classMap.SelectStatement != null && classMap.SelectStatement.InnerJoins != null)
                    {
                        foreach (InnerJoinElement join in classMap.SelectStatement.InnerJoins)
                        {
                            if (join.First.TableName == oldTableName)
                                join.First.TableName = newTableName;
                            if (join.Second.TableName == oldTableName)
                                join.Second.TableName = newTableName;
                        }
                    }
                    // Selected columns are rewritten only in SELECTED_ONLY mode; in other modes
                    // they are left as they are.
                    if (classMap.XData != null && classMap.XData.FetchMode == XDataSupportTypes.SELECTED_ONLY)
                        FixTable(classMap.XData.SelectedColumns, oldTableName, newTableName);
                    if (classMap.InsertStatement != null)
                    {
                        if (classMap.InsertStatement.PrimaryKeyGenerators != null)
                        {
                            // Here the table name is the dictionary key itself, so the key changes
                            // and the generator value is kept. For example, {"T_OLD": "SEQ1"}
                            // becomes {"T_NEW": "SEQ1"}. If newTableName is already a key, Add
                            // throws before the original is cleared.
                            Dictionary<string, string> temp = new Dictionary<string, string>();
                            foreach (KeyValuePair<string, string> pair in classMap.InsertStatement.PrimaryKeyGenerators)
                            {
                                string thisTableName = pair.Key;
                                if (thisTableName == oldTableName)
                                    thisTableName = newTableName;
                                temp.Add(thisTableName, pair.Value);
                            }
                            if (temp.Count > 0)
                            {
                                classMap.InsertStatement.PrimaryKeyGenerators.Clear();
                                foreach (KeyValuePair<string, string> pair in temp)
                                    classMap.InsertStatement.PrimaryKeyGenerators.Add(pair.Key, pair.Value);
                            }
                        }
                        if (classMap.InsertStatement.ObligatoryDefaultValues != null)
                        {
                            // This follows the same rebuild as the constant columns: rename the
                            // value in place, then re-key it by its FullName.
                            Dictionary<string, TableColumnWithValue> temp = new Dictionary<string, TableColumnWithValue>();
                            foreach (KeyValuePair<string, TableColumnWithValue> column in classMap.InsertStatement.ObligatoryDefaultValues)
                            {
                                if (column.Value.TableName == oldTableName)
                                    column.Value.TableName = newTableName;
                                temp.Add(column.Value.FullName, column.Value);
                            }
                            if (temp.Count > 0)
                            {
                                classMap.InsertStatement.ObligatoryDefaultValues.Clear();
                                foreach (KeyValuePair<string, TableColumnWithValue> column in temp)
                                    classMap.InsertStatement.ObligatoryDefaultValues.Add(column.Key, column.Value);
                            }
                        }
                    }
                    if (classMap.PropertyMaps != null)
                    {

                        // Property map columns are plain collections, so FixTable renames them in
                        // place.
                        foreach (ECPropertyMap propMap in classMap.PropertyMaps)
                        {
                            FixTable(propMap.Columns, oldTableName, newTableName);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// A column is renamed only where both the table and the old column name match. For ("db",
        /// "T1", "A", "B"), T1.A becomes T1.B and T2.A stays. The table list and primary key
        /// generators hold only table names, so they are not visited.
        /// </summary>
        public void FixColumnName(string databaseName, string tableName, string oldColumnName, string newColumnName)
        {
            foreach (ECClassMap classMap in m_schemaMap.ClassMaps)
            {
                if (classMap.DatabaseName == databaseName)
                {
                    if (classMap.Instance.ID.Columns != null)
                        FixColumn(classMap.Instance.ID.Columns, tableName, oldColumnName, newColumnName);
                    if (classMap.ConstantColumns != null)
                    {
                        Dictionary<string, ClassSpecificationColumn> temp = new Dictionary<string, ClassSpecificationColumn>();
                        foreach (KeyValuePair<string, ClassSpecificationColumn> cc in classMap.ConstantColumns)
                        {
                            if (cc.Value.TableName == tableName && cc.Value.ColumnName == oldColumnName)
                                cc.Value.ColumnName = newColumnName;
                            // The dictionary is re-keyed after the rename for the same reason as
                            // in FixTableName. A clash of FullNames throws before the original is
                            // cleared.
                            temp.Add(cc.Value.FullName, cc.Value);
                        }
                        if (temp.Count > 0)
                        {
                            classMap.ConstantColumns.Clear();
                            foreach (KeyValuePair<string, ClassSpecificationColumn> cc in temp)
                                classMap.ConstantColumns.Add(cc.Key, cc.Value);
                        }
                    }
                    if (classMap.SelectStatement != null && classMap.SelectStatement.InnerJoins != null)
                    {
                        foreach (InnerJoinElement join in classMap.SelectStatement.InnerJoins)
                        {
                            if (join.First.TableName == tableName && join.First.ColumnName == oldColumnName)
                                join.First.ColumnName = newColumnName;
                            if (join.Second.TableName == tableName && join.Second.ColumnName == oldColumnName)
                                join.Second.ColumnName = newColumnName;
                        }
                    }
                    if (classMap.XData != null && classMap.XData.FetchMode == XDataSupportTypes.SELECTED_ONLY)
                        FixColumn(classMap.XData.SelectedColumns, tableName, oldColumnName, newColumnName);
                    if (classMap.InsertStatement != null && classMap.InsertStatement.ObligatoryDefaultValues != null)
                    {
                        Dictionary<string, TableColumnWithValue> temp = new Dictionary<string, TableColumnWithValue>();
                        foreach (KeyValuePair<string, TableColumnWithValue> column in classMap.InsertStatement.ObligatoryDefaultValues)
                        {
                            if (column.Value.TableName == tableName && column.Value.ColumnName == oldColumnName)
                                column.Value.ColumnName = newColumnName;
                            temp.Add(column.Value.FullName, column.Value);
                        }
                        if (temp.Count > 0)
                        {
                            classMap.InsertStatement.ObligatoryDefaultValues.Clear();
                            foreach (KeyValuePair<string, TableColumnWithValue> column in temp)
                                classMap.InsertStatement.ObligatoryDefaultValues.Add(column.Key, column.Value);
                        }
                    }
                    if (classMap.PropertyMaps != null)
                    {
                        foreach (ECPropertyMap propMap in classMap.PropertyMaps)
                        {
                            FixColumn(propMap.Columns, tableName, oldColumnName, newColumnName);
                        }
                    }
                }
            }
            
        }

        /// <summary>
        /// Each element is cast to TableColumn, so a collection holding anything else throws
        /// InvalidCastException. Elements are changed in place and nothing is re-keyed, so this
        /// suits lists but not the name-keyed dictionaries handled above.
        /// </summary>
        private static void FixTable(IEnumerable collection, string oldTableName, string newTableName)
        {
            foreach (TableColumn col in collection)
            {
                if (col.TableName == oldTableName)
                    col.TableName = newTableName;
            }
        }

        /// <summary>
        /// Matches on both table and column, so a column with the same name in another table is
        /// left alone.
        /// </summary>
        private static void FixColumn(IEnumerable collection, string tableName, string oldColumnName, string newColumnName)
        {
            foreach (TableColumn col in collection)
            {
                if (col.TableName == tableName && col.ColumnName == oldColumnName)
                    col.ColumnName = newColumnName;
            }
        }

        /// <summary>
        /// A class map whose class is not found in the schema is skipped entirely. Names are
        /// collected first and removed after the loop, because removing from PropertyMaps while
        /// enumerating it would invalidate the enumerator.
        /// </summary>
        public static void RemovePropertyMapsForPropertiesNotInSchema(IECSchema schema, ECSchemaMap schemaMap)
        {
            foreach (ECClassMap classMap in schemaMap.ClassMaps)
            {
                IECClass cls = schema[classMap.ECClassName];
                if (cls != null)
                {
                    List<string> propsToRemove = new List<string>();
                    foreach (ECPropertyMap propertyMap in classMap.PropertyMaps)
                    {
                        IECProperty prop = cls[propertyMap.ECPropertyName];
                        if (prop == null)
                            propsToRemove.Add(propertyMap.ECPropertyName);
                    }
                    foreach (string propMapName in propsToRemove)
                    {
                        classMap.PropertyMaps.Remove(propMapName);
                    }
                }
            }
        }
    }
}
